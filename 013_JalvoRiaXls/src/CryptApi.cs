using System;

namespace JalvoRia.Xls
{
    /// <summary>
    /// パスワード付きブック (FILEPASS 0x002F) の暗号の解除
    /// </summary>
    internal class CryptApi
    {
        /// <summary>FILEPASS を読んで復号が有効になったかどうか (StreamDecrypt または XOR の準備で true)</summary>
        private bool isDecryptDone;

        /// <summary>
        /// ブックを開くパスワードを設定します (FILEPASS を読む前に XlsBookData が呼びます)
        /// </summary>
        internal void SetPassword(string password)
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// FILEPASS の内容を取り込みます
        /// </summary>
        /// <param name="type">wEncryptionType (0: XOR, 1: RC4)</param>
        /// <param name="data">レコードデータ</param>
        /// <param name="offset">wEncryptionType の次の位置</param>
        /// <param name="length">offset からの長さ</param>
        internal bool SetEncryptInfo(ushort type, byte[] data, int offset, int length)
        {
            throw new NotImplementedException();
        }

        /// <summary>パスワードが正しいかどうか</summary>
        internal bool CheckPassword()
        {
            throw new NotImplementedException();
        }

        /// <summary>XOR 難読化かどうか</summary>
        internal bool IsXOREncrypt()
        {
            throw new NotImplementedException();
        }

        /// <summary>ストリーム全体の復号用バッファを確保します</summary>
        internal void allocStream(uint size)
        {
            throw new NotImplementedException();
        }

        /// <summary>復号用バッファ (offset は 0 のみ使われます)</summary>
        internal byte[] pStrmp(uint offset)
        {
            throw new NotImplementedException();
        }

        /// <summary>バッファに読み込んだストリームを復号します</summary>
        internal void StreamDecrypt()
        {
            throw new NotImplementedException();
        }

        /// <summary>FILEPASS を読んで復号が有効になったかどうか</summary>
        internal bool IsDecryptDone()
        {
            return isDecryptDone;
        }

        /// <summary>
        /// 読み込んだレコードデータを復号します
        /// </summary>
        /// <param name="pos">レコードデータのストリーム内の位置</param>
        /// <param name="id">レコード番号</param>
        /// <param name="len">データの長さ</param>
        /// <param name="data">データ (その場で復号します)</param>
        internal void BiffRecDecrypt(uint pos, ushort id, ushort len, byte[] data)
        {
            throw new NotImplementedException();
        }
    }
}
