/*
 * Maps the BIFF8 cell records (blank, number, label, shared-string label, RK, multi-blank,
 * bool/error, formula and the formula's string result) to plain fields and back. Each SetBytes
 * first calls the base SetBytes and then reads fields at fixed offsets from index. Each GetBytes
 * writes the same bytes in the same order and widths with a BinaryWriter, so a record read and
 * written again keeps its field layout. Records with a variable tail clamp its length to the bytes
 * left in the array instead of relying on the count field alone. RK carries an RKREC for its
 * format index and value.
 */
using System;
using System.IO;

namespace JalvoRia.Xls
{
    /// <summary>
    /// BLANK クラス (0x0201)
    /// </summary>
    internal class BLANK : XlsBase
    {
        internal ushort rw;
        internal ushort col;
        internal short ixfe;
        /// <summary>
        /// Byte size of rw, col and ixfe (2 + 2 + 2), used in GetBytes as the starting capacity of
        /// the stream.
        /// </summary>
        internal const byte RECORD_SIZE = 6;

        public BLANK() { }
        public BLANK(byte[] bytes) { SetBytes(bytes); }
        public BLANK(ushort rw, ushort col, short ixfe)
        {
            this.rw = rw;
            this.col = col;
            this.ixfe = ixfe;
        }

        internal override byte[] GetBytes()
        {
            MemoryStream ms = new MemoryStream(RECORD_SIZE);
            BinaryWriter w = new BinaryWriter(ms);
            // Fields go out in the order SetBytes reads them: row, column, format index.
            w.Write(rw); w.Write(col); w.Write(ixfe);
            return ms.ToArray();
        }

        internal override bool SetBytes(byte[] bytes, int index)
        {
            base.SetBytes(bytes, index);
            rw = XlsBitConverter.ToUInt16(bytes, index);
            col = XlsBitConverter.ToUInt16(bytes, index + 2);
            ixfe = XlsBitConverter.ToInt16(bytes, index + 4);
            return true;
        }

        /// <summary>
        /// Calls the inherited WriteBack. BLANK changes none of its own fields here.
        /// </summary>
        internal void Update() { WriteBack(); }
    }

    /// <summary>
    /// NUMBER クラス (0x0203)
    /// </summary>
    internal class NUMBER : XlsBase
    {
        internal ushort rw;
        internal ushort col;
        internal short ixfe;
        internal double num;
        /// <summary>
        /// 2 + 2 + 2 bytes for rw, col and ixfe, plus 8 for the IEEE double, 14 in all.
        /// </summary>
        internal const byte RECORD_SIZE = 14;

        public NUMBER() { }
        public NUMBER(byte[] bytes) { SetBytes(bytes); }
        public NUMBER(ushort rw, ushort col, short ixfe, double num)
        {
            this.rw = rw;
            this.col = col;
            this.ixfe = ixfe;
            this.num = num;
        }

        internal override byte[] GetBytes()
        {
            MemoryStream ms = new MemoryStream(RECORD_SIZE);
            BinaryWriter w = new BinaryWriter(ms);
            w.Write(rw); w.Write(col); w.Write(ixfe); w.Write(num);
            return ms.ToArray();
        }

        internal override bool SetBytes(byte[] bytes, int index)
        {
            base.SetBytes(bytes, index);
            rw = XlsBitConverter.ToUInt16(bytes, index);
            col = XlsBitConverter.ToUInt16(bytes, index + 2);
            ixfe = XlsBitConverter.ToInt16(bytes, index + 4);
            // num fills bytes 6 to 13, right after the 6-byte cell header.
            num = BitConverter.ToDouble(bytes, index + 6);
            return true;
        }
    }

    /// <summary>
    /// LABEL クラス (0x0204)
    /// </summary>
    internal class LABEL : XlsBase
    {
        internal ushort rw;
        internal ushort col;
        internal short ixfe;
        internal ushort cch;
        /// <summary>
        /// オプションバイト (bit 0: UTF-16) と文字データ
        /// </summary>
        internal byte[] rgch;

        public LABEL() { }
        public LABEL(byte[] bytes) { SetBytes(bytes); }

        internal override byte[] GetBytes()
        {
            MemoryStream ms = new MemoryStream();
            BinaryWriter w = new BinaryWriter(ms);
            w.Write(rw); w.Write(col); w.Write(ixfe); w.Write(cch);
            if (rgch != null) w.Write(rgch);
            return ms.ToArray();
        }

        internal override bool SetBytes(byte[] bytes, int index)
        {
            base.SetBytes(bytes, index);
            rw = XlsBitConverter.ToUInt16(bytes, index);
            col = XlsBitConverter.ToUInt16(bytes, index + 2);
            ixfe = XlsBitConverter.ToInt16(bytes, index + 4);
            cch = XlsBitConverter.ToUInt16(bytes, index + 6);
            // Bit 0 of the option byte at offset 8 picks the width, so cch 4 gives 8 bytes of
            // UTF-16 or 4 bytes of 8-bit text.
            int size = (bytes[index + 8] & 0x01) != 0 ? cch * 2 : cch;
            // rgch keeps the option byte plus the text, hence size + 1, and is cut to what remains
            // from offset 8. GetBytes writes it straight after cch, which puts the option byte
            // back in its place.
            rgch = new byte[Math.Min(size + 1, bytes.Length - index - 8)];
            Array.Copy(bytes, index + 8, rgch, 0, rgch.Length);
            return true;
        }
    }

    /// <summary>
    /// LABELSST クラス (0x00FD)
    /// </summary>
    internal class LABELSST : XlsBase
    {
        internal ushort rw;
        internal ushort col;
        internal short ixfe;
        internal uint isst;
        /// <summary>
        /// 2 + 2 + 2 bytes of cell header plus the 4-byte index into the shared string table.
        /// </summary>
        internal const byte RECORD_SIZE = 10;

        public LABELSST() { }
        public LABELSST(byte[] bytes) { SetBytes(bytes); }
        public LABELSST(ushort rw, ushort col, short ixfe, uint isst)
        {
            this.rw = rw;
            this.col = col;
            this.ixfe = ixfe;
            this.isst = isst;
        }

        internal override byte[] GetBytes()
        {
            MemoryStream ms = new MemoryStream(RECORD_SIZE);
            BinaryWriter w = new BinaryWriter(ms);
            w.Write(rw); w.Write(col); w.Write(ixfe); w.Write(isst);
            return ms.ToArray();
        }

        internal override bool SetBytes(byte[] bytes, int index)
        {
            base.SetBytes(bytes, index);
            rw = XlsBitConverter.ToUInt16(bytes, index);
            col = XlsBitConverter.ToUInt16(bytes, index + 2);
            ixfe = XlsBitConverter.ToInt16(bytes, index + 4);
            isst = XlsBitConverter.ToUInt32(bytes, index + 6);
            return true;
        }
    }

    /// <summary>
    /// RkRec 構造 (書式番号と RK 値)
    /// </summary>
    internal class RKREC : XlsBase
    {
        internal short ixfe;
        internal int rk;
        /// <summary>
        /// 2 bytes of ixfe and 4 of the packed RK number. RK reads its tail through this class.
        /// </summary>
        internal const byte RECORD_SIZE = 6;

        public RKREC() { }
        public RKREC(byte[] bytes, int index) { SetBytes(bytes, index); }

        internal override byte[] GetBytes()
        {
            MemoryStream ms = new MemoryStream(RECORD_SIZE);
            BinaryWriter w = new BinaryWriter(ms);
            w.Write(ixfe); w.Write(rk);
            return ms.ToArray();
        }

        internal override bool SetBytes(byte[] bytes, int index)
        {
            base.SetBytes(bytes, index);
            ixfe = XlsBitConverter.ToInt16(bytes, index);
            rk = XlsBitConverter.ToInt32(bytes, index + 2);
            return true;
        }
    }

    /// <summary>
    /// RK クラス (0x027E)。MULRK (0x00BD) の先頭の行・列の読込みにも使います。
    /// </summary>
    internal class RK : XlsBase
    {
        internal ushort rw;
        internal ushort col;
        /// <summary>
        /// Starts as an empty RKREC, so GetBytes has something to write even when SetBytes found
        /// too few bytes.
        /// </summary>
        internal RKREC rkrec = new RKREC();
        /// <summary>
        /// rw and col take 4 bytes and the RKREC takes 6, 10 in all.
        /// </summary>
        internal const byte RECORD_SIZE = 10;

        public RK() { }
        public RK(byte[] bytes) { SetBytes(bytes); }
        public RK(ushort rw, ushort col, short ixfe, int rk)
        {
            this.rw = rw;
            this.col = col;
            this.rkrec.ixfe = ixfe;
            this.rkrec.rk = rk;
        }

        internal override byte[] GetBytes()
        {
            MemoryStream ms = new MemoryStream(RECORD_SIZE);
            BinaryWriter w = new BinaryWriter(ms);
            // The RKREC writes its own 6 bytes after the row and column.
            w.Write(rw); w.Write(col); w.Write(rkrec.GetBytes());
            return ms.ToArray();
        }

        internal override bool SetBytes(byte[] bytes, int index)
        {
            base.SetBytes(bytes, index);
            rw = XlsBitConverter.ToUInt16(bytes, index);
            col = XlsBitConverter.ToUInt16(bytes, index + 2);
            // The RKREC is read only when all 10 bytes exist from index. With fewer, rkrec keeps
            // its previous value, and only the row and column change.
            if (bytes.Length >= index + RECORD_SIZE)
            {
                rkrec = new RKREC(bytes, index + 4);
            }
            return true;
        }
    }

    /// <summary>
    /// MULBLANK クラス (0x00BE)
    /// </summary>
    internal class MULBLANK : XlsBase
    {
        internal ushort rw;
        internal ushort colFirst;
        /// <summary>
        /// 各セルの書式番号。最後の要素は終了列 (colLast) です。
        /// </summary>
        internal short[] rgixfe;

        public MULBLANK() { }
        public MULBLANK(byte[] bytes) { SetBytes(bytes); }

        internal override byte[] GetBytes()
        {
            MemoryStream ms = new MemoryStream();
            BinaryWriter w = new BinaryWriter(ms);
            w.Write(rw); w.Write(colFirst);
            if (rgixfe != null)
            {
                // Writes every entry, colLast included, so the output matches what SetBytes read.
                foreach (short xf in rgixfe) w.Write(xf);
            }
            return ms.ToArray();
        }

        internal override bool SetBytes(byte[] bytes, int index)
        {
            base.SetBytes(bytes, index);
            rw = XlsBitConverter.ToUInt16(bytes, index);
            colFirst = XlsBitConverter.ToUInt16(bytes, index + 2);
            // Everything after rw and colFirst is read as 16-bit values, so the last one is
            // colLast. For example, 12 bytes from index give (12 - 4) / 2 = 4 entries: three
            // format indices and colLast. Max keeps the length from going negative.
            rgixfe = new short[Math.Max(0, (bytes.Length - index - 4) / 2)];
            for (int i = 0; i < rgixfe.Length; i++)
            {
                rgixfe[i] = XlsBitConverter.ToInt16(bytes, index + 4 + i * 2);
            }
            return true;
        }
    }

    /// <summary>
    /// BOOLERR クラス (0x0205)
    /// </summary>
    internal class BOOLERR : XlsBase
    {
        internal ushort rw;
        internal ushort col;
        internal short ixfe;
        internal byte bBoolErr;
        internal byte fError;
        /// <summary>
        /// rw, col and ixfe (6 bytes), plus the value byte and the flag byte, 8 in all.
        /// </summary>
        internal const byte RECORD_SIZE = 8;

        public BOOLERR() { }
        public BOOLERR(byte[] bytes) { SetBytes(bytes); }

        internal override byte[] GetBytes()
        {
            MemoryStream ms = new MemoryStream(RECORD_SIZE);
            BinaryWriter w = new BinaryWriter(ms);
            w.Write(rw); w.Write(col); w.Write(ixfe); w.Write(bBoolErr); w.Write(fError);
            return ms.ToArray();
        }

        internal override bool SetBytes(byte[] bytes, int index)
        {
            base.SetBytes(bytes, index);
            rw = XlsBitConverter.ToUInt16(bytes, index);
            col = XlsBitConverter.ToUInt16(bytes, index + 2);
            ixfe = XlsBitConverter.ToInt16(bytes, index + 4);
            // fError tells whether bBoolErr holds a Boolean or an error code.
            bBoolErr = bytes[index + 6];
            fError = bytes[index + 7];
            return true;
        }
    }

    /// <summary>
    /// FORMULA クラス (0x0006)
    /// </summary>
    /// <remarks>
    /// The 22 fixed bytes are rw, col, ixfe, num (the cached result), grbit, chn and cce; the
    /// cce bytes of rgce follow.
    /// </remarks>
    internal class FORMULA : XlsBase
    {
        internal ushort rw;
        internal ushort col;
        internal short ixfe;
        internal double num;
        internal short grbit;
        internal int chn;
        internal short cce;
        internal byte[] rgce;
        /// <summary>
        /// Bytes before rgce: rw 2, col 2, ixfe 2, num 8, grbit 2, chn 4 and cce 2.
        /// </summary>
        internal const byte FIXED_SIZE = 22;

        public FORMULA() { }
        public FORMULA(byte[] bytes) { SetBytes(bytes); }

        internal override byte[] GetBytes()
        {
            MemoryStream ms = new MemoryStream();
            BinaryWriter w = new BinaryWriter(ms);
            w.Write(rw); w.Write(col); w.Write(ixfe); w.Write(num);
            w.Write(grbit); w.Write(chn); w.Write(cce);
            if (rgce != null) w.Write(rgce);
            return ms.ToArray();
        }

        internal override bool SetBytes(byte[] bytes, int index)
        {
            base.SetBytes(bytes, index);
            rw = XlsBitConverter.ToUInt16(bytes, index);
            col = XlsBitConverter.ToUInt16(bytes, index + 2);
            ixfe = XlsBitConverter.ToInt16(bytes, index + 4);
            num = BitConverter.ToDouble(bytes, index + 6);
            grbit = XlsBitConverter.ToInt16(bytes, index + 14);
            chn = XlsBitConverter.ToInt32(bytes, index + 16);
            cce = XlsBitConverter.ToInt16(bytes, index + 20);
            // Takes cce bytes of parsed formula, but no more than remain after the 22 fixed bytes
            // and never fewer than zero. For example, cce 10 with only 6 bytes left gives 6, and a
            // negative cce gives an empty array.
            rgce = new byte[Math.Max(0, Math.Min(cce, bytes.Length - index - FIXED_SIZE))];
            Array.Copy(bytes, index + FIXED_SIZE, rgce, 0, rgce.Length);
            return true;
        }
    }

    /// <summary>
    /// STRING クラス (0x0207): 数式の文字列の計算結果
    /// </summary>
    internal class STRING : XlsBase
    {
        internal ushort cch;
        internal byte grbit;
        /// <summary>
        /// オプションバイトと文字データ
        /// </summary>
        internal byte[] rgch;

        public STRING() { }
        public STRING(byte[] bytes, int index) { SetBytes(bytes, index); }

        internal override byte[] GetBytes()
        {
            MemoryStream ms = new MemoryStream();
            BinaryWriter w = new BinaryWriter(ms);
            // rgch already carries the option byte, so grbit is not written separately. The output
            // is cch followed by rgch.
            w.Write(cch);
            if (rgch != null) w.Write(rgch);
            return ms.ToArray();
        }

        internal override bool SetBytes(byte[] bytes, int index)
        {
            base.SetBytes(bytes, index);
            cch = XlsBitConverter.ToUInt16(bytes, index);
            grbit = bytes[index + 2];
            // Bit 0 of grbit picks the width, so cch 3 gives 6 bytes of UTF-16 or 3 bytes of 8-bit
            // text.
            int size = (grbit & 0x01) != 0 ? cch * 2 : cch;
            // Copying starts at offset 2, so rgch begins with the grbit byte itself (hence size +
            // 1) and is limited to the bytes left after cch.
            rgch = new byte[Math.Min(size + 1, bytes.Length - index - 2)];
            Array.Copy(bytes, index + 2, rgch, 0, rgch.Length);
            return true;
        }
    }
}
