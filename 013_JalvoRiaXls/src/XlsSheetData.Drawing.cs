/*
 * Provides drawing and layout operations for one sheet: finding its last used cell, setting cell
 * borders through SetAttr, finding and rewriting text boxes identified by their text, counting and
 * reading shapes, adding images and shapes, extracting pictures, and snapping row heights and
 * column widths to allowed values. When xlsBookData.isReadMode is set, records come from the
 * book's base stream (baseXlsStorage); otherwise they come from the in-memory lists data and
 * chart. The chart list has a cursor that Top, Read and SortedRead move, and that cursor carries
 * over between calls. GetShapeCount resets xlsBookData.shapeGroup and msoDrawingGroup, and
 * GetShapeInfo then returns one shape per call from the chart cursor, starting with isFirst true.
 * The image methods load xlsBookData.image97 into an XlsListImageEx, change it and save it back,
 * and most methods return -3 when the book has no storage.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.IO;
using System.Drawing;
using JalvoRia.VBReport8;


namespace JalvoRia.Xls
{
    /// <summary>
    /// シートのデータを格納するクラスです。
    /// </summary>
    internal partial class XlsSheetData : XlsDisposable
    {
        /// <summary>
        /// Finds the last cell position of the current sheet by scanning its cell records. It
        /// writes the column to x and the row to y and returns RET_NORMAL. When no qualifying
        /// record is found, x and y are left untouched and RET_ERROR is returned. Cell-value
        /// records always count, MULRK always counts, and BLANK and MULBLANK count only when
        /// isDataOnly is false. With isXOnly, x is a running maximum column; otherwise x comes from
        /// the last qualifying record. y is always the last qualifying record's row, not a maximum.
        /// </summary>
        internal int GetLastPos(ref int x, ref int y, bool isDataOnly, bool isXOnly)
        {
            // シートにデータがない場合
            if (
                xlsBookData == null ||
                xlsBookData.baseXlsStorage == null
               )
                return -3;


            // One BLANK view is reused for every record. SetBytes reloads it and only its rw and
            // col fields are read, so every record type tested below is read through the same
            // view.
            BLANK       blk = new BLANK();

            // Each read puts the record id into retx and the record's data length into rety.
            short   retx    = -1;
            short   rety    = -1;
            // A value of -1 means nothing has been found yet; maxy still being -1 after the scan
            // selects the RET_ERROR result.
            int     maxx    = -1;
            int     maxy    = -1;

            // 最キャッシュ方式の場合
            if (xlsBookData.isReadMode)
            {
                // シート位置を計算する
                XLBOUNDSHEET    sht = xlsBookData.baseXlsStorage.sheetList;
                // sheetList is a linked list walked with next, one node per sheet, and the loop
                // below stops on the node for currentSheetNo.
                if (sht == null)
                    return XlsMisc.RET_ERROR;

                // len becomes the stream offset the scan starts from. It ends as the current
                // sheet's lbPlyPos when that is positive, and as 0 otherwise. Example: with
                // currentSheetNo 2, the loop steps next twice and then sets len = 0 + that node's
                // lbPlyPos.
                int len = 0;
                int max = xlsBookData.maxSheet;
                for (int i = 0; i < max; i++)
                {
                    if (len < 0)
                        break;

                    if (i == xlsBookData.currentSheetNo)
                    {
                        // len is still 0 here, so an lbPlyPos of 0 or less leaves the scan
                        // starting at stream offset 0.
                        if (len >= sht.lbPlyPos)
                            break;
                        len += sht.lbPlyPos;

                        break;
                    }
                    else
                    {
                        // Only non-current sheets advance the node, so sht rests on the current
                        // sheet when the loop breaks.
                        sht = sht.next;
                    }
                }

                // Positions the stream at the sheet's records; each ReadRecord below continues
                // from here into baseXlsStorage.buffer.
                xlsBookData.baseXlsStorage.Seek(len);

                // The scan stops on the sheet's EOF record, or when ReadRecord returns anything
                // other than RET_NORMAL.
                while (xlsBookData.baseXlsStorage.ReadRecord(ref retx, ref rety) == XlsMisc.RET_NORMAL)
                {
                    if (retx == XlsRecordId.RECORD_EOF)
                        break;

                    blk.SetBytes(xlsBookData.baseXlsStorage.buffer);

                    short   num = 0;
                    // Each of these four ids holds a single cell, so the cell's own column is used
                    // and continue skips the range arithmetic below.
                    if (retx == XlsRecordId.RECORD_NUMBER ||
                        retx == XlsRecordId.RECORD_LABELSST ||
                        retx == XlsRecordId.RECORD_RK ||
                        retx == XlsRecordId.RECORD_FORMULA)
                    {
                        maxy    = blk.rw;
                        if (isXOnly)
                        {
                            if (blk.col > maxx)
                                maxx = blk.col;
                        }
                        else
                        {
                            maxx    = blk.col;
                        }
                        continue;
                    }
                    else
                    if (retx == XlsRecordId.RECORD_MULBLANK)
                    {
                        // MULBLANK data holds a six-byte fixed part and two bytes per cell, so the
                        // cell count is (length - 6) / 2. For example, a length of 10 gives 2
                        // cells, the last at col + 1.
                        num = (short)((rety - 6) / 2);
                    }
                    else if (retx == XlsRecordId.RECORD_MULRK)
                    {
                        // MULRK uses six bytes per cell after the same six-byte part, so a length
                        // of 18 gives (18 - 6) / 6 = 2 cells.
                        num = (short)((rety - 6) / 6);
                    }
                    else if (retx == XlsRecordId.RECORD_BLANK)
                    {
                        num = 1;
                    }
                    else
                    {
                        // Any other record id leaves maxx and maxy untouched.
                        continue;
                    }

                    // 概算のみの場合は無視
                    if (!isDataOnly || XlsRecordId.RECORD_MULRK == retx)
                    {
                        maxy = blk.rw;
                        // tmax is the last column the record covers. A single BLANK gives col
                        // itself, and a MULRK of 3 cells at col 4 gives 6.
                        int tmax = blk.col + num - 1;

                        if (isXOnly)
                        {
                            if (tmax > maxx)
                                maxx = tmax;
                        }
                        else
                        {
                            maxx = tmax;
                        }
                    }
                }

                // The result is RET_ERROR only when no record set maxy, such as a sheet holding no
                // cell records.
                if (maxy == -1)
                {
                    return XlsMisc.RET_ERROR;
                }
                else
                {
                    x = maxx;
                    y = maxy;

                    return XlsMisc.RET_NORMAL;
                }
            }

            // メモリ方式
            byte[]  mem = null;
            // Memory mode rewinds the in-memory list and reads it with SortedRead in mode 0
            // instead of the stream. The per-record logic below matches the read-mode branch step
            // for step.
            data.Top();
            while (data.SortedRead(ref retx, ref rety, ref mem, 0) ==
                                                        XlsMisc.RET_NORMAL)
            {
                // mem is the record body returned by SortedRead for the current record.
                blk.SetBytes(mem);

                short   num = 0;
                if (retx == XlsRecordId.RECORD_NUMBER ||
                    retx == XlsRecordId.RECORD_LABELSST ||
                    retx == XlsRecordId.RECORD_RK ||
                    retx == XlsRecordId.RECORD_FORMULA)
                {
                    maxy    = blk.rw;
                    if (isXOnly)
                    {
                        if (blk.col > maxx)
                            maxx = blk.col;
                    }
                    else
                    {
                        maxx    = blk.col;
                    }
                    continue;
                }
                else
                if (retx == XlsRecordId.RECORD_MULBLANK)
                {
                    num = (short)((rety - 6) / 2);
                }
                else if (retx == XlsRecordId.RECORD_MULRK)
                {
                    num = (short)((rety - 6) / 6);
                }
                else if (retx == XlsRecordId.RECORD_BLANK)
                {
                    num = 1;
                }
                else
                {
                    continue;
                }

                // 概算のみの場合は無視
                if (!isDataOnly || XlsRecordId.RECORD_MULRK == retx)
                {
                    maxy = blk.rw;
                    int tmax = blk.col + num - 1;

                    if (isXOnly)
                    {
                        if (tmax > maxx)
                            maxx = tmax;
                    }
                    else
                    {
                        maxx = tmax;
                    }
                }
            }

            // As in read mode, x and y change only when at least one qualifying record was seen.
            if (maxy == -1)
            {
                return XlsMisc.RET_ERROR;
            }
            else
            {
                x = maxx;
                y = maxy;

                return XlsMisc.RET_NORMAL;
            }
        }

        /// <summary>
        /// Returns only the last used column. The shared scan runs with isXOnly set, so x is the
        /// maximum column over all qualifying records, and the row goes to a local that is
        /// discarded.
        /// </summary>
        internal int GetLastX(ref int x, bool isDataOnly)
        {
            int y   = -1;

            return GetLastPos(ref x, ref y, isDataOnly, true);
        }

        /// <summary>
        /// Draws a rectangle border around the cell range by setting four edges in turn: top along
        /// row sy, left along column sx, right along column ex, and bottom along row ey. The first
        /// edge call that does not return RET_NORMAL ends the method with its code, and edges set
        /// before it stay set.
        /// </summary>
        internal int BoxLine(int sx, int sy, int  ex, int ey, int lineStyle)
        {
            // シートにデータがない場合
            if (
                xlsBookData == null ||
                xlsBookData.baseXlsStorage == null
               )
                return -3;

            // Columns must lie in 0..255 and rows below 0x10000, or -32 is returned. Example: ex =
            // 256 returns -32 before any edge is drawn.
            if (sx < 0 || sx >= 0x100 || ex < 0 || ex >= 0x100)
                return -32;
            if (sy >= 0x10000 || ey >= 0x10000)
                return -32;

            int ret = OverLine(sx, sy, ex, sy, lineStyle);
            if (ret != XlsMisc.RET_NORMAL)
                return ret;
            ret = LeftLine(sx, sy, sx, ey, lineStyle);
            if (ret != XlsMisc.RET_NORMAL)
                return ret;
            ret = RightLine(ex, sy, ex, ey, lineStyle);
            if (ret != XlsMisc.RET_NORMAL)
                return ret;
            ret = UnderLine(sx, ey, ex, ey, lineStyle);
            if (ret != XlsMisc.RET_NORMAL)
                return ret;

            return XlsMisc.RET_NORMAL;
        }

        /// <summary>
        /// Sets all four edges of one attribute and passes it to SetAttr for the whole range.
        /// BoxLine, by contrast, sets one edge per side of the outline.
        /// </summary>
        internal int LtcLine(int sx, int sy, int ex, int ey, int lineStyle)
        {
            // シートにデータがない場合
            if (
                xlsBookData == null ||
                xlsBookData.baseXlsStorage == null
               )
                return -3;

            // The attribute starts from Initialize, and only the fields assigned below are given
            // values by this method.
            CELLATTR    cellAttr = new CELLATTR();
            cellAttr.Initialize();

            // lineStyle packs dg in its low four bits and icv in bits 8 to 15; other bits are
            // ignored. Example: 0x0A02 gives dg = 2 and icv = 10.
            short   dg      = (short)((lineStyle >>  0) & 0x0F);
            short   icv     = (short)((lineStyle >>  8) & 0xFF);

            cellAttr.dgTop           = dg;
            cellAttr.icvTop          = icv;
            cellAttr.dgBottom        = dg;
            cellAttr.icvBottom       = icv;
            cellAttr.dgLeft          = dg;
            cellAttr.icvLeft         = icv;
            cellAttr.dgRight         = dg;
            cellAttr.icvRight        = icv;

            return SetAttr(sx, sy, ex, ey, cellAttr);
        }

        /// <summary>
        /// Sets only the bottom edge for the range, decoding lineStyle the same way as LtcLine.
        /// </summary>
        internal int UnderLine(int sx, int sy, int ex, int ey, int lineStyle)
        {
            // シートにデータがない場合
            if (
                xlsBookData == null ||
                xlsBookData.baseXlsStorage == null
               )
                return -3;

            CELLATTR    cellAttr = new CELLATTR();
            cellAttr.Initialize();

            cellAttr.dgBottom   = (short)((lineStyle >>  0) & 0x0F);
            cellAttr.icvBottom  = (short)((lineStyle >>  8) & 0xFF);

            return SetAttr(sx, sy, ex, ey, cellAttr);
        }

        /// <summary>
        /// Sets only the top edge for the range, with the same lineStyle decoding as LtcLine.
        /// </summary>
        internal int OverLine(int sx, int sy, int ex, int ey, int lineStyle)
        {
            // シートにデータがない場合
            if (
                xlsBookData == null ||
                xlsBookData.baseXlsStorage == null
               )
                return -3;

            CELLATTR    cellAttr = new CELLATTR();
            cellAttr.Initialize();

            cellAttr.dgTop   = (short)((lineStyle >>  0) & 0x0F);
            cellAttr.icvTop  = (short)((lineStyle >>  8) & 0xFF);

            return SetAttr(sx, sy, ex, ey, cellAttr);
        }

        /// <summary>
        /// Sets only the left edge for the range, with the same lineStyle decoding as LtcLine.
        /// </summary>
        internal int LeftLine(int sx, int sy, int ex, int ey, int lineStyle)
        {
            // シートにデータがない場合
            if (
                xlsBookData == null ||
                xlsBookData.baseXlsStorage == null
               )
                return -3;

            CELLATTR    cellAttr = new CELLATTR();
            cellAttr.Initialize();

            cellAttr.dgLeft   = (short)((lineStyle >>  0) & 0x0F);
            cellAttr.icvLeft  = (short)((lineStyle >>  8) & 0xFF);

            return SetAttr(sx, sy, ex, ey, cellAttr);
        }

        /// <summary>
        /// Sets only the right edge for the range, with the same lineStyle decoding as LtcLine.
        /// </summary>
        internal int RightLine(int sx, int sy, int ex, int ey, int lineStyle)
        {
            // シートにデータがない場合
            if (
                xlsBookData == null ||
                xlsBookData.baseXlsStorage == null
               )
                return -3;

            CELLATTR    cellAttr = new CELLATTR();
            cellAttr.Initialize();

            cellAttr.dgRight   = (short)((lineStyle >>  0) & 0x0F);
            cellAttr.icvRight  = (short)((lineStyle >>  8) & 0xFF);

            return SetAttr(sx, sy, ex, ey, cellAttr);
        }

        /// <summary>
        /// Sets the diagonal line for the range. diag is copied unchanged into grbitDiag, and
        /// lineStyle is decoded as in the other edge methods.
        /// </summary>
        internal int DiagLine(int sx, int sy, int ex, int ey, int lineStyle, int diag)
        {
            // シートにデータがない場合
            if (
                xlsBookData == null ||
                xlsBookData.baseXlsStorage == null
               )
                return -3;

            CELLATTR    cellAttr = new CELLATTR();
            cellAttr.Initialize();

            cellAttr.grbitDiag = (short)diag;
            cellAttr.dgDiag     = (short)((lineStyle >>  0) & 0x0F);
            cellAttr.icvDiag    = (short)((lineStyle >>  8) & 0xFF);

            return SetAttr(sx, sy, ex, ey, cellAttr);
        }

        /// <summary>
        /// Returns the position recorded for a variable name as (x, y), or (-1, -1) when the book
        /// has no storage or GetVarNameInfo fails. depth and index are fetched but not used here.
        /// </summary>
        internal Point GetVarNamePos(string varName)
        {
            // シートにデータがない場合
            if (xlsBookData == null ||
                xlsBookData.baseXlsStorage == null)
                return new Point(-1, -1);

            int x = -1;
            int y = -1;
            int depth = -1;
            int index = -1;

            int ret = GetVarNameInfo(varName, ref x, ref y, ref depth, ref index);
            if (ret != XlsMisc.RET_NORMAL)
                return new Point(-1, -1);

            return new Point(x, y);
        }

        /// <summary>
        /// Looks up a variable name in xlsVarName.varNameList and returns that entry's sx and sy. A
        /// pos of -1 means search by name first; any other value indexes the list directly. flg
        /// becomes true only when the entry's str equals varName by a case-sensitive comparison.
        /// </summary>
        internal Point GetVarNamePos(string varName, ref int pos, ref bool flg)
        {
            // シートにデータがない場合
            if (xlsBookData == null ||
                xlsBookData.baseXlsStorage == null)
                return new Point(-1, -1);

            flg = false;

            int orgPos = pos;
            // pos is decremented after Search, so a search result of 0 becomes -1 and returns (-1,
            // -1) just below.
            if (pos == -1)
            {
                xlsVarName.Search(varName, 0xFFFF, 0xFFFF, ref pos);
                pos--;
            }

            if (pos < 0)
            {
                return new Point(-1, -1);
            }

            // A null entry returns (-1, -1) and leaves pos as it is.
            VarName v = xlsVarName.varNameList[pos];
            if (v == null)
            {
                return new Point(-1, -1);
            }

            // On a name mismatch, a pos supplied by the caller is reset to -1, while a pos found
            // by the search keeps its value.
            if (string.Compare(varName, v.str, false) != 0)
            {
                if (orgPos == -1)
                    return new Point(-1, -1);

                pos = -1;
                return new Point(-1, -1);
            }

            flg = true;
            return new Point(v.sx, v.sy);
        }

        /// <summary>
        /// Replaces the text of every text box in chart whose text equals varName with s. For each
        /// match it rewrites the text record, adds further records when the text is long, patches
        /// the owning TXO's character count and rebuilds the runs record. It returns -34 when bit 2
        /// of XlsVarName.insertMode is set or when no text box matched.
        /// </summary>
        internal int VarNameToString(string varName, string s)
        {
            if ((XlsVarName.insertMode & 2) != 0)
                return -34;

            // シートにデータがない場合
            if (xlsBookData == null ||
                xlsBookData.baseXlsStorage == null)
                return -3;

            // isTxo is set by a TXO and cleared after that box's second CONTINUE. continueCount 0
            // means the next CONTINUE holds text, and 1 means it holds runs. targetTxo is the
            // 1-based number of the matching TXO.
            bool isTxo = false;
            bool isTarget = false;
            bool foundFlg = false;
            int txoCount = 0;
            int targetTxo = 0;
            int textLen = 0;
            int recNo = 0;
            int continueCount = 0;
            int cch = 0;

            short retx = -1;
            short rety = -1;
            byte[] mem = null;
            // work collects a copy of the records read, so the TXO that precedes a matched text
            // can be found again and patched after its text has been replaced.
            XlsList work = new XlsList();

            // A null s is treated as empty text, which also sets the text box's bit further down.
            if (s == null)
                s = "";
            int strLen = s.Length;

            chart.Top();
            while (chart.SortedRead(ref retx, ref rety, ref mem, 1) == 0)
            {
                // recNo counts the records read so far and is passed to ImageAppend as the record
                // number.
                recNo++;
                if (retx == XlsRecordId.RECORD_TXO)
                {
                    // Offset 10 of a TXO holds the character count of its text; cch tracks how
                    // much of that text is still expected in CONTINUE records.
                    cch = XlsBitConverter.ToUInt16(mem, 10);
                    isTxo = true;
                    work.Append(retx, rety, mem);
                    txoCount++;
                }
                else if (isTxo &&
                    retx == XlsRecordId.RECORD_CONTINUE && continueCount == 0)
                {
                    // The text is trimmed and then compared case-sensitively, so a box holding '
                    // NAME ' matches a varName of 'NAME'.
                    if (string.Compare(XlsShared.GetUniString(mem, 0, 1).Trim(), varName, false) == 0)
                    {
                        foundFlg = true;
                        isTarget = true;
                        targetTxo = txoCount;
                    }
                    continueCount++;

                    if (!isTarget)
                    {
                        // mem[0] is the flag byte: nonzero means two bytes per character, so a
                        // CONTINUE of length 11 holds 5 characters, and otherwise 10. While cch
                        // stays above 0, continueCount is put back to 0 so the next CONTINUE is
                        // also read as text.
                        if (mem[0] != 0)
                            cch -= (rety - 1) / 2;
                        else
                            cch -= rety - 1;

                        // テキストが続く場合
                        if (cch > 0)
                            continueCount--;

                        // The upper 16 bits of the current node's pos are compared with recNo. A
                        // match copies the record into work; otherwise recNo is resynchronised to
                        // that number, or stepped back by one when the number is 0.
                        ushort nodeNo = (ushort)((chart.nowNode.pos >> 16) & 0xFFFF);
                        if (nodeNo == recNo)
                            work.Append(retx, rety, mem);
                        else
                            recNo = nodeNo == 0 ? recNo - 1 : nodeNo;
                    }
                    else
                    {
                        bool isContinue = false;
                        BiffString bstr = new BiffString();
                        // SetString encodes s and sets bstr.grbit, and the flag byte is prepended
                        // to form the new CONTINUE body. textLen counts characters: if SetString
                        // gives grbit 1 and 6 bytes for 'ABC', textLen is 3 and rety is 7.
                        byte[] strBytes = XlsShared.SetString(s, ref bstr);
                        List<byte> buf = new List<byte>(strBytes);
                        buf.Insert(0, bstr.grbit);
                        textLen = bstr.grbit != 0 ? strBytes.Length / 2 : strBytes.Length;

                        // Text reaching 8224 bytes (8223 for two-byte text) has its first record
                        // length capped at that size, and the remaining characters follow in
                        // further CONTINUE records.
                        if ((bstr.grbit == 0 && strBytes.Length >= 8224) ||
                            (bstr.grbit == 1 && strBytes.Length >= 8223))
                        {
                            rety = (short)(bstr.grbit != 0 ? 8223 : 8224);
                            isContinue = true;
                        }
                        else
                        {
                            rety = (short)(strBytes.Length + 1);
                        }
                        // The replacement text record is written into chart at recNo, and the same
                        // bytes are mirrored into work.
                        chart.ImageAppend(retx, rety, buf.ToArray(), (uint)recNo, 1, 0, 0);
                        work.Append(retx, rety, buf.ToArray());

                        // 1レコードに収まらない場合は分割して追加
                        if (isContinue)
                        {
                            // written counts the characters already placed, derived from each
                            // piece's length. Example: 10000 single-byte characters give a first
                            // length of 8224, which adds 8223. The second piece of 1777 characters
                            // then has length 1778 and brings written to 10000, ending the loop.
                            int written = 0;
                            while (true)
                            {
                                written += bstr.grbit != 0 ? (rety - 1) / 2 : rety - 1;
                                if (textLen - written == 0)
                                    break;

                                strBytes = XlsShared.SetString(s.Substring(written, strLen - written), ref bstr);
                                buf = new List<byte>(strBytes);
                                buf.Insert(0, bstr.grbit);
                                if ((bstr.grbit == 0 && strBytes.Length >= 8224) ||
                                    (bstr.grbit == 1 && strBytes.Length >= 8223))
                                {
                                    rety = (short)(bstr.grbit != 0 ? 8223 : 8224);
                                    isContinue = true;
                                }
                                else
                                {
                                    rety = (short)(strBytes.Length + 1);
                                }

                                // Each further piece becomes a new record node linked after
                                // chart's current node, with the previous next node chained behind
                                // it.
                                XlsListNode nowNode = chart.nowNode;
                                XlsListNode nextNode = chart.nextNode;
                                XlsListNode newNode = chart.CreateRecord(retx, rety, buf.ToArray(), 0, 0, 0, rety);
                                newNode.nextNode = nextNode;
                                chart.AddRecord(nowNode, newNode);
                            }
                        }

                        // TXOのテキスト長を更新する
                        if (targetTxo > 0)
                        {
                            // The matching TXO is found again by counting TXO records in work up
                            // to targetTxo. Its character count at offset 10 is overwritten with
                            // textLen, and the patched record is written back at its record
                            // number.
                            int workRecNo = 0;
                            int workTxo = 0;
                            short workx = -1;
                            short worky = -1;
                            work.Top();
                            while (work.Read(ref workx, ref worky, ref mem) == 0)
                            {
                                workRecNo++;
                                if (workx == XlsRecordId.RECORD_TXO)
                                {
                                    workTxo++;
                                    if (targetTxo == workTxo)
                                    {
                                        Array.Copy(BitConverter.GetBytes((ushort)textLen), 0, mem, 10, 2);
                                        // The box's bit in textBoxVarName is cleared, then set
                                        // again only when the new text is empty.
                                        textBoxVarName.ClearBit(targetTxo - 1);
                                        if (s.Length == 0)
                                            textBoxVarName.SetBit(targetTxo - 1, true);
                                        targetTxo = 0;
                                        chart.ImageAppend(workx, worky, mem, (uint)workRecNo, 1, 0, 0);
                                        break;
                                    }
                                }
                            }
                        }
                    }
                }
                else if (isTxo &&
                    retx == XlsRecordId.RECORD_CONTINUE && continueCount == 1)
                {
                    if (isTarget)
                    {
                        // A fresh runs record of the old length is built from zeros. It keeps
                        // bytes 2 and 3 of the old record and writes textLen as four bytes at
                        // offset 8; every other byte of the old runs is dropped.
                        byte[] runs = new byte[rety];
                        Array.Copy(mem, 2, runs, 2, 2);
                        Array.Copy(BitConverter.GetBytes(textLen), 0, runs, 8, 4);
                        chart.ImageAppend(XlsRecordId.RECORD_CONTINUE, rety, runs, (uint)recNo, 1, 0, 0);
                        work.Append(XlsRecordId.RECORD_CONTINUE, rety, runs);
                    }
                    else
                    {
                        work.Append(retx, rety, mem);
                    }
                    // The second CONTINUE closes the text box, so all per-box state is reset for
                    // the next TXO.
                    isTarget = false;
                    isTxo = false;
                    continueCount = 0;
                }
                else
                {
                    work.Append(retx, rety, mem);
                }
            }
            // -34 is returned when no text box matched varName.
            if (!foundFlg)
                return -34;

            return XlsMisc.RET_NORMAL;
        }

        /// <summary>
        /// Returns RET_NORMAL when some text box's text equals varName, and -34 otherwise; chart is
        /// only read, never changed.
        /// </summary>
        internal int SearchVarNameTextBox(string varName)
        {
            // シートにデータがない場合
            if (xlsBookData == null ||
                xlsBookData.baseXlsStorage == null)
                return -3;

            bool exists = false;
            bool foundFlg = false;
            int foundCount = 0;
            int cch = 0;

            short retx = -1;
            short rety = -1;
            byte[] mem = null;
            chart.Top();

            while (chart.SortedRead(ref retx, ref rety, ref mem, 1) == 0)
            {

                if (retx == XlsRecordId.RECORD_TXO)
                {
                    // Offset 10 of the TXO gives the character count that is passed to
                    // IsTxoVarName along with the text record.
                    cch = XlsBitConverter.ToUInt16(mem, 10);
                    exists = true;
                }
                else if (exists &&
                    retx == XlsRecordId.RECORD_CONTINUE && foundCount == 0)
                {
                    // Only text accepted by IsTxoVarName is compared, after trimming; this
                    // string.Compare overload is case-sensitive and uses the current culture.
                    if (IsTxoVarName(mem, cch))
                    {
                        string s = XlsShared.GetUniString(mem, 0, 1).Trim();
                        if (string.Compare(varName, s) == 0)
                        {
                            foundFlg = true;
                            break;
                        }
                    }
                    // After the text record foundCount is 1, so the next CONTINUE is treated as
                    // the runs record and clears the state for the next TXO.
                    foundCount++;
                }
                else if (exists &&
                    retx == XlsRecordId.RECORD_CONTINUE && foundCount == 1)
                {
                    foundFlg = false;
                    exists = false;
                    foundCount = 0;
                }
            }
            if (!foundFlg)
                return -34;

            return XlsMisc.RET_NORMAL;
        }


        /// <summary>
        /// Counts the shapes on the current sheet and prepares the book's shape and drawing-group
        /// state. A shape is counted when an OBJ record directly follows an MSODRAWING or a
        /// qualifying CONTINUE, and an OBJ of type 0x0005 counts as one shape whose records run to
        /// the next EOF. Memory mode returns the count. Read mode returns firstNo: the stream
        /// offset of the first counted shape's drawing record, or GetPatternCount's return when no
        /// shape is counted.
        /// </summary>
        internal int GetShapeCount()
        {
            // シートにデータがない場合
            if (xlsBookData == null ||
                xlsBookData.baseXlsStorage == null)
                return -3;

            int shapeCount = 0;
            short retx = -1;
            short rety = -1;
            byte[] mem = null;
            int patternCount = 0;

            bool WsBoolFlg = false;

            // groupSheetNo is moved to the current sheet, and shapeGroup and msoDrawingGroup are
            // reset, so state from another sheet does not reach GetShapeInfo.
            if (xlsBookData.groupSheetNo != xlsBookData.currentSheetNo)
                xlsBookData.groupSheetNo = (short)xlsBookData.currentSheetNo;
            xlsBookData.shapeGroup.Init();
            xlsBookData.msoDrawingGroup.Init();
            // The txture and pattern arrays are sized to the pattern count; when the count is 0
            // they stay as Init left them.
            int firstNo = xlsBookData.GetPatternCount(ref patternCount);
            if (patternCount > 0)
            {
                xlsBookData.msoDrawingGroup.txture = new short[patternCount];
                xlsBookData.msoDrawingGroup.pattern = new short[patternCount];
            }

            // startPosition is the stream offset of the record being read. point holds the offset
            // of the drawing record that began the current shape, or -1 when none. nextSize is the
            // previous record's data length.
            int startPosition = 0;
            int point = -1;
            int nextSize = 0;
            XlsStorage cache = null;
            if (!xlsBookData.isReadMode)
            {
                chart.Top();
            }
            else
            {
                cache = xlsBookData.baseXlsStorage;
                // Read mode scans the base stream from the sheet's start offset instead of the
                // chart list.
                startPosition = xlsBookData.GetStartPos(xlsBookData.currentSheetNo);
                cache.Seek(startPosition);
            }

            while (true)
            {
                if (!xlsBookData.isReadMode)
                {
                    if (chart.Read(ref retx, ref rety, ref mem) != 0)
                        break;
                }
                else
                {
                    if (cache.ReadRecord(ref retx, ref rety) != 0)
                        break;
                    mem = cache.buffer;
                }
                // Inside an object of type 0x0005, every record is skipped until its EOF, which
                // counts the object as one shape; that EOF does not end the scan.
                if (WsBoolFlg)
                {
                    if (retx == XlsRecordId.RECORD_EOF)
                    {
                        WsBoolFlg = false;
                        shapeCount++;
                    }
                    point = -1;
                }
                else if (retx == XlsRecordId.RECORD_OBJ)
                {
                    int typeFlags = XlsBitConverter.ToInt16(mem, 4);
                    if (typeFlags == 0x0005)
                    {
                        WsBoolFlg = true;
                    }
                    else if (point != -1)
                    {
                        // The drawing offset of the first counted shape becomes firstNo.
                        shapeCount++;
                        if (shapeCount == 1)
                            firstNo = point;
                    }
                    point = -1;
                }
                else if (retx == XlsRecordId.RECORD_MSODRAWING)
                {
                    point = startPosition;
                }
                else if (retx == XlsRecordId.RECORD_CONTINUE)
                {
                    if (rety >= 4)
                    {
                        // A CONTINUE whose first four bytes, masked with 0xFF0000FF, equal
                        // 0xF000000F starts a new drawing at this offset. After a record exactly
                        // 8224 long, it does so only when no offset is held; otherwise the held
                        // offset is kept.
                        uint ftType = XlsBitConverter.ToUInt32(mem, 0) & 0xFF0000FF;
                        if (ftType == 0xF000000F)
                        {
                            if (nextSize < 8224 || (nextSize == 8224 && point == -1))
                                point = startPosition;
                        }
                    }
                }
                else
                {
                    // Any other record drops the held offset, so an OBJ must directly follow
                    // drawing records to be counted; the sheet's EOF ends the scan.
                    point = -1;
                    if (retx == XlsRecordId.RECORD_EOF) break;
                }
                // Each record advances the offset by its data length plus a four-byte header.
                // Example: records of 8 and 20 bytes move startPosition from 0 to 12 and then to
                // 36.
                startPosition += (rety + 4);
                nextSize = rety;
            }
            if (!xlsBookData.isReadMode)
                return shapeCount;
            return firstNo;
        }

        /// <summary>
        /// Reads the next shape from chart, continuing from the cursor the previous call left
        /// unless isFirst rewinds it. Data from an MSODRAWING and its CONTINUE records is gathered
        /// until an OBJ, or the EOF closing a type 0x0005 object, ends the shape. The data is
        /// parsed into shapeGroup or shapeData and shapePosition, and a following TXO fills
        /// textBoxInfo. The method returns RET_ERROR when chart ends before a shape is complete.
        /// </summary>
        internal int GetShapeInfo(ref int type, ref SHAPEDATA shapeData,
                                ref SHAPEPOSITION shapePosition,
                                ref TEXTBOXINFO textBoxInfo, bool isFirst)
        {
            // シートにデータがない場合
            if (xlsBookData == null ||
                xlsBookData.baseXlsStorage == null)
                return -3;

            // shapeData is initialised from the type stored by the previous shape, which
            // GetShapeCount resets before the first shape is read.
            shapeData.Init(xlsBookData.shapeGroup.type);
            if (isFirst)
                chart.Top();
            type = -1;
            short retx = -1;
            short rety = -1;
            byte[] mem = null;
            bool WsBoolFlg = false;
            int size = 0;
            bool saveFlg = false;
            // Up to 2048 chunks are held as references to the record bodies; size totals every
            // chunk length, including chunks past that limit.
            byte[][] memBuf = new byte[2048][];
            short[] sizeBuf = new short[2048];
            int bufCount = 0;
            short nextSize = 0;
            while (chart.SortedRead(ref retx, ref rety, ref mem, 0) == 0)
            {
                if (WsBoolFlg)
                {
                    nextSize = rety;
                    if (retx != XlsRecordId.RECORD_EOF)
                        continue;
                    WsBoolFlg = false;
                    saveFlg = true;
                }
                else
                {
                    if (retx == XlsRecordId.RECORD_OBJ)
                    {
                        int typeFlags = XlsBitConverter.ToInt16(mem, 4);
                        if (typeFlags == 0x0005)
                        {
                            WsBoolFlg = true;
                            type = typeFlags;
                        }
                        else if (bufCount != 0)
                        {
                            type = typeFlags;
                            saveFlg = true;
                        }
                        else
                        {
                            bufCount = 0;
                        }
                    }
                    else if (retx == XlsRecordId.RECORD_MSODRAWING)
                    {
                        // An MSODRAWING always starts a new shape and discards any chunks gathered
                        // before it.
                        bufCount = 0;
                        size = 0;
                        if (rety > 0)
                        {
                            memBuf[bufCount] = mem;
                            sizeBuf[bufCount] = rety;
                            bufCount++;
                        }
                        size += rety;
                    }
                    else if (retx == XlsRecordId.RECORD_CONTINUE)
                    {
                        if (rety >= 4)
                        {
                            uint ftType = XlsBitConverter.ToUInt32(mem, 0) & 0xFF0000FF;
                            if (ftType == 0xF000000F)
                            {
                                // This is the same new-drawing test as in GetShapeCount. After an
                                // 8224-long record, the CONTINUE extends the current buffer unless
                                // that buffer is empty.
                                if (nextSize < 8224 || (nextSize == 8224 && bufCount == 0))
                                {
                                    bufCount = 0;
                                    size = 0;
                                }
                            }
                        }
                        if (bufCount < 2048)
                        {
                            if (rety > 0)
                            {
                                memBuf[bufCount] = mem;
                                sizeBuf[bufCount] = rety;
                                bufCount++;
                            }
                        }
                        size += rety;
                    }
                    else
                    {
                        bufCount = 0;
                        if (retx == XlsRecordId.RECORD_EOF)
                            break;
                    }
                }
                nextSize = rety;
                if (saveFlg)
                {
                    // With no data, or a full buffer of 2048 chunks, the method returns RET_NORMAL
                    // with type -1 instead of parsing.
                    if (bufCount == 0 || bufCount == 2048)
                    {
                        type = -1;
                        return XlsMisc.RET_NORMAL;
                    }

                    // The chunks are concatenated in read order into one block of size bytes for
                    // the parsers.
                    byte[] dataMem = new byte[size];
                    nextSize = 0;
                    int pos = 0;
                    for (int i = 0; i < bufCount; i++)
                    {
                        memBuf[i].CopyTo(dataMem, pos);
                        pos += sizeBuf[i];
                    }
                    xlsBookData.shapeGroup.type = type;
                    // Type 0 is parsed as a group into the book's shapeGroup; other types go to
                    // shapeData. type becomes -1 when bit 0x0010 of the 16-bit value at offset 8
                    // of the last record read is clear.
                    if (xlsBookData.shapeGroup.type == 0)
                    {
                        GetGroupData(dataMem, size, ref xlsBookData.shapeGroup);
                    }
                    else
                    {
                        GetShapeData(dataMem, size, ref shapeData);
                        if (mem.Length >8 && 
                            (XlsBitConverter.ToInt16(mem, 8) & 0x0010) != 0x0010)
                            type = -1;
                    }
                    // Position parsing receives shapeData.arrowDirect and the shared shapeGroup as
                    // well as the data block.
                    GetShapePos(dataMem, size, ref shapePosition, shapeData.arrowDirect, ref xlsBookData.shapeGroup);
                    // A shape with isOle set returns here without reading a text box.
                    if (shapeData.isOle)
                        return XlsMisc.RET_NORMAL;

                    dataMem = null;

                    saveFlg = false;
                    bufCount = 0;
                    size = 0;
                    nextSize = 0;

                    // A text box follows only as an 8-byte MSODRAWING or CONTINUE and then a TXO.
                    // Any other next record returns with the shape alone, while a failed read of
                    // that pair leaves the loop and returns RET_ERROR.
                    if (chart.nextNode == null)
                        return XlsMisc.RET_NORMAL;
                    if (chart.nextNode.id != XlsRecordId.RECORD_MSODRAWING &&
                        chart.nextNode.id != XlsRecordId.RECORD_CONTINUE)
                        return XlsMisc.RET_NORMAL;
                    if (chart.nextNode.len != 8)
                        return XlsMisc.RET_NORMAL;
                    if (chart.SortedRead(ref retx, ref rety, ref mem, 0) != 0 ||
                        (retx != XlsRecordId.RECORD_MSODRAWING &&
                         retx != XlsRecordId.RECORD_CONTINUE) ||
                        (chart.SortedRead(ref retx, ref rety, ref mem, 0) != 0 ||
                        retx != XlsRecordId.RECORD_TXO))
                        break;
                    textBoxInfo.Init();
                    // The TXO fields are decoded as follows: alcH comes from bits 1 to 3 of the
                    // first word and alcV from bits 4 to 6, isSpace from bit 14, rot from offset
                    // 2, the character count from offset 10 and the runs byte length from offset
                    // 12. Example: a first word of 0x0012 gives alcH 1 and alcV 1.
                    UInt16 val = XlsBitConverter.ToUInt16(mem, 0);
                    int charCount = XlsBitConverter.ToUInt16(mem, 10);

                    textBoxInfo.textBox.alcH = (short)((val >> 1) & 0x07);
                    textBoxInfo.textBox.alcH = (short)((val >> 1) & 0x07);
                    textBoxInfo.textBox.alcV = (short)((val >> 4) & 0x07);
                    textBoxInfo.textBox.isSpace = ((val >> 14) & 0x01) == 0 ? false : true;

                    textBoxInfo.textBox.rot = XlsBitConverter.ToInt16(mem, 2);
                    // textBox.cch holds twice the character count, while charCount keeps the plain
                    // count for the text loop below.
                    textBoxInfo.textBox.cch = XlsBitConverter.ToUInt16(mem, 10) * 2u;
                    UInt16 cbRuns = XlsBitConverter.ToUInt16(mem, 12);
                    // Each run entry is eight bytes, so a cbRuns of 24 gives 3 runs.
                    textBoxInfo.textBox.cbRuns = (short)(cbRuns / 8);

                    if (textBoxInfo.textBox.cch == 0)
                        return XlsMisc.RET_NORMAL;

                    if (chart.nextNode == null)
                        break;
                    if (chart.nextNode.id != XlsRecordId.RECORD_CONTINUE)
                        return XlsMisc.RET_NORMAL;

                    textBoxInfo.textData.s = "";
                    // Text CONTINUE records are appended until the string holds charCount
                    // characters. Each record starts with a flag byte: 0 means Latin1 single-byte
                    // text, and anything else means UTF-16 text, in the remaining rety - 1 bytes.
                    // A missing, non-CONTINUE or short record returns RET_ERROR.
                    do
                    {
                        if (chart.SortedRead(ref retx, ref rety, ref mem, 0) != 0 ||
                            retx != XlsRecordId.RECORD_CONTINUE)
                            return XlsMisc.RET_ERROR;

                        if (charCount <= 0)
                            break;

                        if (mem == null || rety < 1 || mem.Length < rety)
                            return XlsMisc.RET_ERROR;

                        if (mem[0] == 0)
                        {
                            textBoxInfo.textData.s +=
                                XlsShared.Latin1.GetString(mem, 1, rety - 1);
                        }
                        else
                        {
                            textBoxInfo.textData.s +=
                                Encoding.Unicode.GetString(mem, 1, rety - 1);
                        }
                    }
                    while (textBoxInfo.textData.s.Length < charCount);

                    if (chart.nextNode == null)
                        return XlsMisc.RET_NORMAL;
                    if (chart.nextNode.id != XlsRecordId.RECORD_CONTINUE)
                        return XlsMisc.RET_NORMAL;
                    // In the runs record, each eight-byte entry gives first at +0 and fntNo at +2.
                    // Reading stops early when an entry's first four bytes would pass the end of
                    // the record.
                    if (chart.SortedRead(ref retx, ref rety, ref mem, 0) == 0 &&
                        retx == XlsRecordId.RECORD_CONTINUE)
                    {
                        if (textBoxInfo.textBox.cbRuns > 0)
                        {
                            textBoxInfo.textData.first = new short[textBoxInfo.textBox.cbRuns];
                            textBoxInfo.textData.fntNo = new short[textBoxInfo.textBox.cbRuns];
                        }
                        int length = textBoxInfo.textBox.cbRuns;
                        for (int i = 0; i < length; i++)
                        {
                            if (mem == null || (i * 8) + 4 > rety || (i * 8) + 4 > mem.Length)
                                break;
                            textBoxInfo.textData.first[i] = XlsBitConverter.ToInt16(mem, i * 8);
                            textBoxInfo.textData.fntNo[i] = XlsBitConverter.ToInt16(mem, (i * 8) + 2);
                        }

                        return XlsMisc.RET_NORMAL;
                    }

                    return XlsMisc.RET_ERROR;
                }
            }

            // The method reaches here when chart ends before a shape is complete, or when reading
            // a text box's records fails.
            return XlsMisc.RET_ERROR;
        }

        /// <summary>
        /// Adds an image from fileName to the sheet. The book's image97 records are loaded into a
        /// fresh XlsListImageEx, AppendImage adds the picture using chart and prop, and ImageSave
        /// writes the result back to image97. A failed append returns -34 before the save step
        /// runs.
        /// </summary>
        internal int DrawImageFile(int imageNo, IMAGEPROPERTIES prop, string fileName)
        {
            if (xlsBookData == null ||
                xlsBookData.baseXlsStorage == null)
                return -3;


            XlsListImageEx imageEx = new XlsListImageEx();
            imageEx.ImageLoad(xlsBookData.image97);

            if (!imageEx.AppendImage(xlsBookData.image97,
                                    chart,
                                    imageNo,
                                    prop,
                                    fileName,
                                    null))
                return -34;

            imageEx.ImageSave(xlsBookData.image97);

            return XlsMisc.RET_NORMAL;
        }

        /// <summary>
        /// Works like DrawImageFile, but takes the image bytes directly and passes null as the file
        /// name.
        /// </summary>
        internal int DrawImage(int imageNo, IMAGEPROPERTIES prop, byte[] bytes)
        {
            if (xlsBookData == null ||
                xlsBookData.baseXlsStorage == null)
                return -3;


            XlsListImageEx imageEx = new XlsListImageEx();
            imageEx.ImageLoad(xlsBookData.image97);

            if (!imageEx.AppendImage(xlsBookData.image97,
                                    chart,
                                    imageNo,
                                    prop,
                                    null,
                                    bytes
                                    ))
                return -34;

            imageEx.ImageSave(xlsBookData.image97);

            return XlsMisc.RET_NORMAL;
        }

        /// <summary>
        /// Adds shape shapeID with prop through AppendShape, using the same load, append and save
        /// sequence as the image methods; the save runs only after a successful append.
        /// </summary>
        internal int DrawShape(int shapeID, IMAGEPROPERTIES prop)
        {
            if (xlsBookData == null ||
                xlsBookData.baseXlsStorage == null)
                return -3;

            XlsListImageEx imageEx = new XlsListImageEx();
            imageEx.ImageLoad(xlsBookData.image97);
            if (!imageEx.AppendShape(xlsBookData.image97, chart, shapeID, prop))
                return -34;
            imageEx.ImageSave(xlsBookData.image97);

            return XlsMisc.RET_NORMAL;
        }

       
        /// <summary>
        /// Extracts the picture at a 1-based index from the drawing group. The return value is the
        /// picture's byte length, its FBSE size minus 25, or 0 when there is no picture at that
        /// index. type is set to 1 for a WMF picture and 0 otherwise. data, when given, receives
        /// the bytes and must hold at least that many. fileName, when given, receives the raw bytes
        /// for type 0, or a WMF file decompressed through WMFGzip.
        /// </summary>
        internal int GetImageBinary(int index, ref byte[] data, ref int type, string fileName)
        {
            // Fills image97 from the stream once, in read mode only; the -34 it returns when
            // image97 is already loaded, or when not in read mode, is ignored.
            ImageLoad();
            XlsListImageEx imageEx = new XlsListImageEx();
            imageEx.ImageLoad(xlsBookData.image97);
            imageEx.GetBlipCount();
            int ret = 0;
            // Blips are addressed from 0, hence index - 1.
            byte[] tmpData = imageEx.GetBlipData(index - 1);
            if (tmpData == null)
                return 0;
            int fileType = 0;
            // The FBSE header is read from offset 8 of the blip data.
            FBSE fbse = new FBSE(tmpData, 8);
            fileType = (fbse.btWin32 == (byte)ePICTUREFILETYPE.PICT_WMF) ? 1 : 0;
            type = fileType;
            // Example: an FBSE size of 1025 gives ret = 1025 - 17 - 8 = 1000, so bytes 69 to 1068
            // of the blip are the picture.
            ret = (int)fbse.size - 17;
            ret -= 8;
            int startPos = 69;
            if (data != null)
            {
                // The copy takes at most the bytes actually present after offset 69.
                Array.Copy(tmpData,
                            startPos,
                            data,
                            0,
                            Math.Min(ret, tmpData.Length - startPos));
            }
            if (!string.IsNullOrEmpty(fileName) && fileType == 0)
            {
                try
                {
                    using (FileStream fileStream = new FileStream(fileName, FileMode.Create))
                    {
                        // Writes ret bytes from offset 69; a failure creating or writing the file
                        // returns -2.
                        fileStream.Write(tmpData, startPos, ret);
                    }
                }
                catch
                {
                    return -2;
                }
            }
            if (!string.IsNullOrEmpty(fileName) && fileType == 1)
            {
                // The WMF path works from offset 68. The compressed data starts 36 bytes further
                // on, and its length comes from the 32-bit value 28 bytes further on, minus 2.
                startPos--;
                WMFGzip wmf = new WMFGzip();
                TemporaryFile gzip = new TemporaryFile();
                // 圧縮形式・デバイス・時間の初期化
                byte[] gzpId = new byte[10] { 31, 139, 8, 0, 0, 0, 0, 0, 0, 11 };
                // A fixed ten-byte header followed by the compressed bytes is written to a
                // temporary file, so that WMFGzip can load it as a gzp file.
                gzip.Create(false);
                gzip.Write(gzpId, 10);
                gzip.Write(tmpData, startPos + 36, XlsBitConverter.ToInt32(tmpData, startPos + 28) - 2);

                gzip.Close();
                string filename = gzip.GetFileName();
                int loadRet = 0;
                // 取り出したデータをgzpとして解凍
                loadRet = wmf.LoadGzpFile(filename);
                // The temporary file is deleted right after loading, whether or not the load
                // succeeded.
                File.Delete(filename);
                // 解凍に失敗した場合エラー
                if (loadRet != 0)
                {
                    // Failures return -3 when loading fails, -4 when conversion fails and -5 when
                    // the WMF file cannot be saved; the return codes on this path differ from
                    // those of the raw path.
                    return -3;
                }

                // WMFにして保存
                if (wmf.GzpToRaw() != 0)
                {
                    return -4;
                }
                if (wmf.SaveRawFile(fileName) != 0)
                {
                    return -5;
                }
            }
            return ret;
        }

        /// <summary>
        /// Fills image97 with the workbook's MSODRAWINGGROUP record and the CONTINUE records after
        /// it. It scans the base stream from its start, decrypts each record when decryption is set
        /// up, and stops at SST or EOF. It runs only in read mode and only while image97 is empty.
        /// When nothing is found, an empty placeholder record is appended, so later calls return
        /// -34 without scanning again.
        /// </summary>
        private int ImageLoad()
        {
            if (!xlsBookData.isReadMode ||
                xlsBookData.image97.dataCount > 0)
                return -34;

            short   wTyp    = -1;
            short   wLen    = -1;
            short   preTyp  = -1;
            XlsStorage  cache = xlsBookData.baseXlsStorage;

            cache.Seek();
            // A ReadHeader return of 4 means a full header was read; a short body read also ends
            // the scan.
            while (cache.ReadHeader(ref wTyp, ref wLen) == 4)
            {
                if (cache.ReadStream(cache.buffer, wLen) != wLen)
                    break;

                if (cache.crypt.IsDecryptDone())
                {
                    // The decrypt offset is the start of the record body: the current position
                    // after the read, minus wLen.
                    cache.crypt.BiffRecDecrypt((uint)(cache.Seek(0, 1)
                                                        - wLen),
                                                    (ushort)wTyp, (ushort)wLen, cache.buffer);
                }
                if (wTyp == XlsRecordId.RECORD_MSODRAWINGGROUP || 
                    (wTyp == XlsRecordId.RECORD_CONTINUE && 
                    preTyp == XlsRecordId.RECORD_MSODRAWINGGROUP))
                {
                    xlsBookData.image97.Append(wTyp, wLen, cache.buffer);
                }
                // preTyp is set once a group record has been seen and is never reset, so every
                // later CONTINUE up to the stop is also appended.
                if (wTyp == XlsRecordId.RECORD_MSODRAWINGGROUP)
                    preTyp = wTyp;

                if (wTyp == XlsRecordId.RECORD_SST || wTyp == XlsRecordId.RECORD_EOF)
                    break;
            }
            if (xlsBookData.image97.dataCount == 0)
                xlsBookData.image97.Append(0, 0, null);

            return XlsMisc.RET_NORMAL;
        }


        /// <summary>
        /// Snaps a row height to an allowed value whose fraction is 0, .25, .5 or .75. The rounding
        /// thresholds depend on the whole part modulo 3, and a fraction at or above the last
        /// threshold rounds up to the next whole value. Example: 15.375 gives vi 15 and vf 37; 15 %
        /// 3 is 0 and 37 lies in 28..67, so the result is 15.5.
        /// </summary>
        internal double RowReVal(double height)
        {
            // XLSファイルから読み込んだ行高を指定可能な値に変換
            short   vi  = (short)((height * 100) / 100);
            // vi is the whole part and vf the hundredths, both truncated; (height * 100) / 100 is
            // just height cut to an integer.
            short   vf  = (short)((height * 100) % 100);

            // 小数部分が指定できない値だった場合丸められた値に変更
            switch (vi % 3)
            {
                // 行高が3で割り切れる高さの場合
            case 0:
                if (vf >= 0 && vf <= 7)
                    vf = 0;
                if (vf >= 8 && vf <= 27)
                    vf = 25;
                if (vf >= 28 && vf <= 67)
                    vf = 50;
                if (vf >= 68 && vf <= 82)
                    vf = 75;
                if (vf >= 83)
                {
                    vi++;
                    vf = 0;
                }
                break;
                // 行高を3で割ると１余る高さの場合
            case 1:
                // Example: 16.875 gives vi 16, remainder 1 and vf 87, which is at least 78, so the
                // result is 17.
                if (vf >= 0 && vf <= 2)
                    vf = 0;
                if (vf >= 3 && vf <= 42)
                    vf = 25;
                if (vf >= 43 && vf <= 57)
                    vf = 50;
                if (vf >= 58 && vf <= 77)
                    vf = 75;
                if (vf >= 78)
                {
                    vi++;
                    vf = 0;
                }
                break;
                // 行高を3で割ると２余る高さの場合
            case 2:
                // Example: 14.125 gives vi 14, remainder 2 and vf 12, which falls in 0..17, so the
                // result is 14.
                if (vf >= 0 && vf <= 17)
                    vf = 0;
                if (vf >= 18 && vf <= 32)
                    vf = 25;
                if (vf >= 33 && vf <= 52)
                    vf = 50;
                if (vf >= 53 && vf <= 92)
                    vf = 75;
                if (vf >= 93)
                {
                    vi++;
                    vf = 0;
                }
                break;
            }
            return (double)((vi * 100) + vf) / 100;
        }

        /// <summary>
        /// Snaps a column width given in hundredths to an allowed value. Widths under 1 snap their
        /// hundredths to the listed values, wider widths snap to eighths rounded to hundredths, and
        /// a fraction past the last threshold rounds up to the next whole width. Example: 837 gives
        /// vi 8 and vf 37, which lies in 32..43, so 838 is returned; 45 gives vi 0 and vf 45, so 46
        /// is returned.
        /// </summary>
        internal int ColReVal(int width)
        {
            // XLSファイルから読み込んだ列幅を指定可能な値に変換
            short   vi  = (short)(width / 100);
            short   vf  = (short)(width % 100);

            // 列幅の整数部が0だった場合
            if (vi == 0)
            {
                // For example, a width of 98 has vf at least 97, so it becomes 100, a full width
                // of 1.
                if (vf >= 0 && vf <= 3)
                    vf = 0;
                if (vf >= 4 && vf <= 11)
                    vf = 8;
                if (vf >= 12 && vf <= 19)
                    vf = 15;
                if (vf >= 20 && vf <= 26)
                    vf = 23;
                if (vf >= 27 && vf <= 34)
                    vf = 31;
                if (vf >= 35 && vf <= 42)
                    vf = 38;
                if (vf >= 43 && vf <= 49)
                    vf = 46;
                if (vf >= 50 && vf <= 57)
                    vf = 54;
                if (vf >= 58 && vf <= 65)
                    vf = 62;
                if (vf >= 66 && vf <= 73)
                    vf = 69;
                if (vf >= 74 && vf <= 80)
                    vf = 77;
                if (vf >= 81 && vf <= 88)
                    vf = 85;
                if (vf >= 89 && vf <= 96)
                    vf = 92;
                if (vf >= 97)
                {
                    vi++;
                    vf = 0;
                }
            }
            // 列幅が1以上の場合
            else
            {
                if (vf >= 0 && vf <= 6)
                    vf = 0;
                if (vf >= 7 && vf <= 18)
                    vf = 13;
                if (vf >= 19 && vf <= 31)
                    vf = 25;
                if (vf >= 32 && vf <= 43)
                    vf = 38;
                if (vf >= 44 && vf <= 56)
                    vf = 50;
                if (vf >= 57 && vf <= 68)
                    vf = 63;
                if (vf >= 69 && vf <= 81)
                    vf = 75;
                if (vf >= 82 && vf <= 93)
                    vf = 88;
                if (vf >= 94)
                {
                    vi++;
                    vf = 0;
                }
            }
            return vi * 100 + vf;
        }

        /// <summary>
        /// Converts a width in hundredths into a raw column value of 256 units per whole width,
        /// minus a correction derived from the font size. A negative width is returned as its
        /// absolute value, and 0 returns 0. Example: fontPoint 11 and width 838 give zeroWidth 8,
        /// remainder 5 and num = 0 * 2 + col[5] = 3. The result is 8.38 * 256 + 255 - 768 / 8 =
        /// 2304.28, truncated to 2304.
        /// </summary>
        internal ushort GetColVal(double fontPoint, int width)
        {
            // 使われているフォントのサイズによって列幅の計算式を変更する。
            if (width < 0)
            {
                return (ushort)(-width);
            }
            if (width == 0)
            {
                return 0;
            }
            // 一定幅で丸められるフォントの場合
            int[]   col
                        = {1 , 0 , 1 , 1 , 2 , 3};

            // zeroWidth is two thirds of fontPoint + 1, truncated. num grows by 2 for every full 6
            // points above 6, plus the col entry for the leftover points, so fontPoint must be at
            // least 6 to index col.
            int zeroWidth = (int)((fontPoint + 1) * 2.0f / 3.0f);
            int remainder = (int)(fontPoint - 6) % 6;
            int num = (int)((fontPoint - 6) / 6) * 2 + col[remainder];
            return (ushort)((double)width / 100 * 256 +
                            256 - 1 - (256 * num) / zeroWidth);
        }
    }
}
