/*
 * A modal dialog that lists licence lineups for one application and lets the user accept one row.
 * The caller builds it with an application ID, calls one of the SetLineup overloads and optionally
 * the two mode setters, then shows it. The Load handler reads that state, so these calls must come
 * before the form loads. Load turns the parallel arrays into list rows, naming each one through
 * GetLineupName and sizing the columns to fill the client width. OK and double-click both go
 * through SelectedLineup, which closes with DialogResult.OK only for an acceptable row, after
 * which SelectLineup gives that row's index.
 */
namespace AltaVex
{
    using System;
    using System.Collections.Generic;
    using System.ComponentModel;
    using System.Drawing;
    using System.Windows.Forms;

    public class SelLineupForm : Form
    {
        /// <summary>
        /// These parallel arrays share one index, which is also the list row index, because Load
        /// adds rows in array order; they stay null until SetLineup runs.
        /// </summary>
        private int[] m_nLineupIDs;
        private int[] m_nOptions;
        private int[] m_nUseCount;
        private int[] m_nLicenceCount;
        private string[] m_strUseUser;
        private string[] m_strLicenceID;
        /// <summary>
        /// Only the array overload of SetLineup assigns this, and only when it gets a non-null
        /// array; a value of 1 marks the row as expired.
        /// </summary>
        private int[] m_nExpired;
        /// <summary>
        /// When set, Load relabels the OK button and the window title; selection handling stays the
        /// same.
        /// </summary>
        private bool m_bDisconnectMode;
        /// <summary>
        /// When set, Load adds a third column, so the count and the user name appear side by side
        /// instead of one replacing the other.
        /// </summary>
        private bool m_bUserShowTooMode;
        // 要求アプリID 
        private ConnectClass.APP_ID m_eAppID = ConnectClass.APP_ID.ERROR;
        // ラインナップ 
        private int m_nSelectLineup = -1;
        // デザイナーの変数
        private IContainer components;
        private Button btnOK;
        private Button btnCancel;
        private ListView listView1;
        private ColumnHeader columnHeader1;
        private ColumnHeader columnHeader2;


        // コンストラクタ ///////////////////////////////////////////////////////////////////// 
        public SelLineupForm(int nAppID)
        {
            // The cast does no range check; a value outside the known IDs matches no branch in
            // GetLineupName and gives rows with empty names.
            m_eAppID = (ConnectClass.APP_ID) nAppID;
            InitializeComponent();
        }


        // パブリックメソッド ///////////////////////////////////////////////////////////////// 

        public void setbDisconnectMode(bool bDissconnectMode)
        {
            // Load reads this flag, so it has effect only if set before the form is shown.
            m_bDisconnectMode = bDissconnectMode;
        }

        public void setUserShowTooMode(bool bUserShowTooMode)
        {
            m_bUserShowTooMode = bUserShowTooMode;
        }

        /// <summary>
        /// Holds -1 until OK or a double-click hits exactly one selected row; it is stored before
        /// validation, so it can hold a row that was then rejected with the in-use message.
        /// </summary>
        public int SelectLineup
        {
            get
            {
                return m_nSelectLineup;
            }
        }

        // 使用中ラインナップを設定 
        public void SetLineup(int nCount, int[] nLineupIDs, int[] nOptions, int[] nUseCount, int[] nLincenceCount, string[] strUseUser, string[] strLicenceID, int[] nExpired)
        {
            // Only the first nCount entries are copied, so every input array except a null
            // nExpired needs at least nCount elements or the loop throws; nCount of 0 leaves an
            // empty list.
            m_nLineupIDs = new int[nCount];
            m_nOptions = new int[nCount];
            m_nUseCount = new int[nCount];
            m_nLicenceCount = new int[nCount];
            m_strUseUser = new string[nCount];
            m_strLicenceID = new string[nCount];
            // nExpired is optional; without it no row gets the expired suffix.
            if (nExpired != null)
            {
                m_nExpired = new int[nCount];
            }
            for (int i = 0; i < nCount; i++)
            {
                m_nLineupIDs[i] = nLineupIDs[i];
                m_nOptions[i] = nOptions[i];
                m_nUseCount[i] = nUseCount[i];
                m_nLicenceCount[i] = nLincenceCount[i];
                m_strUseUser[i] = strUseUser[i];
                m_strLicenceID[i] = strLicenceID[i];
                if (nExpired != null)
                {
                    m_nExpired[i] = nExpired[i];
                }
            }
        }

        /// <summary>
        /// Copies from licence objects instead of separate arrays; user names are set empty and
        /// expiry is not touched, so rows from this overload show counts rather than users.
        /// </summary>
        public void SetLineup(List<LicenceClass> caLicence)
        {
            int nCount = caLicence.Count;
            m_nLineupIDs = new int[nCount];
            m_nOptions = new int[nCount];
            m_nUseCount = new int[nCount];
            m_nLicenceCount = new int[nCount];
            m_strUseUser = new string[nCount];
            m_strLicenceID = new string[nCount];
            for (int i = 0; i < nCount; i++)
            {
                m_nLineupIDs[i] = caLicence[i].LineupID;
                m_nOptions[i] = caLicence[i].OptionFlag;
                m_nUseCount[i] = caLicence[i].UseCount;
                m_nLicenceCount[i] = caLicence[i].Count;
                m_strUseUser[i] = string.Empty;
                m_strLicenceID[i] = caLicence[i].LicenceID;
            }
        }

        private void SelLineupForm_Load(object sender, EventArgs e)
        {
            // Only the button text and title change here; OK still runs the same selection check.
            if (m_bDisconnectMode)
            {
                btnOK.Text = "切断";
                Text = "接続者一覧";
            }

            // If SetLineup was never called, the list stays empty and column widths keep their
            // designer values.
            if (m_nLineupIDs != null)
            {
                if (m_bUserShowTooMode)
                {
                    // Added at runtime after the two designer columns, so it is column index 2 in
                    // the width code below.
                    listView1.Columns.Add("使用者", 100, HorizontalAlignment.Left);
                }
                int nCount = m_nLineupIDs.Length;
                for (int i = 0; i < nCount; i++)
                {
                    ListViewItem item = new ListViewItem();
                    item.Text = GetLineupName(m_nLineupIDs[i], m_nOptions[i]);
                    // The expired suffix is added only for the ASSIST7 and ASSIST8 IDs, even if
                    // other applications pass an expiry flag.
                    if (m_nExpired != null && m_nExpired[i] == 1)
                    {
                        if (m_eAppID == ConnectClass.APP_ID.ASSIST7 || m_eAppID == ConnectClass.APP_ID.BELS_APPID_ASSIST8)
                        {
                            item.Text += "（期限切れ制限版）";
                        }
                    }
                   // For example, 5 licences with 3 in use gives "残り 2 (3/5)"; nothing clamps it,
                   // so a use count above the licence count shows a negative number.
                   int nRest = m_nLicenceCount[i] - m_nUseCount[i];
                    if (m_bUserShowTooMode)
                    {
                        item.SubItems.Add(string.Format("残り {0} ({1}/{2})", nRest, m_nUseCount[i], m_nLicenceCount[i]));
                        // An empty sub-item is still added so each row keeps a cell for the user
                        // column.
                        if (string.IsNullOrEmpty(m_strUseUser[i]))
                        {
                            item.SubItems.Add("");
                        }
                        else
                        {
                            item.SubItems.Add(m_strUseUser[i]);
                        }
                    }
                    else if (string.IsNullOrEmpty(m_strUseUser[i]))
                    {
                        // Without the user column, the second column shows either the count or,
                        // when a user name is present, the name in place of the count.
                        item.SubItems.Add(string.Format("残り {0} ({1}/{2})", nRest, m_nUseCount[i], m_nLicenceCount[i]));
                    }
                    else
                    {
                        item.SubItems.Add(m_strUseUser[i]);
                    }
                    listView1.Items.Add(item);
                }
                if (m_bUserShowTooMode)
                {
                    // The client width is read before any resizing; the first column later gets
                    // whatever the other columns leave.
                    int nRemainWidth = listView1.ClientRectangle.Width;
                    listView1.BeginUpdate();
                    // A width of -1 makes the ListView size the column to its widest item, so the
                    // read below returns the fitted width.
                    listView1.Columns[2].Width = -1;
                    listView1.ResumeLayout();
                    listView1.EndUpdate();
                    // Width used by the status and user columns together after the user column has
                    // been fitted.
                    int nUserWidth = listView1.Columns[1].Width + listView1.Columns[2].Width;
                    // The first column takes the leftover client width, for example 405 wide with
                    // an 80 wide status column and a 120 wide user column gives 205. If nothing is
                    // left, it keeps its designer width of 320.
                    if (nRemainWidth - nUserWidth > 0)
                    {
                        listView1.BeginUpdate();
                        listView1.Columns[0].Width = nRemainWidth - nUserWidth;
                        listView1.ResumeLayout();
                        listView1.EndUpdate();
                    }
                }
                else
                {
                    // Same fitting with only the status column: a client width of 405 and a status
                    // column fitted to 90 gives the name column 315; if nothing is left it keeps
                    // 320.
                    int nRemainWidth = listView1.ClientRectangle.Width;
                    listView1.BeginUpdate();
                    // The status column is fitted to its content so long count strings or user
                    // names are not cut.
                    listView1.Columns[1].Width = -1;
                    listView1.ResumeLayout();
                    listView1.EndUpdate();
                    int nUserWidth = listView1.Columns[1].Width;
                    if (nRemainWidth - nUserWidth > 0)
                    {
                        listView1.BeginUpdate();
                        listView1.Columns[0].Width = nRemainWidth - nUserWidth;
                        listView1.ResumeLayout();
                        listView1.EndUpdate();
                    }
                }
            }
        }

        /// <summary>
        /// The dialog closes only if SelectedLineup accepts the row; otherwise it stays open.
        /// </summary>
        private void btnOK_Click(object sender, EventArgs e)
        {
            // ラインナップ選択 
            SelectedLineup();
        }

        private void btnCancel_Click(object sender, EventArgs e)
        {
            // Setting DialogResult explicitly makes the caller's ShowDialog return Cancel, the
            // same value the designer gives the button.
            DialogResult = DialogResult.Cancel;
            Close();
        }

        // ラインナップ選択 
        private void SelectedLineup()
        {
            // Nothing happens with no selection or with more than one selected row, and the dialog
            // stays open.
            if (listView1.SelectedItems.Count != 1)
            {
                return;
            }

            m_nSelectLineup = listView1.SelectedItems[0].Index;

            // For ASSIST7, lineup 0 is accepted at once, without the licence ID check below.
            if (m_eAppID == ConnectClass.APP_ID.ASSIST7)
            {
                if (m_nLineupIDs[m_nSelectLineup] == 0)
                {
                    //Rascalはokにする
                    DialogResult = DialogResult.OK;
                    Close();
                    return;
                }
            }
            // 選択ラインナップの使用者無しの場合はNG, ありの場合はOK 
            if (string.IsNullOrEmpty(m_strLicenceID[m_nSelectLineup]))
            {
                MessageBox.Show("このラインナップは使用中です。", "確認", MessageBoxButtons.OK);
            }
            else
            {
                DialogResult = DialogResult.OK;
                Close();
            }
        }


        // プライベートメソッド /////////////////////////////////////////////////////////////// 


        // ラインナップ名を取得 
        private string GetLineupName(int nLineup, int nOption)
        {
            string strLineupName = string.Empty;

            // Assist- / SurveyZ 
            if (m_eAppID == ConnectClass.APP_ID.SCANSURVEYZ || m_eAppID == ConnectClass.APP_ID.ASSISTZ)
            {
                if (nLineup == 1)
                {
                    strLineupName = "STANDARD ";
                }
                else if (nLineup == 2)
                {
                    strLineupName = "VIEWER-PLUS ";
                }
                else if (nLineup == 3)
                {
                    strLineupName = "PROFESSIONAL ";
                }

                // Bits are tested in ascending order, so the tags come out in bit order; bits that
                // have no test here, such as 32 or 128, add nothing.
                if ((nOption & 1) != 0)
                {
                    strLineupName += "<開発版> ";
                }
                if ((nOption & 2) != 0)
                {
                    strLineupName += "<貸出版> ";
                }
                if ((nOption & 4) != 0)
                {
                    strLineupName += "[土量]";
                }
                if ((nOption & 8) != 0)
                {
                    strLineupName += "[3Dﾓﾃﾞﾙ]";
                }
                if ((nOption & 16) != 0)
                {
                    strLineupName += "[CDS]";
                }
                if ((nOption & 64) != 0)
                {
                    strLineupName += "[Zﾌﾞﾗｳｻﾞ]";
                }
                if ((nOption & 256) != 0)
                {
                    strLineupName += "[傾斜]";
                }
                if ((nOption & 512) != 0)
                {
                    strLineupName += "[横断編集]";
                }
                if ((nOption & 1024) != 0)
                {
                    strLineupName += "[路線計画]";
                }
                if ((nOption & 2048) != 0)
                {
                    strLineupName += "[横断モデル]";
                }
                if ((nOption & 4096) != 0)
                {
                    strLineupName += "[i-Con]";
                }
                if ((nOption & 8192) != 0)
                {
                    strLineupName += "[路線ｺｽﾄ]";
                }
                if ((nOption & 16384) != 0)
                {
                    strLineupName += "[間引き]";
                }
                if ((nOption & 32768) != 0)
                {
                    strLineupName += "[点群編集]";
                }
                if ((nOption & 65536) != 0)
                {
                    strLineupName += "[Ast印刷]";
                }
                if ((nOption & 131072) != 0)
                {
                    strLineupName += "[GIS]";
                }
                if ((nOption & 262144) != 0)
                {
                    strLineupName += "[KP]";
                }
                if ((nOption & 524288) != 0)
                {
                    strLineupName += "[法面]";
                }
                if ((nOption & 1048576) != 0)
                {
                    strLineupName += "[材積]";
                }
                if ((nOption & 2097152) != 0)
                {
                    strLineupName += "[MTX]";
                }
                if ((nOption & 4194304) != 0)
                {
                    strLineupName += "[アニメーション]";
                }
                if ((nOption & 16777216) != 0)
                {
                    strLineupName += "[流域]";
                }
                if ((nOption & 67108864) != 0)
                {
                    strLineupName += "[落石]";
                }
                if ((nOption & 134217728) != 0)
                {
                    strLineupName += "[IMPL]";
                }
            }
            // Assist7 
            else if (m_eAppID == ConnectClass.APP_ID.ASSIST7)
            {
                if (nLineup == 0)
                {
                    strLineupName = "期限切れ制限版(Rascal)";
                }
                else if (nLineup == 1)
                {
                    strLineupName = "Rascal";
                }
                else if (nLineup == 2)
                {
                    strLineupName = "Assist7";
                }
                else if (nLineup == 3)
                {
                    strLineupName = "森林版B";
                }
                else if (nLineup == 4)
                {
                    strLineupName = "森林版";
                }

                // The test order is 2, 1, 8, 4, 16 rather than bit order, so lineup 1 with option
                // 3 gives "Rascal[DB][ﾗｽﾀ多点補正]".
                if ((nOption & 2) != 0)
                {
                    strLineupName += "[DB]";
                }
                if ((nOption & 1) != 0)
                {
                    strLineupName += "[ﾗｽﾀ多点補正]";
                }
                if ((nOption & 8) != 0)
                {
                    strLineupName += "[経営計画]";
                }
                if ((nOption & 4) != 0)
                {
                    strLineupName += "[GEOSPACE]";
                }
                if ((nOption & 16) != 0)
                {
                    strLineupName += "[林地台帳]";
                }
            }
            // ScanSurveyTablet 
            else if (m_eAppID == ConnectClass.APP_ID.SCANSURVEYTABLET)
            {
                // The lineup number and options are ignored; every row gets the same name.
                strLineupName = "ScanSurveyTablet";
            }
            // ScanSurveyVC6 
            else if (m_eAppID == ConnectClass.APP_ID.BELS_APPID_VC6)
            {
                if (nLineup == 1)
                {
                    strLineupName = "ScanSurveyVC6 EX";
                }
                else if (nLineup == 2)
                {
                    strLineupName = "ScanSurveyVC6 ST";
                }
                else if (nLineup == 3)
                {
                    strLineupName = "ScanSurveyVC6 Ace Professional";
                }
                else if (nLineup == 4)
                {
                    strLineupName = "ScanSurveyVC6 Ace Standard";
                }
                else if (nLineup == 5)
                {
                    strLineupName = "ScanSurveyVC6 Ace Basic";
                }
                else if (nLineup == 6)
                {
                    strLineupName = "ScanSurveyVC6 Viewer-MX";
                }
                else if (nLineup == 7)
                {
                    strLineupName = "ScanSurveyVC6 Viewer-PLUS";
                }
                else if (nLineup == 8)
                {
                    strLineupName = "ScanSurveyVC6 L-St";
                }
                else if (nLineup == 9)
                {
                    strLineupName = "ScanSurveyVC6 L-Pro";
                }

                // These tags follow the same ascending-bit pattern as the ASSISTZ branch, with a
                // different meaning for each bit.
                if ((nOption & 1) != 0)
                {
                    strLineupName += "[DM]";
                }
                if ((nOption & 2) != 0)
                {
                    strLineupName += "[DB]";
                }
                if ((nOption & 4) != 0)
                {
                    strLineupName += "[3DVIEWER]";
                }
                if ((nOption & 8) != 0)
                {
                    strLineupName += "[GIS]";
                }
                if ((nOption & 16) != 0)
                {
                    strLineupName += "[GPS]";
                }
                if ((nOption & 32) != 0)
                {
                    strLineupName += "[GPSカメラ]";
                }
                if ((nOption & 64) != 0)
                {
                    strLineupName += "[登記簿]";
                }
                if ((nOption & 128) != 0)
                {
                    strLineupName += "[CDS]";
                }
                if ((nOption & 256) != 0)
                {
                    strLineupName += "[土地改良区]";
                }
                if ((nOption & 512) != 0)
                {
                    strLineupName += "[登記簿更新]";
                }
                if ((nOption & 1024) != 0)
                {
                    strLineupName += "[海砂]";
                }
            }
            // ScanSurveyVC6 (地籍成果管理システム) 
            else if (m_eAppID == ConnectClass.APP_ID.BELS_APPID_VC6_CSK)
            {
                // This branch sets only a base name; option bits are ignored.
                if (nLineup == 1)
                {
                    strLineupName = "地籍成果管理システム UNION";
                }
                else if (nLineup == 2)
                {
                    strLineupName = "地籍成果管理システム zenvinia";
                }
                else if (nLineup == 3)
                {
                    strLineupName = "地籍成果管理システム Be-Std";
                }
                else if (nLineup == 4)
                {
                    strLineupName = "地籍成果管理システム Be(V-Plus)";
                }
                else if (nLineup == 5)
                {
                    strLineupName = "地籍成果管理システム UNION家屋";
                }
            }
            // Assist8 
            else if (m_eAppID == ConnectClass.APP_ID.BELS_APPID_ASSIST8)
            {
                // The base names are the same as in the ASSIST7 branch, and the option tags extend
                // that branch's set.
                if (nLineup == 0)
                {
                    strLineupName = "期限切れ制限版(Rascal)";
                }
                else if (nLineup == 1)
                {
                    strLineupName = "Rascal";
                }
                else if (nLineup == 2)
                {
                    strLineupName = "Assist7";
                }
                else if (nLineup == 3)
                {
                    strLineupName = "森林版B";
                }
                else if (nLineup == 4)
                {
                    strLineupName = "森林版";
                }

                // This bit is tested first, so its tag comes before every other tag in the name.
                if ((nOption & 268435456) != 0)
                {
                    strLineupName += "[Legacy7]";
                }
                if ((nOption & 2) != 0)
                {
                    strLineupName += "[DB]";
                }
                if ((nOption & 1) != 0)
                {
                    strLineupName += "[ﾗｽﾀ多点補正]";
                }
                if ((nOption & 8) != 0)
                {
                    strLineupName += "[経営計画]";
                }
                if ((nOption & 4) != 0)
                {
                    strLineupName += "[GEOSPACE]";
                }
                if ((nOption & 16) != 0)
                {
                    strLineupName += "[林地台帳]";
                }
                if ((nOption & 128) != 0)
                {
                    strLineupName += "[在庫管理]";
                }
                if ((nOption & 256) != 0)
                {
                    strLineupName += "[森林SV]";
                }
            }
            // RasterFix 
            else if (m_eAppID == ConnectClass.APP_ID.BELS_APPID_RASTER_FIX)
            {
                // The lineup and options are ignored here, as in the LaserSmash branch below.
                strLineupName = "RasterFix";
            }
            // LaserSmash 
            else if (m_eAppID == ConnectClass.APP_ID.BELS_APPID_LASERSMASH)
            {
                strLineupName = "LaserSmash";
            }

            return strLineupName;
        }

        /// <summary>
        /// Double-clicking a row goes through the same check as the OK button.
        /// </summary>
        private void listView1_DoubleClick(object sender, EventArgs e)
        {
            // ラインナップ選択 
            SelectedLineup();
        }

        /// <summary>
        /// Frees the designer component container when one exists, then lets the form release its
        /// own resources.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Designer layout with two columns at indexes 0 and 1, which Load's width code relies on.
        /// Enter maps to OK and Esc to Cancel, and with no control box those are the only ways to
        /// close.
        /// </summary>
        private void InitializeComponent()
        {
            btnOK = new Button();
            btnCancel = new Button();
            listView1 = new ListView();
            columnHeader1 = new ColumnHeader();
            columnHeader2 = new ColumnHeader();
            SuspendLayout();
            // 
            // btnOK
            // 
            btnOK.Anchor = AnchorStyles.Bottom | AnchorStyles.Right;
            btnOK.Location = new Point(265, 170);
            btnOK.Name = "btnOK";
            btnOK.Size = new Size(75, 23);
            btnOK.TabIndex = 1;
            btnOK.Text = "OK";
            btnOK.UseVisualStyleBackColor = true;
            btnOK.Click += new EventHandler(btnOK_Click);
            // 
            // btnCancel
            // 
            btnCancel.Anchor = AnchorStyles.Bottom | AnchorStyles.Right;
            btnCancel.DialogResult = DialogResult.Cancel;
            btnCancel.Location = new Point(346, 170);
            btnCancel.Name = "btnCancel";
            btnCancel.Size = new Size(75, 23);
            btnCancel.TabIndex = 2;
            btnCancel.Text = "キャンセル";
            btnCancel.UseVisualStyleBackColor = true;
            btnCancel.Click += new EventHandler(btnCancel_Click);
            // 
            // listView1
            // 
            listView1.Anchor = AnchorStyles.Top | AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right;
            listView1.Columns.AddRange(new ColumnHeader[] { columnHeader1, columnHeader2 });
            listView1.HideSelection = false;
            listView1.Location = new Point(12, 12);
            listView1.Name = "listView1";
            listView1.Size = new Size(409, 152);
            listView1.TabIndex = 3;
            listView1.UseCompatibleStateImageBehavior = false;
            listView1.View = View.Details;
            listView1.DoubleClick += new EventHandler(listView1_DoubleClick);
            // 
            // columnHeader1
            // 
            columnHeader1.Text = "ラインナップ名";
            columnHeader1.Width = 320;
            // 
            // columnHeader2
            // 
            columnHeader2.Text = "使用状態";
            columnHeader2.Width = 80;
            // 
            // SelLineupForm
            // 
            AcceptButton = btnOK;
            AutoScaleDimensions = new SizeF(6F, 12F);
            AutoScaleMode = AutoScaleMode.Font;
            CancelButton = btnCancel;
            ClientSize = new Size(433, 205);
            ControlBox = false;
            Controls.Add(listView1);
            Controls.Add(btnCancel);
            Controls.Add(btnOK);
            MaximizeBox = false;
            MinimizeBox = false;
            MinimumSize = new Size(449, 244);
            Name = "SelLineupForm";
            ShowIcon = false;
            StartPosition = FormStartPosition.CenterParent;
            Text = "ラインナップ選択";
            TopMost = true;
            Load += new EventHandler(SelLineupForm_Load);
            ResumeLayout(false);
        }
    }
}
