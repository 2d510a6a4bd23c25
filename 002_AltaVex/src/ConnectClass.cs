/*
 * Runs the client side of a licence exchange with a WCF web service, which offers file activation,
 * activation checks and claiming a licence lineup for the running application. Each flow opens a
 * Service1Client, asks for the session count and the server's public key, then logs in with an
 * RSA-encrypted credential bundle before any licence request. Every request is a CompositeType
 * whose first m_OperationRequest string names the operation; SendRequest sends it, and answers
 * come back in m_ResponseAnswers and m_ByteData. Fields carry the open client, both keys, the
 * credentials and the chosen licence ID between steps. After a login that claims a lineup, a
 * keep-alive thread runs until Logoff aborts it.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using System.Windows.Forms;
using AltaVex.ServiceReference1;
using System.ServiceModel;
using System.Threading;
using System.Management;
using System.Net.NetworkInformation;


namespace AltaVex
{
    /// <summary>
    /// Holds one connection at a time in m_sc. Most public entry points call Logoff before they
    /// open a new client, so a second flow on the same instance replaces the first session and its
    /// keep-alive thread.
    /// </summary>
    public class ConnectClass
    {
        /// <summary>
        /// Client-side RSA key pair, filled by the constructor. CheckLogin sends m_pub_key2 with
        /// the login request, and the server's reply is decrypted with m_pri_key2. Both stay empty
        /// if constructor preparation fails.
        /// </summary>
        private string m_pub_key2 = string.Empty;
        private string m_pri_key2 = string.Empty;
        /// <summary>
        /// Server public key, taken from the third field of the SessionCount answer in
        /// CheckSession. CheckLogin encrypts the credential bundle with it, which is why
        /// CheckSession must succeed before every CheckLogin call.
        /// </summary>
        private string m_pub_key = string.Empty;

        /// <summary>
        /// Current service client. Null means no session. Logoff resets it to null only when
        /// BlastSessionClose and Close both succeed. Several methods recreate it when a modal
        /// dialog has kept the user waiting and the channel is no longer Opened.
        /// </summary>
        private ServiceReference1.Service1Client m_sc = null;

        /// <summary>
        /// Keep-alive thread started after a successful Login2, ReLogin or ReLoginEx. It runs
        /// SessionCheckMethod, and Logoff aborts it.
        /// </summary>
        private Thread m_SessionCheckThread = null;

        /// <summary>
        /// Application ID of the current flow. Activate, CheckActivate and Login2 set it.
        /// LicenceActivation, GetLimitedDate and GetLineupRelogin read it, so they depend on one of
        /// those calls having run first.
        /// </summary>
        private int m_nMyAppID = -1;
        private int m_nMyLineup = -1;

        /// <summary>
        /// Credentials saved by CheckLogin only after a successful login. The lineup methods use
        /// them to log in again silently when they have to reopen the channel after a selection
        /// dialog.
        /// </summary>
        private string m_strUserID = string.Empty;
        private string m_strPassword = string.Empty;
        /// <summary>
        /// Licence ID the server last accepted through OnOpeUseLicence or OnOpeUseUserLicence.
        /// ReLogin reclaims it, GetLineupRelogin compares records against it, and GetLimitedDate
        /// sends it.
        /// </summary>
        private string m_strLicenceID = string.Empty;

        /// <summary>
        /// Starts true and is updated only by the NetworkAvailabilityChanged handler.
        /// CheckConnectEx, ReLogin and ReLoginEx check it before touching the network, so an
        /// offline state fails fast without a timeout.
        /// </summary>
        private bool m_bInternetConnect = true;
        /// <summary>
        /// Becomes true only when the constructor reaches its end. IsConstructSuccess exposes it,
        /// so callers can tell whether the key pair exists.
        /// </summary>
        private bool m_bConstruct = false;

        /// <summary>
        /// Base address of the licence server. Empty means the default endpoint from configuration
        /// (see CreateService1Client). Login2 stores it after Open succeeds, so ReLogin and
        /// reconnects target the same server.
        /// </summary>
        private string m_strAddress = string.Empty;


        /// <summary>
        /// IDs sent to the server and compared with the first comma field of every licence record.
        /// GetOptionFlag decodes option text only for SCANSURVEYZ, ASSISTZ, ASSIST7, BELS_APPID_VC6
        /// and BELS_APPID_ASSIST8. ASSIST7 and BELS_APPID_ASSIST8 also take the per-user lineup
        /// path in Login2.
        /// </summary>
        public enum APP_ID
        {
            ERROR = -1,
            CONNECTTEST = 0,
            SCANSURVEYZ = 1,
            ASSIST7 = 2,
            SCANSURVEYTABLET = 3,
            ASSISTZ = 4,
            SCANSURVEYPIXEL =5,
            ASSISTPIXEL = 6,
            BELS_CHISEKI = 7,
            BELS_KUSTIV = 8,
            BELS_APPID_3DSEDA = 9,
            BELS_APPID_FP = 10,
            BELS_APPID_VC6 = 11,
            BELS_APPID_VC6_CSK = 12,
            BELS_APPID_ZIMP = 13,
            BELS_APPID_ASSIST8 = 14,
            BELS_APPID_MITSPD_OFC = 15,
            BELS_APPID_PUKATTO = 16,
            BELS_APPID_ATECCS = 17,
            BELS_APPID_GESUI6 = 18,
            BELS_APPID_MENKO6 = 19,
            BELS_APPID_RASTER_FIX = 20,
            BELS_APPID_LASERSMASH = 21,
        }

        private enum ASSIST7_LINEUP
        {
            NON,
            RASCAL,
            CHISEKI,
            SINRIN_B,
            SINRIN,
        }

        private enum ASSIST8_LINEUP
        {
            NON,
            RASCAL,
            CHISEKI,
            SINRIN_B,
            SINRIN,
        }


        /// <summary>
        /// Bit flags passed unchanged as the argument of OnOpeGetLicenceUserList by
        /// GetLineupUserList. Login always passes 0, and only Login2 lets a caller set them.
        /// </summary>
        public enum CONNECT_OPTION : uint
        {
            YOKODORI = 0x0001,
        }

        /// <summary>
        /// Codes returned by Login2, CheckConnectEx, ReLoginEx, GetLimitedDate and
        /// DisconnectLicenceUser. Login2 can also pass through CheckSession's -2 and CheckLogin's
        /// -3, which equal ERROR_SESSIN_OVER and ERROR_LOGIN.
        /// </summary>
        private enum LS_RESULT
        {
            SUCCESS = 0,
            ERROR_NO_SERVER = -1,  //サーバなし
            ERROR_SESSIN_OVER = -2,   //セッション数オーバー
            ERROR_LOGIN = -3,   //ログイン失敗
            ERROR_NO_LICENCE = -4,   //ライセンスなし
            ERROR_USE_SELLICENCE = -5,   //ライセンス使用中(自社)
            ERROR_USE_LICENCE = -6,  //ライセンス使用中(他社)
            ERROR_NO_INTERNET = -7,  //インターネット未接続
            ERROR_OTHER = -8,  //その他のエラー
            CANCEL = -10,  //キャンセル
            ERROR_NO_SESSION = -11,  //セッションない
            EROOR_KILLCONECT = -12,  //使用中のラインナップが切断された
            ERROR_NO_LICENCE2 = -13,  //有効期限切れ
        }
        /// <summary>
        /// コンストラクタ
        /// </summary>
        public ConnectClass()
        {
            // Any exception is swallowed here. m_bConstruct then stays false and no network
            // handler is registered, so callers must check IsConstructSuccess rather than rely on
            // the constructor throwing.
            try
            {
                // When RSA preparation reports failure, the method returns early with empty keys
                // and m_bConstruct false.
                if (csZiplib2013.EncryptFilerPrepareRSA() == false)
                {
                    return;
                }
                csZiplib2013.EncryptFilerPrepareRSAGetKey(ref m_pub_key2, ref m_pri_key2);
                //インターネットに繋がっているか確認する
                NetworkChange.NetworkAvailabilityChanged += new NetworkAvailabilityChangedEventHandler(NetworkChange_NetworkAvailabilityChanged);

                // Set last, so a true value means the key pair was fetched and the network handler
                // attached.
                m_bConstruct = true;
            }
            catch (System.Exception ex)
            {

            }
        }

        /// <summary>
        /// ライセンスのアクティベート
        /// </summary>
        /// <param name="nMyAppID">アプリケーションID</param>
        /// <param name="strUserID">ユーザーID</param>
        /// <param name="strPassword">パスワード</param>
        /// <param name="strHWInfo">ＰＣ情報</param>
        /// <param name="strFileName">アクティベートファイル名</param>
        /// <param name="nUnitNo">ユニット番号</param>
        /// <returns></returns>
        public int Activate(int nMyAppID, string strUserID, string strPassword,
                            string strHWInfo, string strFileName, ref int nUnitNo)
        {
            // Runs session check, login and activation in order, then logs off. It returns 0 on
            // success and otherwise its own negative code space, which differs from LS_RESULT. The
            // caller passes nUnitNo by reference, and it is set only when the activation request
            // succeeds.
            m_nMyAppID = nMyAppID;

            int nResult = -1;

            // Ends any previous session and its keep-alive thread before the new client replaces
            // m_sc.
            if (m_sc != null)
            {
                Logoff();
            }

            try
            {
                //Webserviceにコネクト
                m_sc = new ServiceReference1.Service1Client();
                m_sc.Open();

                //セッションチェック
                nResult = CheckSession();

                // CheckSession reports -2 both when the session limit is reached and when the
                // request fails. Here -2 becomes -8, and any other non-zero value would become -7.
                if (nResult != 0)
                {
                    switch (nResult)
                    {
                        case -2: //セッション数オーバー
                            return -8;
                    }
                    return -7;
                }

                //ログインチェック
                nResult = CheckLogin(strUserID, strPassword);
                // Every CheckLogin failure is reported as -9. CheckLogin has already logged off by
                // then.
                if (nResult != 0)
                {
                    return -9;
                }

                //アクティベート
                nResult = LicenceActivation(nMyAppID, strHWInfo, strFileName, ref nUnitNo);
                // Translates LicenceActivation results, which are its own codes or error codes
                // copied from the server's failure answer, into this method's codes. For example,
                // a cancelled selection dialog gives -5, which becomes -12. LicenceActivation's
                // "no matching licence" value -18 falls to the default and becomes -10.
                if (nResult != 0)
                {
                    switch (nResult)
                    {
                        case -1:
                            return -15;
                        case -2:
                            return -11;
                        case -3: //セッションチェックエラー
                            return -8;
                        case -4:  //ログインエラー
                            return -9;
                        case -5:
                            return -12;
                        case -6:
                            return -16;
                        case -7:
                            return -10;
                        case -10:
                            return -18;
                        case -11:
                            return -19;
                        case -12:
                            return -20;
                        case -13:
                            return -21;
                        case -14:
                            return -22;
                        case -15:
                            return -23;
                        case -16:
                            return -24;
                        case -17:
                            return -25;
                        default:
                            return -10;
                    }
                }

                //ログオフ
                Logoff();
            }
            catch (Exception ex)
            {
                // Covers connection failures and server answers that fail to parse, such as a
                // non-numeric field in Convert.ToInt32. The session may still be open when this
                // path is taken.
                return -6;
            }

            return 0;
        }

        /// <summary>
        /// ライセンスのチェックアクティベート
        /// </summary>
        /// <param name="nMyAppID">アプリケーションID</param>
        /// <param name="strUserID">ユーザーID</param>
        /// <param name="strPassword">パスワード</param>
        /// <param name="strHWInfo">ＰＣ情報</param>
        /// <param name="strFileName">アクティベートファイル名</param>
        /// <returns></returns>
        public int CheckActivate(int nMyAppID, string strUserID, string strPassword,
                                 string strHWInfo, string strFileName)
        {
            // Same session and login sequence as Activate, but it sends the existing activation
            // file to the server and overwrites it with the server's reply. It returns 0 on
            // success.
            m_nMyAppID = nMyAppID;

            int nResult = -1;

            if (m_sc != null)
            {
                Logoff();
            }

            try
            {
                //Webserviceにコネクト
                m_sc = new ServiceReference1.Service1Client();
                m_sc.Open();

                //セッションチェック
                nResult = CheckSession();

                if (nResult != 0)
                {
                    switch (nResult)
                    {
                        case -2: //セッション数オーバー
                            return -8;
                    }
                    return -7;
                }

                //ログインチェック
                nResult = CheckLogin(strUserID, strPassword);
                if (nResult != 0)
                {
                    return -9;
                }

                //チェックアクティベート
                nResult = CheckLicenceActivate(nMyAppID, strHWInfo, strFileName);
                if (nResult != 0)
                {
                    // On any non-zero result the activation file is deleted before the code is
                    // mapped, so a failed check leaves no file behind. If CheckLicenceActivate
                    // throws instead, for example because the file is missing, the catch returns
                    // -6 and nothing is deleted.
                    File.Delete(strFileName);

                    // Server codes -11 and -16 both map to -24, -17 maps to -25, -2 maps to -11,
                    // and every other failure maps to -13.
                    switch (nResult)
                    {
                        case -17:
                            return -25;
                        case -16:
                            return -24;
                        case -11:
                            return -24;
                        case -2:
                            return -11;
                        default:
                            return -13;
                    }
                }

                //ログオフ
                Logoff();
            }
            catch (Exception ex)
            {
                return -6;
            }

            return 0;
        }

        public void Logoff()
        {
            // Aborts the keep-alive thread first, so it does not send SessionUpkeep on a client
            // that is being closed.
            if (m_SessionCheckThread != null)
            {
                m_SessionCheckThread.Abort();
            }
            if (m_sc != null)
            {
                // BlastSessionClose asks the server to end the session before the channel closes.
                // If either call throws, the exception is swallowed and m_sc keeps the old client
                // object.
                try
                {
                    m_sc.BlastSessionClose();
                    m_sc.Close();
                    m_sc = null;
                }
                catch (Exception ex)
                {

                }
            }
        }

        /// <summary>
        /// 機能が使われているラインナップを取り込みして、配列に設定する
        /// </summary>
        /// <param name="nMyAppID"></param>
        /// <param name="strID"></param>
        /// <param name="strUserName"></param>
        /// <param name="strLineup"></param>
        public bool GetActiveUserList(int nMyAppID, ref string[] strID, ref string[] strUserName, ref string[] strLineup)
        {
            // Sends OnOpeGetActiveUserList for the given application. Success needs a non-empty
            // first answer. That answer holds one line per user separated by '\n', and each line
            // holds ID, user name and lineup separated by tabs.
            CompositeType param = new CompositeType();

            param.ByteDataCompressorMode = false;

            param.m_OperationRequest = new String[1];
            param.m_OperationRequest[0] = string.Format("OPE:OnOpeGetActiveUserList,{0}", nMyAppID);

            if (SendRequest(ref param) == true)
            {
                string strlist = param.m_ResponseAnswers[0];

                if (strlist.Length > 0)
                {
                    string[] athA = strlist.Split('\n');
                    int nsuA = athA.Length;

                    if (nsuA > 0)
                    {
                        // All three arrays are sized to the number of lines. A line that does not
                        // split into exactly three tab fields leaves null at its index. For
                        // example, "a\tb\tc\nd\te" gives arrays of length 2 with index 1 null.
                        strID = new string[nsuA];
                        strUserName = new string[nsuA];
                        strLineup = new string[nsuA];

                        for (int nops = 0; nops < athA.Length; nops++)
                        {
                            string[] pdFs = athA[nops].Split('\t');
                            if (pdFs.Length == 3)
                            {
                                strID[nops] = pdFs[0];
                                strUserName[nops] = pdFs[1];
                                strLineup[nops] = pdFs[2];
                            }
                        }
                        return true;
                    }
                }
            }

            return false;
        }
        
        /// <summary>
        /// Raised by NetworkChange on a system thread. It only copies IsAvailable into
        /// m_bInternetConnect, which the connect methods read.
        /// </summary>
        void NetworkChange_NetworkAvailabilityChanged(object sender, NetworkAvailabilityEventArgs e)
        {
            if (e.IsAvailable)
            {
                m_bInternetConnect = true;
            }
            else
            {
                m_bInternetConnect = false;
            }
        }


        /// <summary>
        /// １．コネクト接続中の数を取得
        /// </summary>
        /// <returns></returns>
        private int CheckSession()
        {
            // Sends INFO:SessionCount. The first answer is expected as "max,current,key". For
            // example, "10,3,K" stores K as m_pub_key and returns 0, while "10,10,K" logs off and
            // returns -2. An answer with fewer than three fields throws to the caller.
            CompositeType param = new CompositeType();

            param.ByteDataCompressorMode = false;

            param.m_OperationRequest = new String[1];
            param.m_OperationRequest[0] = "INFO:SessionCount";

            if (SendRequest(ref param) == true)
            {
                string strRes = ConnectClass.GetResponeAnswerFromRequests(param, 0);
                string[] strAnswers = strRes.Split(',');

                int nMaxSession = Convert.ToInt32(strAnswers[0]);
                int nSessionCount = Convert.ToInt32(strAnswers[1]);
                m_pub_key = strAnswers[2];
                // The key is stored before the limit test, so it is updated even when the session
                // count is full.
                if (nSessionCount >= nMaxSession)
                {
                    Logoff();
                    return -2;
                }
            }
            else
            {
                // A failed request is reported with the same -2 as a full server, so callers
                // cannot tell the two cases apart.
                Logoff();
                return -2;
            }

            return 0;
        }

        /// <summary>
        /// ２．ログインチェック
        /// </summary>
        /// <param name="strUserID"></param>
        /// <param name="strPassword"></param>
        /// <returns></returns>
        private int CheckLogin(string strUserID, string strPassword)
        {
            CompositeType param = new CompositeType();

            param.ByteDataCompressorMode = false;

            param.m_OperationRequest = new String[1];

            // The timestamp text uses the current culture's default DateTime format. The same
            // string is later compared with the server's decrypted reply, so only its text
            // matters, not its format.
            string strTime = string.Format("{0}", DateTime.Now);
            string pcname = Environment.MachineName;
            // Plaintext is "OS version,machine name,user ID,password,time", comma-joined and
            // encrypted with the server key from CheckSession. If CheckSession has not run,
            // m_pub_key is still empty.
            string strPass2 = csZiplib2013.EncryptDataRSA(string.Format("{0},{1},{2},{3},{4}", Environment.OSVersion.VersionString, pcname, strUserID, strPassword, strTime), m_pub_key);

            // The client public key goes out in clear next to the ciphertext, so the server can
            // encrypt its reply for this client.
            param.m_OperationRequest[0] = string.Format("OPE:OnOpeLogin,{0},{1}", m_pub_key2,strPass2);

            if (SendRequest(ref param) == true)
            {
                // Login succeeds only when the reply decrypts with the client private key to
                // exactly the timestamp string sent above. Any other text logs off and returns -3.
                var res = csZiplib2013.DecryptDataRSA(param.m_ResponseAnswers[0], m_pri_key2);
                if ( res != strTime)
                {
                    Logoff();
                    return -3;
                }
            }
            else
            {
                Logoff();
                return -3;
            }

            // Credentials are stored only after a verified login, so the silent reconnects in the
            // lineup methods reuse known-good values.
            m_strUserID = strUserID;
            m_strPassword = strPassword;

            return 0;
        }

        /// <summary>
        /// ３．ライセンスアクティベート
        /// </summary>
        /// <param name="nMyAppID"></param>
        /// <param name="strHWInfo"></param>
        /// <param name="strFileName"></param>
        /// <param name="nUnitNo"></param>
        /// <returns></returns>
        private int LicenceActivation(int nMyAppID, string strHWInfo, string strFileName, ref int nUnitNo)
        {
            string strLicenceID = string.Empty;

            CompositeType param = new CompositeType();
            param.ByteDataCompressorMode = false;

            //ライセンスリスト取得
            param.m_OperationRequest = new String[1];
            // Asks for the licence list. The first answer holds tab-separated records with comma
            // fields: app ID, lineup ID, option text, licence ID, use count, contract count.
            param.m_OperationRequest[0] = string.Format("OPE:OnOpeGetLicence");

            if (SendRequest(ref param) == true)
            {
                //ライセンス取得
                string[] temp = param.m_ResponseAnswers[0].Split('\t');
                if (temp.Length == 0)
                {
                    return -7;
                }

                List<LicenceClass> pLicenceS = new List<LicenceClass>();

                for (int i = 0; i < temp.Length; i++)
                {
                    string[] str = temp[i].Split(',');
                    int nAppID = Convert.ToInt32(str[0]);
                    // Records are filtered by m_nMyAppID, not by the nMyAppID parameter. Activate
                    // sets both to the same value.
                    if (m_nMyAppID == nAppID)
                    {
                        LicenceClass license = new LicenceClass();
                        license.LicenceID = str[3];
                        license.LineupID = Convert.ToInt32(str[1]);
                        license.Option = str[2];
                        license.OptionFlag = GetOptionFlag(nAppID, str[2]);
                        license.UseCount = Convert.ToInt32(str[4]);
                        license.Count = Convert.ToInt32(str[5]);
                        pLicenceS.Add(license);
                    }
                }
                if (pLicenceS.Count == 0)
                {
                    return -18;
                }

                ////////////////////////////////////////
                //アクティベートするライセンス選択
                ////////////////////////////////////////
                if (pLicenceS.Count == 1)
                {
                    strLicenceID = pLicenceS[0].LicenceID;
                }
                else
                {
                    SelLineupForm pSelForm = new SelLineupForm(nMyAppID);
                    pSelForm.SetLineup(pLicenceS);
                    if (pSelForm.ShowDialog() == DialogResult.OK)
                    {
                        // The dialog can stay open for a long time, so a channel that is no longer
                        // Opened is rebuilt on the default endpoint. Session and login are then
                        // redone with the stored credentials, and their failures become -3 and -4.
                        if (m_sc == null || m_sc.State != System.ServiceModel.CommunicationState.Opened)
                        {
                            m_sc = new ServiceReference1.Service1Client();
                            m_sc.Open();

                            int nResult = CheckSession();
                            if (nResult != 0)
                            {
                                return -3;
                            }

                            nResult = CheckLogin(m_strUserID, m_strPassword);
                            if (nResult != 0)
                            {
                                return -4;
                            }
                        }

                        int nSelectLineup = pSelForm.SelectLineup;

                        strLicenceID = pLicenceS[nSelectLineup].LicenceID;
                    }
                    else
                    {
                        // Closing the dialog without OK returns -5, which Activate reports as -12.
                        return -5;
                    }
                }
            }
            else
            {
                //リクエストエラー
                return -6;
            }

            // Guards against a selected record whose licence ID field is empty. This gives the
            // same -18 as having no record for the application.
            if (string.IsNullOrEmpty(strLicenceID))
            {
                return -18;
            }

            ////////////////////////////////////////
            //アクティベート(コネクトサーバ)
            ////////////////////////////////////////
            CompositeType param2 = new CompositeType();

            param2.ByteDataCompressorMode = false;

            param2.m_OperationRequest = new String[1];

            //アクティベート(コネクトサーバ) 、戻りはライセンスバイナリ、ユニット番号
            param2.m_OperationRequest[0] = string.Format
                ("OPE:OnOpeActivation,{0},{1}", strLicenceID, strHWInfo);

            if (SendRequest(ref param2) == true)
            {
                string strAnswer1 = param2.m_ResponseAnswers[0];
                string strAnswer2 = param2.m_ResponseAnswers[1];
                // The unit number is shifted to one-based. For example, a server answer of "0"
                // gives nUnitNo 1.
                nUnitNo = Convert.ToInt32(strAnswer2) + 1;

                byte[] licence = GetBinaryDataFromRequests(param2, 0, 0);

                // A null result, meaning an empty descriptor answer, still returns 0 but writes no
                // file. When a binary arrives, File.Create overwrites any existing file at
                // strFileName.
                if (licence != null)
                {
                    //アクティベートファイル作成
                    FileStream fs = File.Create(strFileName);
                    fs.Write(licence, 0, licence.Length);
                    fs.Close();

                }
            }
            else
            {
                // On failure the server's first answer is parsed as an error code and returned
                // unchanged, for Activate to translate. A non-numeric answer throws to Activate's
                // catch, which returns -6.
                int nResult = Convert.ToInt32(param2.m_ResponseAnswers[0]);
                return nResult;
            }

            return 0;
        }

        /// <summary>
        /// ３．ライセンスチェックアクティベート
        /// </summary>
        /// <param name="nMyAppID"></param>
        /// <param name="strHWInfo"></param>
        /// <param name="strFileName"></param>
        /// <returns></returns>
        private int CheckLicenceActivate(int nMyAppID, string strHWInfo, string strFileName)
        {


            //アクティベートファイル取得
            FileStream fs0 = File.Open(strFileName, FileMode.Open, FileAccess.Read);
            int fileSize = (int)fs0.Length;
            byte[] Buffer = new byte[fileSize];
            fs0.Read(Buffer, 0, fileSize);
            fs0.Close();

            //////////////////////////////////////
            //チェックアクティベート(コネクトサーバ)
            //////////////////////////////////////
            CompositeType param = new CompositeType();

            param.ByteDataCompressorMode = false;

            param.m_OperationRequest = new String[1];

            //チェックアクティベート(コネクトサーバ) 、戻りはライセンスバイナリ、ユニット番号
            param.m_OperationRequest[0] = string.Format("OPE:OnOpeCheckActivate,{0}", strHWInfo);

            // The file bytes travel in m_ByteData, and the operation string carries only the
            // hardware info.
            param.m_ByteData = new byte[Buffer.Length];
            Buffer.CopyTo(param.m_ByteData, 0);

            if (SendRequest(ref param) == true)
            {
                // The server's reply binary replaces the file on disk. If no binary comes back,
                // the old file is left as it was and 0 is still returned.
                byte[] licence = GetBinaryDataFromRequests(param, 0, 0);

                if (licence != null)
                {
                    //アクティベートファイル作成
                    FileStream fs = File.Create(strFileName);
                    fs.Write(licence, 0, licence.Length);
                    fs.Close();
                }
            }
            else
            {
                // As in LicenceActivation, the server's error code is taken from the first answer
                // and returned unchanged.
                int nResult = Convert.ToInt32(param.m_ResponseAnswers[0]);

                return nResult;
            }

            return 0;
        }


        /// <summary>
        /// ８．ライセンスオプションの取得
        /// </summary>
        /// <param name="nAppID"></param>
        /// <param name="strOption"></param>
        /// <returns></returns>
        private int GetOptionFlag(int nAppID, string strOption)
        {
            // Each tag is found by substring search anywhere in the option text and sets one bit.
            // A tag that contains another tag therefore also sets the shorter tag's bit unless an
            // else-if prevents it. Applications without a branch get 0.
            int nOptionFlag = 0;
            if (nAppID == (int)APP_ID.SCANSURVEYZ || nAppID == (int)APP_ID.ASSISTZ)
            {
                if (strOption.IndexOf("DEV") != -1)
                {
                    nOptionFlag |= 0x00000001;
                }
                if (strOption.IndexOf("RNT") != -1)
                {
                    nOptionFlag |= 0x00000002;
                }
                if (strOption.IndexOf("VOL") != -1)
                {
                    nOptionFlag |= 0x00000004;
                }
                if (strOption.IndexOf("MDL") != -1)
                {
                    nOptionFlag |= 0x00000008;
                }
                // NOCDS is tested before CDS because "NOCDS" contains "CDS". The else-if keeps
                // only the NO bit, so "DEV,NOCDS" gives 0x1 | 0x20 = 0x21. The ZBR pair below
                // works the same way.
                if (strOption.IndexOf("NOCDS") != -1)
                {
                    nOptionFlag |= 0x00000020;
                }
                else if (strOption.IndexOf("CDS") != -1)
                {
                    nOptionFlag |= 0x00000010;
                }
                if (strOption.IndexOf("NOZBR") != -1)
                {
                    nOptionFlag |= 0x00000080;
                }
                else if (strOption.IndexOf("ZBR") != -1)
                {
                    nOptionFlag |= 0x00000040;
                }
                if (strOption.IndexOf("SLA") != -1)
                {
                    nOptionFlag |= 0x00000100;
                }
                if (strOption.IndexOf("MMS") != -1)
                {
                    nOptionFlag |= 0x00000200;
                }
                if (strOption.IndexOf("LPL") != -1)
                {
                    nOptionFlag |= 0x00000400;
                }
                if (strOption.IndexOf("LHM") != -1)
                {
                    nOptionFlag |= 0x00000800;
                }
                if (strOption.IndexOf("ICO") != -1)
                {
                    nOptionFlag |= 0x00001000;
                }
                if (strOption.IndexOf("LCM") != -1)
                {
                    nOptionFlag |= 0x00002000;
                }
                if (strOption.IndexOf("FIL") != -1)
                {
                    nOptionFlag |= 0x00004000;
                }
                if (strOption.IndexOf("VED") != -1)
                {
                    nOptionFlag |= 0x00008000;
                }
                if (strOption.IndexOf("ASP") != -1)
                {
                    nOptionFlag |= 0x00010000;
                }
                if (strOption.IndexOf("GIS") != -1)  //空間データベース
                {
                    nOptionFlag |= 0x00020000;
                }
                if (strOption.IndexOf("KP") != -1)
                {
                    nOptionFlag |= 0x00040000;
                }
                if (strOption.IndexOf("NMN") != -1)
                {
                    nOptionFlag |= 0x00080000;
                }
                if (strOption.IndexOf("TIM") != -1)
                {
                    nOptionFlag |= 0x00100000;
                }
                if (strOption.IndexOf("MAT") != -1)
                {
                    nOptionFlag |= 0x00200000;
                }
                if (strOption.IndexOf("ANIM") != -1)
                {
                    nOptionFlag |= 0x00400000;
                }
                if (strOption.IndexOf("BASIN") != -1)
                {
                    nOptionFlag |= 0x01000000;
                }
                if (strOption.IndexOf("ROCK") != -1)
                {
                    nOptionFlag |= 0x04000000;
                }
                if (strOption.IndexOf("IMPL") != -1)
                {
                    nOptionFlag |= 0x08000000;
                }
                if (strOption.IndexOf("LAM") != -1)
                {
                    nOptionFlag |= 0x10000000;
                }
            }
            else if (nAppID == (int)APP_ID.ASSIST7)
            {
                if (strOption.IndexOf("RHOS") != -1)
                {
                    nOptionFlag |= 0x00000001;
                }
                if (strOption.IndexOf("DTB") != -1)
                {
                    nOptionFlag |= 0x00000002;
                }
                if (strOption.IndexOf("GEO") != -1)
                {
                    nOptionFlag |= 0x00000004;
                }
                if (strOption.IndexOf("FMP") != -1)
                {
                    nOptionFlag |= 0x00000008;
                }
                if (strOption.IndexOf("RDA") != -1)
                {
                    nOptionFlag |= 0x00000010;
                }
                if (strOption.IndexOf("NOGGL") != -1)
                {
                    nOptionFlag |= 0x00000040;
                }
                else if (strOption.IndexOf("GGL") != -1)
                {
                    nOptionFlag |= 0x00000020;
                }


            }
            else if (nAppID == (int)APP_ID.BELS_APPID_VC6)
            {
                // This branch has no else-if guard, so overlapping tags set both bits. For
                // example, "GPSC" contains "GPS" and yields 0x10 | 0x20 = 0x30.
                if (strOption.IndexOf("DM") != -1)
                {
                    nOptionFlag |= 0x00000001;
                }
                if (strOption.IndexOf("DB") != -1)
                {
                    nOptionFlag |= 0x00000002;
                }
                if (strOption.IndexOf("3DV") != -1)
                {
                    nOptionFlag |= 0x00000004;
                }
                if (strOption.IndexOf("GIS") != -1)
                {
                    nOptionFlag |= 0x00000008;
                }
                if (strOption.IndexOf("GPS") != -1)
                {
                    nOptionFlag |= 0x00000010;
                }
                if (strOption.IndexOf("GPSC") != -1)
                {
                    nOptionFlag |= 0x00000020;
                }
                if (strOption.IndexOf("TKB") != -1)
                {
                    nOptionFlag |= 0x00000040;
                }
                if (strOption.IndexOf("CDS") != -1)
                {
                    nOptionFlag |= 0x00000080;
                }
                if (strOption.IndexOf("TKK") != -1)
                {
                    nOptionFlag |= 0x00000100;
                }
                if (strOption.IndexOf("T_K_B_KS") != -1)
                {
                    nOptionFlag |= 0x00000200;
                }
                if (strOption.IndexOf("UMI") != -1)
                {
                    nOptionFlag |= 0x00000400;
                }
            }
            else if (nAppID == (int)APP_ID.BELS_APPID_ASSIST8)
            {
                if (strOption.IndexOf("RHOS") != -1)
                {
                    nOptionFlag |= 0x00000001;
                }
                if (strOption.IndexOf("DTB") != -1)
                {
                    nOptionFlag |= 0x00000002;
                }
                if (strOption.IndexOf("GEO") != -1)
                {
                    nOptionFlag |= 0x00000004;
                }
                if (strOption.IndexOf("FMP") != -1)
                {
                    nOptionFlag |= 0x00000008;
                }
                if (strOption.IndexOf("RDA") != -1)
                {
                    nOptionFlag |= 0x00000010;
                }
                if (strOption.IndexOf("STKCTRL") != -1)
                {
                    nOptionFlag |= 0x00000080;
                }
                if (strOption.IndexOf("STVIEW") != -1)
                {
                    nOptionFlag |= 0x00000100;
                }
                if (strOption.IndexOf("NOGGL") != -1)
                {
                    nOptionFlag |= 0x00000040;
                }
                else if (strOption.IndexOf("GGL") != -1)
                {
                    nOptionFlag |= 0x00000020;
                }
                if (strOption.IndexOf("LEGACY7") != -1)
                {
                    nOptionFlag |= 0x10000000;
                }
            }

            return nOptionFlag;
        }

        /// <summary>
        /// ９．リクエスト送信
        /// </summary>
        /// <param name="param"></param>
        /// <returns></returns>
        bool SendRequest(ref CompositeType param)
        {
            //リクエスト送信
            try
            {
                // RequestParameter2 rewrites param in place. On return the first operation string
                // carries the server's status, and the answer arrays are filled. A "danger" reply
                // or any exception, including a null m_sc, counts as failure.
                string strResponse = m_sc.RequestParameter2(ref param);
                if (strResponse.CompareTo("danger") == 0)
                {
                    return false;
                }
            }
            catch (System.Exception)
            {
                return false;
            }

            // Success means the rewritten first operation string starts with SUCCESS or success.
            // On failure param still holds what the server sent, which is why callers can read
            // error codes from m_ResponseAnswers[0].
            if (param.m_OperationRequest[0].IndexOf("SUCCESS") != 0 &&
                param.m_OperationRequest[0].IndexOf("success") != 0)
            {
                return false;
            }
            return true;
        }


        //---------------------------------------------------------------------------
        // レスポンスに設定された回答を取得する.
        //---------------------------------------------------------------------------
        public static String GetResponeAnswerFromRequests(CompositeType param, int operetionIndex)
        {
            // Answers for all operations in one request share the flat m_ResponseAnswers array.
            // Each earlier operation string reports its answer count as the value FindSearchEX
            // returns for field 1. Those counts are summed to find where this operation's answers
            // begin. For example, counts 2 and 1 make operation 2 start at answer index 3. An
            // index past either array returns "".
            if (param.m_OperationRequest.Length <= operetionIndex)
            {
                return "";
            }
            int memfieldIndex, totalSetCount = 0;
            for (memfieldIndex = 0; memfieldIndex < operetionIndex; memfieldIndex++)
            {
                totalSetCount += int.Parse(csSZlib.FindSearchEX(param.m_OperationRequest[memfieldIndex], ',', 1));
            }
            if (param.m_ResponseAnswers.Length <= totalSetCount)
            {
                return "";
            }
            return param.m_ResponseAnswers[totalSetCount];
        }

        /// <summary>
        /// バイナリデータの取得
        /// </summary>
        /// <param name="param"></param>
        /// <param name="operetionIndex"></param>
        /// <param name="memfieldIndex"></param>
        /// <returns></returns>
        public static byte[] GetBinaryDataFromRequests(CompositeType param, int operetionIndex, int memfieldIndex)
        {
            String respAnswer;
            byte[] retByte = null;
            // The answer is read as a descriptor. The values FindSearchEX returns at memfieldIndex
            // and memfieldIndex + 1 are the start offset and byte length inside m_ByteData. For
            // example, offset 0 and length 512 copy the first 512 bytes. An empty answer returns
            // null, which callers treat as no file.
            respAnswer = GetResponeAnswerFromRequests(param, operetionIndex);
            if (respAnswer.CompareTo("") == 0)
            {
                return retByte;
            }
            int startIndex = int.Parse(csSZlib.FindSearchEX(respAnswer, ',', memfieldIndex));
            int readSize = int.Parse(csSZlib.FindSearchEX(respAnswer, ',', memfieldIndex + 1));
            retByte = new byte[readSize];
            Array.Copy(param.m_ByteData, startIndex, retByte, 0, readSize);
            return retByte;
        }


        /// <summary>
        /// 仮想PCの判定
        /// </summary>
        /// <returns></returns>
        public bool IsVirtualPC()
        {

            // Reads Win32_ComputerSystem through WMI and decides from the first Model property
            // found, comparing it with a fixed string. A ManagementException or an empty result
            // gives false.
            string Query = "SELECT * FROM win32_computersystem";

            try
            {
                //WMIの使用準備
                ManagementObjectSearcher Searcher = new ManagementObjectSearcher(@"root\CIMV", Query);

                foreach (ManagementObject WmiObj in Searcher.Get())
                {
                    foreach (PropertyData WmiProperty in WmiObj.Properties)
                    {
                        if (WmiProperty.Name == "Model")
                        {
                            if (WmiObj[WmiProperty.Name].ToString() == "Virtual Machin")
                            {
                                return true;
                            }
                            else
                            {
                                return false;
                            }
                        }
                    }
                }
            }
            catch (ManagementException MgEx)
            {
                return false;
            }
            return false;

        }

        /// <summary>
        /// ＨＷ特定データの取得
        /// </summary>
        /// <param name="strPCInfo"></param>
        /// <returns></returns>
        public bool GetPCInfo(ref string[] strPCInfo)
        {
            // Appends the results of six WMI queries to strPCInfo in this fixed order, keeping
            // whatever the array already held. Disk drives are queried twice for different
            // properties. The method always returns true, even when individual queries fail.
            CommonChecker(ref strPCInfo, "DiskDrive", "SELECT Caption,Name FROM Win32_DiskDrive");
            CommonChecker(ref strPCInfo, "DiskDrive", "SELECT SerialNumber FROM Win32_DiskDrive");
            CommonChecker(ref strPCInfo, "BIOS", "SELECT SerialNumber FROM Win32_BIOS");
            CommonChecker(ref strPCInfo, "Processor", "SELECT ProcessorId FROM Win32_Processor where DeviceID='CPU0'");  //指定しないと重複する
            CommonChecker(ref strPCInfo, "OperatingSystem", "SELECT SerialNumber FROM Win32_OperatingSystem");
            CommonChecker(ref strPCInfo, "NetworkAdapterConfiguration", "SELECT MACAddress,IPAddress FROM Win32_NetworkAdapterConfiguration");
            return true;
        }

        /// <summary>
        /// 情報取得用メソッド
        /// </summary>
        /// <param name="strPCInfo"></param>
        /// <param name="strType"></param>
        /// <param name="strSQL"></param>
        private void CommonChecker(ref string[] strPCInfo, string strType, string strSQL)
        {
            // Each WMI object adds a header "'Type : information N" and then one
            // "N,[Property],value" line per property. N counts objects within this query, starting
            // at 0.
            List<string> strList = new List<string>();

            try
            {
                //WMIの使用準備
                ManagementObjectSearcher Searcher = new ManagementObjectSearcher(@"root\CIMV2", strSQL);

                int wmiCnt = 0;

                foreach (ManagementObject WmiObj in Searcher.Get())
                {
                    string strInfo = "'" + strType + " : information " + wmiCnt.ToString();
                    strList.Add(strInfo);

                    foreach (PropertyData WmiProperty in WmiObj.Properties)
                    {
                        string strPro;

                        // Array-valued properties such as IPAddress are detected by their ToString
                        // text and joined with commas. For example, two addresses become
                        // "0,[IPAddress],a1,a2". A null property value yields an empty value after
                        // the label.
                        if (WmiObj[WmiProperty.Name] != null &&
                            WmiObj[WmiProperty.Name].ToString().CompareTo("System.String[]") == 0)
                        {
                            //配列の場合
                            StringBuilder sb = new StringBuilder();
                            foreach (string str in (string[])WmiObj[WmiProperty.Name])
                            {
                                if (sb.Length > 0)
                                {
                                    sb.Append(",");
                                }
                                sb.Append(str);
                            }
                            strPro = wmiCnt.ToString() + ",[" + WmiProperty.Name + "]," + sb.ToString();
                        }
                        else
                        {
                            strPro = wmiCnt.ToString() + ",[" + WmiProperty.Name + "]," + WmiObj[WmiProperty.Name];

                        }
                        strList.Add(strPro);
                    }
                    wmiCnt += 1;
                }
            }
            catch (ManagementException MgEx)
            {
                // On a WMI failure, lines gathered before the error are kept, and a marker line is
                // appended so the output shows where collection stopped.
                strList.Add("以降、失敗");
            }

            // Builds a new array of old plus new lines and assigns it back through ref. A null
            // strPCInfo counts as empty.
            int nNewCnt = strList.Count;
            int nSaveCnt = 0;
            if (strPCInfo != null)
            {
                nSaveCnt = strPCInfo.Length;
            }
            string[] strAll;
            strAll = new string[nSaveCnt + nNewCnt];

            for (int i = 0; i < nSaveCnt; i++)
			{
                strAll[i] = strPCInfo[i];
            }

			
            for (int i = 0; i < nNewCnt; i++)
			{
                strAll[i + nSaveCnt] = strList[i];
            }
            strPCInfo = strAll;
        }


        /// <summary>
        /// ログイン
        /// </summary>
        /// <param name="nMyAppID"></param>
        /// <param name="strUserID"></param>
        /// <param name="strPassword"></param>
        /// <param name="nLineup"></param>
        /// <returns></returns>
        public int Login(int nMyAppID, string strUserID, string strPassword, ref int nLineup, ref int nOption)
        {
            // Default login: empty address selects the configured endpoint, and no connect options
            // are sent to the server.
            uint unConnectOption = 0;

            int nRet = Login2("", nMyAppID, strUserID, strPassword, unConnectOption, ref nLineup, ref nOption);

            return nRet;
        }

        public int Login2(string strAddress, int nMyAppID, string strUserID, string strPassword,
            uint unConnectOption, ref int nLineup, ref int nOption)
        {
            // Returns LS_RESULT codes, plus raw -2 and -3 from CheckSession and CheckLogin, which
            // equal ERROR_SESSIN_OVER and ERROR_LOGIN. On success a lineup has been claimed,
            // nLineup and nOption are filled, and the keep-alive thread is running.
            m_nMyAppID = nMyAppID;

            int nResult = -1;

            if (m_sc != null)
            {
                Logoff();
            }

            try
            {
                //Webserviceにコネクト
                CreateService1Client(strAddress);
                m_sc.Open();
                // The address is saved only after Open succeeds, so later reconnects use an
                // address that opened once.
                m_strAddress = strAddress;
                //セッションチェック
                nResult = CheckSession();
                if (nResult != 0)
                {
                    return nResult;
                }

                //ログインチェック
                nResult = CheckLogin(strUserID, strPassword);
                if (nResult != 0)
                {
                    return nResult;
                }

                // ASSIST7 and BELS_APPID_ASSIST8 go through GetLineupUserList, which can take over
                // another user's lineup. GetLineup rejects these two IDs.
                if (nMyAppID == (int)APP_ID.ASSIST7 || nMyAppID == (int)APP_ID.BELS_APPID_ASSIST8)
                {
                    //ライセンスリスト取得
                    nResult = GetLineupUserList(nMyAppID, unConnectOption, ref nLineup, ref nOption);
                }
                else
                {
                    //ライセンスリスト取得
                    nResult = GetLineup(nMyAppID, ref nLineup, ref nOption);
                    if (nResult != 0)
                    {
                        return nResult;
                    }
                }

                // The keep-alive thread starts only when a lineup was claimed. For the two
                // per-user applications a non-zero result falls through, skips the thread and is
                // returned below.
                if (nResult == 0)
                {
                    m_SessionCheckThread = new Thread(new ThreadStart(SessionCheckMethod));
                    m_SessionCheckThread.Start();
                }
            }
            catch (Exception ex)
            {
                // Any exception, including a failed Open or an unparsable server answer, is
                // reported as ERROR_NO_SERVER.
                return (int)LS_RESULT.ERROR_NO_SERVER;
            }

            m_nMyLineup = nLineup;

            return nResult;
        }

        /// <summary>
        /// 接続確認
        /// </summary>
        /// <returns></returns>
        public bool CheckConnect()
        {
            // Reduces CheckConnectEx to a bool; every non-SUCCESS code gives false.
            if (CheckConnectEx() != 0)
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// 接続確認
        /// </summary>
        /// <returns></returns>
        public int CheckConnectEx()
        {
            // The offline flag is tested first, so a disconnected machine gets ERROR_NO_INTERNET
            // without a network call.
            if (m_bInternetConnect == false)
            {
                return (int)LS_RESULT.ERROR_NO_INTERNET;
            }

            if (m_sc != null && m_sc.State == System.ServiceModel.CommunicationState.Opened)
            {
                try
                {
                    CompositeType param = new CompositeType();

                    param.ByteDataCompressorMode = false;

                    param.m_OperationRequest = new String[1];
                    // Calls the client directly instead of SendRequest, so a failed status and a
                    // "danger" reply give different codes. Both log off. The status test runs
                    // first, so a reply that fails both tests returns ERROR_NO_LICENCE.
                    param.m_OperationRequest[0] = "OPE:SessionCheck";

                    string strResponse = m_sc.RequestParameter2(ref param);

                    if (param.m_OperationRequest[0].IndexOf("SUCCESS") != 0 &&
                        param.m_OperationRequest[0].IndexOf("success") != 0)
                    {
                        Logoff();
                        return (int)LS_RESULT.ERROR_NO_LICENCE;
                    }

                    if (strResponse.CompareTo("danger") == 0)
                    {
                        Logoff();
                        return (int)LS_RESULT.EROOR_KILLCONECT;
                    }
                }
                catch (Exception ex)
                {
                    // A transport exception leaves the session as it is and only reports
                    // ERROR_OTHER.
                    return (int)LS_RESULT.ERROR_OTHER;
                }
                return (int)LS_RESULT.SUCCESS;
            }

            // A null or non-Opened client means there is no session to check.
            return (int)LS_RESULT.ERROR_NO_SESSION;
        }

        /// <summary>
        /// 再ログイン
        /// </summary>
        /// <param name="strUserID"></param>
        /// <param name="strPassword"></param>
        /// <returns></returns>
        public bool ReLogin(string strUserID, string strPassword)
        {
            // Rebuilds the whole session on the last saved address, then reclaims the stored
            // licence ID directly, with no dialog. It restarts the keep-alive thread and returns
            // true only when every step succeeded.
            if (m_sc != null)
            {
                Logoff();
            }

            try
            {
                if (m_bInternetConnect == false)
                {
                    return false;
                }
                //Webserviceにコネクト
                CreateService1Client(m_strAddress);
                m_sc.Open();

                //セッションチェック
                if (CheckSession() != 0)
                {
                    Logoff();
                    return false;
                }

                //ログインチェック
                if (CheckLogin(strUserID, strPassword) != 0)
                {
                    Logoff();
                    return false;
                }

                if (SelectLineup(m_strLicenceID) == false)
                {
                    Logoff();
                    return false;
                }

                m_SessionCheckThread = new Thread(new ThreadStart(SessionCheckMethod));
                m_SessionCheckThread.Start();
            }
            catch (Exception ex)
            {
                return false;
            }

            return true;
        }

        /// <summary>
        /// 再ログイン
        /// </summary>
        /// <param name="strUserID"></param>
        /// <param name="strPassword"></param>
        /// <returns></returns>
        public int ReLoginEx(string strUserID, string strPassword)
        {
            // Like ReLogin, but it returns LS_RESULT codes and lets GetLineupRelogin handle a
            // lineup taken by someone else. A failed session check gives ERROR_SESSIN_OVER, and a
            // failed login gives ERROR_NO_LICENCE.
            if (m_sc != null)
            {
                Logoff();
            }

            try
            {
                if (m_bInternetConnect == false)
                {
                    return (int)LS_RESULT.ERROR_NO_INTERNET;
                }
                //Webserviceにコネクト
                CreateService1Client(m_strAddress);
                m_sc.Open();

                //セッションチェック
                if (CheckSession() != 0)
                {
                    Logoff();
                    return (int)LS_RESULT.ERROR_SESSIN_OVER;
                }

                //ログインチェック
                if (CheckLogin(strUserID, strPassword) != 0)
                {
                    Logoff();
                    return (int)LS_RESULT.ERROR_NO_LICENCE;
                }

                // Maps GetLineupRelogin's -1..-6 as follows: -1 CANCEL, -2 ERROR_NO_LICENCE, -3
                // ERROR_SESSIN_OVER, -4 ERROR_LOGIN, -5 ERROR_OTHER, -6 ERROR_NO_LICENCE2. Every
                // mapped failure logs off first.
                int nret = GetLineupRelogin();
                if (nret != 0)
                {
                    Logoff();

                    if (nret == -1)
                    {
                        return (int)LS_RESULT.CANCEL;
                    }
                    if (nret == -2)
                    {
                        return (int)LS_RESULT.ERROR_NO_LICENCE;
                    }
                    if (nret == -3)
                    {
                        return (int)LS_RESULT.ERROR_SESSIN_OVER;
                    }
                    if (nret == -4)
                    {
                        return (int)LS_RESULT.ERROR_LOGIN;
                    }
                    if (nret == -5)
                    {
                        return (int)LS_RESULT.ERROR_OTHER;
                    }
                    if (nret == -6)
                    {
                        return (int)LS_RESULT.ERROR_NO_LICENCE2;
                    }
                }

                m_SessionCheckThread = new Thread(new ThreadStart(SessionCheckMethod));
                m_SessionCheckThread.Start();
            }
            catch (Exception ex)
            {
                return (int)LS_RESULT.ERROR_NO_SERVER;
            }

            return (int)LS_RESULT.SUCCESS;
        }

        /// <summary>
        /// ライセンスの有効期限を取得
        /// </summary>
        /// <param name="nYear"></param>
        /// <param name="nMonth"></param>
        /// <param name="nDay"></param>
        /// <returns></returns>
        public int GetLimitedDate(ref int nYear, ref int nMonth, ref int nDay)
        {

            CompositeType param = new CompositeType();

            param.ByteDataCompressorMode = false;


            param.m_OperationRequest = new String[1];
            // Asks for the expiry of the licence claimed by this session, using the stored
            // application and licence IDs.
            param.m_OperationRequest[0] = string.Format("OPE:OnOpeGetLimitedDate,{0},{1}",
                                                        m_nMyAppID,
                                                        m_strLicenceID);
            if (SendRequest(ref param) == true)
            {
                string strTemp = param.m_ResponseAnswers[0];

                // A non-empty answer is split on '/' into year, month and day integers. An empty
                // answer sets all three to 0 and still returns SUCCESS, so callers must treat
                // 0/0/0 as "no date given".
                if (!string.IsNullOrEmpty(strTemp))
                {
                    string[] strAnswers = strTemp.Split('/');

                    nYear = Convert.ToInt32(strAnswers[0]);
                    nMonth = Convert.ToInt32(strAnswers[1]);
                    nDay = Convert.ToInt32(strAnswers[2]);
                }
                else
                {
                    nYear = 0;
                    nMonth = 0;
                    nDay = 0;
                }

                return (int)LS_RESULT.SUCCESS;
            }

            return (int)LS_RESULT.ERROR_NO_SERVER;
        }

        /// <summary>
        /// ライセンスの切断（内部的にはライセンスの破棄）
        /// </summary>
        /// <returns></returns>
        public int DisconnectLicenceUser(int nMyAppID)
        {
            // Needs a live, checked session. Any CheckConnectEx failure code is returned
            // unchanged.
            int nResult = CheckConnectEx();
            if (nResult != 0)
            {
                return nResult;
            }

            // Starts as the CANCEL value, so having no other-machine licence, or closing the
            // selection dialog, both return -10.
            int nRet = -10;

            CompositeType param = new CompositeType();

            param.ByteDataCompressorMode = false;


            param.m_OperationRequest = new String[1];
            // Records here are comma fields: app ID, lineup ID, option text, licence ID, then the
            // holder name in field 4. The first pass counts holders other than this machine name
            // so the arrays can be sized, and the second pass fills them.
            param.m_OperationRequest[0] = string.Format("OPE:OnOpeGetLicenceConnectUserList");

            if (SendRequest(ref param) == true)
            {
                //ライセンス取得
                string[] temp = param.m_ResponseAnswers[0].Split('\t');
                if (temp.Length == 0)
                {
                    return -4;
                }

                string pcname = Environment.MachineName;

                int nLicenseCount = 0;
                //ライセンスの個数を数える
                for (int i = 0; i < temp.Length; i++)
                {
                    string[] str = temp[i].Split(',');
                    int nAppID = Convert.ToInt32(str[0]);
                    if (nAppID == nMyAppID)
                    {
                        //自分のPC以外のライセンスを数える
                        if (str[4] != pcname)
                        {
                            nLicenseCount++;
                        }
                    }
                }

                if (nLicenseCount > 0)
                {
                    int[] pLineupIDS = new int[nLicenseCount];
                    int[] pLicenceOption = new int[nLicenseCount];
                    string[] pLicenceIDS = new string[nLicenseCount];
                    int[] pUseCounts = new int[nLicenseCount];
                    int[] pCounts = new int[nLicenseCount];
                    int[] pOptions = new int[nLicenseCount];
                    string[] pUserNames = new string[nLicenseCount];

                    int nSetLicenseCount = 0;

                    //ライセンス情報を詰める
                    for (int i = 0; i < temp.Length; i++)
                    {
                        string[] str = temp[i].Split(',');
                        int nAppID = Convert.ToInt32(str[0]);
                        if (nAppID == nMyAppID)
                        {
                            //自分のPC以外を積む
                            if (str[4] != pcname)
                            {
                                pLineupIDS[nSetLicenseCount] = Convert.ToInt32(str[1]);
                                pLicenceOption[nSetLicenseCount] = GetOptionFlag(nAppID, str[2]);
                                pLicenceIDS[nSetLicenseCount] = str[3];
                                // Use and contract counts are zeroed for these rows. The dialog is
                                // driven by the holder names, and setbDisconnectMode switches it
                                // to picking a connection to cut.
                                pUseCounts[nSetLicenseCount] = 0;
                                pCounts[nSetLicenseCount] = 0;
                                pUserNames[nSetLicenseCount] = str[4];
                                nSetLicenseCount++;
                            }
                        }
                    }

                    ////////////////////////////////////////
                    //切断するライセンス選択
                    ////////////////////////////////////////
                    SelLineupForm pSelForm2 = new SelLineupForm(nMyAppID);
                    pSelForm2.SetLineup(nSetLicenseCount,
                                      pLineupIDS,
                                      pLicenceOption,
                                      pUseCounts,
                                      pCounts,
                                      pUserNames,
                                      pLicenceIDS,
                                      pOptions
                                      );

                    pSelForm2.setbDisconnectMode(true);
                    if (pSelForm2.ShowDialog() == DialogResult.OK)
                    {
                        // The channel is checked before and after the confirmation box. Unlike the
                        // login paths, no reconnect is attempted: a dropped channel gives
                        // ERROR_OTHER.
                        if (m_sc == null || m_sc.State != System.ServiceModel.CommunicationState.Opened)
                        {
                            return (int)LS_RESULT.ERROR_OTHER;
                        }

                        int nSelectLineup = pSelForm2.SelectLineup;

                        if (MessageBox.Show(
                                string.Format("\"{0}\"が使用中のラインナップを切断します。\r\nよろしいでしょうか？",
                                pUserNames[nSelectLineup]),
                                        "確認", MessageBoxButtons.YesNo) == DialogResult.Yes)
                        {

                            if (m_sc == null || m_sc.State != System.ServiceModel.CommunicationState.Opened)
                            {
                                return (int)LS_RESULT.ERROR_OTHER;
                            }

                            // ReleaseLineupUser frees the chosen holder's use of the licence on
                            // the server. This session's own m_strLicenceID is not changed.
                            if (ReleaseLineupUser(pLicenceIDS[nSelectLineup], pUserNames[nSelectLineup]) == false)
                            { //コネクトサーバのライセンス使用変更
                                return (int)LS_RESULT.ERROR_OTHER;
                            }
                            nRet = (int)LS_RESULT.SUCCESS;
                        }
                        else
                        {
                            return (int)LS_RESULT.CANCEL;
                        }
                    }
                }
            }
            else
            {
                return (int)LS_RESULT.ERROR_OTHER;
            }
            return nRet;
        }

        /// <summary>
        /// Constructが成功して、起動できているか？
        /// </summary>
        /// <returns></returns>
        public bool IsConstructSuccess()
        {
            return m_bConstruct;
        }

        /// <summary>
        /// インターネットの接続状態を取得する
        /// </summary>
        /// <returns></returns>
        public bool CheckInternet()
        {
            return m_bInternetConnect;
        }


        /// <summary>
        /// ライセンスサーバのアドレスを取得
        /// </summary>
        /// <returns></returns>
        public string GetAddress()
        {
            return m_strAddress;
        }
        /// <summary>
        /// ライセンスサーバのアドレスをセットする
        /// </summary>
        /// <param name="strAddress"></param>
        public void SetAddress(string strAddress)
        {
            m_strAddress = strAddress;
        }


        /// <summary>
        /// ライセンスラインナップ取得
        /// </summary>
        /// <param name="nMyAppID"></param>
        private int GetLineup(int nMyAppID, ref int nLineup, ref int nOption)
        {
            if (nMyAppID == (int)APP_ID.ASSIST7 || nMyAppID == (int)APP_ID.BELS_APPID_ASSIST8)
            {
                Logoff();
                return (int)LS_RESULT.ERROR_NO_LICENCE;
            }

            // Returns SUCCESS after claiming a lineup, or CANCEL / an error code after logging
            // off. Each error path below calls Logoff, so Login2 only has to forward the code.
            int nRet = (int)LS_RESULT.CANCEL;

            //ライセンスリスト取得
            CompositeType param = new CompositeType();

            param.ByteDataCompressorMode = false;

            param.m_OperationRequest = new String[1];
            // Same record layout as in LicenceActivation, with an optional user name in field 6
            // that is shown in the dialog.
            param.m_OperationRequest[0] = string.Format("OPE:OnOpeGetLicence");

            if (SendRequest(ref param) == true)
            {
                //ライセンス取得
                string[] temp = param.m_ResponseAnswers[0].Split('\t');
                if (temp.Length == 0)
                {
                    Logoff();
                    return (int)LS_RESULT.ERROR_NO_LICENCE;
                }

                int nLicenseCount = 0;
                //ライセンスの個数を数える
                for (int i = 0; i < temp.Length; i++)
                {
                    string[] str = temp[i].Split(',');
                    int nAppID = Convert.ToInt32(str[0]);
                    if (nMyAppID == nAppID)
                    {
                        nLicenseCount++;
                    }
                }

                if (nLicenseCount > 0)
                {
                    int[] pLineupIDS = new int[nLicenseCount];
                    int[] pLicenceOption = new int[nLicenseCount];
                    string[] pLicenceIDS = new string[nLicenseCount];
                    int[] pUseCounts = new int[nLicenseCount];
                    int[] pCounts = new int[nLicenseCount];
                    int[] pOptions = null;
                    string[] pUserNames = new string[nLicenseCount];
                    int nSetLicenseCount = 0;

                    //ライセンス情報を詰める
                    for (int i = 0; i < temp.Length; i++)
                    {
                        string[] str = temp[i].Split(',');
                        int nAppID = Convert.ToInt32(str[0]);
                        if (nMyAppID == nAppID)
                        {
                            pLineupIDS[nSetLicenseCount] = Convert.ToInt32(str[1]);
                            pLicenceOption[nSetLicenseCount] = GetOptionFlag(nAppID, str[2]);
                            pLicenceIDS[nSetLicenseCount] = str[3];
                            pUseCounts[nSetLicenseCount] = Convert.ToInt32(str[4]);
                            pCounts[nSetLicenseCount] = Convert.ToInt32(str[5]);
                            if (str.Length > 6)
                            {
                                pUserNames[nSetLicenseCount] = str[6];  
                            }
                            else
                            {
                                pUserNames[nSetLicenseCount] = string.Empty;
                            }
                            nSetLicenseCount++;
                        }
                    }


                    bool bSingleSelect = false;

                    // A single licence is claimed without asking unless its use count equals its
                    // contract count. In that case the dialog is shown with setUserShowTooMode so
                    // the user sees who holds it. Two or more licences always show the dialog.
                    if (nLicenseCount == 1)
                    {
                        if (pUseCounts[0] == pCounts[0])
                        {//使用数＝契約数
                            bSingleSelect = true;
                        }
                    }

                    if (nLicenseCount > 1 || bSingleSelect ||
                        nMyAppID == (int)APP_ID.ASSIST7 || nMyAppID == (int)APP_ID.BELS_APPID_ASSIST8)
                    {
                        ////////////////////////////////////////
                        //使用するライセンス選択
                        ////////////////////////////////////////
                        SelLineupForm pSelForm = new SelLineupForm(nMyAppID);
                        pSelForm.setUserShowTooMode (true);
                        pSelForm.SetLineup(nSetLicenseCount,
                                          pLineupIDS,
                                          pLicenceOption,
                                          pUseCounts,
                                          pCounts,
                                          pUserNames,
                                          pLicenceIDS,
                                          pOptions
                                          );
                        if (pSelForm.ShowDialog() == DialogResult.OK)
                        {
                            // After the dialog a closed channel is rebuilt on m_strAddress and
                            // logged in again with the stored credentials. Those failures return
                            // the raw CheckSession or CheckLogin code without logging off.
                            if (m_sc == null || m_sc.State != System.ServiceModel.CommunicationState.Opened)
                            {
                                CreateService1Client(m_strAddress);
                                m_sc.Open();

                                int nResult = CheckSession();
                                if (nResult != 0)
                                {
                                    return nResult;
                                }

                                nResult = CheckLogin(m_strUserID, m_strPassword);
                                if (nResult != 0)
                                {
                                    return nResult;
                                }
                            }

                            int nSelectLineup = pSelForm.SelectLineup;

                            // A refused claim after a user choice gives ERROR_USE_SELLICENCE,
                            // while a refused automatic claim below gives ERROR_USE_LICENCE.
                            if (SelectLineup(pLicenceIDS[nSelectLineup]) == false)
                            {
                                Logoff();
                                return (int)LS_RESULT.ERROR_USE_SELLICENCE;
                            }

                            nLineup = pLineupIDS[nSelectLineup];
                            nOption = pLicenceOption[nSelectLineup];
                            nRet = (int)LS_RESULT.SUCCESS;
                        }
                        else
                        {
                            Logoff();
                            return (int)LS_RESULT.CANCEL;
                        }
                    }
                    else
                    {
                        if (SelectLineup(pLicenceIDS[0]) == false)
                        {
                            Logoff();
                            return (int)LS_RESULT.ERROR_USE_LICENCE;
                        }

                        nLineup = pLineupIDS[0];
                        nOption = pLicenceOption[0];
                        nRet = (int)LS_RESULT.SUCCESS;
                    }
                }
                else
                {
                    Logoff();
                    return (int)LS_RESULT.ERROR_NO_LICENCE;
                }
            }
            else
            {
                Logoff();
                return (int)LS_RESULT.ERROR_NO_LICENCE;
            }
            return nRet;
        }


        /// <summary>
        /// ライセンスラインナップユーザー情報を取得
        /// </summary>
        /// <param name="nMyAppID"></param>
        private int GetLineupUserList(int nMyAppID, uint unConnectOption, ref int nLineup, ref int nOption)
        {
            int nRet = (int)LS_RESULT.CANCEL;

            //ライセンスリスト取得
            CompositeType param = new CompositeType();

            param.ByteDataCompressorMode = false;
            param.m_OperationRequest = new String[1];

            // Asks for licence records together with their current users, passing the connect
            // options. A record whose field 4 is "Count" carries use count, contract count and an
            // optional field 7. Any other record names a user of a lineup in field 5.
            param.m_OperationRequest[0] = string.Format("OPE:OnOpeGetLicenceUserList,{0}", unConnectOption);

            if (SendRequest(ref param) == true)
            {
                //ライセンス取得
                string[] temp = param.m_ResponseAnswers[0].Split('\t');
                if (temp.Length == 0)
                {
                    Logoff();
                    return (int)LS_RESULT.ERROR_NO_LICENCE;
                }

                int nLicenseCount = 0;
                //ライセンスの個数を数える
                for (int i = 0; i < temp.Length; i++)
                {
                    string[] str = temp[i].Split(',');
                    int nAppID = Convert.ToInt32(str[0]);
                    if (nMyAppID == nAppID)
                    {
                        nLicenseCount++;
                    }
                }

                if (nLicenseCount > 0)
                {
                    int[] pLineupIDS = new int[nLicenseCount];
                    int[] pLicenceOption = new int[nLicenseCount];
                    string[] pLicenceIDS = new string[nLicenseCount];
                    int[] pUseCounts = new int[nLicenseCount];
                    int[] pCounts = new int[nLicenseCount];
                    int[] pOptions = new int[nLicenseCount];
                    string[] pUserNames = new string[nLicenseCount];

                    // bCountMode turns on after a full Count record. A full Count record is not
                    // kept, because its slot is overwritten next. User records after it are kept
                    // with the user's name, and a non-full Count record is kept and turns the mode
                    // off. For example, L1 at 1/2, then L2 at 2/2, then user X on L2 keeps L1 as
                    // free and X's L2 row as taken.
                    bool bCountMode = false;
                    int nSetLicenseCount = 0;
                    //ライセンス情報を詰める
                    for (int i = 0; i < temp.Length; i++)
                    {
                        string[] str = temp[i].Split(',');
                        int nAppID = Convert.ToInt32(str[0]);
                        if (nMyAppID == nAppID)
                        {
                            pLineupIDS[nSetLicenseCount] = Convert.ToInt32(str[1]);
                            pLicenceOption[nSetLicenseCount] = GetOptionFlag(nAppID, str[2]);
                            pLicenceIDS[nSetLicenseCount]    = str[3];

                            if (str[4] == "Count")
                            {
                                pUseCounts[nSetLicenseCount] = Convert.ToInt32(str[5]);
                                pCounts[nSetLicenseCount] = Convert.ToInt32(str[6]);
                                pOptions[nSetLicenseCount] = 0;
                                if (str.Length >= 8)
                                {
                                    pOptions[nSetLicenseCount] = Convert.ToInt32(str[7]);
                                }
                                pUserNames[nSetLicenseCount] = string.Empty;

                                if (pUseCounts[nSetLicenseCount] >= pCounts[nSetLicenseCount])
                                {
                                    bCountMode = true;
                                }
                                else
                                {
                                    bCountMode = false;
                                    nSetLicenseCount++;
                                }
                            }
                            else if (bCountMode)
                            {
                                pUseCounts[nSetLicenseCount] = 0;
                                pCounts[nSetLicenseCount] = 0;
                                pUserNames[nSetLicenseCount] = str[5];
                                nSetLicenseCount++;
                            }
                        }
                    }

                    // The two per-user applications always see the dialog, even for one row. Other
                    // applications with zero or one kept row go straight to claiming row 0.
                    if (nSetLicenseCount > 1 || nMyAppID == (int)APP_ID.ASSIST7 || nMyAppID == (int)APP_ID.BELS_APPID_ASSIST8)
                    {
                        ////////////////////////////////////////
                        //使用するライセンス選択
                        ////////////////////////////////////////
                        SelLineupForm pSelForm = new SelLineupForm(nMyAppID);
                        pSelForm.SetLineup(nSetLicenseCount,
                                          pLineupIDS,
                                          pLicenceOption,
                                          pUseCounts,
                                          pCounts,
                                          pUserNames,
                                          pLicenceIDS,
                                          pOptions
                                          );
                        if (pSelForm.ShowDialog() == DialogResult.OK)
                        {
                            if (m_sc == null || m_sc.State != System.ServiceModel.CommunicationState.Opened)
                            {
                                CreateService1Client(m_strAddress);
                                m_sc.Open();

                                int nResult = CheckSession();
                                if (nResult != 0)
                                {
                                    return nResult;
                                }

                                nResult = CheckLogin(m_strUserID, m_strPassword);
                                if (nResult != 0)
                                {
                                    return nResult;
                                }
                            }

                            int nSelectLineup = pSelForm.SelectLineup;

                            // An empty user name marks a free row, which is claimed normally. A
                            // named row belongs to another user and needs confirmation before
                            // SelectLineupUser takes over that user's connection.
                            if (string.IsNullOrEmpty(pUserNames[nSelectLineup]))
                            {
                                if (SelectLineup(pLicenceIDS[nSelectLineup]) == false)
                                {
                                    Logoff();
                                    return (int)LS_RESULT.ERROR_USE_SELLICENCE;
                                }

                                nLineup = pLineupIDS[nSelectLineup];
                                nOption = pLicenceOption[nSelectLineup];
                                nRet = (int)LS_RESULT.SUCCESS;
                            }
                            else
                            {
                                if (MessageBox.Show(
                             string.Format("\"{0}\"が使用中のラインナップに接続します。\r\n\"{0}\"の接続は切断されます。\r\nよろしいでしょうか？", pUserNames[nSelectLineup]),
                                    "確認", MessageBoxButtons.YesNo) == DialogResult.Yes)
                                {
                                    // The confirmation box can also outlast the channel, so the
                                    // reconnect check is repeated here before the takeover
                                    // request.
                                    if (m_sc == null || m_sc.State != System.ServiceModel.CommunicationState.Opened)
                                    {
                                        CreateService1Client(m_strAddress);
                                        m_sc.Open();

                                        int nResult = CheckSession();
                                        if (nResult != 0)
                                        {
                                            return nResult;
                                        }

                                        nResult = CheckLogin(m_strUserID, m_strPassword);
                                        if (nResult != 0)
                                        {
                                            return nResult;
                                        }
                                    }
                                    //指定ユーザーの接続を削除する。
                                    if (SelectLineupUser(pLicenceIDS[nSelectLineup], pUserNames[nSelectLineup]) == false)
                                    {
                                        Logoff();
                                        return (int)LS_RESULT.ERROR_USE_SELLICENCE;
                                    }

                                    nLineup = pLineupIDS[nSelectLineup];
                                    nOption = pLicenceOption[nSelectLineup];
                                    nRet = (int)LS_RESULT.SUCCESS;
                                }
                                else
                                {
                                    Logoff();
                                    return (int)LS_RESULT.CANCEL;
                                }
                            }

                        }
                        else
                        {
                            Logoff();
                            return (int)LS_RESULT.CANCEL;
                        }
                    }
                    else
                    {
                        if (SelectLineup(pLicenceIDS[0]) == false)
                        {
                            Logoff();
                            return (int)LS_RESULT.ERROR_USE_LICENCE;
                        }

                        nLineup = pLineupIDS[0];
                        nOption = pLicenceOption[0];
                        nRet = (int)LS_RESULT.SUCCESS;
                    }
                }
                else
                {
                    Logoff();
                    return (int)LS_RESULT.ERROR_NO_LICENCE;
                }
            }
            else
            {
                Logoff();
                return (int)LS_RESULT.ERROR_NO_LICENCE;
            }
            return nRet;
        }

        /// <summary>
        /// ライセンスラインナップ取得
        /// </summary>
        /// <returns></returns>
        private int GetLineupRelogin()
        {
            //ライセンスリスト取得
            CompositeType param = new CompositeType();

            param.ByteDataCompressorMode = false;

            param.m_OperationRequest = new String[1];
            // Sent without connect options. Only records whose licence ID equals m_strLicenceID
            // are used to rebuild the Count/user table, with the same bCountMode rules as
            // GetLineupUserList.
            param.m_OperationRequest[0] = string.Format("OPE:OnOpeGetLicenceUserList");

            if (SendRequest(ref param) == true)
            {
                //ライセンス取得
                string[] temp = param.m_ResponseAnswers[0].Split('\t');
                if (temp.Length == 0)
                {
                    return -2;
                }

                int nLicenseCount = 0;
                //ライセンスの個数を数える
                for (int i = 0; i < temp.Length; i++)
                {
                    string[] str = temp[i].Split(',');
                    int nAppID = Convert.ToInt32(str[0]);
                    if (m_nMyAppID == nAppID)
                    {
                        nLicenseCount++;
                    }
                }

                if (nLicenseCount > 0)
                {
                    int[] pLineupIDS = new int[nLicenseCount];
                    int[] pLicenceOption = new int[nLicenseCount];
                    string[] pLicenceIDS = new string[nLicenseCount];
                    int[] pUseCounts = new int[nLicenseCount];
                    int[] pCounts = new int[nLicenseCount];
                    int[] pOptions = new int[nLicenseCount];
                    string[] pUserNames = new string[nLicenseCount];

                    bool bCountMode = false;

                    int nSetLicenseCount = 0;

                    //ライセンス情報を詰める
                    for (int i = 0; i < temp.Length; i++)
                    {
                        string[] str = temp[i].Split(',');
                        int nAppID = Convert.ToInt32(str[0]);
                        pLineupIDS[nSetLicenseCount] = Convert.ToInt32(str[1]);
                        pLicenceOption[nSetLicenseCount] = GetOptionFlag(nAppID, str[2]);
                        pLicenceIDS[nSetLicenseCount] = str[3];
                        if (pLicenceIDS[nSetLicenseCount] == m_strLicenceID)
                        {
                            if (str[4] == "Count")
                            {
                                pUseCounts[nSetLicenseCount] = Convert.ToInt32(str[5]);
                                pCounts[nSetLicenseCount] = Convert.ToInt32(str[6]);
                                pOptions[nSetLicenseCount] = 0;
                                if (str.Length >= 8)
                                {
                                    pOptions[nSetLicenseCount] = Convert.ToInt32(str[7]);
                                }
                                pUserNames[nSetLicenseCount] = string.Empty;

                                if (pUseCounts[nSetLicenseCount] >= pCounts[nSetLicenseCount])
                                {
                                    bCountMode = true;
                                }
                                else
                                {
                                    bCountMode = false;
                                    nSetLicenseCount++;
                                }
                            }
                            else if (bCountMode)
                            {
                                pUseCounts[nSetLicenseCount] = 0;
                                pCounts[nSetLicenseCount] = 0;
                                pUserNames[nSetLicenseCount] = str[5];
                                nSetLicenseCount++;
                            }
                        }
                    }

                    // If the stored licence's last Count record had room, the stored licence is
                    // simply claimed again. A refused claim returns -5 after logging off.
                    if (bCountMode == false)
                    {
                        if (SelectLineup(m_strLicenceID) == false)
                        {
                            Logoff();
                            return -5;
                        }

                        return 0;
                    }
                    else
                    {
                        // The licence is full. For the two per-user applications, or when several
                        // rows were kept, the user is told the lineup was lost and is asked
                        // whether to reconnect. With no rows kept, -6 is returned at once.
                        if (nSetLicenseCount > 1 || m_nMyAppID == (int)APP_ID.ASSIST7 || m_nMyAppID == (int)APP_ID.BELS_APPID_ASSIST8)
                        {

                            if (nSetLicenseCount == 0)
                            {
                                MessageBox.Show("使用中のラインナップの権利が失われました。");
                                return -6;
                            }
                            DialogResult dr = MessageBox.Show("別のユーザーが使用中のラインナップに接続したため、\r\n使用中のラインナップの権利が失われました。\r\n再接続しますか？", "確認", MessageBoxButtons.YesNo);
                            if (dr != DialogResult.Yes)
                            {
                                return -1;
                            }
                            // Repeats the selection dialog until a claim succeeds or the dialog is
                            // cancelled. A refused claim or a declined takeover confirmation shows
                            // the dialog again instead of returning.
                            while (true)
                            {

                                ////////////////////////////////////////
                                //使用するライセンス選択
                                ////////////////////////////////////////
                                SelLineupForm pSelForm = new SelLineupForm(m_nMyAppID);
                                pSelForm.SetLineup(nSetLicenseCount,
                                                  pLineupIDS,
                                                  pLicenceOption,
                                                  pUseCounts,
                                                  pCounts,
                                                  pUserNames,
                                                  pLicenceIDS,
                                                  pOptions
                                                  );
                                if (pSelForm.ShowDialog() == DialogResult.OK)
                                {
                                    if (m_sc == null || m_sc.State != System.ServiceModel.CommunicationState.Opened)
                                    {
                                        CreateService1Client(m_strAddress);
                                        m_sc.Open();

                                        int nResult = CheckSession();
                                        if (nResult != 0)
                                        {
                                            // Reconnect failures here become -3 and -4, and
                                            // ReLoginEx maps these to ERROR_SESSIN_OVER and
                                            // ERROR_LOGIN.
                                            return -3;
                                        }

                                        nResult = CheckLogin(m_strUserID, m_strPassword);
                                        if (nResult != 0)
                                        {
                                            return -4;
                                        }
                                    }

                                    int nSelectLineup = pSelForm.SelectLineup;

                                    if (string.IsNullOrEmpty(pUserNames[nSelectLineup]))
                                    {
                                        if (SelectLineup(pLicenceIDS[nSelectLineup]) == false)
                                        {
                                            continue;
                                        }
                                        MessageBox.Show("ラインナップに接続しました。", "確認", MessageBoxButtons.OK);
                                        return 0;
                                    }
                                    else
                                    {
                                        if (MessageBox.Show(
                                             string.Format("\"{0}\"が使用中のラインナップに接続します。\r\n\"{0}\"の接続は切断されます。\r\nよろしいでしょうか？", pUserNames[nSelectLineup]),
                                                "確認", MessageBoxButtons.YesNo) == DialogResult.Yes)
                                        {

                                            if (SelectLineupUser(pLicenceIDS[nSelectLineup], pUserNames[nSelectLineup]) == false)
                                            {
                                                continue;
                                            }
                                            MessageBox.Show("ラインナップに接続しました。", "確認", MessageBoxButtons.OK);
                                            return 0;
                                        }
                                    }
                                }
                                else
                                {
                                    return -1;
                                }
                            }
                        }
                        else
                        {
                            // A single kept row outside the per-user applications is claimed
                            // without a dialog, and failure returns -5.
                            if (SelectLineup(pLicenceIDS[0]) == false)
                            {
                                Logoff();
                                return -5;
                            }

                            return 0;
                        }
                    }
                }
            }
            // Reached when the list request fails or no record matches the application. Both cases
            // log off and return -5.
            Logoff();
            return -5;
        }

        private bool SelectLineup(string strLicenceID)
        {

            CompositeType param = new CompositeType();

            param.ByteDataCompressorMode = false;

            param.m_OperationRequest = new String[1];
            // Claims the licence for this session. m_strLicenceID changes only when the server
            // accepts, so a refused claim keeps the previous ID for later relogins.
            param.m_OperationRequest[0] = string.Format("OPE:OnOpeUseLicence,{0}", strLicenceID);

            if (SendRequest(ref param))
            {
                m_strLicenceID = strLicenceID;
                return true;
            }

            return false;
        }

        private bool SelectLineupUser(string strLicenceID, string strUserName)
        {

            CompositeType param = new CompositeType();

            param.ByteDataCompressorMode = false;

            param.m_OperationRequest = new String[1];
            // Claims a licence currently held by the named user, taking over that user's
            // connection. On success the licence ID is stored as in SelectLineup.
            param.m_OperationRequest[0] = string.Format("OPE:OnOpeUseUserLicence,{0},{1}", strLicenceID, strUserName);

            if (SendRequest(ref param))
            {
                m_strLicenceID = strLicenceID;
                return true;
            }
            return false;
        }

        private bool ReleaseLineupUser(string strLicenceID, string strUserName)
        {

            CompositeType param = new CompositeType();

            param.ByteDataCompressorMode = false;

            param.m_OperationRequest = new String[1];
            // Frees the named user's use of the licence without claiming it for this session.
            param.m_OperationRequest[0] = string.Format("OPE:OnOpeReleaseLicenceUser,{0},{1}", strLicenceID, strUserName);

            if (SendRequest(ref param))
            {
                return true;
            }
            return false;
        }

        private int CheckUserLicence(int nMyAppID, ref int nLineup, ref int nOption)
        {
            CompositeType param = new CompositeType();

            param.ByteDataCompressorMode = false;

            param.m_OperationRequest = new String[1];
            param.m_OperationRequest[0] = "OPE:OnOpeGetUserLicence";

            if (SendRequest(ref param) == true)
            {
                // Reads the use count and contract count from fields 1 and 2 of the rewritten
                // status string, not from the answers. The values are shown as a single dialog
                // row; on OK the method reports lineup 1 with no options.
                string[] temp = param.m_OperationRequest[0].Split(',');

                int[] pLineupIDS = new int[1];
                string[] pLicenceIDS = new string[1];
                int[] pUseCounts = new int[1];
                int[] pCounts = new int[1];
                int[] pLicenceOption = new int[1];
                int[] pOptions = new int[1];
                string[] pUserNames = new string[1];

                pLineupIDS[0] = 0;
                pLicenceIDS[0] = string.Empty;
                pLicenceOption[0] = 0;
                pUseCounts[0] = Convert.ToInt32(temp[1]);
                pCounts[0] = Convert.ToInt32(temp[2]);
                pOptions[0] = 0;
                pUserNames[0] = string.Empty;

                SelLineupForm pSelForm = new SelLineupForm(nMyAppID);
                pSelForm.SetLineup(1,
                                  pLineupIDS,
                                  pLicenceOption,
                                  pUseCounts,
                                  pCounts,
                                  pUserNames,
                                  pLicenceIDS,
                                  pOptions
                                  );

                if (pSelForm.ShowDialog() == DialogResult.OK)
                {
                    nLineup = 1;
                    nOption = 0;
                    return (int)LS_RESULT.SUCCESS;
                }
                else
                {
                    Logoff();
                    return (int)LS_RESULT.CANCEL;
                }
            }

            Logoff();
            return (int)LS_RESULT.ERROR_USE_SELLICENCE;
        }


        /// <summary>
        /// Sends SessionUpkeep every 10 seconds on whatever m_sc holds at that moment. Exceptions,
        /// including a null client after Logoff, are swallowed. The thread is created as a
        /// foreground thread, so it ends only when Logoff aborts it.
        /// </summary>
        private void SessionCheckMethod()
        {
            int count = 0;
            while (true)
            {
                Thread.Sleep(10000);
                count += 1;
                try
                {
                    CompositeType param = new CompositeType();
                    m_sc.SessionUpkeep(ref param);
                }
                catch (Exception e)
                {

                }
            }
        }

        private void CreateService1Client(string strAddress)
        {
            // An empty address uses the default endpoint from configuration. Otherwise the named
            // binding configuration is used, with "BeLicenceServer/" appended to the address, so
            // the stored base should end in '/': "X/" becomes "X/BeLicenceServer/". The client is
            // created but not opened; callers call Open.
            if (string.IsNullOrEmpty(strAddress))
            {
                m_sc = new ServiceReference1.Service1Client();
                return;
            }

            string strTemp = strAddress ;
            strTemp += "BeLicenceServer/";
            
            m_sc = new ServiceReference1.Service1Client("wsHttpBinding_IService" , strTemp);
        }
    }
}
