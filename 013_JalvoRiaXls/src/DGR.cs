using System;

namespace JalvoRia.Xls
{
    /// <summary>
    /// OfficeArtFDGGBlock の先頭 (OfficeArtFDGG と OfficeArtIDCL ひとつ、24 バイト)
    /// </summary>
    internal class DGR : XlsBase
    {
        /// <summary>OfficeArtFDGG</summary>
        internal class FDGG
        {
            internal uint spidMax;
            internal uint cidcl;
            internal uint cspSaved;
            internal uint cdgSaved;
        }

        /// <summary>OfficeArtIDCL</summary>
        internal class FIDCL
        {
            internal uint dgid;
            internal uint cspidCur;
        }

        internal FDGG fdgg = new FDGG();
        internal FIDCL fidcl = new FIDCL();

        internal override byte[] GetBytes()
        {
            throw new NotImplementedException();
        }

        internal override bool SetBytes(byte[] bytes, int index)
        {
            throw new NotImplementedException();
        }
    }

    /// <summary>
    /// OfficeArtFDG (描画の図形数と最後の図形番号、8 バイト)
    /// </summary>
    internal class FDG : XlsBase
    {
        internal uint csp;
        internal uint spidCur;

        public FDG()
        {
        }

        public FDG(byte[] bytes, int index)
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

    /// <summary>
    /// OfficeArtFSP (図形番号とフラグ、8 バイト)
    /// </summary>
    internal class FSP : XlsBase
    {
        internal uint spid;
        internal uint grfPersistent;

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

    /// <summary>
    /// OfficeArtFSPGR (グループの座標、16 バイト)
    /// </summary>
    internal class FSPGR : XlsBase
    {
        internal int xLeft;
        internal int yTop;
        internal int xRight;
        internal int yBottom;

        internal override byte[] GetBytes()
        {
            throw new NotImplementedException();
        }
    }
}
