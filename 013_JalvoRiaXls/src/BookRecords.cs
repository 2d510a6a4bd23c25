using System;
using System.IO;

namespace JalvoRia.Xls
{
    /// <summary>
    /// XF クラス (0x00E0): セル書式
    /// </summary>
    /// <remarks>
    /// The 20 bytes as [MS-XLS] CellXF lays them out: ifnt, ifmt, the protection and parent word
    /// (fLocked, fHidden, fStyle, f123Prefix, ixfParent), the alignment word (alc, fWrap, alcV,
    /// fJustLast, trot), the indent and used-attribute word (cIndent, fShrinkToFit, iReadOrder,
    /// fAtr*), the border line styles, the left/right colours with grbitDiag, the top/bottom
    /// colours (16 bits, then a byte with the rest of icvDiag and dgDiag, and a byte with fls) and
    /// the pattern colours.
    /// </remarks>
    internal class XF : XlsBase
    {
        internal ushort ifnt;
        internal ushort ifmt;
        internal ushort info;
        internal ushort alignment;
        internal ushort attributes;
        internal ushort borderStyle;
        internal ushort borderColor;
        internal ushort borderColor2;
        internal byte diagonal;
        internal byte fill;
        internal ushort color;
        internal const byte RECORD_SIZE = 20;

        /// <summary>スタイルの XF (1) かセルの XF (0) か</summary>
        internal int fStyle
        {
            get { return (info >> 2) & 1; }
        }

        public XF() { }
        public XF(byte[] bytes, int index) { SetBytes(bytes, index); }
        public XF(ushort ifnt, ushort ifmt, ushort info, ushort alignment, ushort attributes,
            ushort borderStyle, ushort borderColor, ushort borderColor2, byte diagonal, byte fill, ushort color)
        {
            this.ifnt = ifnt;
            this.ifmt = ifmt;
            this.info = info;
            this.alignment = alignment;
            this.attributes = attributes;
            this.borderStyle = borderStyle;
            this.borderColor = borderColor;
            this.borderColor2 = borderColor2;
            this.diagonal = diagonal;
            this.fill = fill;
            this.color = color;
        }

        internal override byte[] GetBytes()
        {
            MemoryStream ms = new MemoryStream(RECORD_SIZE);
            BinaryWriter w = new BinaryWriter(ms);
            w.Write(ifnt); w.Write(ifmt); w.Write(info); w.Write(alignment); w.Write(attributes);
            w.Write(borderStyle); w.Write(borderColor); w.Write(borderColor2); w.Write(diagonal);
            w.Write(fill); w.Write(color);
            return ms.ToArray();
        }

        internal override bool SetBytes(byte[] bytes, int index)
        {
            base.SetBytes(bytes, index);
            ifnt = XlsBitConverter.ToUInt16(bytes, index);
            ifmt = XlsBitConverter.ToUInt16(bytes, index + 2);
            info = XlsBitConverter.ToUInt16(bytes, index + 4);
            alignment = XlsBitConverter.ToUInt16(bytes, index + 6);
            attributes = XlsBitConverter.ToUInt16(bytes, index + 8);
            borderStyle = XlsBitConverter.ToUInt16(bytes, index + 10);
            borderColor = XlsBitConverter.ToUInt16(bytes, index + 12);
            borderColor2 = XlsBitConverter.ToUInt16(bytes, index + 14);
            diagonal = bytes[index + 16];
            fill = bytes[index + 17];
            color = XlsBitConverter.ToUInt16(bytes, index + 18);
            return true;
        }

        internal void CopyTo(ref XF destination)
        {
            if (destination == null) destination = new XF();
            destination.SetBytes(GetBytes(), 0);
        }
    }

    /// <summary>
    /// BOUNDSHEET クラス (0x0085): シートの位置・種類・名前
    /// </summary>
    internal class BOUNDSHEET : XlsBase
    {
        /// <summary>シートの BOF の位置</summary>
        internal int lbPlyPos;
        /// <summary>表示状態 (下位バイト) と種類 (上位バイト)</summary>
        internal ushort grbit;
        internal byte cch;
        /// <summary>1: UTF-16, 0: 8 ビット</summary>
        internal byte flag;
        /// <summary>シート名の文字データ</summary>
        internal byte[] rgch;

        public BOUNDSHEET() { }
        public BOUNDSHEET(byte[] bytes) { SetBytes(bytes); }

        internal override byte[] GetBytes()
        {
            MemoryStream ms = new MemoryStream();
            BinaryWriter w = new BinaryWriter(ms);
            w.Write(lbPlyPos); w.Write(grbit); w.Write(cch); w.Write(flag);
            if (rgch != null) w.Write(rgch);
            return ms.ToArray();
        }

        internal override bool SetBytes(byte[] bytes, int index)
        {
            base.SetBytes(bytes, index);
            lbPlyPos = XlsBitConverter.ToInt32(bytes, index);
            grbit = XlsBitConverter.ToUInt16(bytes, index + 4);
            cch = bytes[index + 6];
            flag = bytes[index + 7];
            rgch = new byte[(flag & 0x01) != 0 ? cch * 2 : cch];
            Array.Copy(bytes, index + 8, rgch, 0, rgch.Length);
            return true;
        }
    }

    /// <summary>
    /// 読み込んだブックのシート一覧 (BOUNDSHEET の連結リスト)
    /// </summary>
    internal class XLBOUNDSHEET
    {
        /// <summary>シートの BOF の位置</summary>
        internal int lbPlyPos;
        internal ushort grbit;
        /// <summary>シート名の文字数</summary>
        internal byte len;
        internal string sheetName;
        internal XLBOUNDSHEET next;
        /// <summary>データ書込みフラグ</summary>
        internal bool isValidData;
        /// <summary>書込み位置</summary>
        internal uint offsetPos;
        /// <summary>使用範囲 (DIMENSIONS)</summary>
        internal int sx;
        internal int sy;
        internal int ex;
        internal int ey;
    }
}
