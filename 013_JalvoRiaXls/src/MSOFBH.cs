using System;

namespace JalvoRia.Xls
{
    /// <summary>
    /// OfficeArtRecordHeader (8 バイト: ver/inst、fbt、cbLength)
    /// </summary>
    internal class MSOFBH : XlsBase
    {
        internal uint ver;
        internal uint inst;
        internal uint fbt;
        internal uint cbLength;

        public MSOFBH()
        {
            throw new NotImplementedException();
        }

        public MSOFBH(byte[] bytes)
        {
            throw new NotImplementedException();
        }

        public MSOFBH(byte[] bytes, int index)
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// 読み込んだデータ全体 (ヘッダーを書き戻したもの) を返します
        /// </summary>
        internal override byte[] GetBytes()
        {
            throw new NotImplementedException();
        }

        internal override bool SetBytes(byte[] bytes)
        {
            throw new NotImplementedException();
        }

        internal override bool SetBytes(byte[] bytes, int index)
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// ヘッダーを読み込み元のデータに書き戻します
        /// </summary>
        internal void Update()
        {
            throw new NotImplementedException();
        }
    }
}
