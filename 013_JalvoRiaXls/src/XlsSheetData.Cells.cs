/*
 * Reads and edits one worksheet's cell-level data. It turns conditional-format and hyperlink
 * records into lists, looks up column formats, cell formats and fonts, streams cell values one
 * cell per call, and forwards row, column and block edits to the sheet's cell store before
 * shifting defined names and the print range. The record lists end, colWidth and data are walked
 * with Top and Read or SortedRead, while the binary read mode (isReadMode) goes to baseXlsStorage
 * instead. GetData keeps its place in the shared cellReadCtrl between calls, so a scan must start
 * with isFirst set.
 */
using System;
using System.Text;
using System.Collections.Generic;
using JalvoRia.VBReport8;

namespace JalvoRia.Xls
{
    internal partial class XlsSheetData : XlsDisposable
    {
        #region ConditionalFormatting
        /// <summary>
        /// Rebuilds conditionalFormattings from a new list on every call by scanning the end record
        /// list. Each CONDFMT record starts one ConditionalFormatting, and the CF records read
        /// straight after it become its rules.
        /// </summary>
        private void SetConditionalFormatting()
        {
            conditionalFormattings = new List<ConditionalFormatting>();

            Int16 id = -1;
            Int16 size = -1;
            byte[] buff = null;
            end.Top();
            // The outer scan keeps going while Read returns 0. Top is called first, so every call
            // of this method begins the walk at the same point.
            while (end.Read(ref id, ref size, ref buff) == 0)
            {
                switch (id)
                {
                    case 0x1B0://432 CONDFMT  8.149
                        ConditionalFormatting cf = new ConditionalFormatting();
                        // The range comes from the words at bytes 8, 4, 10 and 6 of the CONDFMT
                        // record, passed in that order. The sx and sy of this position are later
                        // handed to the formula parser for every rule of the block.
                        cf.cellPosition = new CellPosition(
                            XlsBitConverter.ToInt16(buff, 8),
                            XlsBitConverter.ToInt16(buff, 4),
                            XlsBitConverter.ToInt16(buff, 10),
                            XlsBitConverter.ToInt16(buff, 6));

                        Int16 cfId = -1;
                        Int16 cfSize = -1;
                        byte[] cfData = null;
                        // Priority restarts at 0 for each CONDFMT, so the rules of one block are
                        // numbered 1, 2, 3 in read order and the same numbers recur in the next
                        // block.
                        int priority = 0;
                        while (end.Read(ref cfId, ref cfSize, ref cfData) == 0)
                        {
                            // The length check keeps cfData.Length - f1len - f2len at 12 or more.
                            // That holds every backward offset below inside the record. A CF
                            // record that fails the check is skipped without taking a priority
                            // number.
                            if (cfId == 0x1B1 && HasValidFormulaLengths(cfData)) //433 CF  8.55
                            {
                                ConditionalFormattingRule dataRule = new ConditionalFormattingRule();
                                // Byte 0 holds the rule type and byte 1 the operator. The words at
                                // 2 and 4 give the byte lengths of the first and second formula,
                                // which sit at the very end of the record with the second one
                                // last.
                                dataRule.type = cfData[0];
                                dataRule._operator = cfData[1];
                                // Formula 2 is located first because its start, Length - f2len,
                                // needs nothing else; a 40-byte record with f1len 6 and f2len 4
                                // puts formula 2 at 36 and formula 1 at 30. When f2len is 0 the
                                // array has only one slot, so single-formula rules have no
                                // formula[1].
                                int f2len = XlsBitConverter.ToInt16(cfData, 4);
                                if (f2len != 0)
                                {
                                    dataRule.formula = new string[2];
                                    dataRule.formula[1] = ParseFormula.FormulaToString(id, cfData, cfData.Length - f2len, f2len, xlsBookData, cf.cellPosition.sx, cf.cellPosition.sy);
                                }
                                else { dataRule.formula = new string[1]; }

                                int f1len = XlsBitConverter.ToInt16(cfData, 2);
                                // If f1len is 0, formula[0] stays null even though the array
                                // exists.
                                if (f1len != 0)
                                {
                                    dataRule.formula[0] = ParseFormula.FormulaToString(id, cfData, cfData.Length - f2len - f1len, f1len, xlsBookData, cf.cellPosition.sx, cf.cellPosition.sy);
                                }

                                Int16 flag = 0;

                                // The flag word at byte 8 says which formatting blocks are
                                // present. Bits 0x400 to 0x4000 each add one block, and the block
                                // sizes (font 50, alignment 8, border 8, pattern 4, protection 2)
                                // are stepped back from the formula start, in the reverse of the
                                // order they are stored in.
                                Int16 grbit = XlsBitConverter.ToInt16(cfData, 8);
                                int offset = 12;
                                dataRule.dxf = new Formatting();
                                // indflags
                                if ((grbit & 0x200) > 0)
                                {
                                    // The number-format index is the only block read forward, from
                                    // byte 12. The offset it advances is overwritten right after,
                                    // so it does not shift the other blocks.
                                    dataRule.dxf.ifmt = XlsBitConverter.ToInt16(cfData, offset);
                                    offset += 2;
                                }

                                // From here on, offsets count backward from the first formula.
                                // With formulas starting at 100 and every block present,
                                // protection is read at 98, pattern at 94, border at 86, alignment
                                // at 78 and font at 28. A missing block simply drops its step.
                                offset = cfData.Length - f2len - f1len;
                                // protflags
                                if ((grbit & 0x4000) > 0)
                                {
                                    offset = offset - 2;
                                    // Bit 0 of the protection word gives fLocked and bit 1 gives
                                    // fHidden.
                                    flag = XlsBitConverter.ToInt16(cfData, offset);
                                    dataRule.dxf.fLocked = (short)(flag & 0x1);
                                    dataRule.dxf.fHidden = (short)((flag & 0x2) >> 1);
                                }

                                // patternflags
                                if ((grbit & 0x2000) > 0)
                                {
                                    offset = offset - 4;
                                    flag = XlsBitConverter.ToInt16(cfData, offset);
                                    // The fill style is the top six bits of the first word. The
                                    // second word holds the foreground colour in bits 0-6 and the
                                    // background colour in bits 7-13; for 0x1C48 that gives
                                    // icvFore 72 and icvBack 56.
                                    dataRule.dxf.fls = (short)((flag & 0xfc00) >> 10);
                                    flag = XlsBitConverter.ToInt16(cfData, offset + 2);
                                    dataRule.dxf.icvFore = (short)(flag & 0x007f);
                                    dataRule.dxf.icvBack = (short)((flag & 0x3f80) >> 7);

                                    // A rule with no fill style but a colour index below 64 on
                                    // either side gets style 1. In the example above, icvBack 56
                                    // turns fls 0 into 1.
                                    if (dataRule.dxf.fls == 0)
                                    {
                                        if (dataRule.dxf.icvFore < 64 || dataRule.dxf.icvBack < 64)
                                        { dataRule.dxf.fls = 1; }
                                    }

                                }
                                // bordflags
                                if ((grbit & 0x1000) > 0)
                                {
                                    offset -= 8;
                                    // The first border word packs four 4-bit line styles: left in
                                    // bits 0-3, right in 4-7, top in 8-11 and bottom in 12-15. The
                                    // second word holds the left colour (bits 0-6), the right
                                    // colour (7-13) and the diagonal flags (14-15).
                                    flag = XlsBitConverter.ToInt16(cfData, offset);
                                    dataRule.dxf.dgTop = (short)((flag & 0x0f00) >> 8);
                                    dataRule.dxf.dgBottom = (short)((flag & 0xf000) >> 12);
                                    dataRule.dxf.dgLeft = (short)((flag & 0x000f));
                                    dataRule.dxf.dgRight = (short)((flag & 0x00f0) >> 4);
                                    flag = XlsBitConverter.ToInt16(cfData, offset + 2);
                                    dataRule.dxf.icvLeft = (short)((flag & 0x007f));
                                    dataRule.dxf.icvRight = (short)((flag & 0x3F80) >> 7);
                                    dataRule.dxf.grbitDiag = (short)((flag & 0xC000) >> 14);

                                    // This 32-bit read is the second half of the border block, after
                                    // the left and right colours read above. Top, bottom and
                                    // diagonal come from it.
                                    int lflag = XlsBitConverter.ToInt32(cfData, offset + 4);

                                    // In the 32-bit word, the top colour is bits 0-6, the bottom
                                    // colour 7-13, the diagonal colour 14-20 and the diagonal
                                    // style 21-24.
                                    dataRule.dxf.icvTop = (short)((lflag & 0x007f));
                                    dataRule.dxf.icvBottom = (short)((lflag & 0x3F80) >> 7);
                                    dataRule.dxf.icvDiag = (short)((lflag & 0x1FC000) >> 14);
                                    dataRule.dxf.dgDiag = (short)((lflag & 0x1E00000) >> 21);

                                    // Each side whose colour and style both read as 0 gets style
                                    // -1 instead of 0. A side with either value set keeps what was
                                    // read.
                                    if (dataRule.dxf.icvLeft == 0 && dataRule.dxf.dgLeft == 0)
                                    {
                                        dataRule.dxf.dgLeft = -1;
                                    }
                                    if (dataRule.dxf.icvRight == 0 && dataRule.dxf.dgRight == 0)
                                    {
                                        dataRule.dxf.dgRight = -1;
                                    }
                                    if (dataRule.dxf.icvTop == 0 && dataRule.dxf.dgTop == 0)
                                    {
                                        dataRule.dxf.dgTop = -1;
                                    }
                                    if (dataRule.dxf.icvBottom == 0 && dataRule.dxf.dgBottom == 0)
                                    {
                                        dataRule.dxf.dgBottom = -1;
                                    }

                                }

                                // alcflag
                                if ((grbit & 0x800) > 0)
                                {
                                    offset -= 8;
                                    flag = XlsBitConverter.ToInt16(cfData, offset);
                                    // Horizontal alignment is bits 0-2, and only when they read 7
                                    // does bit 7 add one: 0x0087 yields alc 8, while 0x0083 yields
                                    // 3. Wrap is bit 3, vertical alignment bits 4-6 and rotation
                                    // the high byte.
                                    dataRule.dxf.alc = (short)(flag & 0x0007);
                                    if (dataRule.dxf.alc == 0x7)
                                    {
                                        dataRule.dxf.alc += (short)((flag & 0x0080) >> 7);
                                    }
                                    dataRule.dxf.fWrap = (short)((flag & 0x0008) >> 3);
                                    dataRule.dxf.alcV = (short)((flag & 0x0070) >> 4);
                                    dataRule.dxf.trot = (short)((flag & 0xff00) >> 8);
                                    // The indent is read at offset + 2, the word right after the
                                    // alignment word; the offset itself stays at the block start.
                                    flag = XlsBitConverter.ToInt16(cfData, offset + 2);
                                    dataRule.dxf.cIndent =(short)( flag & 0x00f);
                                }

                                // fonts
                                if ((grbit & 0x400) > 0)
                                {
                                    // The font block is the 50 bytes ahead of whichever block was
                                    // read last. Italic is bit 1 and strike-out bit 7 of its first
                                    // dword, and b is 1 only when the word at +4 equals 0x2BC
                                    // exactly.
                                    offset -= 50;
                                    int lflag = XlsBitConverter.ToInt32(cfData, offset);
                                    dataRule.dxf.i = (lflag & 0x2) == 0 ? 0 : 1;
                                    dataRule.dxf.strike = (lflag & 0x80) == 0 ? 0 : 1;
                                    dataRule.dxf.b = XlsBitConverter.ToInt16(cfData, offset + 4) == 0x2BC ? 1 : 0;
                                    dataRule.dxf.u = XlsBitConverter.ToInt32(cfData, offset + 8);
                                    // Underline values of 0xFF and above are stored as -1. Smaller
                                    // values keep the dword read at +8.
                                    if (dataRule.dxf.u >= 0xFF)
                                        dataRule.dxf.u = -1;
                                    dataRule.dxf.indexed = XlsBitConverter.ToUInt32(cfData, offset + 12);
                                }

                                dataRule.priority = ++priority;

                                cf.cfRules.Add(dataRule);
                            }

                            // The CF scan ends as soon as the next node is missing or is not
                            // another CF record. So only the CF records directly after this
                            // CONDFMT belong to it, and this check runs even when the current
                            // record failed the length test.
                            if (end.nextNode == null || end.nextNode.id != 0x1B1)
                            { break; }

                        }

                        // Every CONDFMT is added, even when none of its CF records passed, which
                        // gives an entry with no rules.
                        conditionalFormattings.Add(cf);
                        break; //case 432:
                }
            }
        }

        /// <summary>
        /// Accepts a CF record only if it is at least 12 bytes long and both formula lengths are
        /// non-negative and fit in the bytes after the first 12. A 30-byte record leaves 18 bytes,
        /// so lengths 10 and 8 pass while 12 and 8 fail. A length word above 0x7FFF reads as
        /// negative and fails.
        /// </summary>
        private static bool HasValidFormulaLengths(byte[] rec)
        {
            if (rec == null || rec.Length < 12) { return false; }
            int f1len = XlsBitConverter.ToInt16(rec, 2);
            int f2len = XlsBitConverter.ToInt16(rec, 4);
            return f1len >= 0 && f2len >= 0 && f1len + f2len <= rec.Length - 12;
        }
        #endregion

        #region hyperlink
        /// <summary>
        /// Counts records with id 440 in end. It returns 0 when storage is missing and also in read
        /// mode, where end is not consulted. The count matches GetHyperlink's index range because
        /// SetHyperlink adds one list slot per such record.
        /// </summary>
        internal Int32 GetHyperlinkCount()
        {
            if (xlsBookData == null || xlsBookData.baseXlsStorage == null)
            { return 0; }

            if (xlsBookData.isReadMode)
            { return 0; }

            int cntHyper = 0;
            short id = -1;
            short size = -1;
            byte[] buff = null;
            end.Top();
            while (end.Read(ref id, ref size, ref buff) == 0)
            {
                switch (id)
                {
                    case 440:
                        cntHyper++;
                        break;
                }

            }

            return cntHyper;
        }

        internal Hyperlink GetHyperlink(int index)
        {
            if (xlsBookData == null || xlsBookData.baseXlsStorage == null)
            { return null; }

            if (xlsBookData.isReadMode)
            { return null; }

            // The list is built once on first use and reused by later calls. An index at or past
            // its count gives null, and so does a slot whose record could not be parsed.
            if(hyperlinks == null){ SetHyperlink(); }

            if(hyperlinks == null || hyperlinks.Count <= index){ return null;}
            return hyperlinks[index];
        }

        void SetHyperlink()
        {
            // Each record 440 adds exactly one entry, in record order, even when that entry is
            // null, so indexes line up with GetHyperlinkCount.
            hyperlinks = new List<Hyperlink>();

            short id = -1;
            short size = -1;
            byte[] buff = null;
            end.Top();
            while (end.Read(ref id, ref size, ref buff) == 0)
            {
                switch (id)
                {
                    case 440:
                        Hyperlink hyper = null;
                        int position = 28;
                        // Only records whose dword at byte 28 equals 23 are parsed; any other
                        // record adds a null entry.
                        if (XlsBitConverter.ToInt32(buff, position) == 23)
                        {
                            // A read past the buffer or a bad length throws inside the try, and
                            // the catch turns that into a null entry instead of ending the scan.
                            try
                            {
                                hyper = new Hyperlink();
                                // The position words are passed in the order 4, 0, 6, 2, the same
                                // pattern the CONDFMT parse uses with 8, 4, 10, 6.
                                hyper.cellPosition = new CellPosition(
                                XlsBitConverter.ToInt16(buff, 4),
                                XlsBitConverter.ToInt16(buff, 0),
                                XlsBitConverter.ToInt16(buff, 6),
                                XlsBitConverter.ToInt16(buff, 2));

                                position += 4;
                                // The dword is a character count, doubled to get UTF-16 bytes. A
                                // count of 5 gives cb 10, and position then moves from 32 to 32 +
                                // 4 + 10 + 16 = 62, the second length field.
                                var cb = XlsBitConverter.ToInt32(buff, position) * 2;
                                // Steps past the length field, the first string and the fixed
                                // 16-byte span to reach the next length field.
                                position += 4 + cb + 16;
                                // The text length is (value - 48) characters, doubled to bytes.
                                // The text is decoded as UTF-16 little-endian from the bytes that
                                // follow this field.
                                cb = (XlsBitConverter.ToInt32(buff, position) - 48) * 2;
                                position += 4;
                                hyper.hyperlink = System.Text.Encoding.Unicode.GetString(buff, position, cb);
                            }
                            catch { hyper = null; }
                        }
                        hyperlinks.Add(hyper);
                        break;
                }
            }
           return;
        }
        #endregion

        /// <summary>
        /// Returns the ixfe of the column range that covers col, -1 when no range covers it, or -3
        /// when storage is missing. Write mode scans the sorted colWidth list, while read mode
        /// scans the sheet's raw record stream.
        /// </summary>
        internal int GetColXfNo(int col)
        {
            if (xlsBookData == null || xlsBookData.baseXlsStorage == null)
            { return -3; }

            Int16 id = -1;
            Int16 size = -1;

            if (xlsBookData.isReadMode == false)
            {
                byte[] buff=null;
                COLINFO ci = new COLINFO();

                colWidth.Top();
                colWidth.prevNode = colWidth.nowNode = null;
                while (colWidth.SortedRead(ref id, ref size, ref buff, 0) == 0)
                {
                    ci.SetBytes(buff);
                    // The scan stops at the first range that ends at or after col. It returns that
                    // range's ixfe if the range starts at or before col; otherwise col falls in a
                    // gap. With ranges 0-2 and 5-9, col 3 skips 0-2, reaches 5-9, finds 5 > 3 and
                    // returns -1.
                    if (ci.colLast >= col)
                    {
                        if (ci.colFirst > col)
                        {
                            break;
                        }
                        if (ci.colFirst <= col && ci.colLast >= col)
                        {
                          return ci.ixfe;
                        }
                    }
                }
                return -1;
            }

            // read mode
            if (xlsBookData.colSheetNo2 != xlsBookData.currentSheetNo)
            {
                xlsBookData.colOffset2 = 0;
                xlsBookData.colSheetNo2 = (short)xlsBookData.currentSheetNo;
            }

            int pos = xlsBookData.GetStartPos(xlsBookData.currentSheetNo);

            XlsStorage xlsStorage = xlsBookData.baseXlsStorage;
            xlsStorage.Seek(pos);

            // Only records before the first ROW or EOF record are examined; reaching either
            // returns -1.
            while (xlsStorage.ReadRecord(ref id, ref size) == 0)
            {
                switch (id)
                {
                    case XlsDefine.XLS_RECORD_EOF://Sheet“起終端
                    case (short)RecordID.ROW:
                        return -1;
                    default: break;
                }

                if (id == XlsDefine.XLS_RECORD_COLINFO) // 0x7d
                {
                    // A COLINFO record holds the first and last column in the words at 0 and 2 and
                    // the ixfe in the word at 6.
                    int colFirst = XlsBitConverter.ToInt16(xlsStorage.buffer, 0);
                    int colLast = XlsBitConverter.ToInt16(xlsStorage.buffer, 2);
                    if (col >= colFirst && col <= colLast)
                    {
                        return XlsBitConverter.ToInt16(xlsStorage.buffer, 6); // ixfe
                    }
                }

                xlsBookData.colOffset2 += size + 4;
            }

            return -1;
        }

        /// <summary>
        /// Overload for callers that have no use for the font number; it passes a throwaway fontNo.
        /// </summary>
        internal int GetFontItem(int x, int y, ref string fontName, ref double fontPoint, ref int color, ref int style, ref int underLine)
        {
            int fontNo = -1;
            return GetFontItem(x, y, ref fontName, ref fontPoint, ref color, ref style, ref underLine, ref fontNo);
        }

        /// <summary>
        /// Returns 0 without touching the outputs when the cell lies outside sPoint to ePoint or
        /// has no usable xfno. Returns -1 when the xfno maps to no font; otherwise it returns
        /// whatever GetCellFont returns.
        /// </summary>
        internal int GetFontItem(int x, int y, ref string fontName, ref double fontPoint, ref int color, ref int style, ref int underLine, ref int fontNo)
        {
            int ret;
            if (xlsBookData == null || xlsBookData.baseXlsStorage == null)
            { return -3; }

            // Packs the cell as row * 256 + column for comparison with sPoint and ePoint. For x 3
            // and y 2 that is 515, which is in range when sPoint is at most 515 and ePoint at
            // least 515.
            int w = (y << 8) | x;
            if (sPoint.value > w)
            { return 0; }
            if (ePoint.value < w)
            { return 0; }

            // 属性を取得する為の xfno を取得
            int xfno = -1;
            int pos = -1;
            // GetXfAddr gives a buffer and the byte position of the cell's xf word. A null buffer
            // or a position of -1 leaves xfno at -1.
            byte[] xf = GetXfAddr(x, y, ref pos);
            if (xf != null && pos != -1)
            { xfno = XlsBitConverter.ToInt16(xf, pos); }

            // xfno 15 is handled like a missing xfno and returns 0 with no font set.
            if (xfno < 0 || xfno == 0x0F)
            { return 0; }

            int num = xlsBookData.GetCellFntNo((short)xfno);
            if (num < 0)
            { return -1; }

            // 結果を各変数にセットする
            fontNo = num;
            ret = xlsBookData.GetCellFont(num, ref fontName, ref fontPoint, ref color, ref style, ref underLine);

            return ret;
        }

        /// <summary>
        /// Deletes count rows starting at sy. The check allows sy + count up to 65536: sy 65535
        /// with count 2 gives 65537 and returns -32, and so does a count of 0. Unlike RowInsert, it
        /// does not move sPoint or ePoint.
        /// </summary>
        internal int RowDelete(int sy, int count) // 行の削除
        {
            if (xlsBookData == null || xlsBookData.baseXlsStorage == null)
            { return -3; }

            if (count < 1 || sy + count > 65536)
            { return -32; }

            // 行の削除
            for (int k = 0; k < count; k++)
            {
                // Each pass deletes at sy itself, not sy + k as RowClear does. If a pass fails,
                // -24 is returned, earlier deletions stay and defined names are left unchanged.
                // After the loop, ChangeAddress gets count in its fifth argument; row insertion
                // uses the seventh, column deletion the fourth and column insertion the sixth.
                if (data.RowDelete(sy) != 0)
                {
                    return -24;
                }
            }

            // [DefinedName 格納情報] の変更
            xlsBookData.nameInfo.ChangeAddress(xlsBookData.currentSheetNo, 0, sy, 0, count, 0, 0, data);


            return 0;
        }

        /// <summary>
        /// Clears rows sy, sy + 1 and onward in place, so neither defined names nor the print range
        /// change. It stops with -20 at the first failure, leaving the rows before it cleared.
        /// </summary>
        internal int RowClear(int sy, int count) // 行内容のクリア
        {
            if (xlsBookData == null || xlsBookData.baseXlsStorage == null)
            { return -3; }

            if (count < 1 || sy + count > 65536)
            { return -32; }

            for (int k = 0; k < count; k++)
            {
                if (data.RowClear(sy + k) != 0)
                {
                    return -20;
                }
            }

            return 0;
        }

        /// <summary>
        /// Inserts count rows, each pass at the same index sy. On success, sPoint and ePoint move
        /// down by count rows when they sit at row sy or below it: with sy 5 and count 2, a point
        /// at row 6, column 1 (1537) is at least 1280 and becomes 2049.
        /// </summary>
        internal int RowInsert(int sy, int count) // 行の挿入
        {
            if (xlsBookData == null || xlsBookData.baseXlsStorage == null)
            { return -3; }

            if (count < 1 || sy + count > 65536)
            { return -32; }

            for (int k = 0; k < count; k++)
            {
                // A failed pass returns -23 with the earlier inserts kept and neither the print
                // points nor the names adjusted.
                if (data.RowInsert(sy) != 0)
                {
                    return -23;
                }
            }

            // プリントエリア領域の修正
            if (sPoint.value >= sy * 256)
            { sPoint.value += count * 256; }
            if (ePoint.value >= sy * 256)
            { ePoint.value += count * 256; }

            // [DefinedName 格納情報] の変更
            xlsBookData.nameInfo.ChangeAddress(xlsBookData.currentSheetNo, 0, sy, 0, 0, 0, count, data);

            return 0;
        }

        // 負の場合は先頭にコピーする
        internal int RowCopy(int sy, int dy) // 行のコピー
        {
            if (xlsBookData == null || xlsBookData.baseXlsStorage == null)
            { return -3; }

            // RowClip reaches this with dy -1, so clip failures also give -10.
            if (data.RowCopy(sy, dy) != 0)
            {
                return -10;
            }

            return 0;
        }

        // 行のコピー
        internal int RowCopyEx(int sy, int count, int sheetNo, int dy)
        {
            if (xlsBookData == null || xlsBookData.baseXlsStorage == null)
            { return -3; }

            // sheetNo indexes xlsSheetData directly, and a null slot there ends the copy with -6
            // before anything is copied.
            XlsSheetData targetXlsSheetData = xlsBookData.xlsSheetData[sheetNo];

            // コピー先 xlsSheetData が確保できていないので終了
            if (targetXlsSheetData == null)
            { return -6; }

            if (data.RowCopyEx(sy, count, targetXlsSheetData.data, dy) != 0)
            {
                return -21;
            }

            return 0;

        }

        internal int RowClip(int sy) // 行のクリップ
        {
            return RowCopy(sy, -1); // 負の場合は先頭にコピーする
        }

        internal int RowPaste(int dy)// 行の貼り付け
        {
            if (xlsBookData == null || xlsBookData.baseXlsStorage == null)
            { return -3; }

            if (data.RowPaste(dy) != 0)
            {
                return -22;
            }

            return 0;
        }

        internal int BlockClear(int sx, int sy, int dxCount, int dyCount) // ブロックの消去
        {
            if (xlsBookData == null || xlsBookData.baseXlsStorage == null)
            { return -3; }

            // MERGECELL.sx is set to 0xFFFF before the clear runs, and it stays so even when the
            // clear then fails with -20.
            this.MERGECELL.sx = 0xFFFF; // 破棄
            if (data.BlockClear(sx, sy, dxCount, dyCount) != 0)
            {
                return -20;
            }

            return 0;
        }

        internal int BlockCopy(int sx, int sy, int dxCount, int dyCount, int dx, int dy) // ブロックのコピー
        {
            if (xlsBookData == null || xlsBookData.baseXlsStorage == null)
            { return -3; }

            // Copies a dxCount by dyCount block from sx, sy to dx, dy. BlockClip passes -1 for
            // both destinations, so its failures also return -21.
            if (data.BlockCopy(sx, sy, dxCount, dyCount, dx, dy) != 0)
            {
                return -21;
            }

            return 0;
        }

        internal int BlockClip(int sx, int sy, int dxCount, int dyCount) // ブロックのクリップ
        {
            return BlockCopy(sx, sy, dxCount, dyCount, -1, -1);
        }

        internal int BlockPaste(int dx, int dy) // ブロックの貼り付け
        {
            if (xlsBookData == null || xlsBookData.baseXlsStorage == null)
            { return -3; }

            // The store's BlockPaste gets null as its third argument. A failure returns -21, the
            // same code BlockCopy uses, rather than the -22 of RowPaste and ColumnPaste.
            if (data.BlockPaste(dx, dy, null) != 0)
            {
                return -21;
            }

            return 0;
        }

        // 列の削除
        internal int ColumnDelete(int sx, int count)
        {
            if (xlsBookData == null || xlsBookData.baseXlsStorage == null)
            { return -3; }

            // sx and count go straight to the store without the range check the row methods make.
            // Column deletion and insertion shift defined names but leave sPoint and ePoint as
            // they are.
            if (data.ColumnDelete(sx, count) != 0)
            {
                return -24;
            }

            // [DefinedName 格納情報] の変更
            xlsBookData.nameInfo.ChangeAddress(xlsBookData.currentSheetNo, sx, 0, count, 0, 0, 0, data);

            return 0;
        }

        // 列の内容の消去
        internal int ColumnClear(int sx, int count)
        {
            if (xlsBookData == null || xlsBookData.baseXlsStorage == null)
            { return -3; }

            if (data.ColumnClear(sx, count) != 0)
            {
                return -20;
            }

            return 0;
        }

        // 列の挿入
        internal int ColumnInsert(int sx, int count)
        {
            if (xlsBookData == null || xlsBookData.baseXlsStorage == null)
            { return -3; }

            if (data.ColumnInsert(sx, count) != 0)
            {
                return -23;
            }

            // [DefinedName 格納情報] の変更
            xlsBookData.nameInfo.ChangeAddress(xlsBookData.currentSheetNo, sx, 0, 0, 0, count, 0, data);

            return 0;
        }

        // 負の場合は先頭にコピーする
        internal int ColumnCopy(int sx, int dx)
        {
            if (xlsBookData == null || xlsBookData.baseXlsStorage == null)
            { return -3; }

            // ColumnClip calls this with dx -1, so its failures also give -21, where RowCopy gives
            // -10.
            if (data.ColumnCopy(sx, dx) != 0)
            {
                return -21;
            }

            return 0;
        }

        // クリップ 先頭
        internal int ColumnClip(int sx)
        {
            return ColumnCopy(sx, -1);
        }

        // クリップボードから貼り付け
        internal int ColumnPaste(int dx)
        {
            if (xlsBookData == null || xlsBookData.baseXlsStorage == null)
            { return -3; }

            if (data.ColumnPaste(dx) != 0)
            {
                return -22;
            }

            return 0;
        }

        internal int GetCellAttrNo(int x, int y)
        {
            if (xlsBookData == null || xlsBookData.baseXlsStorage == null)
            { return -3; }

            Int16 id = -1;
            // xfno starts at 15, and that is what the caller gets unless CellDataGet writes
            // another value through its ref. Unlike in GetFontItem, 15 is returned as is, and the
            // id, buffer and offset outputs are discarded.
            Int16 xfno = 15;
            byte[] buff = null;
            int buffOffset = -1;
            data.CellDataGet(x, y, ref id, ref buff, ref xfno, ref buffOffset);

            return xfno;
        }

        internal int GetCellData(int x, int y, ref int num, ref double dbl, ref string s, ref short xfno, ref string formulaString)
        {
            if (xlsBookData == null || xlsBookData.baseXlsStorage == null)
            { return -3; }

            // Read mode reads straight from storage using the row's offset. It returns -7 when the
            // row has no offset or the read fails, -8 when storage reports -3, and the reported
            // type otherwise.
            if (xlsBookData.isReadMode) // Binモード
            {
                int row = xlsBookData.GetRowOffset(y);
                if (row < 0) { return -7; }

                int type=0;
                int ret = xlsBookData.baseXlsStorage.GetCellData(x, y, ref type, ref num, ref dbl, ref s, row);
                if (ret == -3) { return -8; }
                if (ret != 0) { return -7; }

                return type;
            }


            byte[] buff = null;
            int cellType = data.CellDataGetEx(x, y, ref num, ref dbl, ref buff, ref xfno, ref formulaString, xlsBookData);

            // Type 4 means buff holds a dword index into the shared-string table. Types 6 and 5
            // carry the text in buff itself, starting at byte 0 and byte 2, and both are renamed
            // to 4 so callers see one string type. A null buff for type 4 or 6 returns -1 with s
            // set to empty.
            if (cellType == 4) // SST
            {
                s = "";
                if (buff == null) { return -1; }
                s = xlsBookData.baseXlsStorage.sharedString.GetString(XlsBitConverter.ToInt32(buff, 0));
            }
            if (cellType == 6) // BIFF8
            {
                s = "";
                if (buff == null) { return -1; }
                cellType = 4;
                s =XlsShared.GetUniString(buff, 0, 1);
            }
            if (cellType == 5) // BIFF7
            {
                cellType = 4;
                s = XlsShared.GetUniString(buff, 2, 1);
            }

            // A cell reported as -1 that still has formula text becomes an empty string cell of
            // type 4.
            if (cellType == -1 && !string.IsNullOrEmpty(formulaString))
            {
                cellType = 4;
                s = "";
            }

            return cellType;
        }

        /// <summary>
        /// Cursor over the sheet's cell records. Each true return gives one step with x, y, xfno
        /// and type (0 blank, 1 text, 2 number), and false means SortedRead stopped returning 0.
        /// Passing isFirst resets cellReadCtrl and data; later calls carry on from both.
        /// </summary>
        internal bool GetData(ref int x, ref int y, ref int xfno, ref string s,
                               ref int type, ref double dbl, ref int num, ref string formulaString, bool isFirst)
        {
            if (xlsBookData == null || xlsBookData.baseXlsStorage == null)
            { return false; }

            Int16 id = -1;
            Int16 size = -1;
            byte[] buff = null;
            bool rkMode = false;

            CellReadCtrl crc = xlsBookData.baseXlsStorage.cellReadCtrl;

            if (isFirst) // 初回はカウントリセット
            {
                crc.Init();
                data.Top();
                xlsBookData.baseXlsStorage.isBlank = false;
            }

            // MLRK 対応
            if (crc.multiRKCount > 0 && xlsBookData.baseXlsStorage.isBlank == true)
            {
                crc.rkCount++;
                x = crc.sx++;
                y = crc.sy;
                xfno = crc.rkRec[crc.rkCount].ixfe;
                type = 2;
                crc.multiRKCount--;
                dbl = XlsStorage.RKToDouble(crc.rkRec[crc.rkCount].rk, ref rkMode);

                if (crc.multiRKCount == 0) // MLRK 後始末
                {
                    xlsBookData.baseXlsStorage.readLength = 0;
                }
                return true;
            }
            // With isBlank cleared, a positive count means a pending MULBLANK, whose xf numbers
            // were copied into baseXlsStorage.xfno. Each call returns the next column as a blank.
            xlsBookData.baseXlsStorage.isBlank = false;
            if (crc.multiRKCount > 0)
            {
                crc.rkCount++;
                x = crc.sx++;
                y = crc.sy;
                xfno = xlsBookData.baseXlsStorage.xfno[crc.rkCount];
                type = 0;
                crc.multiRKCount--;
                if (crc.multiRKCount == 0) // MLRK 後始末
                {
                    xlsBookData.baseXlsStorage.readLength = 0;
                }
                return true;
            }

            while (data.SortedRead(ref id, ref size, ref buff, 0) == 0)
            {
                // Only the low byte of the id is compared, so ids that differ only in their high
                // byte share a case; 0x0204 and 0x0004 both reach LABEL.
                switch (id & 0x0FF)
                {
                    case 0x01: // BLANK
                        BLANK bl = new BLANK(buff);
                        x = bl.col;
                        y = bl.rw;
                        xfno = bl.ixfe;
                        type = 0;
                        return true;

                    case 0x04: // LABEL
                    case 0xD6: // RSTRING
                        LABEL lb = new LABEL(buff);
                        x = lb.col;
                        y = lb.rw;
                        xfno = lb.ixfe;
                        type = 1;

                        // An empty or missing text leaves s as the caller passed it.
                        if (lb.cch != 0 && lb.rgch != null)
                        {
                            s = XlsShared.GetUniString(lb.rgch, 0, 1);
                        }
                        return true;

                    case XlsRecordId.RECORD_MULBLANK:
                        MULBLANK ml = new MULBLANK(buff);
                        crc.rkCount = 0;
                        crc.sx = ml.colFirst;
                        crc.sy = ml.rw;
                        // The last column is the record's final word. First column 2 and last
                        // column 5 give 4 cells: one returned now and three from the branch above.
                        // The count is capped to what both rgixfe and xfno can hold, and a count
                        // below 1 returns true with no cell set.
                        crc.ex = XlsBitConverter.ToInt16(buff, size - 2);
                        crc.multiRKCount = crc.ex - crc.sx + 1;
                        int maxBlank = Math.Min(ml.rgixfe.Length, xlsBookData.baseXlsStorage.xfno.Length);
                        if (crc.multiRKCount > maxBlank)
                        { crc.multiRKCount = maxBlank; }
                        if (crc.multiRKCount < 1)
                        {
                            crc.multiRKCount = 0;
                            return true;
                        }
                        Array.Copy(ml.rgixfe, xlsBookData.baseXlsStorage.xfno, crc.multiRKCount);

                        x = crc.sx++;
                        y = crc.sy;
                        xfno = xlsBookData.baseXlsStorage.xfno[crc.rkCount];
                        type = 0;
                        crc.multiRKCount--;

                        // readLength takes this record's size plus its 4-byte header and is
                        // cleared once the last pending cell has been handed out.
                        xlsBookData.baseXlsStorage.readLength = size + 4; //buffを利用しているのでサイズ分飛ばなくてはならない

                        return true;

                    case XlsRecordId.RECORD_LABELSST:
                        LABELSST ls = new LABELSST(buff);
                        x = ls.col;
                        y = ls.rw;
                        xfno = ls.ixfe;
                        type = 1;
                        s = xlsBookData.baseXlsStorage.sharedString.GetString((int)ls.isst);
                        return true;

                    case 0x03: // NUMBER
                        NUMBER nm = new NUMBER(buff);
                        x = nm.col;
                        y = nm.rw;
                        xfno = nm.ixfe;
                        type = 2;
                        dbl = nm.num;
                        return true;

                    case 0x7E: // RK
                        RK rk = new RK(buff);
                        x = rk.col;
                        y = rk.rw;
                        xfno = rk.rkrec.ixfe;
                        type = 2;
                        rkMode = false;
                        dbl = XlsStorage.RKToDouble(rk.rkrec.rk, ref rkMode);
                        return true;

                    case XlsRecordId.RECORD_MULRK:
                        rk = new RK(buff);
                        crc.rkCount = 0;
                        crc.sx = rk.col;
                        crc.sy = rk.rw;
                        crc.ex = XlsBitConverter.ToInt16(buff, size - 2);
                        crc.multiRKCount = crc.ex - crc.sx + 1;
                        // Each RKREC is 6 bytes, starting at byte 4. A 22-byte record gives (22 -
                        // 4) / 6 = 3, the 2 trailing bytes being the last-column word, and the
                        // count is also capped by rkRec's length.
                        int maxRk = Math.Min((buff.Length - 4) / 6, crc.rkRec.Length);
                        if (crc.multiRKCount > maxRk)
                        { crc.multiRKCount = maxRk; }
                        if (crc.multiRKCount < 1)
                        {
                            crc.multiRKCount = 0;
                            return true;
                        }
                        for (int i = crc.multiRKCount, k = 0; k < i; k++)
                        {
                            crc.rkRec[k] = new RKREC(buff, 4 + (k * 6));
                        }
                        x = crc.sx++;
                        y = crc.sy;
                        xfno = crc.rkRec[crc.rkCount].ixfe;
                        type = 2;
                        crc.multiRKCount--;

                        rkMode = false;
                        dbl = XlsStorage.RKToDouble(crc.rkRec[crc.rkCount].rk, ref rkMode);

                        // Setting isBlank here is what sends the following calls to the MULRK
                        // branch rather than the MULBLANK one.
                        xlsBookData.baseXlsStorage.isBlank = true;
                        xlsBookData.baseXlsStorage.readLength = size + 4; //buffを利用しているのでサイズ分飛ばなくてはならない

                        return true;

                    case XlsRecordId.RECORD_FORMULA:
                        // The formula text is produced for every FORMULA record, before its result
                        // is decoded.
                        formulaString = ParseFormula.FormulaToString(id, buff, xlsBookData);
                        FORMULA fm = new FORMULA(buff);

                        x = fm.col;
                        y = fm.rw;
                        xfno = fm.ixfe;

                        // A word of -1 at byte 12 means the result slot holds a non-number: byte 6
                        // selects boolean, error or string, and byte 8 carries the boolean or
                        // error code. Any other value is read as a double result.
                        if(XlsBitConverter.ToInt16(buff, 12) == -1)
                        {
                            Int16 tochar = buff[6];
                            Int16 numAlpha = buff[8];
                            int nextPos = data.nowNode.slen;

                            switch (tochar)
                            {
                                case 0x01://Bool
                                    type = 1;
                                    if (numAlpha != 0) { s = "TRUE"; }
                                    else { s = "FALSE"; }
                                    return true;

                                case 0x02://Err
                                    type = 1;
                                    switch (numAlpha)
                                    {
                                        // The error code maps to its text (0x07 to "#DIV/0!", 0x2A
                                        // to "#N/A", and so on), and any code not listed becomes
                                        // "#NULL!". BOOLERR uses the same table.
                                        case 0x07: s = "#DIV/0!"; break;
                                        case 0x0F: s = "#VALUE!"; break;
                                        case 0x17: s = "#REF!"; break;
                                        case 0x1D: s = "#NAME?"; break;
                                        case 0x24: s = "#NUM!"; break;
                                        case 0x2A: s = "#N/A"; break;
                                        default: s = "#NULL!"; break;
                                    }
                                    return true;

                                case 0x03://STR
                                    type = 1;
                                    // For a string result, s is set to null here with type 1.
                                    s = null;
                                    return true;

                                default:
                                    // Other kinds look ahead in the same buffer at nextPos, the
                                    // current node's slen, for a STRING record. Records with ids
                                    // 0x221 and 0x236 in between are skipped by their length plus
                                    // 4, so one of length 10 moves the look-ahead by 14. If no
                                    // STRING is found, only position and xfno are set.
                                    if (size >= nextPos + 6)
                                    {
                                            Int16 nextId = XlsBitConverter.ToInt16(buff, nextPos);
                                            Int16 nextLen = XlsBitConverter.ToInt16(buff, nextPos + 2);
                                            Int16 skipped = 0;
                                            while ((nextId == 0x221) || (nextId == 0x236))
                                            {
                                                skipped += (Int16)(nextLen + 4);
                                                if (buff.Length <= nextPos + skipped) { break; }
                                                nextId = XlsBitConverter.ToInt16(buff, nextPos + skipped);
                                                nextLen = XlsBitConverter.ToInt16(buff, nextPos + skipped + 2);
                                            }

                                            if (nextId == (short)FileFormat.RecName.STRING)
                                            {
                                            // The STRING body starts 4 bytes past its header, and
                                            // its grbit decides how GetUniString reads rgch.
                                            STRING str = new STRING(buff, nextPos + skipped +4);
                                            type = 1;
                                            s = XlsShared.GetUniString(str.rgch, 0, str.grbit);
                                            return true;
                                            }
                                    }
                                    return true;
                            }

                        }

                        type = 2;
                        dbl = fm.num;
                        return true;

                    case 0x07: // STRING
                        // A STRING record met on its own only updates formulaString and produces
                        // no cell. It then falls through to the return true below with x and y
                        // unchanged.
                        formulaString = ParseFormula.FormulaToString(id, buff, xlsBookData);

                        break;

                    case 0x05: // BOOLERR
                        BOOLERR be = new BOOLERR(buff);
                        x = be.col;
                        y = be.rw;
                        xfno = be.ixfe;
                        type = 1;

                        // When fError is 0, the value is a boolean taken from bBoolErr; otherwise
                        // fError itself is looked up in the error table.
                        if (be.fError == 0)
                        {
                            if (be.bBoolErr != 0)
                            {
                                s = "TRUE";
                            }
                            else
                            {
                                s = "FALSE";
                            }
                        }
                        else
                        {
                            switch (be.fError)
                            {
                                case 0x07: s = "#DIV/0!"; break;
                                case 0x0F: s = "#VALUE!"; break;
                                case 0x17: s = "#REF!"; break;
                                case 0x1D: s = "#NAME?"; break;
                                case 0x24: s = "#NUM!"; break;
                                case 0x2A: s = "#N/A"; break;
                                default: s = "#NULL!"; break;
                            }

                        }
                        return true;

                    default: break;
                }

                // Any record not handled above still counts as one step and returns true, so a
                // true result does not always mean a new cell.
                return true;
            }

            return false;
        }

        // 読み込みモード時に GetData 相当の特殊な使われ方をする
        internal int GetReadBin(ref int x, ref int y, ref int xfno, ref string s,
               ref int type, ref double dbl, ref int num, ref string formulaString, ref int offset)
        {
            // Turns offset into a stream position for the current sheet and hands the read to
            // storage, returning its result; -1 means the sheet list is missing.
            if (xlsBookData == null || xlsBookData.baseXlsStorage == null)
            { return -3; }

            XLBOUNDSHEET sheet = xlsBookData.baseXlsStorage.sheetList;
            if (sheet == null)
            {
                return -1;
            }

            int sheets = xlsBookData.maxSheet;

            // offset から startPos を引き出す シート単位に補正する
            for (int i = 0; i < sheets; i++)
            {
                // The loop walks sheetList to the current sheet. An offset below that sheet's
                // lbPlyPos is taken as relative and made absolute: with lbPlyPos 2000, offset 0
                // becomes 2000, while 2500 stays 2500. A negative offset stops the walk at once,
                // leaving sheet at the list head.
                if (offset < 0) { break; }

                if (i == xlsBookData.currentSheetNo)
                {
                    if (offset >= sheet.lbPlyPos)
                    {
                        break;
                    }
                    offset = offset + sheet.lbPlyPos;
                    break;
                }
                sheet = sheet.next;
            }

            // The start position of the sheet found is passed along with the adjusted offset.
            int ret = xlsBookData.baseXlsStorage.
                GetReadBin(xlsBookData.currentSheetNo, ref x, ref y, ref xfno, ref s,
                        ref type, ref dbl, ref num, ref formulaString, offset, sheet.lbPlyPos);

            return ret;
        }

        internal int GetSharedStringCount()
        {
            if (xlsBookData == null || xlsBookData.baseXlsStorage == null)
            { return -3; }

            // stringCount is cast to int for the return.
            return (int)xlsBookData.baseXlsStorage.sharedString.stringCount;
        }

        internal string GetSharedString(int index)
        {
            if (xlsBookData == null || xlsBookData.baseXlsStorage == null)
            { return null; }

            return xlsBookData.baseXlsStorage.sharedString.GetString(index);
        }

        internal int GetVarNameInfo(string varName, ref int x, ref int y, ref int xfno, ref int index)
        {

            // Steps through the entries named varName, ignoring case. An index below 0 starts a
            // search, and start picks the first position into newIndex. Later calls pass back the
            // returned index, and only the very next entry is checked, so matches must be adjacent
            // in varNameList. The first entry that is missing, null or named differently ends the
            // walk with -37.
            int newIndex = index + 1;

            if ((index < 0) && (!xlsVarName.start(varName, ref newIndex)))
                return -37;
            if (newIndex >= xlsVarName.varNameList.Count)
                return -37;

            VarName nameCell = xlsVarName.varNameList[newIndex];
            if (nameCell == null)
                return -37;

            if (string.Compare(nameCell.str, varName, StringComparison.OrdinalIgnoreCase) != 0)
                return -37;

            // index changes only on success, so a -37 leaves it at the last match.
            index = newIndex;

            x = nameCell.sx;
            y = nameCell.sy;
            xfno = nameCell.ixfe;

            return 0;

        }

        internal int GetVarNameCount()
        {
            if (xlsBookData == null || xlsBookData.baseXlsStorage == null)
            { return -3; }

            return xlsVarName.varNameList.Count;
        }

        internal int GetAllVarNames(ref string[] s, ref int[] x, ref int[] y)
        {
            if (xlsBookData == null || xlsBookData.baseXlsStorage == null)
            { return -3; }

            int count = 0;
            int len = xlsVarName.varNameList.Count;

            // s is replaced only when it is null or too short, so a longer array keeps its entries
            // past len unchanged.
            if (s == null || s.Length < len)
                s = new string[len];

            for (int i = 0; i < len; i++)
            {
                VarName nameCell = xlsVarName.varNameList[i];
                s[i] = nameCell.str;
                // x and y are never reallocated; each is filled only as far as its own length. The
                // count returned always equals len.
                if (x != null && x.Length > i)
                    x[i] = nameCell.sx;
                if (y != null && y.Length > i)
                    y[i] = nameCell.sy;
                count++;
            }
            return count;
        }
    }
}
