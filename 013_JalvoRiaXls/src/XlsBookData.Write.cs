/*
 * Serializes the book into one BIFF8 Workbook stream held in memory. BuildStream writes the global
 * lists in a fixed order, one sheet-entry record per sheet with a zero placeholder for its offset,
 * then external references, shared strings and the globals EOF, and finally each sheet substream,
 * patching each placeholder with where that substream starts. WriteSheet builds a worksheet the
 * same way: it groups cells into 32-row blocks and fills an index record at its start once the
 * block positions are known. Most records are copied from list nodes through WriteNode, while tab
 * ids, window settings, dimensions and page setup flags are rebuilt from fields, some of which are
 * updated in place.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;

namespace JalvoRia.Xls
{
    /// <summary>
    /// ブックの書込み (グローバルの各リストと各シートから BIFF8 の Workbook ストリームを作ります)
    /// </summary>
    internal partial class XlsBookData
    {
        private static readonly byte[] BOF_GLOBALS = { 0x00, 0x06, 0x05, 0x00, 0xBB, 0x0D, 0xCC, 0x07, 0xC1, 0x80, 0x00, 0x00, 0x06, 0x03, 0x00, 0x00 };
        /// <summary>
        /// BOF_SHEET is the 16-byte body written with record 0x0809 at the start of each worksheet
        /// that WriteSheet rebuilds.
        /// </summary>
        private static readonly byte[] BOF_SHEET = { 0x00, 0x06, 0x10, 0x00, 0xBB, 0x0D, 0xCC, 0x07, 0xC1, 0x80, 0x00, 0x00, 0x06, 0x03, 0x00, 0x00 };

        /// <summary>
        /// Workbook ストリームを作ります
        /// </summary>
        private byte[] BuildStream()
        {
            // Every offset patched later (sheet offsets, INDEX, DBCELL) is an absolute position in
            // this one MemoryStream, so the whole stream is built in memory before anything is
            // handed to storage.
            MemoryStream ms = new MemoryStream();
            BinaryWriter w = new BinaryWriter(ms);

            // WriteInit goes first because it inserts the TABID record and rewrites WINDOW1 among
            // the init records; the lists after it are copied node for node in call order, which
            // becomes the record order of the file.
            WriteInit(w);
            WriteList(w, font);
            WriteList(w, fmt);
            WriteList(w, xf);
            WriteList(w, xfu);
            WriteList(w, style);
            WriteList(w, palette);
            WriteList(w, useselfs);

            // Holds, for each sheet, the stream position of the 4-byte offset field inside its
            // sheet-entry record; xlsSheetData must hold at least maxSheet entries.
            long[] boundSheets = new long[maxSheet];
            for (int i = 0; i < maxSheet; i++)
            {
                XlsSheetData sd = xlsSheetData[i];
                BiffString sheetName = sd.sheetName ?? new BiffString();
                // The +4 skips the record header (two bytes of id, two of length), so for a record
                // starting at position 1000 the placeholder lies at 1004.
                boundSheets[i] = ms.Position + 4;
                byte[] rgb = sheetName.rgb ?? new byte[0];
                // The length counts 8 fixed bytes plus the name bytes, which leaves one byte for
                // grbit after the 4-byte offset, 2-byte state and 1-byte count; a null name or
                // null rgb gives an 8-byte record with an empty name.
                WriteHeader(w, 0x0085, 8 + rgb.Length);
                // Zero placeholder for the sheet's stream offset, filled in by the second loop.
                w.Write(0);
                w.Write((ushort)sd.sheetState);
                w.Write((byte)sheetName.cch);
                w.Write(sheetName.grbit);
                w.Write(rgb);
            }
            WriteList(w, country);
            WriteExternals(w);
            WriteList(w, name);
            WriteList(w, nameWork);
            WriteList(w, image97);
            // Shared strings come from the storage object's own writer, not from this class's
            // sharedString list.
            baseXlsStorage.sharedString.WriteRecords(w);
            WriteList(w, frts);
            // Ends the globals; the sheet substreams follow it, so their offsets can only be known
            // and patched after this point.
            WriteHeader(w, XlsRecordId.RECORD_EOF, 0);

            for (int i = 0; i < maxSheet; i++)
            {
                // Each pass remembers the current end, writes it into the sheet's placeholder as a
                // 32-bit value, then moves back so the substream starts exactly at the recorded
                // offset.
                long pos = ms.Position;
                ms.Position = boundSheets[i];
                w.Write((int)pos);
                ms.Position = pos;
                WriteSheet(w, xlsSheetData[i], i);
            }
            return ms.ToArray();
        }

        /// <summary>
        /// Both values are cast to ushort, so an id or length above 65535 keeps only its low 16
        /// bits.
        /// </summary>
        private static void WriteHeader(BinaryWriter w, int id, int len)
        {
            w.Write((ushort)id);
            w.Write((ushort)len);
        }

        private static void WriteRecord(BinaryWriter w, int id, byte[] data)
        {
            WriteHeader(w, id, data.Length);
            w.Write(data);
        }

        /// <summary>
        /// リストのレコードを書き込みます。続くレコードを含むノード (len が slen より長い) は
        /// slen バイトを本体とし、残りはヘッダー付きのレコードとしてそのまま書きます。
        /// </summary>
        private static void WriteNode(BinaryWriter w, XlsListNode node)
        {
            int len = node.len;
            // Example: a node with len 8300 and slen 8224 gets a header claiming 8224 bytes and
            // all 8300 bytes follow; an slen of 0, or one not below len, gives a plain record of
            // len bytes.
            int main = (node.slen > 0 && node.slen < len) ? node.slen : len;
            WriteHeader(w, node.id, main);
            if (node.data != null) w.Write(node.data, 0, len);
        }

        private static void WriteList(BinaryWriter w, XlsList list)
        {
            for (XlsListNode node = list.firstNode; node != null; node = node.nextNode)
            {
                WriteNode(w, node);
            }
        }

        /// <summary>
        /// BOF から BOOKBOOL までを書き込みます (TABID と WINDOW1 は今のシートに合わせます)
        /// </summary>
        private void WriteInit(BinaryWriter w)
        {
            // Ensures TABID is inserted only once, before the first node whose id is one of the
            // five listed; if none of them occurs, no TABID is written.
            bool tabId = false;
            for (XlsListNode node = init.firstNode; node != null; node = node.nextNode)
            {
                if (!tabId && (node.id == 0x9C || node.id == 0x19 || node.id == 0x12 || node.id == 0x13 || node.id == 0x3D))
                {
                    // The tab ids are 1 to maxSheet in order, two bytes each: for 3 sheets the
                    // record has length 6 and holds 1, 2, 3.
                    WriteHeader(w, 0x013D, maxSheet * 2);
                    for (int i = 0; i < maxSheet; i++) w.Write((ushort)(i + 1));
                    tabId = true;
                }
                // A WINDOW1 shorter than 18 bytes falls through to WriteNode and is copied
                // unchanged.
                if (node.id == 0x3D && node.len >= 18)
                {
                    // The patch is made on a clone, so the stored node keeps the read values and
                    // each save starts from them.
                    byte[] window1 = (byte[])node.data.Clone();
                    // An out-of-range active sheet falls back to the first sheet.
                    int active = selectSheetNo < maxSheet ? selectSheetNo : 0;
                    int selected = 0;
                    for (int i = 0; i < maxSheet; i++)
                    {
                        if (IsSelected(i)) selected++;
                    }
                    Array.Copy(BitConverter.GetBytes((ushort)active), 0, window1, 10, 2);
                    // The value at offset 12 is lowered to the active index when it is larger (5
                    // with active 2 becomes 2); smaller values are kept.
                    if (XlsBitConverter.ToUInt16(window1, 12) > active) Array.Copy(BitConverter.GetBytes((ushort)active), 0, window1, 12, 2);
                    // Offset 14 gets the number of sheets IsSelected accepts, at least 1, so a
                    // book whose selectSheetNo is out of range and that has no tab-selected sheets
                    // still records one.
                    Array.Copy(BitConverter.GetBytes((ushort)Math.Max(1, selected)), 0, window1, 14, 2);
                    WriteRecord(w, 0x3D, window1);
                    continue;
                }
                WriteNode(w, node);
            }
        }

        /// <summary>
        /// SUPBOOK と EXTERNSHEET を書き込みます
        /// </summary>
        private void WriteExternals(BinaryWriter w)
        {
            // selfRef becomes true as soon as any 0x01AE node exists, so a reference is added
            // below only when the list has none at all.
            bool selfRef = false;
            for (XlsListNode node = nameEx.firstNode; node != null; node = node.nextNode)
            {
                // A 4-byte 0x01AE node whose second word is 0x0401 has its first word set to
                // maxSheet in place; the change stays in nameEx after writing.
                if (node.id == 0x01AE && node.len == 4 && XlsBitConverter.ToUInt16(node.data, 2) == 0x0401)
                {
                    // The internal reference counts the sheets of the book.
                    Array.Copy(BitConverter.GetBytes((ushort)maxSheet), 0, node.data, 0, 2);
                    selfRef = true;
                }
                if (node.id == 0x01AE) selfRef = true;
            }
            // With no existing reference, one is written ahead of nameEx, but only when nameXTI
            // has entries.
            if (!selfRef && nameXTI.dataCount > 0)
            {
                WriteHeader(w, 0x01AE, 4);
                w.Write((ushort)maxSheet);
                w.Write((ushort)0x0401);
            }
            WriteList(w, nameEx);
            if (nameXTI.dataCount > 0)
            {
                // The length is 2 for the count plus 6 per entry (3 entries give 20); each node
                // supplies its first 6 bytes, so every node's data must hold at least 6.
                WriteHeader(w, (int)FileFormat.RecName.EXTERNSHEET, 2 + nameXTI.dataCount * 6);
                w.Write((ushort)nameXTI.dataCount);
                for (XlsListNode node = nameXTI.firstNode; node != null; node = node.nextNode)
                {
                    w.Write(node.data, 0, 6);
                }
            }
        }

        /// <summary>
        /// A sheet counts as selected when it is the active sheet or has its tab-selected flag;
        /// this feeds both WINDOW1's selected count and the WINDOW2 flags.
        /// </summary>
        private bool IsSelected(int sheetNo)
        {
            return sheetNo == selectSheetNo || xlsSheetData[sheetNo].isTabSelected;
        }

        /// <summary>
        /// シートの行 (ROW レコードとセル) を行番号の順にまとめたもの
        /// </summary>
        private class RowData
        {
            internal ROW row;
            /// <summary>
            /// Holds the cell nodes of one row in sd.data order; row is the ROW record written for
            /// that row.
            /// </summary>
            internal List<XlsListNode> cells = new List<XlsListNode>();
        }

        /// <summary>
        /// ワークシートのサブストリームを書き込みます
        /// </summary>
        private void WriteSheet(BinaryWriter w, XlsSheetData sd, int sheetNo)
        {
            Stream ms = w.BaseStream;
            // The only test is that init's first node has id 0x0809: such a list already holds its
            // own BOF, so INDEX, DIMENSIONS and the row blocks are not built for it.
            if (sd.init.firstNode != null && sd.init.firstNode.id == 0x0809)
            {
                // A sheet that is not a worksheet is written back as it was read.
                WriteList(w, sd.init);
                return;
            }

            SortedDictionary<int, RowData> rows = CollectRows(sd);
            List<int> rowNos = new List<int>(rows.Keys);
            // Rows go in blocks of 32, rounded up: 70 rows give 3 blocks of 32, 32 and 6, and no
            // rows give 0 blocks.
            int blockCount = (rowNos.Count + 31) / 32;

            WriteRecord(w, 0x0809, BOF_SHEET);
            // The INDEX body is written as zeros now, 16 fixed bytes plus 4 per block, and filled
            // at the end once the DEFCOLWIDTH and DBCELL positions are known.
            long indexPos = ms.Position;
            WriteHeader(w, 0x020B, 16 + blockCount * 4);
            w.Write(new byte[16 + blockCount * 4]);

            WriteList(w, sd.init);
            WriteRecord(w, 0x002A, BitConverter.GetBytes(sd.printHeadNo));
            WriteRecord(w, 0x002B, BitConverter.GetBytes(sd.printGridLines));
            WriteRecord(w, 0x0082, BitConverter.GetBytes((ushort)1));
            WriteRecord(w, 0x0080, sd.GUTS.GetBytes());
            WriteRecord(w, 0x0225, sd.DEFAULTROWHEIGHT.GetBytes());
            // Bit 0x0100 is taken from isFit whatever the read value held, and the other bits are
            // kept: 0x05C1 with isFit false becomes 0x04C1.
            ushort wsbool = (ushort)((sd.WSBOOL.grbit & ~0x0100) | (sd.isFit ? 0x0100 : 0));
            WriteRecord(w, 0x0081, BitConverter.GetBytes(wsbool));
            // Each row break is written with end value 255 and each column break with 65535;
            // WriteBreaks writes nothing when there are no breaks.
            WriteBreaks(w, 0x001B, sd.pageRowBreak, 255);
            WriteBreaks(w, 0x001A, sd.pageColBreak, 65535);
            if (sd.header != null) WriteRecord(w, 0x0014, sd.header);
            if (sd.footer != null) WriteRecord(w, 0x0015, sd.footer);
            WriteRecord(w, 0x0083, BitConverter.GetBytes(sd.printHCenter));
            WriteRecord(w, 0x0084, BitConverter.GetBytes(sd.printVCenter));
            // A negative margin means no record for that side; the four records take consecutive
            // ids from 0x0026 in left, right, top, bottom order.
            double[] margins = { sd.MARGIN.Left.num, sd.MARGIN.Right.num, sd.MARGIN.Top.num, sd.MARGIN.Bottom.num };
            for (int i = 0; i < 4; i++)
            {
                if (margins[i] >= 0) WriteRecord(w, 0x0026 + i, BitConverter.GetBytes(margins[i]));
            }
            // printerEnv3c is written only together with printerEnv, directly after it.
            if (sd.printerEnv != null)
            {
                WriteRecord(w, 0x004D, sd.printerEnv);
                WriteList(w, sd.printerEnv3c);
            }
            // The SETUP flags are rebuilt from SETUP2 and stored back into sd.SETUP before it is
            // serialized.
            sd.SETUP.grbit = Setup2ToGrbit(sd);
            WriteRecord(w, 0x00A1, sd.SETUP.GetBytes());
            WriteList(w, sd.init2);

            // Remembered for the INDEX record filled in at the end.
            long defColWidthPos = ms.Position;
            WriteRecord(w, 0x0055, sd.DEFCOLWIDTH.GetBytes());
            if (sd.standWidth != 0) WriteRecord(w, 0x0099, BitConverter.GetBytes(sd.standWidth));
            for (XlsListNode node = sd.colWidth.firstNode; node != null; node = node.nextNode)
            {
                WriteNode(w, node);
            }
            WriteList(w, sd.sort);

            // DIMENSIONS: first used row and column, last plus one.
            int rwMic = 0, rwMac = 0, colMic = 0, colMac = 0;
            bool any = false;
            foreach (RowData rd in rows.Values)
            {
                foreach (XlsListNode cell in rd.cells)
                {
                    // The low byte of pos is taken as the node's last column, sx as its first
                    // column and sy as its row.
                    int row = cell.sy, first = cell.sx, last = (int)(cell.pos & 0xFF);
                    // The first cell seeds the minima, which would otherwise stay at 0; an empty
                    // sheet writes all zeros. Example: cells at row 2 columns 1–3 and row 5 column
                    // 0 give rows 2 to 6 and columns 0 to 4.
                    if (!any) { rwMic = row; colMic = first; any = true; }
                    rwMic = Math.Min(rwMic, row);
                    rwMac = Math.Max(rwMac, row + 1);
                    colMic = Math.Min(colMic, first);
                    colMac = Math.Max(colMac, last + 1);
                }
            }
            WriteHeader(w, 0x0200, 14);
            // Rows are written as 32-bit values and columns as 16-bit, followed by a 2-byte zero.
            w.Write(rwMic); w.Write(rwMac); w.Write((ushort)colMic); w.Write((ushort)colMac); w.Write((ushort)0);

            long[] dbCells = new long[blockCount];
            for (int b = 0; b < blockCount; b++)
            {
                // count is 32 except in the last block, which takes the remainder.
                int start = b * 32, count = Math.Min(32, rowNos.Count - start);
                long firstRowPos = ms.Position;
                for (int i = 0; i < count; i++)
                {
                    WriteRecord(w, (int)RecordID.ROW, rows[rowNos[start + i]].row.GetBytes());
                }
                // Holds the position where each row's cells begin; for a row with no cells it
                // equals where the next row's cells begin.
                long[] firstCells = new long[count];
                for (int i = 0; i < count; i++)
                {
                    firstCells[i] = ms.Position;
                    foreach (XlsListNode cell in rows[rowNos[start + i]].cells)
                    {
                        WriteNode(w, cell);
                    }
                }
                dbCells[b] = ms.Position;
                // The first field is the distance from the block's first ROW record to this
                // DBCELL, followed by one 16-bit offset per row, so the length is 4 plus 2 per
                // row.
                WriteHeader(w, 0x00D7, 4 + count * 2);
                w.Write((uint)(dbCells[b] - firstRowPos));
                // The first offset counts from the second ROW record, the others from the previous row's first cell.
                long previous = firstRowPos + 20;
                for (int i = 0; i < count; i++)
                {
                    w.Write((ushort)(firstCells[i] - previous));
                    previous = firstCells[i];
                }
            }

            WriteList(w, sd.chart);
            WriteList(w, sd.comment);
            WriteList(w, sd.row1);
            WriteList(w, sd.row2);

            // Both 0x0600 bits are cleared and then set only for sheets IsSelected accepts, and
            // the result is stored back into sd.WINDOW2.
            ushort window2 = (ushort)(sd.WINDOW2.grbit & ~0x0600);
            if (IsSelected(sheetNo)) window2 |= 0x0600;
            sd.WINDOW2.grbit = window2;
            WriteRecord(w, 0x023E, sd.WINDOW2.GetBytes());
            // SCL is skipped if either part of the ratio is zero.
            if (sd.SCL.nscl != 0 && sd.SCL.dscl != 0) WriteRecord(w, 0x00A0, sd.SCL.GetBytes());
            // Written when WINDOW2's 0x0008 bit is set or either WINDOW coordinate is nonzero.
            if ((sd.WINDOW2.grbit & 0x0008) != 0 || sd.WINDOW.x != 0 || sd.WINDOW.y != 0) WriteRecord(w, 0x0041, sd.WINDOW.GetBytes());
            if (sd.selectCell != null) WriteRecord(w, 0x001D, sd.selectCell);
            WriteMergedCells(w, sd.mergeCell);
            WriteList(w, sd.end);
            WriteList(w, sd.dv);
            if (sd.codeName != null) WriteRecord(w, 0x01BA, sd.codeName);
            WriteHeader(w, XlsRecordId.RECORD_EOF, 0);

            // INDEX: rows in use and the position of each DBCELL.
            long endPos = ms.Position;
            // Skips the INDEX header and fills in a zero, the first row, the last row plus one,
            // the DEFCOLWIDTH position and each DBCELL position; rows 3 through 40 give 3 and 41,
            // and no rows give 0 and 0. The position is restored afterwards so later writes
            // continue at the end.
            ms.Position = indexPos + 4;
            w.Write(0);
            w.Write(rowNos.Count > 0 ? rowNos[0] : 0);
            w.Write(rowNos.Count > 0 ? rowNos[rowNos.Count - 1] + 1 : 0);
            w.Write((uint)defColWidthPos);
            foreach (long pos in dbCells) w.Write((uint)pos);
            ms.Position = endPos;
        }

        /// <summary>
        /// ROW レコードとセルを行ごとにまとめます (ROW レコードのない行には既定の ROW を作ります)
        /// </summary>
        private static SortedDictionary<int, RowData> CollectRows(XlsSheetData sd)
        {
            // Sorted by row number, so rows and their blocks come out ascending whatever order the
            // ROW records were read in.
            SortedDictionary<int, RowData> rows = new SortedDictionary<int, RowData>();
            short id = -1, len = -1;
            byte[] data = null;
            // Top resets the read position, and reading stops when SortedRead returns nonzero; a
            // later ROW with the same rw replaces the earlier one.
            sd.rowHeight.Top();
            while (sd.rowHeight.SortedRead(ref id, ref len, ref data, 0) == 0)
            {
                RowData rd = new RowData();
                rd.row = new ROW(data);
                rows[rd.row.rw] = rd;
            }
            for (XlsListNode node = sd.data.firstNode; node != null; node = node.nextNode)
            {
                RowData rd;
                // A cell whose row has no ROW record gets one built with DEFAULTROWHEIGHT's
                // height, or 255 when that is 0.
                if (!rows.TryGetValue(node.sy, out rd))
                {
                    rd = new RowData();
                    rd.row = new ROW(node.sy, 0, 0, (short)sd.DEFAULTROWHEIGHT.miyRw, 0, 0, 0x0100, 0x0F);
                    if (rd.row.miyRw == 0) rd.row.miyRw = 255;
                    rows[node.sy] = rd;
                }
                rd.cells.Add(node);
            }
            foreach (RowData rd in rows.Values)
            {
                if (rd.cells.Count == 0) continue;
                // The range comes from the first and last cell in list order, so it is right only
                // when sd.data is ordered by column within a row: first sx 2 and last low byte 7
                // give colMic 2 and colMac 8. Rows with no cells keep their ROW record's values.
                rd.row.colMic = rd.cells[0].sx;
                rd.row.colMac = (ushort)((rd.cells[rd.cells.Count - 1].pos & 0xFF) + 1);
            }
            return rows;
        }

        private static void WriteBreaks(BinaryWriter w, int id, PageBreak breaks, int end)
        {
            if (breaks.Count == 0) return;
            // The length counts 6 bytes per break, GetData's bytes plus the two ushorts below, so
            // it matches only when GetData gives two bytes; every break gets start 0 and the given
            // end.
            WriteHeader(w, id, 2 + breaks.Count * 6);
            w.Write((ushort)breaks.Count);
            for (int i = 0; i < breaks.Count; i++)
            {
                w.Write(breaks.GetData(i));
                w.Write((ushort)0);
                w.Write((ushort)end);
            }
        }

        private static void WriteMergedCells(BinaryWriter w, XlsList mergeCell)
        {
            List<byte[]> ranges = new List<byte[]>();
            for (XlsListNode node = mergeCell.firstNode; node != null; node = node.nextNode)
            {
                // Nodes shorter than 8 bytes are skipped, and only the first 8 bytes of each are
                // written.
                if (node.len >= 8) ranges.Add(node.data);
            }
            // At most 1026 ranges go in one record, keeping its length at 2 + 1026 * 8 = 8210;
            // 2100 ranges give records of 1026, 1026 and 48.
            for (int start = 0; start < ranges.Count; start += 1026)
            {
                int count = Math.Min(1026, ranges.Count - start);
                WriteHeader(w, 0x00E5, 2 + count * 8);
                w.Write((ushort)count);
                for (int i = 0; i < count; i++) w.Write(ranges[start + i], 0, 8);
            }
        }

        /// <summary>
        /// SETUP2 の各項目を SETUP の grbit にまとめます
        /// </summary>
        private static short Setup2ToGrbit(XlsSheetData sd)
        {
            SETUP2 setup2 = sd.SETUP2;
            // The bits filled from SETUP2 are cleared first so read values cannot survive; all
            // other SETUP bits are kept.
            int grbit = sd.SETUP.grbit & ~(0x01 | 0x02 | 0x08 | 0x10 | 0x20 | 0x80 | 0x200);
            // fLeftToRight and fLandscape are masked in place, the others shifted to bits 3, 4 and
            // 7: fLeftToRight 1, fDraft 1 and fUsePage 1 give 0x01 | 0x10 | 0x80 = 0x91.
            grbit |= (setup2.fLeftToRight & 0x01) | (setup2.fLandscape & 0x02) | ((setup2.fNoColor & 0x01) << 3) | ((setup2.fDraft & 0x01) << 4) | ((setup2.fUsePage & 0x01) << 7);
            // fComment 1 sets both 0x20 and 0x200, while fComment 2 or any nonzero fNotes sets
            // only 0x20; fComment 1 takes precedence when both apply.
            if (setup2.fComment == 1) grbit |= 0x220;
            else if (setup2.fComment == 2 || setup2.fNotes != 0) grbit |= 0x20;
            return (short)grbit;
        }
    }
}
