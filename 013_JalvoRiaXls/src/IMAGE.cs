using System;

namespace JalvoRia.Xls
{
    /// <summary>
    /// BLIP ストアの画像 (FBSE と BLIP)
    /// </summary>
    internal class IMAGE : XlsBase
    {
        /// <summary>
        /// BLIP の識別情報
        /// </summary>
        internal class BlipId
        {
            internal byte[] rgbUid = new byte[16];
            internal byte xtag;
        }

        internal FBSE fbse;
        internal MSOFBH blipHdr;
        internal BlipId blipID;
        /// <summary>メタファイルの場合のヘッダーと圧縮データ</summary>
        internal EMF_HEADER emfHeader;
        /// <summary>画像データ (PNG, JPEG など)</summary>
        internal byte[] img;

        public IMAGE()
        {
            throw new NotImplementedException();
        }

        public IMAGE(byte[] bytes, int index)
        {
            throw new NotImplementedException();
        }

        internal override byte[] GetBytes()
        {
            throw new NotImplementedException();
        }

        internal override bool SetBytes(byte[] bytes, int index)
        {
            throw new NotImplementedException();
        }

        internal void Update()
        {
            throw new NotImplementedException();
        }
    }
}
