/*
 * Provides static RSA helpers and an AES key-shaping routine. EncryptFilerPrepareRSA creates a key
 * pair and stores both XML forms in static fields, which EncryptFilerPrepareRSAGetKey reads back.
 * EncryptDataRSA and DecryptDataRSA import a given XML key into one lazily created shared provider
 * and convert between strings and Base64 ciphertext. Importing a key changes that shared provider,
 * so each use of it runs under a lock on m_RSA_Locker.
 */
using System;
using System.Security.Cryptography;
using System.Text;

namespace AltaVex
{
//! RSAとAES鍵準備などの静的なメソッドのクラス
    public class csZiplib2013
    {
//! 圧縮解凍バッファーサイズ
        public static int m_zipCodecBufferSizeDefault = ((1024) * 1024);//1MB

        /// <summary>
        /// Returns the UTF-8 bytes of targetString, not Shift_JIS bytes.
        /// </summary>
        private static byte[] UnicodeToShiftJisMemoryUTF8(string targetString)
        {
            System.Text.Encoding tbbbsjis = System.Text.Encoding.GetEncoding("utf-8");
            tbbbsjis.GetByteCount(targetString);
            byte[] real_outdata_buffer = tbbbsjis.GetBytes(targetString);
            return real_outdata_buffer;
        }

        //! AESの復号と暗号に必要な鍵の生成関数
        /*!
          \param key_word      鍵の原型
          \param vector_word   初期化ベクトルの原型
          \param out_key_word  長さ32の配列(key_wordから生成）
          \param out_vec_word  長さ16の配列(vector_wordから生成）
        */
        private static void EncryptFilerPrepareAESRijndael(string key_word, string vector_word, ref byte[] out_key_word, ref byte[] out_vec_word)
        {
            // The fixed sizes of 32 and 16 bytes fit a 256-bit AES key and a 128-bit block IV. The
            // Shift_JIS bytes of each word are copied in, cut at that size or followed by zeros;
            // for example, key_word "abc" fills 3 bytes and leaves 29 zero bytes.
            byte[] outa = new byte[32];
            byte[] outb = new byte[16];

            byte[] test = csSZlib.UnicodeToShiftJisMemory(key_word);
            byte[] test2 = csSZlib.UnicodeToShiftJisMemory(vector_word);

            int len0 = test.Length;
            if (len0 > outa.Length)
            {
                len0 = outa.Length;
            }
            int len1 = test2.Length;
            if (len1 > outb.Length)
            {
                len1 = outb.Length;
            }
            Buffer.BlockCopy(test, 0, outa, 0, len0);
            Buffer.BlockCopy(test2, 0, outb, 0, len1);
            out_key_word = outa;
            out_vec_word = outb;
        }
        public static string m_RSA_Publickey = null; ///< 自分の公開鍵
        public static string m_RSA_Privatekey = null; ///< 自分の秘密鍵
        /// <summary>
        /// Serves as the monitor object for lock in the key getter, the provider getter and both
        /// RSA conversion methods.
        /// </summary>
        protected static StringBuilder m_RSA_Locker = new StringBuilder("123ネコネコ");
        /// <summary>
        /// One provider shared by EncryptDataRSA and DecryptDataRSA, created on first use by
        /// GetRSACryptoServiceProviderSafe2.
        /// </summary>
        protected static RSACryptoServiceProvider m_RsaProvider = null;

//! RSA公開鍵、秘密鍵を返す
        public static bool EncryptFilerPrepareRSAGetKey(ref string publickey, ref string privatekey)
        {
            lock (m_RSA_Locker)
            {
                publickey = m_RSA_Publickey;
                privatekey = m_RSA_Privatekey;
            }
            bool flg = true;
            // A null public key means EncryptFilerPrepareRSA has not yet succeeded, which yields
            // false.
            if (publickey == null)
            {
                flg = false;
            }
            return flg;
        }

//! RSA機能を準備し、公開鍵、秘密鍵生成
        public static bool EncryptFilerPrepareRSA()
        {
            bool flg = false;
            try
            {
                // A new provider generates a fresh key pair. ToXmlString(false) exports only the
                // public parameters, and ToXmlString(true) includes the private ones too. If this
                // fails, the machine key store is tried; if both fail, false is returned and any
                // earlier keys stay.
                RSACryptoServiceProvider rsa = new RSACryptoServiceProvider();
                m_RSA_Publickey = rsa.ToXmlString(false);
                m_RSA_Privatekey = rsa.ToXmlString(true);
                flg = true;
            }
            catch (System.Exception)
            {
                try
                {
                    RSACryptoServiceProvider rsa = new RSACryptoServiceProvider(
                        new CspParameters { Flags = CspProviderFlags.UseMachineKeyStore });
                    m_RSA_Publickey = rsa.ToXmlString(false);
                    m_RSA_Privatekey = rsa.ToXmlString(true);
                    flg = true;
                }
                catch (System.Exception)
                {
                    // ignore
                }
            }
            return flg;
        }

//! RSAのgetプロバイダ
        public static RSACryptoServiceProvider GetRSACryptoServiceProviderSafe2()
        {
            lock (m_RSA_Locker)
            {
                // The provider is created once. Monitor locks are re-entrant, so callers already
                // holding m_RSA_Locker can call this method.
                if (m_RsaProvider == null)
                {
                    GC.Collect();
                    System.Threading.Thread.Sleep(100);
                    m_RsaProvider = new RSACryptoServiceProvider();
                }
                return m_RsaProvider;
            }
        }


//! RSAを使ったデータの暗号化
        public static string EncryptDataRSA(string str, string publicKey)
        {
            lock (m_RSA_Locker)
            {
                RSACryptoServiceProvider RSA = null;
                try
                {
                    RSA = GetRSACryptoServiceProviderSafe2();
                    if (RSA == null)
                    {
                        return null;
                    }
                }
                catch (System.Exception eee)
                {
                    eee.ToString();
                    return null;
                }

                // Importing the key changes the shared provider, so the whole body stays inside
                // the lock. Encrypt with false uses PKCS#1 v1.5 padding, so the UTF-8 input must
                // be at least 11 bytes shorter than the key modulus; otherwise Encrypt throws and
                // null is returned.
                RSA.FromXmlString(publicKey);
                //文字列をbyte型配列に変換する

                byte[] plaindata = System.Text.Encoding.UTF8.GetBytes(str);

                byte[] encryptdata = null;
                try
                {
                    encryptdata = RSA.Encrypt(plaindata, false);
                }
                catch (System.Exception eee)
                {
                    eee.ToString();
                    return null;
                }

                string encryptstr = null;

                try
                {
                    encryptstr = System.Convert.ToBase64String(encryptdata);
                }
                catch (System.Exception eee)
                {
                    eee.ToString();
                    return null;
                }

                return encryptstr;
            }
        }


//! RSAを使ったデータの復号
        public static string DecryptDataRSA(string str, string privateKey)
        {
            lock (m_RSA_Locker)
            {
                // An empty string returns null at once. A failure in provider creation, key
                // import, Base64 decoding, decryption or UTF-8 decoding also gives null, so null
                // does not say which step failed.
                if (str.Length == 0)
                {
                    return null;
                }

                RSACryptoServiceProvider RSA = null;

                try
                {
                    RSA = GetRSACryptoServiceProviderSafe2();
                    if (RSA == null)
                    {
                        return null;
                    }

                }
                catch (System.Exception eee)
                {
                    eee.ToString();
                    return null;
                }

                try
                {
                    RSA.FromXmlString(privateKey);
                }
                catch (System.Exception eee)
                {
                    eee.ToString();
                    return null;
                }

                byte[] byteplain = null;
                try
                {
                    byte[] dData = System.Convert.FromBase64String(str);
                    // Decrypt with false matches the PKCS#1 v1.5 padding that EncryptDataRSA uses.
                    // The private key must pair with the public key used there.
                    byteplain = RSA.Decrypt(dData, false);
                }
                catch (System.Exception eee)
                {
                    eee.ToString();
                    return null;
                }
                if (byteplain != null)
                {
                    string plain = null;
                    try
                    {
                        plain = System.Text.Encoding.UTF8.GetString(byteplain);
                    }
                    catch (System.Exception eee)
                    {
                        eee.ToString();
                        return null;
                    }
                    return plain;
                }
            }

            return null;
        }


    }//!< end of csZiplib2013クラス

}//!< end of namespace


//end of file
