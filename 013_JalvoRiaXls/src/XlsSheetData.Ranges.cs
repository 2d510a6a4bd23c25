/*
 * Builds or removes workbook name records over one or two cell areas of the current sheet, sets
 * and clears page breaks, and reports page breaks, merged areas, data validations and conditional
 * formats for the current sheet. When the book is not in read mode, the answers come from lists
 * kept in memory (pageColBreak, pageRowBreak, mergeCell, dv, end). In read mode, page breaks and
 * merged areas come from scanning the sheet's records in baseXlsStorage from GetStartPos, which
 * moves the storage's shared read position; data validation and conditional format queries return
 * zero or null in read mode. The count methods are meant to run before the array readers:
 * GetBreakCount sizes the arrays for GetVBreak and GetHBreak, and GetMergeCellCount supplies the
 * limit for GetMergeCellScope. Most methods return -3 (or null or 0) while the book or its storage
 * is missing.
 */
using JalvoRia.VBReport8;
using System;
using System.Collections.Generic;
using System.Drawing;

namespace JalvoRia.Xls
{
    internal partial class XlsSheetData : XlsDisposable
    {
        //名前の設定
        internal int SetName(int sx, int sy, int ex, int ey, int specialOption, string name, int sx2, int sy2, int ex2, int ey2)
        {
            if (xlsBookData == null || xlsBookData.baseXlsStorage == null) return -3; //初期化前

            Byte[] buf=null;

            // Link-files mode is rejected with -34 before anything is changed.
            if(xlsBookData.baseXlsStorage.isLinkFilesMode) return -34;

            // The 4-byte record 0x1AE holds the sheet count as a 16-bit value followed by 0x401.
            // It is appended to nameEx only while nameXTI holds no data.
            if (xlsBookData.nameXTI.dataCount == 0)
            {
                buf = new byte[4]; 
                Array.Copy(BitConverter.GetBytes((short)xlsBookData.maxSheet), 0, buf, 0, 2);
                Array.Copy(BitConverter.GetBytes((short)(0x401)), 0, buf, 2, 2);
                xlsBookData.nameEx.Append(0x1AE, 4, buf);
            }

            // flg stays true while there is a record to write. All four first-range values being
            // -1 means no range is given: flg goes false, and the loop below then only deletes a
            // matching name, so the call works as a remove.
            bool flg = true;
            if (sx == ex && sy == ey && sx == sy && sx == -1)
                flg = false;
            else
            {
                // An end value of -1 collapses the range to its start. For example, (sx=2, sy=5,
                // ex=-1, ey=-1) becomes the single cell at column 2, row 5.
                if (ey == -1) ey = sy;
                if (ex == -1) ex = sx;
                // The swaps order each pair, so (sx=7, ex=3) becomes (3, 7). After this, comparing
                // the low end with 0 and the high end with the limit covers both ends.
                if (sx > ex) { int w = sx; sx = ex; ex = w; }
                if (sy > ey) { int w = sy; sy = ey; ey = w; }
                // Rows must lie in 0..0x10000 and columns in 0..0x100, both inclusive as written;
                // anything outside returns -32.
                if (sy < 0 || ey > 0x10000)//行
                    return -32;
                if (sx < 0 || ex > 0x100)//列
                    return -32;
            }

            // The second range is read only in the multi-cell branch below. When the first range
            // is a single cell, the single-reference form is written and any second range is
            // ignored.
            bool hasSecondRange = true;
            // The second range follows the same rules. If it is absent, hasSecondRange stays false
            // and the name covers only the first range.
            if (sx2 == ex2 && sy2 == ey2 && sx2 == sy2 && sx2 == -1)
                hasSecondRange = false;
            else
            {
                if (ey2 == -1) ey2 = sy2;
                if (ex2 == -1) ex2 = sx2;
                if (sx2 > ex2) { int w = sx2; sx2 = ex2; ex2 = w; }
                if (sy2 > ey2) { int w = sy2; sy2 = ey2; ey2 = w; }
                if (sy2 < 0 || ey2 > 0x10000)//行
                    return -32;
                if (sx2 < 0 || ex2 > 0x100)//列
                    return -32;
            }

            // Every reference token written below carries this refID, so each area in the name
            // points at the current sheet.
            int refID = xlsBookData.RefTableAccess(xlsBookData.currentSheetNo);

            NAME newName = new NAME();

            int nameSz;
            int ptr;
            // A nonzero specialOption stores a one-character name whose only byte is the low byte
            // of specialOption, with grbit 0x20, and the name argument is ignored.
            if (specialOption != 0)
            {
                nameSz = 1;
                newName.grbit = 0x20;
                // 32 bytes are enough here: the flag byte is at 0, the name byte at 1, and the
                // largest formula (26 bytes) starts at index 2 and ends at 27.
                if (newName.rgch == null)
                    newName.rgch = new byte[32];
                newName.rgch[0] = 0;
                newName.cch = 1;
                newName.rgch[1] = (Byte)(specialOption & 0xFF);
            }
            else
            {
                BiffString s = new BiffString();
                // SetString encodes the name into buf and fills s with the flag byte and character
                // count. rgch holds that flag byte at index 0, followed by the encoded bytes from
                // index 1.
                buf = XlsShared.SetString(name, ref s);
                if (newName.rgch == null || newName.rgch.Length < buf.Length)
                    newName.rgch = new byte[buf.Length + 32];
                newName.rgch[0] = s.grbit;
                newName.cch = (byte)s.cch;
                Array.Copy(buf, 0, newName.rgch, 1, buf.Length);
                nameSz = buf.Length;
            }
            if (newName.cch > 0xFF)
                return -34;

            // itab is the current sheet number plus one. The match test below compares it, so the
            // same name on another sheet is kept as a separate record.
            newName.itab = (ushort)(xlsBookData.currentSheetNo + 1);
            // The formula tokens start right after the flag byte and the nameSz name bytes.
            ptr = nameSz + 1;
            // A single cell becomes a 7-byte token: type 0x3A, refID, row, column. Column 2, row 5
            // writes 3A, refID, 05 00, 02 00.
            if (sx == ex && sy == ey)
            {
                newName.cce = 7;
                newName.rgch[ptr] = (byte)(0x3A);
                Array.Copy(BitConverter.GetBytes((ushort)refID), 0, newName.rgch, ptr + 1, 2);
                Array.Copy(BitConverter.GetBytes((ushort)sy), 0, newName.rgch, ptr + 3, 2);
                Array.Copy(BitConverter.GetBytes((ushort)sx), 0, newName.rgch, ptr + 5, 2);
            }
            else if(!hasSecondRange)
            {
                // A rectangle becomes an 11-byte token holding refID, first row, last row, first
                // column, last column. Columns 1..3 with rows 0..9 give 3B, refID, 00 00, 09 00,
                // 01 00, 03 00.
                newName.cce = 11;	//11 バイトに設定
                newName.rgch[ptr] = (byte)(0x3B);	//Area3dF にタイプ変更
                Array.Copy(BitConverter.GetBytes((ushort)refID), 0, newName.rgch, ptr + 1, 2);
                Array.Copy(BitConverter.GetBytes((ushort)sy), 0, newName.rgch, ptr + 3, 2);
                Array.Copy(BitConverter.GetBytes((ushort)ey), 0, newName.rgch, ptr + 5, 2);
                Array.Copy(BitConverter.GetBytes((ushort)sx), 0, newName.rgch, ptr + 7, 2);
                Array.Copy(BitConverter.GetBytes((ushort)ex), 0, newName.rgch, ptr + 9, 2);
            }
            else
            {
                // Layout is 0x29, 0x17, one byte left as allocated, two 11-byte 0x3B areas at
                // ptr+3 and ptr+14, then 0x10 (ptgUnion). That makes 1+2+11+11+1 = 26 bytes.
                newName.cce = 26;
                newName.rgch[ptr] = (byte)0x29;
                newName.rgch[ptr+1] = (byte)0x17;
                newName.rgch[ptr+3] = (byte)(0x3B);
                // Both areas reuse the same refID, so the union can only combine cells of the
                // current sheet.
                Array.Copy(BitConverter.GetBytes((ushort)refID), 0, newName.rgch, ptr + 4, 2);
                Array.Copy(BitConverter.GetBytes((ushort)sy), 0, newName.rgch, ptr + 6, 2);
                Array.Copy(BitConverter.GetBytes((ushort)ey), 0, newName.rgch, ptr + 8, 2);
                Array.Copy(BitConverter.GetBytes((ushort)sx), 0, newName.rgch, ptr + 10, 2);
                Array.Copy(BitConverter.GetBytes((ushort)ex), 0, newName.rgch, ptr + 12, 2);
                newName.rgch[ptr+14] = (byte)(0x3B);	//Area3dF にタイプ変更
                Array.Copy(BitConverter.GetBytes((ushort)refID), 0, newName.rgch, ptr + 15, 2);
                Array.Copy(BitConverter.GetBytes((ushort)sy2), 0, newName.rgch, ptr + 17, 2);
                Array.Copy(BitConverter.GetBytes((ushort)ey2), 0, newName.rgch, ptr + 19, 2);
                Array.Copy(BitConverter.GetBytes((ushort)sx2), 0, newName.rgch, ptr + 21, 2);
                Array.Copy(BitConverter.GetBytes((ushort)ex2), 0, newName.rgch, ptr + 23, 2);
                newName.rgch[ptr + 25] = 0x10;
            }

            // The record length is 14 fixed bytes, plus the flag byte, the name bytes and the
            // formula. A one-byte special name with a single cell gives 14+1+1+7 = 23; a 4-byte
            // name with one area gives 14+1+4+11 = 30. sz is fixed here, so reusing nameSz inside
            // the loop does not affect it.
            short sz = (short)(7 * 2 + 1 + nameSz + newName.cce);
            short rid = -1;
            short srid = -1;

            buf = null;
            XlsList xl = xlsBookData.name;
            NAME outName = new NAME();
            xl.Top();
            // Every existing name record on the same sheet with the same grbit and length is
            // compared byte for byte. The first match is replaced in place, and any further
            // matches are only deleted.
            while (xl.Read(ref rid, ref srid, ref buf) == 0)
            {
                if (rid != (short)RecordId.Name)
                {
                    continue;
                }
                outName.SetBytes(buf);
                if (outName.itab != newName.itab || outName.grbit != newName.grbit || outName.cch != newName.cch)
                    continue;
                // Bit 0 of the stored flag byte means two bytes per character, so the compared
                // span is the flag byte plus cch or cch*2 name bytes.
                nameSz = (outName.rgch[0] & 0x1) != 0 ? outName.cch * 2 : outName.cch;
                if (XlsShared.ArrayEquals(outName.rgch, newName.rgch, nameSz + 1) == false)
                    continue;

                XlsListNode matchNode = xl.nowNode;
                XlsListNode nextNode = xl.nextNode;
                XlsListNode firstNode = xl.firstNode;

                // The previous node is passed so the list can unlink the match; null is passed
                // when the match is the first node.
                xl.DeleteRecord(xl.nowNode, firstNode == matchNode ? null : xl.prevNode);

                // If the append point was the removed node, it moves to the following node, so a
                // later Append does not hang off a deleted record.
                if (xl.appendNode == matchNode)
                    xl.appendNode = nextNode;
                if (flg)
                {
                    // The replacement goes in at the list's current node rather than at the end.
                    // After that, flg goes false so later duplicates are just removed.
                    xl.Add(xl.nowNode, (short)RecordId.Name, sz, newName.GetBytes());
                    flg = false;
                }
            }
            // Only when no existing record matched and a range was given is the new name appended
            // at the end of the list. A remove call with no match changes nothing and still
            // returns 0.
            if (flg) xl.Append((short)RecordId.Name, sz, newName.GetBytes());

            return 0;
        }

        //改ページの設定
        internal int Break(int mode, int x, int y, bool flg)
        {
            if (xlsBookData == null || xlsBookData.baseXlsStorage == null) return -3; //初期化前

            // mode 0 works on column breaks (x), mode 1 on row breaks (y), and mode 2 on both. flg
            // true adds a break and false removes it. The check below -1 runs only when x or y is
            // 0.
            if (x == 0 || y == 0)
            {
                if (x < -1 || y < -1)
                    return -34;
            }
            if (mode < 0 || mode > 2)
                return -34;

            bool colBreakFound = false;
            bool rowBreakFound = false;
            int xIndex = -1;
            int yIndex = -1;
            // The casts keep the low 16 bits, so -1 becomes 65535 before searching.
            UInt16 x0 = (UInt16)x;
            UInt16 y0 = (UInt16)y;


            // Search reports whether the value is already listed and sets the index. When the
            // value is absent, Insert below reuses that index as the insert position.
            if (mode == 1 || mode == 2)
                rowBreakFound = pageRowBreak.Search(y0, ref yIndex);

            if (mode == 0 || mode == 2)
                colBreakFound = pageColBreak.Search(x0, ref xIndex);

            // Removing an absent break is a no-op, and it still returns 0.
            if (flg == false)
            {
                //解除
                if (mode == 1 || mode == 2)
                {
                    if (rowBreakFound) pageRowBreak.RemoveAt(yIndex);
                }
                if (mode == 0 || mode == 2)
                {
                    if (colBreakFound) pageColBreak.RemoveAt(xIndex);
                }
                return 0;
            }
            // The limits are 1026 row breaks and 256 column breaks. They are checked before the
            // already-present test, so a full list returns -34 even when the break exists. In mode
            // 2, either full list stops both inserts.
            if ((mode == 1 || mode == 2) && pageRowBreak.Count >= 1026)
            {
                return -34;
            }
            if ((mode == 0 || mode == 2) && pageColBreak.Count >= 256)
            {
                return -34;
            }

            //設定
            if ((mode == 1 || mode == 2) && !rowBreakFound && y != 0)
            {
                pageRowBreak.Insert(yIndex, y0);
            }
            if ((mode == 0 || mode == 2) && !colBreakFound && x != 0)
            {
                pageColBreak.Insert(xIndex, x0);
            }
            return 0;
        }


        internal int GetBreakCount(ref int vCount, ref int hCount)
        {
            if (xlsBookData == null || xlsBookData.baseXlsStorage == null) return -3; //初期化前

            // vCount receives the column-break count and hCount the row-break count, matching
            // GetVBreak and GetHBreak.
            if (xlsBookData.isReadMode == false)
            {
                vCount = pageColBreak.Count;
                hCount = pageRowBreak.Count;
                if (vCount < 0) vCount = 0;
                if (hCount < 0) hCount = 0;
                return 0;
            }

            short rid = -1;
            short srid = -1;

            int xlsPos = xlsBookData.GetStartPos(xlsBookData.currentSheetNo);
            XlsStorage xls = xlsBookData.baseXlsStorage;

            //シートの初めへ
            xls.Seek(xlsPos);

            // The scan stops at record 0x14 or EOF. The first 16-bit value of record 0x1B gives
            // hCount and that of record 0x1A gives vCount; if several are found, the last one
            // wins. When neither record exists, the caller's values are kept apart from the clamp
            // to 0, so callers should pass zeros.
            while (xls.ReadRecord(ref rid, ref srid) == 0)
            {
                if (rid == 0x14 || rid == XlsRecordId.RECORD_EOF)
                    break;
                if (rid == 0x1A || rid == 0x1B)
                {
                    if (rid == 0x1B)
                        hCount = ((int)XlsBitConverter.ToUInt16(xls.buffer, 0));
                    if (rid == 0x1A)
                        vCount = ((int)XlsBitConverter.ToUInt16(xls.buffer, 0));
                }
            }
            if (vCount < 0) vCount = 0;
            if (hCount < 0) hCount = 0;
            return 0;
        }
        internal int GetVBreak(ref int[] vBreak, int vCount)
        {
            if (xlsBookData == null || xlsBookData.baseXlsStorage == null) return -3; //初期化前

            int i;
            if (xlsBookData.isReadMode == false)
            {
                // In memory the count is clamped to the list size. vBreak must hold at least that
                // many entries.
                if (vCount > pageColBreak.Count)
                    vCount = pageColBreak.Count;
                for (i = 0; i < vCount; i++)
                {
                    vBreak[i] = pageColBreak.GetData(i);
                }
                return 0;
            }
            short rid = -1;
            short srid = -1;
            int xlsPos = xlsBookData.GetStartPos(xlsBookData.currentSheetNo);
            XlsStorage xls = xlsBookData.baseXlsStorage;
            //シートの初めへ
            xls.Seek(xlsPos);
            while (xls.ReadRecord(ref rid, ref srid) == 0)
            {
                if (rid == 0x14 || rid == XlsRecordId.RECORD_EOF)
                    break;
                if (rid != 0x1A)
                    continue;

                // Only the first 0x1A record is read. Entries are 6 bytes each after a 2-byte
                // count, and entry i's first value sits at i*6+2 (entry 1 is at offset 8). vCount
                // is not checked against the record's own count, so it should come from
                // GetBreakCount. If no record is found, 0 is returned and the array is left
                // unchanged.
                for (i = 0; i < vCount; i++)
                {
                    vBreak[i] = XlsBitConverter.ToUInt16(xls.buffer, i * 6 + 2);
                }
                break;
            }
            return 0;
        }

        internal int GetHBreak(ref int[] hBreak, int hCount)
        {
            if (xlsBookData == null || xlsBookData.baseXlsStorage == null) return -3; //初期化前

            int i;
            if (xlsBookData.isReadMode == false)
            {
                // Same clamping as GetVBreak, but for row breaks.
                if (hCount > pageRowBreak.Count)
                    hCount = pageRowBreak.Count;
                for (i = 0; i < hCount; i++)
                {
                    hBreak[i] = pageRowBreak.GetData(i);
                }
                return 0;
            }

            short rid = -1;
            short srid = -1;
            int xlsPos = xlsBookData.GetStartPos(xlsBookData.currentSheetNo);
            XlsStorage xls = xlsBookData.baseXlsStorage;

            //シートの初めへ
            xls.Seek(xlsPos);

            while (xls.ReadRecord(ref rid, ref srid) == 0)
            {
                if (rid == 0x14 || rid == XlsRecordId.RECORD_EOF)
                    break;
                if (rid != 0x1B)
                    continue;

                // Same 6-byte layout as the column breaks, read from the first 0x1B record.
                for (i = 0; i < hCount; i++)
                {
                    hBreak[i] = (int)XlsBitConverter.ToUInt16(xls.buffer, i * 6 + 2);
                }
                break;
            }
            return 0;
        }

        internal int GetMergeCellCount()
        {
            if (xlsBookData == null || xlsBookData.baseXlsStorage == null) return -3; //初期化前

            // A negative result (-3) means the book is not initialized; otherwise the merged-area
            // count is the list's record count.
            if (xlsBookData.isReadMode == false)
            {
                return mergeCell.dataCount;
            }

            int mergeCount = 0;
            bool flg = false;

            short rid = -1;
            short srid = -1;

            int xlsPos = xlsBookData.GetStartPos(xlsBookData.currentSheetNo);
            XlsStorage xls = xlsBookData.baseXlsStorage;

            //シートの初めへ
            xls.Seek(xlsPos);

            // An OBJ record whose 16-bit value at offset 4 is 5 starts a stretch that runs to the
            // next EOF. Skipping it keeps that inner EOF from ending the scan and keeps its
            // records out of the count. Only an EOF outside such a stretch ends the scan.
            while (xls.ReadRecord(ref rid, ref srid) == 0)
            {
                if (flg)
                {
                    if (rid == XlsRecordId.RECORD_EOF)
                        flg = false;
                    continue;
                }
                else if (rid == XlsRecordId.RECORD_OBJ)
                {
                    if (XlsBitConverter.ToUInt16(xls.buffer, 4) == 5)
                        flg = true;
                    continue;
                }
                else if(rid==XlsRecordId.RECORD_EOF)
                    break;

                if (rid == 0xE5)
                {
                    // Each 0xE5 record starts with its number of areas, and these are summed
                    // across all such records.
                    mergeCount += XlsBitConverter.ToUInt16(xls.buffer, 0);
                }
            }
            return mergeCount;
        }

        internal System.Drawing.Rectangle[] GetMergeCellScope(int mergeCellCount)
        {
            if (xlsBookData == null || xlsBookData.baseXlsStorage == null) return null;

            short rid = -1;
            short srid = -1;

            List<System.Drawing.Rectangle> l = new List<System.Drawing.Rectangle>();
            // In memory the mergeCellCount argument is not used, and every stored area is
            // returned.
            if (xlsBookData.isReadMode == false)
            {
                Byte[] xbuf = null;
                MERGECELL MERGECELL = new MERGECELL();
                mergeCell.Top();
                while (mergeCell.Read(ref rid, ref srid, ref xbuf) == 0)
                {
                    MERGECELL.SetBytes(xbuf);
                    // Width and Height hold the last column and last row, not sizes: Rectangle(sx,
                    // sy, ex, ey).
                    Rectangle r = new Rectangle((int)MERGECELL.sx, (int)MERGECELL.sy, (int)MERGECELL.ex, (int)MERGECELL.ey);
                    l.Add(r);
                }
                return l.ToArray();
            }

            int count = 0;
            int allcount = 0;
            bool flg = false;

            int xlsPos = xlsBookData.GetStartPos(xlsBookData.currentSheetNo);
            XlsStorage xls = xlsBookData.baseXlsStorage;

            //シートの初めへ
            xls.Seek(xlsPos);

            // The scan uses the same OBJ/EOF skipping as GetMergeCellCount, so both see the same
            // set of 0xE5 records.
            while (xls.ReadRecord(ref rid, ref srid) == 0)
            {
                if (flg)
                {
                    if (rid == XlsRecordId.RECORD_EOF)
                        flg = false;
                    continue;
                }
                else if (rid == XlsRecordId.RECORD_OBJ)
                {
                    if (XlsBitConverter.ToUInt16(xls.buffer, 4) == 5)
                        flg = true;
                    continue;
                }
                else if(rid==XlsRecordId.RECORD_EOF)
                    break;

                if (rid == 0xE5 && rid == 0xE5)
                {
                    // After the 2-byte count, each area takes 8 bytes: first row, last row, first
                    // column, last column. The rectangle is built as (first column, first row,
                    // last column, last row), like the in-memory form.
                    int curCount = XlsBitConverter.ToUInt16(xls.buffer, 0);
                    count = 0;
                    // srid is the record length, so the test stops before reading past it. With
                    // srid 18, entries 0 and 1 are read, and entry 2 stops because 18 < 18 fails.
                    while (count < curCount && count * 8 + 2 < srid)
                    {
                        Rectangle r = new Rectangle(
                         (int)XlsBitConverter.ToUInt16(xls.buffer, (count * 8) + 6)
                        , (int)XlsBitConverter.ToUInt16(xls.buffer, (count * 8) + 2)
                        , (int)XlsBitConverter.ToUInt16(xls.buffer, (count * 8) + 8)
                        , (int)XlsBitConverter.ToUInt16(xls.buffer, (count * 8) + 4)
                        );
                        l.Add(r);
                        count++;
                        allcount++;
                    }
                    // The check runs per record, so the result can hold more areas than
                    // mergeCellCount when the last record holds more.
                    if (allcount >= mergeCellCount)
                    {
                        break;
                    }
                }
            }
            return l.ToArray();
        }

        //データ有効性（数）の取得
        internal int GetDataValidationCount()
        {
            // Zero is returned for a missing book, in read mode and when no 0x1B2 record exists.
            // The count is the 32-bit value at byte 14 of the first 0x1B2 record in the dv list.
            if (xlsBookData == null || xlsBookData.baseXlsStorage == null) return 0;

            if (xlsBookData.isReadMode)
                return 0;

            short rid = -1;
            short srid = -1;
            byte[] xbuf = null;

            dv.Top();
            while (dv.Read(ref rid, ref srid, ref xbuf) == 0)
            {
                if (rid != 0x1B2)
                    continue;
                return XlsBitConverter.ToInt32(xbuf, 14);
            }
            return 0;
        }
        //データ有効性（１つのデータ取得）
        internal JalvoRia.VBReport8.DataValidation GetDataValidation(int index)
        {
            if (xlsBookData == null || xlsBookData.baseXlsStorage == null) return null;

            if (xlsBookData.isReadMode)
                return null;

            short rid = -1;
            short srid = -1;
            byte[] xbuf = null;
            int cnt = 0;

            JalvoRia.VBReport8.DataValidation dv = new JalvoRia.VBReport8.DataValidation();

            // The local dv is the result being filled, while this.dv is the record list. 0x1B2
            // records are skipped, and index counts the remaining records from 0.
            this.dv.Top();
            while (this.dv.Read(ref rid, ref srid, ref xbuf) == 0)
            {
                if (rid == 0x1B2)
                    continue;
                if (cnt != index)
                {
                    cnt++;
                    continue;
                }

                //以下見つけた記録から、値を取得している
                try
                {
                    int p = 0;

                    dv.min = dv.max = 0.0;

                    // The option word packs bit fields: bits 0-3 type, bit 8 allowBlank, bit 18
                    // showInputMessage, bit 19 showErrorMessage, bits 20-23 operator. 0x00140101
                    // gives type 1, allowBlank 1, input 1, error 0, operator 1.
                    int strU = XlsBitConverter.ToInt32(xbuf, 0);
                    dv.type = (DataValidationType)(strU & 0x0f);
                    dv.allowBlank = (strU & 0x0100) >> 8;
                    dv.showInputMessage = (strU & 0x040000) >> 18;
                    dv.showErrorMessage = (strU & 0x080000) >> 19;
                    dv._operator = (DataValidationOperator)((strU & 0x00F00000) >> 20);
                    p += 4;
                    // Each of the four strings is a 2-byte character count, then a flag byte whose
                    // bit 0 means two bytes per character, then the characters. Three wide
                    // characters therefore advance p by 2+7. Trailing '\0' characters are trimmed.
                    Int16 len = XlsBitConverter.ToInt16(xbuf, p);
                    p += 2;
                    Byte type = xbuf[p];
                    dv.promptTitle = XlsShared.GetUniString(xbuf, p, 1, (type & 0x1) != 0 ? len * 2 : len).Trim(new char[] { '\0' });
                    p += ((type & 0x1) != 0) ? len * 2 + 1 : len + 1;

                    len = XlsBitConverter.ToInt16(xbuf, p);
                    p += 2;
                    type = xbuf[p];
                    dv.errorTitle = XlsShared.GetUniString(xbuf, p, 1, (type & 0x1) != 0 ? len * 2 : len).Trim(new char[] { '\0' });
                    p += ((type & 0x1) != 0) ? len * 2 + 1 : len + 1;

                    len = XlsBitConverter.ToInt16(xbuf, p);
                    p += 2;
                    type = xbuf[p];
                    dv.prompt = XlsShared.GetUniString(xbuf, p, 1, (type & 0x1) != 0 ? len * 2 : len).Trim(new char[] { '\0' });
                    p += ((type & 0x1) != 0) ? len * 2 + 1 : len + 1;

                    len = XlsBitConverter.ToInt16(xbuf, p);
                    p += 2;
                    type = xbuf[p];
                    dv.error = XlsShared.GetUniString(xbuf, p, 1, (type & 0x1) != 0 ? len * 2 : len).Trim(new char[] { '\0' });
                    p += ((type & 0x1) != 0) ? len * 2 + 1 : len + 1;

                    // len is the byte length of the first condition formula. Any type skips a
                    // fixed 6 bytes.
                    len = XlsBitConverter.ToInt16(xbuf, p);
                    p += 2;

                    switch (dv.type)
                    {
                        case DataValidationType.Any: p += 6; break;
                        case DataValidationType.Whole:
                        case DataValidationType.Decimal:
                        case DataValidationType.Date:
                        case DataValidationType.Time:
                        case DataValidationType.TextLength:
                            switch (len)
                            {
                                // Only single-constant formulas are accepted: length 3 carries a
                                // 16-bit integer and length 9 a double. In both cases the value is
                                // read 3 bytes in, and p moves past 2 bytes plus the formula
                                // before reading the second formula's length. Any other first
                                // length returns null.
                                case 0x3: dv.min = XlsBitConverter.ToUInt16(xbuf, p + 3); p += 5;
                                    len = XlsBitConverter.ToInt16(xbuf, p); p += 2; break;
                                case 0x9: dv.min = BitConverter.ToDouble(xbuf, p + 3); p += 11;
                                    len = XlsBitConverter.ToInt16(xbuf, p); p += 2; break;
                                default:
                                    return null;
                            }
                            // max starts equal to min. If the second formula is not a 3- or 9-byte
                            // constant, it stays so. For example, min 10 with a 9-byte second
                            // formula of 20.5 gives max 20.5.
                            dv.max = dv.min;
                            switch (len)
                            {
                                case 0x3: dv.max = XlsBitConverter.ToUInt16(xbuf, p + 3); p += 5; break;
                                case 0x9: dv.max = BitConverter.ToDouble(xbuf, p + 3); p += 11; break;
                                default: p += 2; break;
                            }
                            break;
                        case DataValidationType.List:
                            // The list source is chosen by the token byte at p+2: 0x17 is a
                            // literal string, 0x23 a defined name and 0x25 a cell area. Any other
                            // byte returns null.
                            Byte tp = xbuf[p + 2];
                            switch (tp)
                            {
                                case 0x17: //文字列
                                case 0x25: break;
                                case 0x23: break;
                                default:
                                    return null; //あり得ない
                            }
                            p += 3;
                            if (tp == 0x17)
                            {
                                // A literal list has a one-byte length and a flag byte. Its items
                                // are separated by '\0', so "a\0b" yields two entries.
                                len = xbuf[p++];
                                type = xbuf[p];
                                String s = XlsShared.GetUniString(xbuf, p, 1, (type & 0x1) != 0 ? len * 2 : len);
                                dv.data = s.Split(new char[] { '\0' });
                                p += ((type & 0x1) != 0) ? len * 2 + 1 : len + 1;
                            }
                            else
                            {
                                List<String> l = new List<string>();
                                Rectangle[] r = null;
                                List<int> shNo = new List<int>();
                                if (tp == 0x23) //定義された名前
                                {
                                    // nameCount is a 1-based position among the book's names,
                                    // skipping special one-character names whose flag bit 0 is
                                    // set. With nameCount 2, the first counted name brings it to 1
                                    // and the second, at 0, is used.
                                    int nameCount = XlsBitConverter.ToInt16(xbuf, p);
                                    List<Rectangle> lr = new List<Rectangle>();
                                    int nameAreaCount = xlsBookData.nameInfo.nameAreas.Count;
                                    for (int j = 0; j < nameAreaCount; j++)
                                    {
                                        NameArea na = xlsBookData.nameInfo.nameAreas[j];
                                        NAME nm = new NAME(na.record);
                                        //通常は区別する！
                                        if (nm.cch == 1 && nm.rgch[0] == 0 && nm.rgch[1] <= 0x0D && (nm.grbit & 0x01) == 0x01) continue;
                                        nameCount--;
                                        if (nameCount > 0) continue;
                                        int areaCount = na.oneAreaList.Count;
                                        for (int k = 0; k < areaCount; k++)
                                        {
                                            OneArea oa = na.oneAreaList[k];
                                            // Areas of type 0x3C and 0x3D are left out. Types
                                            // other than 0x3B get -1 ends, so they read as a
                                            // single cell.
                                            if (oa.nameType == 0x3C || oa.nameType == 0x3D)
                                                continue;
                                            short sx = oa.sx;
                                            ushort sy = oa.sy;
                                            int ex = oa.nameType == 0x3B ? oa.ex : -1;
                                            int ey = oa.nameType == 0x3B ? oa.ey : -1;
                                            Rectangle rt = new Rectangle(sx, sy, ex, ey);
                                            lr.Add(rt);
                                            // The name's sheet index is mapped to a sheet number,
                                            // and the raw index is used when the mapping gives a
                                            // negative value.
                                            int shNoD = xlsBookData.nameInfo.IndexToSheetNo(oa.sheetNo);
                                            if (shNoD < 0)
                                                shNoD = oa.sheetNo;
                                            shNo.Add(shNoD);
                                        }
                                        break;
                                    }
                                    r = lr.ToArray();
                                    p += 4;
                                }
                                else //一連のセル
                                {
                                    // A cell-area list holds first row, last row, first column,
                                    // last column, and always refers to the current sheet.
                                    int sy = XlsBitConverter.ToInt16(xbuf, p);
                                    int ey = XlsBitConverter.ToInt16(xbuf, p + 2);
                                    int sx = XlsBitConverter.ToInt16(xbuf, p + 4);
                                    int ex = XlsBitConverter.ToInt16(xbuf, p + 6);
                                    Rectangle rt = new Rectangle(sx, sy, ex, ey);
                                    CellPosition ps = new CellPosition(sx, sy, ex, ey);
                                    r = new Rectangle[] { rt };
                                    shNo.Add(xlsBookData.currentSheetNo);
                                    p += 8;
                                }
                                if (r != null)
                                {
                                    for (int j = 0; j < r.Length; j++)
                                    {
                                        Rectangle rt = r[j];
                                        int sheetNo = shNo[j];
                                        // Width and Height carry the end column and row. A
                                        // negative end (-1) collapses to the start, so a single
                                        // cell is read once.
                                        int ex = rt.Width >= 0 ? rt.Width : rt.X;
                                        int ey = rt.Height >= 0 ? rt.Height : rt.Y;

                                        // Cells are read row by row, left to right. Results 1, 2/3
                                        // and 4 add an integer, number or string as text; any
                                        // other result adds nothing.
                                        for (int n = rt.Y; n <= ey; n++)
                                        {
                                            for (int m = rt.X; m <= ex; m++)
                                            {
                                                Object o = null;
                                                int intData = 0;
                                                double numData = 0;
                                                string strData = null;
                                                short mergeCount = 0;
                                                String charSet = null;
                                                int result = 0;
                                                if (sheetNo == xlsBookData.currentSheetNo)
                                                    result = GetCellData(m, n, ref intData, ref numData, ref strData, ref mergeCount, ref charSet);
                                                else
                                                    result = xlsBookData.xlsSheetData[sheetNo].GetCellData(m, n, ref intData, ref numData, ref strData, ref mergeCount, ref charSet);
                                                try
                                                {
                                                    switch (result)
                                                    {
                                                        case 1: o = intData; break;
                                                        case 2:
                                                        case 3: o = numData; break;
                                                        case 4: o = strData; break;
                                                    }
                                                }
                                                catch { o = ""; }
                                                if (o != null)
                                                    l.Add(o.ToString());

                                            }
                                        }
                                    }
                                }
                                dv.data = l.ToArray();
                            }
                            p += 4;
                            break;
                        default:
                            return null;
                    }

                    // After the formulas comes the number of 8-byte target ranges, each stored as
                    // first row, last row, first column, last column. With 0 ranges, dv is
                    // returned before cellPositions is set.
                    len = XlsBitConverter.ToInt16(xbuf, p);
                    p += 2; if (len == 0) return dv;

                    dv.cellPositions = new CellPositionCollection();

                    for (int rangeIndex = 0; rangeIndex < len; rangeIndex++)
                    {
                        int sy = XlsBitConverter.ToInt16(xbuf, p);
                        int ey = XlsBitConverter.ToInt16(xbuf, p + 2);
                        int sx = XlsBitConverter.ToInt16(xbuf, p + 4);
                        int ex = XlsBitConverter.ToInt16(xbuf, p + 6);
                        CellPosition ps = new CellPosition(sx, sy, ex, ey);
                        dv.cellPositions.Add(ps);
                        p += 8;
                    }
                }
                catch
                {
                    // Any exception while reading the record, such as an offset past the buffer,
                    // makes the whole call return null.
                    return null;
                }
                return dv;
            }
            // null means index was past the last non-0x1B2 record.
            return null;
        }

        //条件付き書式（数）の取得
        internal int GetConditionalFormattingCount()
        {
            if (xlsBookData == null || xlsBookData.baseXlsStorage == null) return 0;

            if (xlsBookData.isReadMode)
                return 0;

            int count = 0;

            short rid = -1;
            short srid = -1;
            byte[] xbuf = null;

            // Only 0x1B0 records in the end list are counted, and every one of them counts.
            end.Top();
            // 条件付書式は複数あるためループで検索
            while (end.Read(ref rid, ref srid, ref xbuf) == 0)
            {
                if (rid != 0x1B0) continue;
                count++;
            }
            return count;
        }

        //条件付き書式の取得
        internal JalvoRia.VBReport8.ConditionalFormatting GetConditionalFormatting(int index)
        {
            if (xlsBookData == null || xlsBookData.baseXlsStorage == null) return null;

            if (xlsBookData.isReadMode)
                return null;

            // The list is built on the first call and reused by later calls while it stays
            // non-null. index is zero-based, and values at or past Count give null.
            if (conditionalFormattings == null)
                SetConditionalFormatting();

            if (conditionalFormattings == null || index >= conditionalFormattings.Count)
                return null;
            return conditionalFormattings[index];
        }

    }
}
