/*
 * Reads an Excel workbook's record stream into the in-memory record lists. Load opens the storage,
 * with the password set first when one is given. LoadGlobals then routes each global record to a
 * list, either by its id or by how far the stream has progressed. For each sheet entry, LoadSheet
 * reads from that sheet's BOF and splits its records into cells, drawings, settings and in-order
 * leftovers. While cells are read, AddToBlock records row-block start positions; GetRowOffset
 * later searches them for the sheet in currentSheetNo.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using JalvoRia.VBReport8;

namespace JalvoRia.Xls
{
    /// <summary>
    /// ブックの読込み (Workbook ストリームからグローバルの各リストと各シートを作ります)
    /// </summary>
    internal partial class XlsBookData
    {
        /// <summary>
        /// ファイルを開いて全体を読み込みます
        /// </summary>
        private int Load(string file, string password, bool readMode)
        {
            // A missing or empty path returns a negative code: FileNotFound when reading,
            // TemplateNotFound otherwise.
            if (string.IsNullOrEmpty(file) || !File.Exists(file))
            {
                return -(int)(readMode ? ErrorNo.FileNotFound : ErrorNo.TemplateNotFound);
            }
            baseXlsStorage = new XlsStorage();
            if (password != null) baseXlsStorage.crypt.SetPassword(password);
            if (!baseXlsStorage.OpenStorage(file))
            {
                return -(int)ErrorNo.OpenFailed;
            }
            isReadMode = readMode;
            baseXlsStorage.LoadSheetArea();
            LoadGlobals();

            int no = 0;
            // The loop stops at the end of the linked list or at sheetCount, whichever comes
            // first, and maxSheet takes the number actually built; for example, sheetCount 3 with
            // a two-entry list gives maxSheet 2.
            for (XLBOUNDSHEET bs = baseXlsStorage.sheetList; bs != null && no < baseXlsStorage.sheetCount; bs = bs.next, no++)
            {
                XlsSheetData sheetData = new XlsSheetData();
                sheetData.xlsBookData = this;
                sheetData.SetSheetName(bs.sheetName);
                sheetData.sheetState = (short)bs.grbit;
                // rowBlocks and xlsSheetData get one entry per sheet in the same order, so a sheet
                // number indexes both.
                List<RowBlock> blocks = new List<RowBlock>();
                LoadSheet(sheetData, bs.lbPlyPos, blocks);
                rowBlocks.Add(blocks);
                xlsSheetData.Add(sheetData);
            }
            maxSheet = no;
            // Names are attached only after every global record has been read, so the NAME list
            // and the XTI list are complete.
            nameInfo.Attach(name, nameXTI);
            // GetRowOffset reads currentSheetNo, so row lookups start on the first sheet.
            currentSheetNo = 0;
            return 0;
        }

        /// <summary>
        /// ワークブックのグローバル部分を読み込みます
        /// </summary>
        private void LoadGlobals()
        {
            XlsStorage st = baseXlsStorage;
            // Unknown records are kept in the list of the part of the stream they were found in.
            XlsList[] phases = { init, xfu, xfu, xfu, xfu, useselfs, useselfs, country, country, nameWork, nameWork, nameWork, frts };
            int phase = 0;
            XlsList last = null;
            // Ids are read as shorts and cast to ushort for the switch, so ids at or above 0x8000
            // still match.
            short id = -1, len = -1;
            st.Seek();
            // The loop ends on a read failure or at the EOF record, whichever comes first.
            while (st.ReadRecord(ref id, ref len) == 0)
            {
                XlsList target;
                switch ((ushort)id)
                {
                    case (ushort)XlsRecordId.RECORD_EOF:
                        return;
                    case 0x002F: // FILEPASS: the book is written back without encryption
                    case 0x0085: // BOUNDSHEET: made again from the sheets
                    case 0x013D: // TABID
                    case (ushort)XlsRecordId.RECORD_SST: // SST: read by XlsStorage.LoadSheetList
                    case 0x00FF: // EXTSST
                        // Clearing last makes any CONTINUE that follows these dropped records be
                        // dropped too.
                        last = null;
                        // After BOUNDSHEET, unknown records are kept in phases[7], the country
                        // list.
                        if (id == 0x85) phase = Math.Max(phase, 7);
                        if (id == XlsRecordId.RECORD_SST || id == 0xFF) phase = 12;
                        continue;
                    case 0x0031: target = font; phase = Math.Max(phase, 1); break;
                    case 0x041E: target = fmt; phase = Math.Max(phase, 2); break;
                    case (ushort)FileFormat.RecName.XF: target = xf; phase = Math.Max(phase, 3); break;
                    case (ushort)FileFormat.RecName.STYLE: target = style; phase = Math.Max(phase, 4); break;
                    case 0x0092: target = palette; phase = Math.Max(phase, 5); break;
                    case 0x008C: target = country; phase = Math.Max(phase, 8); break;
                    case 0x01AE: case 0x0023: case 0x0059: case 0x005A:
                        target = nameEx; phase = Math.Max(phase, 9); break;
                    case (ushort)RecordId.Name: target = name; phase = Math.Max(phase, 10); break;
                    case (ushort)XlsRecordId.RECORD_MSODRAWINGGROUP: target = image97; phase = Math.Max(phase, 11); break;
                    case (ushort)FileFormat.RecName.EXTERNSHEET: // EXTERNSHEET: one node per XTI
                        phase = Math.Max(phase, 9);
                        // The record holds a count followed by 6-byte XTI entries from offset 2.
                        // Entries are appended only while they fit in len; for example, count 3
                        // with len 20 ends at 8, 14 and 20, so three nodes are made.
                        int count = XlsBitConverter.ToUInt16(st.buffer, 0);
                        for (int i = 0; i < count && 2 + i * 6 + 6 <= len; i++)
                        {
                            nameXTI.Append((short)FileFormat.RecName.EXTERNSHEET, 6, st.buffer, 2 + i * 6);
                        }
                        // The raw record is also kept in externSheet, cut to that array's length,
                        // and xtiCount takes the count as stored in the record.
                        Array.Copy(st.buffer, externSheet, Math.Min((int)len, externSheet.Length));
                        xtiCount = count;
                        last = null;
                        continue;
                    case (ushort)XlsRecordId.RECORD_CONTINUE: // CONTINUE stays with the record it continues
                        // A CONTINUE joins the list of the record before it; with no such record
                        // it is skipped.
                        if (last == null) continue;
                        target = last;
                        break;
                    default:
                        target = phases[phase];
                        break;
                }
                // For WINDOW1, the ushort at offset 10 is read as the selected sheet, but only
                // when the record is long enough to hold it.
                if (id == 0x3D && len >= 12) selectSheetNo = XlsBitConverter.ToUInt16(st.buffer, 10);
                if (id == 0x12 && len >= 2) isProtect = XlsBitConverter.ToUInt16(st.buffer, 0) != 0;
                // Records whose fields were read above are still kept in their list, so they are
                // written back unchanged.
                target.Append(id, len, st.buffer);
                last = target;
            }
        }

        /// <summary>
        /// シートのサブストリームを読み込みます
        /// </summary>
        /// <param name="sd">読み込むシート</param>
        /// <param name="pos">BOF の位置</param>
        /// <param name="blocks">行ブロックの位置 (読込み専用で使います)</param>
        private void LoadSheet(XlsSheetData sd, int pos, List<RowBlock> blocks)
        {
            XlsStorage st = baseXlsStorage;
            // If the seek or the first read fails, or the first record is not a BOF, the sheet is
            // left empty.
            if (st.Seek(pos) < 0) return;
            short id = -1, len = -1;
            if (st.ReadRecord(ref id, ref len) != 0 || id != 0x0809) return;
            // A sheet that is not a worksheet (chart, macro sheet) is kept as it is.
            if (XlsBitConverter.ToUInt16(st.buffer, 2) != 0x0010)
            {
                // The whole substream, through its EOF, is stored in init unchanged.
                sd.init.Append(id, len, st.buffer);
                while (st.ReadRecord(ref id, ref len) == 0)
                {
                    sd.init.Append(id, len, st.buffer);
                    if (id == XlsRecordId.RECORD_EOF) break;
                }
                return;
            }

            // phase decides where unhandled records go: 0 before any setup record, 1 after WSBOOL,
            // SETUP, DEFCOLWIDTH or COLINFO, 2 after rows and cells, 3 after drawing records, 4
            // after WINDOW2. depth counts nested BOFs of embedded charts.
            int phase = 0;
            int depth = 0;
            XlsList last = null;
            RowBlock block = null;
            MemoryStream formula = null;
            int formulaLen = 0, formulaRow = 0, formulaCol = 0;
            while (true)
            {
                // The position is taken before the read, so it is the start of this record and
                // becomes the row block's position.
                long recPos = st.Seek(0, 1);
                if (st.ReadRecord(ref id, ref len) != 0) break;
                ushort rid = (ushort)id;
                byte[] b = st.buffer;

                // A FORMULA is held in a stream until a record that is not one of its followers
                // arrives. That record first flushes the formula node and then goes through the
                // normal handling below.
                if (formula != null)
                {
                    // The records after a FORMULA that belong to it are kept in the same node.
                    if (rid == 0x04BC || rid == 0x0221 || rid == 0x0236 || rid == (ushort)FileFormat.RecName.STRING)
                    {
                        // Each follower is stored as a 2-byte id, a 2-byte length and its data,
                        // after the FORMULA's own bytes.
                        formula.Write(BitConverter.GetBytes(id), 0, 2);
                        formula.Write(BitConverter.GetBytes(len), 0, 2);
                        formula.Write(b, 0, len);
                        continue;
                    }
                    byte[] fdata = formula.ToArray();
                    // The node keeps the FORMULA's own length as its record length, while its data
                    // and the last argument carry the full byte count including the followers.
                    sd.data.SortedAppend(XlsRecordId.RECORD_FORMULA, (short)formulaLen, fdata, (ushort)formulaRow, (short)formulaCol, (short)formulaCol, 1, (short)fdata.Length);
                    formula = null;
                }

                if (depth > 0)
                {
                    // An embedded chart substream stays with the drawing records.
                    sd.chart.Append(id, len, b);
                    // Every nested BOF deepens and every EOF closes one level. For example, BOF,
                    // BOF, EOF, EOF takes depth 1, 2, 1, 0, and normal handling resumes only at 0.
                    if (rid == 0x0809) depth++;
                    if (rid == XlsRecordId.RECORD_EOF) depth--;
                    continue;
                }

                switch (rid)
                {
                    case (ushort)XlsRecordId.RECORD_EOF:
                        SetUsedRange(sd);
                        RegisterVarNames(sd);
                        return;
                    case 0x0809:
                        sd.chart.Append(id, len, b);
                        depth = 1;
                        continue;
                    case 0x020B: sd.INDEX.SetBytes(Copy(b, len)); continue;
                    case 0x0082: case 0x0200: case 0x00D7: continue; // GRIDSET, DIMENSIONS, DBCELL: made again
                    case 0x002A: sd.printHeadNo = XlsBitConverter.ToUInt16(b, 0); continue;
                    case 0x002B: sd.printGridLines = XlsBitConverter.ToUInt16(b, 0); continue;
                    case 0x0080: sd.GUTS.SetBytes(Copy(b, len)); continue;
                    case 0x0225: sd.DEFAULTROWHEIGHT.SetBytes(Copy(b, len)); continue;
                    case 0x0081:
                        sd.WSBOOL.SetBytes(Copy(b, len));
                        // Bit 0x0100 of WSBOOL sets isFit.
                        sd.isFit = (sd.WSBOOL.grbit & 0x0100) != 0;
                        phase = Math.Max(phase, 1);
                        continue;
                    case 0x001B: // HPAGEBREAKS
                    case 0x001A: // VPAGEBREAKS
                        PageBreak breaks = rid == 0x1B ? sd.pageRowBreak : sd.pageColBreak;
                        // Entries are 6 bytes from offset 2, and only the first ushort of each is
                        // kept. Search finds the sorted slot, and a value already present is not
                        // inserted again.
                        for (int i = 0, n = XlsBitConverter.ToUInt16(b, 0); i < n && 2 + i * 6 + 2 <= len; i++)
                        {
                            ushort at = XlsBitConverter.ToUInt16(b, 2 + i * 6);
                            int index = 0;
                            if (!breaks.Search(at, ref index)) breaks.Insert(index, at);
                        }
                        continue;
                    // An empty HEADER or FOOTER record leaves null.
                    case 0x0014: sd.header = len > 0 ? Copy(b, len) : null; continue;
                    case 0x0015: sd.footer = len > 0 ? Copy(b, len) : null; continue;
                    case 0x0083: sd.printHCenter = XlsBitConverter.ToUInt16(b, 0); continue;
                    case 0x0084: sd.printVCenter = XlsBitConverter.ToUInt16(b, 0); continue;
                    case 0x0026: sd.MARGIN.Left.num = BitConverter.ToDouble(b, 0); continue;
                    case 0x0027: sd.MARGIN.Right.num = BitConverter.ToDouble(b, 0); continue;
                    case 0x0028: sd.MARGIN.Top.num = BitConverter.ToDouble(b, 0); continue;
                    case 0x0029: sd.MARGIN.Bottom.num = BitConverter.ToDouble(b, 0); continue;
                    case 0x004D: // PLS
                        sd.printerEnv = Copy(b, len);
                        // CONTINUE records after PLS are kept in printerEnv3c.
                        last = sd.printerEnv3c;
                        continue;
                    case 0x00A1:
                        sd.SETUP.SetBytes(Copy(b, len));
                        SetupToSetup2(sd);
                        phase = Math.Max(phase, 1);
                        continue;
                    case 0x0055: sd.DEFCOLWIDTH.SetBytes(Copy(b, len)); phase = Math.Max(phase, 1); continue;
                    case 0x0099: sd.standWidth = XlsBitConverter.ToInt16(b, 0); continue;
                    case 0x00AB: sd.GCW.SetBytes(Copy(b, len)); continue;
                    case (ushort)RecordID.COLINFO:
                        // COLINFO is cut or zero-padded to 12 bytes. Its first and last columns,
                        // at offsets 0 and 2, set the node's span.
                        byte[] ci = new byte[12];
                        Array.Copy(b, ci, Math.Min((int)len, 12));
                        sd.colWidth.SortedAppend((short)RecordID.COLINFO, 12, ci, 0, (short)XlsBitConverter.ToUInt16(b, 0), (short)XlsBitConverter.ToUInt16(b, 2), 1, 0);
                        phase = Math.Max(phase, 1);
                        continue;
                    case 0x0090: sd.sort.Append(id, len, b); continue;
                    case (ushort)RecordID.ROW:
                        sd.rowHeight.SortedAppend((short)RecordID.ROW, 16, Copy(b, 16), XlsBitConverter.ToUInt16(b, 0), 1, 0);
                        // Each ROW extends the current row block or starts a new one, and marks
                        // the sheet as in its cell section.
                        block = AddToBlock(blocks, block, recPos, XlsBitConverter.ToUInt16(b, 0));
                        phase = 2;
                        continue;
                    case (ushort)XlsRecordId.RECORD_BLANK: case (ushort)XlsRecordId.RECORD_NUMBER: case 0x0204: case (ushort)XlsRecordId.RECORD_RK: case (ushort)XlsRecordId.RECORD_MULRK: case (ushort)XlsRecordId.RECORD_MULBLANK:
                    case (ushort)XlsRecordId.RECORD_LABELSST: case 0x0205: case 0x00D6: case (ushort)XlsRecordId.RECORD_FORMULA:
                        {
                            int row = XlsBitConverter.ToUInt16(b, 0);
                            int col = XlsBitConverter.ToUInt16(b, 2);
                            // MULRK and MULBLANK span from the first column to the column in their
                            // last two bytes; other cells cover a single column.
                            int colLast = (rid == XlsRecordId.RECORD_MULRK || rid == XlsRecordId.RECORD_MULBLANK) ? XlsBitConverter.ToUInt16(b, len - 2) : col;
                            block = AddToBlock(blocks, block, recPos, row);
                            phase = 2;
                            if (rid == XlsRecordId.RECORD_FORMULA)
                            {
                                // The FORMULA is not added yet, so that any SHRFMLA, ARRAY, TABLE
                                // or STRING records after it can join the same node.
                                formula = new MemoryStream();
                                formula.Write(b, 0, len);
                                formulaLen = len;
                                formulaRow = row;
                                formulaCol = col;
                                continue;
                            }
                            sd.data.SortedAppend(id, len, b, (ushort)row, (short)col, (short)colLast, 1, 0);
                        }
                        continue;
                    case (ushort)XlsRecordId.RECORD_MSODRAWING: case (ushort)XlsRecordId.RECORD_OBJ: case (ushort)XlsRecordId.RECORD_TXO: case 0x00ED: case 0x007F:
                        // Clearing block makes the next cell or row record start a new row block
                        // after the drawing records.
                        block = null;
                        phase = 3;
                        sd.chart.Append(id, len, b);
                        last = sd.chart;
                        continue;
                    case 0x001C: // NOTE
                        sd.comment.Append(id, len, b);
                        last = sd.comment;
                        continue;
                    case 0x023E:
                        // WINDOW2 is cut or zero-padded to 18 bytes. Bit 0x0200 of its grbit gives
                        // isTabSelected, and phase 4 sends later unknown records to end.
                        byte[] window2 = new byte[18];
                        Array.Copy(b, window2, Math.Min((int)len, 18));
                        sd.WINDOW2.SetBytes(window2);
                        sd.isTabSelected = (sd.WINDOW2.grbit & 0x0200) != 0;
                        phase = 4;
                        continue;
                    case 0x00A0: sd.SCL.SetBytes(Copy(b, len)); continue;
                    case 0x0041:
                        byte[] pane = new byte[10];
                        Array.Copy(b, pane, Math.Min((int)len, 10));
                        sd.WINDOW.SetBytes(pane);
                        continue;
                    case 0x001D: sd.selectCell = Copy(b, len); continue;
                    case 0x00E5: // MERGEDCELLS: one node per range
                        // Each 8-byte range from offset 2 becomes its own node, as long as it fits
                        // within len.
                        for (int i = 0, n = XlsBitConverter.ToUInt16(b, 0); i < n && 2 + i * 8 + 8 <= len; i++)
                        {
                            sd.mergeCell.Append(0xE5, 8, b, 2 + i * 8);
                        }
                        continue;
                    case 0x01B2: case 0x01BE: sd.dv.Append(id, len, b); last = sd.dv; continue;
                    case 0x01BA: sd.codeName = Copy(b, len); continue;
                    case (ushort)XlsRecordId.RECORD_CONTINUE:
                        // A CONTINUE with no preceding list to join is dropped.
                        if (last != null) last.Append(id, len, b);
                        continue;
                }
                // Other records keep their place relative to the parts above.
                XlsList target = phase == 0 ? sd.init : phase == 1 ? sd.init2 : phase <= 3 ? sd.row1 : sd.end;
                target.Append(id, len, b);
                last = target;
            }
            // This is reached when the stream ends without an EOF, so the used range and variable
            // names are still computed.
            SetUsedRange(sd);
            RegisterVarNames(sd);
        }

        /// <summary>
        /// Returns the first len bytes of the buffer as a new array, so later reads into the shared
        /// buffer do not change it.
        /// </summary>
        private static byte[] Copy(byte[] bytes, int len)
        {
            byte[] copy = new byte[len];
            Array.Copy(bytes, copy, len);
            return copy;
        }

        /// <summary>
        /// 行ブロックに行を加えます。DBCELL (0x00D7) または図形の後は新しいブロックにします。
        /// </summary>
        private RowBlock AddToBlock(List<RowBlock> blocks, RowBlock block, long pos, int row)
        {
            XlsStorage st = baseXlsStorage;
            // A new block starts when there is none or when the given block is not the last in the
            // list.
            if (block == null || blocks.Count == 0 || blocks[blocks.Count - 1] != block)
            {
                block = new RowBlock();
                block.firstRow = block.lastRow = row;
                block.position = (int)pos;
                blocks.Add(block);
            }
            if (row < block.firstRow) block.firstRow = row;
            if (row > block.lastRow) block.lastRow = row;
            // Peek at the next record: a DBCELL ends the block.
            long next = st.Seek(0, 1);
            short nid = -1, nlen = -1;
            if (st.ReadHeader(ref nid, ref nlen) == 4 && nid == 0x00D7)
            {
                block = null;
            }
            st.Seek(next);
            return block;
        }

        /// <summary>
        /// SETUP の grbit を SETUP2 の各項目に分けます
        /// </summary>
        private static void SetupToSetup2(XlsSheetData sd)
        {
            // Bits 0 and 2 to 7 each map to one 0/1 field. fComment is 0 when bit 0x20 is clear, 1
            // when 0x200 is also set, and 2 otherwise; for example, grbit 0x220 gives 1 and 0x20
            // gives 2.
            int grbit = sd.SETUP.grbit;
            sd.SETUP2.fLeftToRight = (short)(grbit & 0x01);
            sd.SETUP2.fLandscape = (short)(grbit & 0x02);
            sd.SETUP2.fNoPls = (short)((grbit >> 2) & 0x01);
            sd.SETUP2.fNoColor = (short)((grbit >> 3) & 0x01);
            sd.SETUP2.fDraft = (short)((grbit >> 4) & 0x01);
            sd.SETUP2.fNotes = (short)((grbit >> 5) & 0x01);
            sd.SETUP2.fNoOrient = (short)((grbit >> 6) & 0x01);
            sd.SETUP2.fUsePage = (short)((grbit >> 7) & 0x01);
            sd.SETUP2.fComment = (short)((grbit & 0x20) == 0 ? 0 : (grbit & 0x200) != 0 ? 1 : 2);
        }

        /// <summary>
        /// セルの範囲 (行 &lt;&lt; 8 | 列 の最小と最大) を記録します
        /// </summary>
        private static void SetUsedRange(XlsSheetData sd)
        {
            // Each cell is packed as row << 8 | column, and the low byte of pos gives the node's
            // last column; for example, row 3, column 2 gives 0x302. sPoint and ePoint only widen
            // from whatever values they already hold.
            for (XlsListNode node = sd.data.firstNode; node != null; node = node.nextNode)
            {
                int first = (node.sy << 8) | node.sx;
                int last = (int)((node.sy << 8) | (node.pos & 0xFF));
                if (first < sd.sPoint.value) sd.sPoint.value = first;
                if (last > sd.ePoint.value) sd.ePoint.value = last;
            }
        }

        /// <summary>
        /// キーワードで始まる文字列のセルを変数名として登録します
        /// </summary>
        private void RegisterVarNames(XlsSheetData sd)
        {
            // LABELSST text comes from the shared string table by the index at offset 6, and LABEL
            // and 0x00D6 text is parsed in place. Other cell types are skipped. Trimmed text that
            // IsKeyword accepts is registered with the column, the row and the ushort at offset 4.
            for (XlsListNode node = sd.data.firstNode; node != null; node = node.nextNode)
            {
                string s = null;
                if (node.id == XlsRecordId.RECORD_LABELSST)
                {
                    s = baseXlsStorage.sharedString.GetString(XlsBitConverter.ToInt32(node.data, 6));
                }
                else if (node.id == 0x0204 || node.id == 0x00D6)
                {
                    LABEL label = new LABEL(node.data);
                    s = XlsShared.GetUniString(label.rgch, 0, 1);
                }
                if (s == null) continue;
                s = s.Trim();
                if (XlsVarName.IsKeyword(s))
                {
                    sd.xlsVarName.Append(node.sx, node.sy, XlsBitConverter.ToInt16(node.data, 4), s, (short)s.Length);
                }
            }
        }

        /// <summary>
        /// シートの BOF の位置を返します
        /// </summary>
        internal int GetStartPos(int sheetNo)
        {
            // The sheet list is walked sheetNo steps, returning -1 with no storage or past the
            // end; a negative sheetNo gives the first sheet's position.
            if (baseXlsStorage == null) return -1;
            XLBOUNDSHEET bs = baseXlsStorage.sheetList;
            for (int i = 0; bs != null && i < sheetNo; i++) bs = bs.next;
            return bs == null ? -1 : bs.lbPlyPos;
        }

        /// <summary>
        /// シートの先頭に移動します
        /// </summary>
        internal void StartSheet(int sheetNo)
        {
            baseXlsStorage.Seek(GetStartPos(sheetNo));
        }

        /// <summary>
        /// 行を含む行ブロックの先頭の位置を返します (なければ -1)
        /// </summary>
        internal int GetRowOffset(int y)
        {
            // Only the current sheet's blocks are searched, returning the first block whose row
            // range holds y. Sheets added after loading have empty lists and always give -1.
            if (currentSheetNo < 0 || currentSheetNo >= rowBlocks.Count) return -1;
            foreach (RowBlock block in rowBlocks[currentSheetNo])
            {
                if (y >= block.firstRow && y <= block.lastRow) return block.position;
            }
            return -1;
        }
    }
}
