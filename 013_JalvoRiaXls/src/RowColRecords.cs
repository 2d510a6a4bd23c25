/*
 * Models the fixed-size BIFF8 records that describe a worksheet's rows, columns, used range,
 * merged areas and default sizes. Each class reads its fields with SetBytes from a record body
 * starting at index, after passing the buffer to the base class. Most GetBytes methods build a
 * fresh body of RECORD_SIZE bytes by writing the same fields in the same order with a
 * BinaryWriter, which always writes little-endian as BIFF8 expects. Where present, Update calls
 * the base WriteBack, and the CopyTo methods copy field values into an instance the caller already
 * holds.
 */
using System;
using System.IO;

namespace JalvoRia.Xls
{
    /// <summary>
    /// ROW クラス (0x0208)
    /// </summary>
    /// <remarks>grbit holds the outline, hidden and custom-height bits; the low 12 bits of ixfe are the row's XF.</remarks>
    internal class ROW : XlsBase
    {
        internal ushort rw;
        internal ushort colMic;
        internal ushort colMac;
        /// <summary>
        /// Row height in twips (1/20 point), so 300 means 15 pt.
        /// </summary>
        internal short miyRw;
        internal ushort irwMac;
        internal ushort reserved;
        internal short grbit;
        internal short ixfe;
        internal const byte RECORD_SIZE = 16;

        public ROW() { }
        public ROW(byte[] bytes) { SetBytes(bytes); }
        public ROW(ushort rw, ushort colMic, ushort colMac, short miyRw, ushort irwMac, ushort reserved, short grbit, short ixfe)
        {
            this.rw = rw;
            this.colMic = colMic;
            this.colMac = colMac;
            this.miyRw = miyRw;
            this.irwMac = irwMac;
            this.reserved = reserved;
            this.grbit = grbit;
            this.ixfe = ixfe;
        }

        /// <summary>
        /// Eight 2-byte fields in declaration order make exactly the 16 bytes of RECORD_SIZE.
        /// </summary>
        internal override byte[] GetBytes()
        {
            MemoryStream ms = new MemoryStream(RECORD_SIZE);
            BinaryWriter w = new BinaryWriter(ms);
            w.Write(rw); w.Write(colMic); w.Write(colMac); w.Write(miyRw);
            w.Write(irwMac); w.Write(reserved); w.Write(grbit); w.Write(ixfe);
            return ms.ToArray();
        }

        /// <summary>
        /// Reads all 16 bytes from index without a length check, so the caller must supply a whole
        /// record body.
        /// </summary>
        internal override bool SetBytes(byte[] bytes, int index)
        {
            base.SetBytes(bytes, index);
            rw = XlsBitConverter.ToUInt16(bytes, index);
            colMic = XlsBitConverter.ToUInt16(bytes, index + 2);
            colMac = XlsBitConverter.ToUInt16(bytes, index + 4);
            miyRw = XlsBitConverter.ToInt16(bytes, index + 6);
            irwMac = XlsBitConverter.ToUInt16(bytes, index + 8);
            reserved = XlsBitConverter.ToUInt16(bytes, index + 10);
            grbit = XlsBitConverter.ToInt16(bytes, index + 12);
            ixfe = XlsBitConverter.ToInt16(bytes, index + 14);
            return true;
        }

        internal void Update() { WriteBack(); }
    }

    /// <summary>
    /// COLINFO クラス (0x007D)
    /// </summary>
    internal class COLINFO : XlsBase
    {
        /// <summary>
        /// colFirst to colLast is an inclusive range of columns that share these settings.
        /// </summary>
        internal ushort colFirst;
        internal ushort colLast;
        /// <summary>
        /// Width in 1/256 of a character width, so 2560 is 10 characters.
        /// </summary>
        internal ushort coldx;
        internal short ixfe;
        internal ushort grbit;
        internal ushort rsv;
        internal const byte RECORD_SIZE = 12;

        public COLINFO() { }
        public COLINFO(byte[] bytes) { SetBytes(bytes); }

        internal override byte[] GetBytes()
        {
            MemoryStream ms = new MemoryStream(RECORD_SIZE);
            BinaryWriter w = new BinaryWriter(ms);
            w.Write(colFirst); w.Write(colLast); w.Write(coldx);
            w.Write(ixfe); w.Write(grbit); w.Write(rsv);
            return ms.ToArray();
        }

        internal override bool SetBytes(byte[] bytes, int index)
        {
            base.SetBytes(bytes, index);
            colFirst = XlsBitConverter.ToUInt16(bytes, index);
            colLast = XlsBitConverter.ToUInt16(bytes, index + 2);
            coldx = XlsBitConverter.ToUInt16(bytes, index + 4);
            ixfe = XlsBitConverter.ToInt16(bytes, index + 6);
            grbit = XlsBitConverter.ToUInt16(bytes, index + 8);
            // The last 2 bytes are read only when the buffer holds a full 12 bytes from index; a
            // 10-byte body (bytes.Length 10 at index 0) leaves rsv 0, though GetBytes still always
            // writes 12 bytes.
            rsv = bytes.Length >= index + RECORD_SIZE ? XlsBitConverter.ToUInt16(bytes, index + 10) : (ushort)0;
            return true;
        }

        internal void Update() { WriteBack(); }
    }

    /// <summary>
    /// DIMENSIONS クラス (0x0200): 使用範囲
    /// </summary>
    internal class DIMENSIONS : XlsBase
    {
        /// <summary>先頭行</summary>
        internal int rwMix;
        /// <summary>最終行 + 1</summary>
        internal int rwMac;
        internal ushort colMic;
        /// <summary>最終列 + 1</summary>
        internal ushort colMac;
        internal const byte RECORD_SIZE = 14;

        public DIMENSIONS() { }
        public DIMENSIONS(byte[] bytes) { SetBytes(bytes); }

        internal override byte[] GetBytes()
        {
            MemoryStream ms = new MemoryStream(RECORD_SIZE);
            BinaryWriter w = new BinaryWriter(ms);
            // The trailing ushort fills the 2 reserved bytes, giving the 14 bytes of RECORD_SIZE;
            // SetBytes does not read them.
            w.Write(rwMix); w.Write(rwMac); w.Write(colMic); w.Write(colMac); w.Write((ushort)0);
            return ms.ToArray();
        }

        internal override bool SetBytes(byte[] bytes, int index)
        {
            base.SetBytes(bytes, index);
            // Rows are 32-bit here and columns 16-bit: a used range of A1:C5 reads as rwMix 0,
            // rwMac 5, colMic 0, colMac 3.
            rwMix = XlsBitConverter.ToInt32(bytes, index);
            rwMac = XlsBitConverter.ToInt32(bytes, index + 4);
            colMic = XlsBitConverter.ToUInt16(bytes, index + 8);
            colMac = XlsBitConverter.ToUInt16(bytes, index + 10);
            return true;
        }
    }

    /// <summary>
    /// 結合セルの範囲 (MERGEDCELLS 0x00E5 の Ref8 ひとつ)
    /// </summary>
    internal class MERGECELL : XlsBase
    {
        internal ushort sy;
        internal ushort ey;
        internal ushort sx;
        internal ushort ex;
        internal const byte RECORD_SIZE = 8;

        public MERGECELL() { }
        public MERGECELL(byte[] bytes) { SetBytes(bytes); }

        internal override byte[] GetBytes()
        {
            MemoryStream ms = new MemoryStream(RECORD_SIZE);
            BinaryWriter w = new BinaryWriter(ms);
            w.Write(sy); w.Write(ey); w.Write(sx); w.Write(ex);
            return ms.ToArray();
        }

        internal override bool SetBytes(byte[] bytes, int index)
        {
            base.SetBytes(bytes, index);
            // The four words at offsets 0, 2, 4 and 6 follow the Ref8 order of first row, last
            // row, first column and last column.
            sy = XlsBitConverter.ToUInt16(bytes, index);
            ey = XlsBitConverter.ToUInt16(bytes, index + 2);
            sx = XlsBitConverter.ToUInt16(bytes, index + 4);
            ex = XlsBitConverter.ToUInt16(bytes, index + 6);
            return true;
        }

        internal void Update() { WriteBack(); }

        /// <summary>
        /// The destination must already exist; only the four values are copied, and the reference
        /// passed by ref is not replaced.
        /// </summary>
        internal void CopyTo(ref MERGECELL destination)
        {
            destination.sy = sy;
            destination.ey = ey;
            destination.sx = sx;
            destination.ex = ex;
        }
    }

    /// <summary>
    /// DEFAULTROWHEIGHT クラス (0x0225)
    /// </summary>
    internal class DEFAULTROWHEIGHT : XlsBase
    {
        internal short grbit;
        /// <summary>
        /// Default row height in twips, the same unit as ROW.miyRw.
        /// </summary>
        internal ushort miyRw;
        internal const byte RECORD_SIZE = 4;

        internal override byte[] GetBytes()
        {
            MemoryStream ms = new MemoryStream(RECORD_SIZE);
            BinaryWriter w = new BinaryWriter(ms);
            w.Write(grbit); w.Write(miyRw);
            return ms.ToArray();
        }

        internal override bool SetBytes(byte[] bytes, int index)
        {
            base.SetBytes(bytes, index);
            grbit = XlsBitConverter.ToInt16(bytes, index);
            miyRw = XlsBitConverter.ToUInt16(bytes, index + 2);
            return true;
        }

        internal void CopyTo(ref DEFAULTROWHEIGHT destination)
        {
            destination.grbit = grbit;
            destination.miyRw = miyRw;
        }
    }

    /// <summary>
    /// DEFCOLWIDTH クラス (0x0055)
    /// </summary>
    internal class DEFCOLWIDTH : XlsBase
    {
        /// <summary>
        /// A new instance holds 8 characters until SetBytes reads a record.
        /// </summary>
        internal ushort cchdefColWidth = 8;
        internal const byte RECORD_SIZE = 2;

        internal override byte[] GetBytes()
        {
            // The 2-byte body is just the width; BitConverter uses the machine's byte order, which
            // is little-endian on the usual platforms.
            return BitConverter.GetBytes(cchdefColWidth);
        }

        internal override bool SetBytes(byte[] bytes, int index)
        {
            base.SetBytes(bytes, index);
            cchdefColWidth = XlsBitConverter.ToUInt16(bytes, index);
            return true;
        }

        internal void CopyTo(ref DEFCOLWIDTH destination)
        {
            destination.cchdefColWidth = cchdefColWidth;
        }
    }

    /// <summary>
    /// GCW クラス (0x00AB): 標準幅の列のビット表
    /// </summary>
    internal class GCW : XlsBase
    {
        internal ushort cb = 32;
        /// <summary>
        /// 32 bytes give 256 bits, one for each column of a BIFF8 sheet.
        /// </summary>
        internal byte[] grbitGCW = new byte[32];
        internal const byte RECORD_SIZE = 34;

        internal override byte[] GetBytes()
        {
            MemoryStream ms = new MemoryStream(RECORD_SIZE);
            BinaryWriter w = new BinaryWriter(ms);
            // All 32 bytes are written, whatever value cb holds.
            w.Write(cb); w.Write(grbitGCW, 0, 32);
            return ms.ToArray();
        }

        internal override bool SetBytes(byte[] bytes, int index)
        {
            base.SetBytes(bytes, index);
            cb = XlsBitConverter.ToUInt16(bytes, index);
            grbitGCW = new byte[32];
            // Copies at most 32 bytes, and fewer when the buffer is short: with 20 bytes left
            // after cb, it copies 20 and leaves bytes 20 to 31 at zero.
            Array.Copy(bytes, index + 2, grbitGCW, 0, Math.Min(32, bytes.Length - index - 2));
            return true;
        }

        internal void CopyTo(ref GCW destination)
        {
            destination.cb = cb;
            // The array is cloned so the two instances do not share one bit table.
            destination.grbitGCW = (byte[])grbitGCW.Clone();
        }
    }
}
