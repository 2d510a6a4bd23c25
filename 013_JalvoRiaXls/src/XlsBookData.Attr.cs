/*
 * Manages a workbook's cell formats (XF), fonts, number formats and palette. Lookups read the XF,
 * FONT, FORMAT and PALETTE record lists, decoding XF and FONT data into cached lists on first use.
 * GetXfor, GetFontNo and GetFmtNo look for an existing record that matches and return its number.
 * If none matches, they append a new record and return the new number. The caches must stay in
 * step with the record lists, so appends either add to the cache or clear it.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Text;
using JalvoRia.VBReport8;

namespace JalvoRia.Xls
{
    /// <summary>
    /// セル書式 (XF)、フォント、表示形式、パレットの表
    /// </summary>
    internal partial class XlsBookData
    {
        /// <summary>BIFF8 で使える XF の最大数</summary>
        private const int MAX_XF = 4050;

        /// <summary>
        /// 組込みの表示形式 ([MS-XLS] 2.4.126 の番号)
        /// </summary>
        private static readonly Dictionary<int, string> builtInFormats = new Dictionary<int, string>
        {
            { 0, "General" }, { 1, "0" }, { 2, "0.00" }, { 3, "#,##0" }, { 4, "#,##0.00" },
            { 5, "\"¥\"#,##0;\"¥\"\\-#,##0" }, { 6, "\"¥\"#,##0;[Red]\"¥\"\\-#,##0" },
            { 7, "\"¥\"#,##0.00;\"¥\"\\-#,##0.00" }, { 8, "\"¥\"#,##0.00;[Red]\"¥\"\\-#,##0.00" },
            { 9, "0%" }, { 10, "0.00%" }, { 11, "0.00E+00" }, { 12, "# ?/?" }, { 13, "# ??/??" },
            { 14, "yyyy/m/d" }, { 15, "d-mmm-yy" }, { 16, "d-mmm" }, { 17, "mmm-yy" }, { 18, "h:mm AM/PM" },
            { 19, "h:mm:ss AM/PM" }, { 20, "h:mm" }, { 21, "h:mm:ss" }, { 22, "yyyy/m/d h:mm" },
            { 37, "#,##0 ;(#,##0)" }, { 38, "#,##0 ;[Red](#,##0)" }, { 39, "#,##0.00 ;(#,##0.00)" },
            { 40, "#,##0.00 ;[Red](#,##0.00)" }, { 45, "mm:ss" }, { 46, "[h]:mm:ss" }, { 47, "mm:ss.0" },
            { 48, "##0.0E+0" }, { 49, "@" },
        };

        /// <summary>
        /// 既定のパレット (色番号 0 から 63)
        /// </summary>
        private static readonly int[] defaultPalette =
        {
            0x000000, 0xFFFFFF, 0xFF0000, 0x00FF00, 0x0000FF, 0xFFFF00, 0xFF00FF, 0x00FFFF,
            0x000000, 0xFFFFFF, 0xFF0000, 0x00FF00, 0x0000FF, 0xFFFF00, 0xFF00FF, 0x00FFFF,
            0x800000, 0x008000, 0x000080, 0x808000, 0x800080, 0x008080, 0xC0C0C0, 0x808080,
            0x9999FF, 0x993366, 0xFFFFCC, 0xCCFFFF, 0x660066, 0xFF8080, 0x0066CC, 0xCCCCFF,
            0x000080, 0xFF00FF, 0xFFFF00, 0x00FFFF, 0x800080, 0x800000, 0x008080, 0x0000FF,
            0x00CCFF, 0xCCFFFF, 0xCCFFCC, 0xFFFF99, 0x99CCFF, 0xFF99CC, 0xCC99FF, 0xFFCC99,
            0x3366FF, 0x33CCCC, 0x99CC00, 0xFFCC00, 0xFF9900, 0xFF6600, 0x666699, 0x969696,
            0x003366, 0x339966, 0x003300, 0x333300, 0x993300, 0x993366, 0x333399, 0x333333,
        };

        #region XF

        /// <summary>
        /// XF の内容を返します (範囲外は null)
        /// </summary>
        internal CELLATTR GetXfPtr(int xfno)
        {
            FillCellAttrs();
            if (xfno < 0 || xfno >= cellAttrs.Count) return null;
            return cellAttrs[xfno];
        }

        private void FillCellAttrs()
        {
            // The cache is filled only while it is empty. GetXfor later keeps it aligned with the
            // XF list by adding each appended XF to both.
            if (cellAttrs.Count != 0) return;
            for (XlsListNode node = xf.firstNode; node != null; node = node.nextNode)
            {
                cellAttrs.Add(XlsSheetData.SetXfToAttr(node.data));
            }
        }

        /// <summary>
        /// baseAttr に cellAttr の設定された (-1 でない) 項目を重ねた書式の XF 番号を返します。
        /// 同じ XF がなければ追加します。
        /// </summary>
        /// <param name="baseAttr">元の書式</param>
        /// <param name="cellAttr">設定する項目</param>
        /// <param name="isOr">false: 元の書式の罫線を引き継ぎません</param>
        /// <returns>XF 番号 (負の値はエラー)</returns>
        internal int GetXfor(ref CELLATTR baseAttr, ref CELLATTR cellAttr, bool isOr)
        {
            // Because baseAttr is passed by ref, the caller's null variable is replaced by XF 15,
            // or by a new CELLATTR if XF 15 does not exist.
            if (baseAttr == null) baseAttr = GetXfPtr(15) ?? new CELLATTR();
            // The base is cloned so the merge never changes the caller's CELLATTR or a cached XF.
            CELLATTR a = baseAttr.Clone();
            CELLATTR c = cellAttr ?? new CELLATTR();
            a.ifnt = Pick(a.ifnt, c.ifnt);
            a.ifmt = Pick(a.ifmt, c.ifmt);
            a.alc = Pick(a.alc, c.alc);
            a.fWrap = Pick(a.fWrap, c.fWrap);
            a.alcV = Pick(a.alcV, c.alcV);
            a.trot = Pick(a.trot, c.trot);
            a.cIndent = Pick(a.cIndent, c.cIndent);
            a.fShrinkToFit = Pick(a.fShrinkToFit, c.fShrinkToFit);
            a.fMergeCell = Pick(a.fMergeCell, c.fMergeCell);
            // Border styles go through PickLine, so 0xFF can remove a line. For example, base
            // dgTop 2 with setting 0xFF gives 0, and setting -1 keeps 2.
            a.dgTop = PickLine(a.dgTop, c.dgTop);
            a.dgBottom = PickLine(a.dgBottom, c.dgBottom);
            a.dgLeft = PickLine(a.dgLeft, c.dgLeft);
            a.dgRight = PickLine(a.dgRight, c.dgRight);
            a.dgDiag = PickLine(a.dgDiag, c.dgDiag);
            a.icvTop = Pick(a.icvTop, c.icvTop);
            a.icvBottom = Pick(a.icvBottom, c.icvBottom);
            a.icvLeft = Pick(a.icvLeft, c.icvLeft);
            a.icvRight = Pick(a.icvRight, c.icvRight);
            a.icvDiag = Pick(a.icvDiag, c.icvDiag);
            a.grbitDiag = Pick(a.grbitDiag, c.grbitDiag);
            a.fls = Pick(a.fls, c.fls);
            a.icvFore = Pick(a.icvFore, c.icvFore);
            a.icvBack = Pick(a.icvBack, c.icvBack);
            a.fLocked = Pick(a.fLocked, c.fLocked);
            a.fHidden = Pick(a.fHidden, c.fHidden);

            byte[] bytes = AttrToXf(a);
            int no = 0;
            for (XlsListNode node = xf.firstNode; node != null; node = node.nextNode, no++)
            {
                // Only cell XFs (fStyle clear) are shared.
                if ((XlsBitConverter.ToUInt16(node.data, 4) & 0x0004) == 0 && XlsShared.ArrayEquals(node.data, bytes, 20))
                {
                    return no;
                }
            }
            // At the 4050 XF limit, no record is added and a negative error number is returned.
            if (xf.dataCount >= MAX_XF) return -(int)ErrorNo.WriteFailed;
            // The cache must be filled before the Add below. Otherwise an empty cache would get
            // only this one entry, and FillCellAttrs would then skip filling, leaving cache
            // positions out of step with XF numbers.
            FillCellAttrs();
            xf.Append((short)FileFormat.RecName.XF, 20, bytes);
            cellAttrs.Add(XlsSheetData.SetXfToAttr(bytes));
            return xf.dataCount - 1;
        }

        private static short Pick(short value, short setting)
        {
            return setting == -1 ? value : setting;
        }

        /// <summary>
        /// 罫線の種類 (0xFF は「線なし」)
        /// </summary>
        private static short PickLine(short value, short setting)
        {
            if (setting == -1) return value;
            return setting == 0xFF ? (short)0 : setting;
        }

        /// <summary>
        /// CELLATTR を XF レコードのデータ (20 バイト) にします (XlsSheetData.SetXfToAttr の逆)
        /// </summary>
        private static byte[] AttrToXf(CELLATTR a)
        {
            // Horizontal alignments above 7 are stored as 7 with the justify-last bit set. For
            // example, alc 8 is stored as alc 7 with bit 7 of that word on.
            int alc = a.alc;
            int justLast = 0;
            if (alc > 7) { alc = 7; justLast = 1; }
            int trot = a.trot;
            // Degrees below zero are stored as 91 to 180.
            if (trot < 0 && trot >= -90) trot = 90 - trot;
            int icvFore = a.icvFore, icvBack = a.icvBack;
            // For fill pattern 1, the foreground and background colour indexes are written in
            // swapped positions.
            if (a.fls == 1)
            {
                int work = icvFore;
                icvFore = icvBack;
                icvBack = work;
            }
            MemoryStream ms = new MemoryStream(20);
            BinaryWriter w = new BinaryWriter(ms);
            // The 20 bytes are: font, format, protection, alignment and rotation, indent and
            // flags, four border styles, left and right colours with diagonal flags, a 32-bit word
            // with top, bottom and diagonal data and pattern, and the two fill colours.
            w.Write((ushort)a.ifnt);
            w.Write((ushort)a.ifmt);
            w.Write((ushort)((a.fLocked & 1) | ((a.fHidden & 1) << 1)));
            w.Write((ushort)((alc & 7) | ((a.fWrap & 1) << 3) | ((a.alcV & 7) << 4) | (justLast << 7) | ((trot & 0xFF) << 8)));
            // 0xFC00 sets the six highest bits of this word for every XF built here.
            w.Write((ushort)((a.cIndent & 0x0F) | ((a.fShrinkToFit & 1) << 4) | ((a.fMergeCell & 1) << 5) | 0xFC00));
            w.Write((ushort)((a.dgLeft & 0x0F) | ((a.dgRight & 0x0F) << 4) | ((a.dgTop & 0x0F) << 8) | ((a.dgBottom & 0x0F) << 12)));
            w.Write((ushort)((a.icvLeft & 0x7F) | ((a.icvRight & 0x7F) << 7) | ((a.grbitDiag & 3) << 14)));
            w.Write((uint)((a.icvTop & 0x7F) | ((a.icvBottom & 0x7F) << 7) | ((a.icvDiag & 0x7F) << 14) | ((a.dgDiag & 0x0F) << 21) | ((a.fls & 0x3F) << 26)));
            w.Write((ushort)((icvFore & 0x7F) | ((icvBack & 0x7F) << 7)));
            return ms.ToArray();
        }

        /// <summary>
        /// XF の書式の項目を返します
        /// </summary>
        internal int GetAttrDetails(int xfno, AttrType attrType, ref int detail)
        {
            CELLATTR attr = GetXfPtr(xfno);
            if (attr == null) return -1;
            // Only AttrType.Format is answered. Any other type, or an unknown XF, returns -1 and
            // leaves detail unchanged.
            switch (attrType)
            {
                case AttrType.Format:
                    detail = attr.ifmt;
                    return 0;
            }
            return -1;
        }

        /// <summary>
        /// XF、表示形式、フォントの数を返します
        /// </summary>
        internal void GetAttrCount(ref int attr, ref int format, ref int font)
        {
            attr = xf.dataCount;
            format = fmt.dataCount;
            font = this.font.dataCount;
        }

        #endregion

        #region Font

        private void FillFontInfos()
        {
            // The cache is rebuilt whenever its count differs from the FONT list count. Code that
            // changes a record without changing that count must clear it, as SetDefaultFont does.
            if (fontInfos.Count == font.dataCount) return;
            fontInfos.Clear();
            for (XlsListNode node = font.firstNode; node != null; node = node.nextNode)
            {
                byte[] b = node.data;
                FontInfo info = new FontInfo();
                // The height is stored in twips, so 220 becomes 11.0 points. A weight of 700 or
                // more counts as bold, grbit bit 1 as italic and bit 3 as strikeout.
                info.point = XlsBitConverter.ToUInt16(b, 0) / 20.0;
                int grbit = XlsBitConverter.ToUInt16(b, 2);
                info.color = XlsBitConverter.ToUInt16(b, 4);
                info.style = (XlsBitConverter.ToUInt16(b, 6) >= 700 ? (int)FontStyle.Bold : 0)
                    | ((grbit & 0x02) != 0 ? (int)FontStyle.Italic : 0)
                    | ((grbit & 0x08) != 0 ? (int)FontStyle.Strikeout : 0);
                info.uline = b[10];
                int cch = b[14];
                // The flag bit at offset 15 chooses 2 bytes per character (UTF-16) or 1 byte per
                // character (Latin-1) for the cch characters from offset 16.
                info.name = (b[15] & 0x01) != 0 ? Encoding.Unicode.GetString(b, 16, cch * 2) : XlsShared.Latin1.GetString(b, 16, cch);
                fontInfos.Add(info);
            }
        }

        /// <summary>
        /// フォント番号 (4 は欠番) をフォントの一覧の位置にします
        /// </summary>
        private static int FontIndex(int fontNo)
        {
            // Font numbers skip 4, so 0 to 3 map to list positions 0 to 3, 5 maps to position 4,
            // and 6 maps to position 5. Number 4 and negative numbers give -1.
            if (fontNo == 4 || fontNo < 0) return -1;
            return fontNo < 4 ? fontNo : fontNo - 1;
        }

        /// <summary>
        /// フォントの内容を返します
        /// </summary>
        internal int GetFont(int fontNo, ref string fontName, ref double fontPoint, ref int fontColor, ref int fontStyle, ref int fontULine)
        {
            FillFontInfos();
            int index = FontIndex(fontNo);
            // On failure, -1 is returned and none of the ref outputs are written.
            if (index < 0 || index >= fontInfos.Count) return -1;
            FontInfo info = fontInfos[index];
            fontName = info.name;
            fontPoint = info.point;
            fontColor = info.color;
            fontStyle = info.style;
            fontULine = info.uline;
            return 0;
        }

        internal int GetCellFont(int fontNo, ref string fontName, ref double fontPoint, ref int fontColor, ref int fontStyle, ref int fontULine)
        {
            return GetFont(fontNo, ref fontName, ref fontPoint, ref fontColor, ref fontStyle, ref fontULine);
        }

        /// <summary>
        /// XF のフォント番号を返します
        /// </summary>
        internal int GetCellFntNo(short xfno)
        {
            CELLATTR attr = GetXfPtr(xfno);
            return attr == null ? -1 : attr.ifnt;
        }

        /// <summary>
        /// フォントの番号を返します。同じフォントがなければ追加します。
        /// </summary>
        /// <param name="fontStyle">System.Drawing.FontStyle の Bold, Italic, Strikeout</param>
        /// <param name="fontULine">下線の種類 (FONT の uls)</param>
        internal int GetFontNo(string fontName, double fontPoint, int fontColor, int fontStyle, int fontULine)
        {
            FillFontInfos();
            FontInfo basis = fontInfos.Count > 0 ? fontInfos[0] : null;
            // Empty or non-positive inputs fall back to font 0. If there are no fonts, they fall
            // back to the stored defaults. Negative colour, style and underline values are
            // replaced with fixed values.
            if (string.IsNullOrEmpty(fontName)) fontName = basis != null ? basis.name : defaultFontName;
            if (fontPoint <= 0) fontPoint = basis != null ? basis.point : defaultFontPoint;
            if (fontColor < 0) fontColor = 0x7FFF;
            if (fontStyle < 0) fontStyle = 0;
            if (fontULine < 0) fontULine = 0;
            int twips = (int)Math.Round(fontPoint * 20);
            for (int i = 0; i < fontInfos.Count; i++)
            {
                FontInfo info = fontInfos[i];
                // The name matches without regard to case and the size matches in whole twips. The
                // style is masked with 0x0B (Bold, Italic, Strikeout), which drops
                // FontStyle.Underline because underline is compared separately through uline.
                if (string.Compare(info.name, fontName, StringComparison.OrdinalIgnoreCase) == 0
                    && (int)Math.Round(info.point * 20) == twips && info.color == fontColor
                    && info.style == (fontStyle & 0x0B) && info.uline == fontULine)
                {
                    // Converts a list position back to a font number, the reverse of FontIndex.
                    // For example, position 4 returns font 5.
                    return i < 4 ? i : i + 1;
                }
            }
            // The first FONT record, when there is one, supplies the family and character set
            // bytes for the new font.
            byte[] record = MakeFont(fontName, twips, fontColor, fontStyle, fontULine, font.firstNode != null ? font.firstNode.data : null);
            font.Append(0x0031, (short)record.Length, record);
            // Clearing the cache makes the next FillFontInfos decode the appended record as well.
            fontInfos.Clear();
            int no = font.dataCount - 1;
            return no < 4 ? no : no + 1;
        }

        /// <summary>
        /// FONT レコードのデータを作ります (文字セットと種類は basis から引き継ぎます)
        /// </summary>
        private static byte[] MakeFont(string fontName, int twips, int fontColor, int fontStyle, int fontULine, byte[] basis)
        {
            BiffString s = new BiffString();
            byte[] chars = XlsShared.SetString(fontName, ref s);
            MemoryStream ms = new MemoryStream();
            BinaryWriter w = new BinaryWriter(ms);
            // The layout must match the offsets that FillFontInfos reads: height at 0, grbit at 2,
            // colour at 4, weight at 6, a zero word at 8, underline at 10, family at 11, character
            // set at 12, a zero at 13, length at 14, string flags at 15, and characters from 16.
            w.Write((ushort)twips);
            w.Write((ushort)(((fontStyle & (int)FontStyle.Italic) != 0 ? 0x02 : 0) | ((fontStyle & (int)FontStyle.Strikeout) != 0 ? 0x08 : 0)));
            w.Write((ushort)fontColor);
            w.Write((ushort)((fontStyle & (int)FontStyle.Bold) != 0 ? 700 : 400));
            w.Write((ushort)0);
            w.Write((byte)fontULine);
            w.Write(basis != null ? basis[11] : (byte)0);
            // Without a basis record, the character set byte depends only on whether the name
            // needs 16-bit characters.
            w.Write(basis != null ? basis[12] : (byte)(s.grbit != 0 ? 128 : 0));
            w.Write((byte)0);
            w.Write((byte)s.cch);
            w.Write(s.grbit);
            w.Write(chars);
            return ms.ToArray();
        }

        /// <summary>
        /// 既定のフォント (フォント 0) の名前と大きさを返します
        /// </summary>
        internal void GetDefaultFont(ref string fontName, ref double fontPoint)
        {
            FillFontInfos();
            if (fontInfos.Count == 0)
            {
                fontName = defaultFontName;
                fontPoint = defaultFontPoint;
                return;
            }
            fontName = fontInfos[0].name;
            fontPoint = fontInfos[0].point;
        }

        /// <summary>
        /// 既定のフォント (フォント 0 から 3) の名前 (null なら変更しません) と大きさ (0 以下なら変更しません) を変更します
        /// </summary>
        internal void SetDefaultFont(string fontName, double fontPoint)
        {
            FillFontInfos();
            if (!string.IsNullOrEmpty(fontName)) defaultFontName = fontName;
            if (fontPoint > 0) defaultFontPoint = fontPoint;
            int i = 0;
            // FillFontInfos ran first, so fontInfos[i] describes this same node. At most the first
            // four records are rewritten, keeping each one's colour, style and underline.
            for (XlsListNode node = font.firstNode; node != null && i < 4; node = node.nextNode, i++)
            {
                FontInfo info = fontInfos[i];
                byte[] record = MakeFont(string.IsNullOrEmpty(fontName) ? info.name : fontName,
                    (int)Math.Round((fontPoint > 0 ? fontPoint : info.point) * 20), info.color, info.style, info.uline, node.data);
                node.data = record;
                // The list's total size changes by the growth of this record. For example, a
                // 21-byte record replaced by a 22-byte one adds 1.
                font.dataSize += record.Length - node.len;
                node.len = (short)record.Length;
            }
            fontInfos.Clear();
        }

        #endregion

        #region Format

        /// <summary>
        /// 表示形式の番号の文字列を返します (なければ null)
        /// </summary>
        internal string GetFmt(int fmtNo)
        {
            for (XlsListNode node = fmt.firstNode; node != null; node = node.nextNode)
            {
                // A FORMAT record in the workbook takes priority over a built-in string with the
                // same number.
                if (XlsBitConverter.ToUInt16(node.data, 0) == fmtNo) return FormatString(node.data);
            }
            string s;
            return builtInFormats.TryGetValue(fmtNo, out s) ? s : null;
        }

        private static string FormatString(byte[] data)
        {
            int cch = XlsBitConverter.ToUInt16(data, 2);
            // The 16-bit character count at offset 2 is turned into a byte count using the flag at
            // offset 4. For example, 5 characters take 10 bytes when bit 0 is set, or 5 bytes
            // otherwise.
            return XlsShared.GetUniString(data, 4, 1, (data[4] & 0x01) != 0 ? cch * 2 : cch);
        }

        /// <summary>
        /// 表示形式の文字列の番号を返します。なければ FORMAT を追加します。
        /// </summary>
        internal int GetFmtNo(string format)
        {
            // An empty string and any spelling of General in upper or lower case both map to
            // format 0 without a lookup.
            if (string.IsNullOrEmpty(format) || string.Compare(format, "General", StringComparison.OrdinalIgnoreCase) == 0) return 0;
            // Starting at baseFmtNo - 1 keeps every newly added number at baseFmtNo or above. For
            // example, if existing custom numbers reach 177 and baseFmtNo is not above 178, the
            // new format gets 178.
            int max = baseFmtNo - 1;
            for (XlsListNode node = fmt.firstNode; node != null; node = node.nextNode)
            {
                int no = XlsBitConverter.ToUInt16(node.data, 0);
                // Strings are compared case-sensitively, so formats differing only in case get
                // separate numbers.
                if (FormatString(node.data) == format) return no;
                if (no > max) max = no;
            }
            foreach (KeyValuePair<int, string> pair in builtInFormats)
            {
                if (pair.Value == format) return pair.Key;
            }
            BiffString s = new BiffString();
            byte[] chars = XlsShared.SetString(format, ref s);
            MemoryStream ms = new MemoryStream();
            BinaryWriter w = new BinaryWriter(ms);
            w.Write((ushort)(max + 1));
            w.Write(s.cch);
            w.Write(s.grbit);
            w.Write(chars);
            byte[] record = ms.ToArray();
            // 0x041E is the FORMAT record number. The record data holds the number, the character
            // count, the string flags, and then the characters.
            fmt.Append(0x041E, (short)record.Length, record);
            return max + 1;
        }

        #endregion

        /// <summary>
        /// パレット (色番号 0 から 63 の色) を返します
        /// </summary>
        internal Color[] GetPalette()
        {
            Color[] colors = new Color[64];
            for (int i = 0; i < 64; i++)
            {
                // Adding 0xFF000000 makes each default colour fully opaque.
                colors[i] = Color.FromArgb(defaultPalette[i] | unchecked((int)0xFF000000));
            }
            if (palette.firstNode != null)
            {
                byte[] b = palette.firstNode.data;
                int count = XlsBitConverter.ToUInt16(b, 0);
                // The first PALETTE record holds a count, then 4 bytes per colour from offset 2,
                // of which the first three are red, green and blue. Entries fill colour numbers 8
                // upward, stopping at 63 or at the end of the data.
                for (int i = 0; i < count && 8 + i < 64 && 2 + i * 4 + 3 <= b.Length; i++)
                {
                    colors[8 + i] = Color.FromArgb(b[2 + i * 4], b[3 + i * 4], b[4 + i * 4]);
                }
            }
            return colors;
        }
    }
}
