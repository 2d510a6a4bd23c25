using System;

namespace JalvoRia.Xls
{
    /// <summary>
    /// OfficeArtFBSE (BLIP ストアの項目、36 バイト)
    /// </summary>
    internal class FBSE : XlsBase
    {
        internal byte btWin32;
        internal byte btMacOS;
        internal byte[] rgbUid = new byte[16];
        internal ushort tag;
        internal uint size;
        internal uint cRef;

        public FBSE()
        {
            throw new NotImplementedException();
        }

        public FBSE(byte[] bytes, int index)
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
    }
}
