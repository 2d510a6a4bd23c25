/*
 * Holds fixed-size OfficeArt drawing structures, each converting between its fields and a byte
 * layout. GetBytes writes the fields in declaration order. SetBytes first passes the input to the
 * base class, then returns false and leaves the fields unchanged when fewer than RECORD_SIZE bytes
 * remain after index. FDG and FSP hand their edited fields to WriteBack through Update, while
 * FSPGR only serializes.
 */
using System;
using System.IO;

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

        internal const int RECORD_SIZE = 24;

        /// <summary>
        /// Writes six 4-byte values, the FDGG first and then the single IDCL, giving exactly
        /// RECORD_SIZE bytes.
        /// </summary>
        internal override byte[] GetBytes()
        {
            MemoryStream ms = new MemoryStream(RECORD_SIZE);
            BinaryWriter w = new BinaryWriter(ms);
            w.Write(fdgg.spidMax); w.Write(fdgg.cidcl); w.Write(fdgg.cspSaved); w.Write(fdgg.cdgSaved);
            w.Write(fidcl.dgid); w.Write(fidcl.cspidCur);
            return ms.ToArray();
        }

        internal override bool SetBytes(byte[] bytes, int index)
        {
            base.SetBytes(bytes, index);
            // Offsets mirror GetBytes: the FDGG occupies index to index+15 and the IDCL index+16
            // to index+23.
            if (bytes == null || index < 0 || bytes.Length - index < RECORD_SIZE)
                return false;
            fdgg.spidMax = XlsBitConverter.ToUInt32(bytes, index);
            fdgg.cidcl = XlsBitConverter.ToUInt32(bytes, index + 4);
            fdgg.cspSaved = XlsBitConverter.ToUInt32(bytes, index + 8);
            fdgg.cdgSaved = XlsBitConverter.ToUInt32(bytes, index + 12);
            fidcl.dgid = XlsBitConverter.ToUInt32(bytes, index + 16);
            fidcl.cspidCur = XlsBitConverter.ToUInt32(bytes, index + 20);
            return true;
        }
    }

    /// <summary>
    /// OfficeArtFDG (描画の図形数と最後の図形番号、8 バイト)
    /// </summary>
    internal class FDG : XlsBase
    {
        internal uint csp;
        internal uint spidCur;

        internal const int RECORD_SIZE = 8;

        public FDG()
        {
        }

        /// <summary>
        /// The SetBytes result is discarded; with too few bytes the fields keep their default of 0.
        /// </summary>
        public FDG(byte[] bytes, int index)
        {
            SetBytes(bytes, index);
        }

        internal override byte[] GetBytes()
        {
            byte[] bytes = new byte[RECORD_SIZE];
            // csp goes in bytes 0-3 and spidCur in bytes 4-7.
            Array.Copy(BitConverter.GetBytes(csp), 0, bytes, 0, 4);
            Array.Copy(BitConverter.GetBytes(spidCur), 0, bytes, 4, 4);
            return bytes;
        }

        internal override bool SetBytes(byte[] bytes, int index)
        {
            base.SetBytes(bytes, index);
            if (bytes == null || index < 0 || bytes.Length - index < RECORD_SIZE)
                return false;
            csp = XlsBitConverter.ToUInt32(bytes, index);
            spidCur = XlsBitConverter.ToUInt32(bytes, index + 4);
            return true;
        }

        /// <summary>
        /// After csp or spidCur change, this hands the record to WriteBack.
        /// </summary>
        internal void Update()
        {
            WriteBack();
        }
    }

    /// <summary>
    /// OfficeArtFSP (図形番号とフラグ、8 バイト)
    /// </summary>
    internal class FSP : XlsBase
    {
        internal uint spid;
        internal uint grfPersistent;

        internal const int RECORD_SIZE = 8;

        internal override byte[] GetBytes()
        {
            byte[] bytes = new byte[RECORD_SIZE];
            // spid goes in bytes 0-3 and grfPersistent in bytes 4-7.
            Array.Copy(BitConverter.GetBytes(spid), 0, bytes, 0, 4);
            Array.Copy(BitConverter.GetBytes(grfPersistent), 0, bytes, 4, 4);
            return bytes;
        }

        internal override bool SetBytes(byte[] bytes, int index)
        {
            base.SetBytes(bytes, index);
            if (bytes == null || index < 0 || bytes.Length - index < RECORD_SIZE)
                return false;
            spid = XlsBitConverter.ToUInt32(bytes, index);
            grfPersistent = XlsBitConverter.ToUInt32(bytes, index + 4);
            return true;
        }

        /// <summary>
        /// After spid or grfPersistent change, this hands the record to WriteBack.
        /// </summary>
        internal void Update()
        {
            WriteBack();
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

        /// <summary>
        /// Writes left, top, right and bottom as signed 4-byte values, 16 bytes in all.
        /// </summary>
        internal override byte[] GetBytes()
        {
            byte[] bytes = new byte[16];
            Array.Copy(BitConverter.GetBytes(xLeft), 0, bytes, 0, 4);
            Array.Copy(BitConverter.GetBytes(yTop), 0, bytes, 4, 4);
            Array.Copy(BitConverter.GetBytes(xRight), 0, bytes, 8, 4);
            Array.Copy(BitConverter.GetBytes(yBottom), 0, bytes, 12, 4);
            return bytes;
        }
    }
}
