/*
 * Builds the default global records and sheets of a new workbook, and keeps the sheet list and its
 * sheet numbers in step. InsertSheet and DeleteSheet update xlsSheetData, rowBlocks and maxSheet
 * together, then call ShiftSheetNumbers. ShiftSheetNumbers moves each NAME record's 1-based itab
 * at offset 8 and each XTI's 0-based sheet range, then re-attaches nameInfo. CopySheet also
 * duplicates the source sheet's local names and retargets their 3D references. Further helpers
 * read NAME text and walk the drawing group's record headers.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using JalvoRia.VBReport8;

namespace JalvoRia.Xls
{
    /// <summary>
    /// 新しいブックの既定の内容、シートの追加・複写・削除、名前
    /// </summary>
    internal partial class XlsBookData
    {
        /// <summary>組込みの名前 (NAME の fBuiltin の名前の文字コード 0 から 0x0D)</summary>
        private static readonly string[] builtInNames =
        {
            "Consolidate_Area", "Auto_Open", "Auto_Close", "Extract", "Database", "Criteria", "Print_Area",
            "Print_Titles", "Recorder", "Data_Form", "Auto_Activate", "Auto_Deactivate", "Sheet_Title", "_FilterDatabase",
        };

        /// <summary>
        /// 新しいブックのグローバル部分 (BOF から BOOKBOOL、フォント、XF、スタイル、国) を作ります
        /// </summary>
        private void CreateGlobals()
        {
            // Global records are appended to init in the order they are written to the stream.
            init.Append(0x0809, 16, BOF_GLOBALS);
            init.Append(0x00E1, 2, BitConverter.GetBytes((ushort)0x04B0));
            init.Append(0x00C1, 2, new byte[2]);
            init.Append(0x00E2, 0, null);
            // The buffer is filled with spaces. Byte 0 holds the name length, bytes 1 and 2 are
            // zero, and the name starts at byte 3; for example, the 12-character name fills bytes
            // 3 to 14, leaving the rest as spaces.
            byte[] writeAccess = new byte[112];
            for (int i = 0; i < writeAccess.Length; i++) writeAccess[i] = 0x20;
            byte[] user = XlsShared.Latin1.GetBytes("JalvoRia.Xls");
            writeAccess[0] = (byte)user.Length;
            writeAccess[1] = 0;
            writeAccess[2] = 0;
            Array.Copy(user, 0, writeAccess, 3, user.Length);
            init.Append(0x005C, 112, writeAccess);
            init.Append(0x0042, 2, BitConverter.GetBytes((ushort)0x04B0));
            init.Append(0x0161, 2, new byte[2]);
            init.Append(0x009C, 2, BitConverter.GetBytes((ushort)14));
            init.Append(0x0019, 2, new byte[2]);
            init.Append(0x0012, 2, new byte[2]);
            init.Append(0x0013, 2, new byte[2]);
            init.Append(0x01AF, 2, new byte[2]);
            init.Append(0x01BC, 2, new byte[2]);
            init.Append(0x003D, 18, new byte[] { 0x68, 0x01, 0x0E, 0x01, 0x5C, 0x3A, 0xBE, 0x23, 0x38, 0x00, 0x00, 0x00, 0x00, 0x00, 0x01, 0x00, 0x58, 0x02 });
            init.Append(0x0040, 2, new byte[2]);
            init.Append(0x008D, 2, new byte[2]);
            init.Append(0x0022, 2, new byte[2]);
            init.Append(0x000E, 2, BitConverter.GetBytes((ushort)1));
            init.Append(0x01B7, 2, new byte[2]);
            init.Append(0x00DA, 2, new byte[2]);

            // Four identical default fonts are added, with the height in twentieths of a point;
            // for example, 11 points would give 220.
            for (int i = 0; i < 4; i++)
            {
                byte[] record = MakeFont(defaultFontName, (int)Math.Round(defaultFontPoint * 20), 0x7FFF, 0, 0, null);
                font.Append(0x0031, (short)record.Length, record);
            }
            // One 20-byte XF record is added for each entry of the storage's system XF table, in
            // table order.
            foreach (XF sysXf in baseXlsStorage.sysXfTable)
            {
                xf.Append((short)FileFormat.RecName.XF, 20, sysXf.GetBytes());
            }
            // Normal, Comma, Comma [0], Currency, Currency [0] and Percent.
            byte[][] styles =
            {
                new byte[] { 0x00, 0x80, 0x00, 0xFF }, new byte[] { 0x10, 0x80, 0x03, 0xFF }, new byte[] { 0x11, 0x80, 0x06, 0xFF },
                new byte[] { 0x12, 0x80, 0x04, 0xFF }, new byte[] { 0x13, 0x80, 0x07, 0xFF }, new byte[] { 0x14, 0x80, 0x05, 0xFF },
            };
            foreach (byte[] s in styles) style.Append((short)FileFormat.RecName.STYLE, 4, s);
            useselfs.Append(0x0160, 2, BitConverter.GetBytes((ushort)1));
            country.Append(0x008C, 4, new byte[] { 0x51, 0x00, 0x51, 0x00 });
        }

        /// <summary>
        /// 既定の内容の新しいシートを作ります
        /// </summary>
        private XlsSheetData NewSheet(string sheetName)
        {
            XlsSheetData sd = new XlsSheetData();
            sd.xlsBookData = this;
            sd.SetSheetName(sheetName);
            // A new sheet gets a fixed set of calculation records in init, and a default row
            // height is set.
            sd.init.Append(0x000D, 2, BitConverter.GetBytes((ushort)1));
            sd.init.Append(0x000C, 2, BitConverter.GetBytes((ushort)100));
            sd.init.Append(0x000F, 2, BitConverter.GetBytes((ushort)1));
            sd.init.Append(0x0011, 2, new byte[2]);
            sd.init.Append(0x0010, 8, BitConverter.GetBytes(0.001));
            sd.init.Append(0x005F, 2, BitConverter.GetBytes((ushort)1));
            sd.DEFAULTROWHEIGHT.miyRw = 270;
            return sd;
        }

        /// <summary>
        /// まだ使われていないシート名 (Sheet1, Sheet2, ...) を返します
        /// </summary>
        private string NextSheetName()
        {
            while (true)
            {
                // The counter is never reset, so numbers skip names already in use and are not
                // reused after a delete; for example, with Sheet1 and Sheet2 present and the
                // counter at 0, the result is Sheet3.
                string candidate = "Sheet" + (++sheetNameCounter);
                if (FindSheet(candidate) < 0) return candidate;
            }
        }

        private int FindSheet(string sheetName)
        {
            for (int i = 0; i < xlsSheetData.Count; i++)
            {
                // Names are compared ordinally ignoring case; -1 means no match.
                if (string.Compare(xlsSheetData[i].GetSheetName(), sheetName, StringComparison.OrdinalIgnoreCase) == 0) return i;
            }
            return -1;
        }

        /// <summary>
        /// シートを選択して返します (範囲外は null)
        /// </summary>
        internal XlsSheetData SelectSheet(int sheetNo)
        {
            if (sheetNo < 0 || sheetNo >= maxSheet) return null;
            // currentSheetNo is what GetRowOffset searches.
            currentSheetNo = sheetNo;
            return xlsSheetData[sheetNo];
        }

        internal int GetSheetCount()
        {
            return maxSheet;
        }

        internal string GetSheetName(int sheetNo)
        {
            if (sheetNo < 0 || sheetNo >= maxSheet) return "";
            return xlsSheetData[sheetNo].GetSheetName();
        }

        /// <summary>
        /// EXTERNSHEET の番号のシート名を返します
        /// </summary>
        internal string GetSheetNameFromIndex(int index)
        {
            int sheetNo = nameInfo.IndexToSheetNo(index);
            // An XTI index whose sheet is out of range gives "#REF".
            if (sheetNo < 0 || sheetNo >= maxSheet) return "#REF";
            return GetSheetName(sheetNo);
        }

        internal int GetActiveSheet()
        {
            return selectSheetNo;
        }

        internal int SetActiveSheet(int sheetNo)
        {
            if (sheetNo < 0 || sheetNo >= maxSheet) return -(int)ErrorNo.InvalidParameter;
            selectSheetNo = (ushort)sheetNo;
            return 0;
        }

        /// <summary>
        /// 新しいシートを追加します
        /// </summary>
        /// <param name="count">追加する数</param>
        /// <param name="position">追加する位置 (範囲外なら最後)</param>
        internal int AddSheet(int count, int position)
        {
            if (isReadMode) return -(int)ErrorNo.InvalidParameter;
            // An out-of-range position means the end. Sheets are inserted one after another at
            // position, position + 1 and so on, and a count of zero or less adds none.
            if (position < 0 || position > maxSheet) position = maxSheet;
            for (int i = 0; i < count; i++)
            {
                InsertSheet(position + i, NewSheet(NextSheetName()));
            }
            return 0;
        }

        /// <summary>
        /// シートを複写します
        /// </summary>
        /// <param name="sheetNo">複写元</param>
        /// <param name="position">複写先の位置</param>
        /// <param name="sheetName">シート名 (null なら「元の名前 (2)」)</param>
        internal int CopySheet(int sheetNo, int position, string sheetName)
        {
            if (isReadMode || sheetNo < 0 || sheetNo >= maxSheet) return -1;
            if (position < 0 || position > maxSheet) position = maxSheet;
            XlsSheetData source = xlsSheetData[sheetNo];
            if (string.IsNullOrEmpty(sheetName))
            {
                // The default name is the source name plus " (n)" from n = 2 upward. Names longer
                // than 31 characters keep only their last 31, and a given name already in use
                // returns -10.
                for (int n = 2; ; n++)
                {
                    sheetName = string.Format("{0} ({1})", source.GetSheetName(), n);
                    if (sheetName.Length > 31) sheetName = sheetName.Substring(sheetName.Length - 31);
                    if (FindSheet(sheetName) < 0) break;
                }
            }
            else if (FindSheet(sheetName) >= 0)
            {
                return -10;
            }
            XlsSheetData copy = new XlsSheetData();
            copy.xlsBookData = this;
            source.CopyTo(ref copy);
            copy.SetSheetName(sheetName);
            // The copy's sheet state is reset to 0 whatever the source's was.
            copy.sheetState = 0;
            InsertSheet(position, copy);
            // The source sheet's own names (print area, print titles) go with the copy, their
            // references to the source pointing to the copy, as a sheet copied in Excel keeps them.
            int sourceNo = sheetNo < position ? sheetNo : sheetNo + 1;
            // last is taken before any append, so the names added in this loop are not visited
            // again.
            for (XlsListNode node = name.firstNode, last = name.appendNode; node != null; node = node == last ? null : node.nextNode)
            {
                if (XlsBitConverter.ToUInt16(node.data, 8) != sourceNo + 1) continue;
                byte[] data = (byte[])node.data.Clone();
                Array.Copy(BitConverter.GetBytes((ushort)(position + 1)), 0, data, 8, 2);
                // Formula tokens start after the 15-byte header and the name, whose byte count is
                // cch, doubled when bit 0 of byte 14 is set. The token length comes from the
                // ushort at offset 4.
                int p = 15 + ((data[14] & 0x01) != 0 ? data[3] * 2 : data[3]);
                // Token 0x10 is skipped as 1 byte and 0x29 as 3, and in the range 0x3A to 0x3D
                // even tokens take 7 bytes and odd tokens 11. Any other token ends the scan, and
                // only XTI indexes that point at the source are changed to the copy's.
                for (int end = p + XlsBitConverter.ToUInt16(data, 4); p < end; p += data[p] == 0x10 ? 1 : data[p] == 0x29 ? 3 : (data[p] & 0x01) == 0 ? 7 : 11)
                {
                    if (data[p] == 0x10 || data[p] == 0x29) continue;
                    if (data[p] < 0x3A || data[p] > 0x3D) break;
                    if (nameInfo.IndexToSheetNo(XlsBitConverter.ToUInt16(data, p + 1)) == sourceNo)
                    {
                        Array.Copy(BitConverter.GetBytes((ushort)RefTableAccess(position)), 0, data, p + 1, 2);
                    }
                }
                name.Append(node.id, node.len, data);
            }
            // nameInfo is re-attached so it sees the appended names.
            nameInfo.Attach(name, nameXTI);
            return 0;
        }

        /// <summary>
        /// シートを挿入し、後ろのシートを指す番号 (名前、EXTERNSHEET) をずらします
        /// </summary>
        private void InsertSheet(int position, XlsSheetData sd)
        {
            xlsSheetData.Insert(position, sd);
            // The rowBlocks index is clamped to its count, and the new sheet gets an empty block
            // list.
            rowBlocks.Insert(Math.Min(position, rowBlocks.Count), new List<RowBlock>());
            maxSheet++;
            ShiftSheetNumbers(position, 1);
            // The active sheet moves with the sheets it follows, unless this is the first sheet.
            if (selectSheetNo >= position && maxSheet > 1) selectSheetNo++;
        }

        /// <summary>
        /// シートを削除します
        /// </summary>
        internal int DeleteSheet(int sheetNo, int count)
        {
            if (isReadMode) return -(int)ErrorNo.InvalidParameter;
            if (sheetNo < 0 || sheetNo >= maxSheet) return -(int)ErrorNo.SheetNotFound;
            // The count is clamped to the sheets that remain from sheetNo; a delete that would
            // remove every sheet is refused.
            count = Math.Min(count, maxSheet - sheetNo);
            if (count >= maxSheet) return -(int)ErrorNo.InvalidParameter;

            // Names local to the deleted sheets go with them.
            for (XlsListNode node = name.firstNode, prev = null; node != null; )
            {
                XlsListNode next = node.nextNode;
                int itab = XlsBitConverter.ToUInt16(node.data, 8);
                if (itab > sheetNo && itab <= sheetNo + count)
                {
                    name.DeleteRecord(node, prev);
                }
                else
                {
                    prev = node;
                }
                node = next;
            }
            for (int i = 0; i < count; i++)
            {
                xlsSheetData[sheetNo].Dispose();
                xlsSheetData.RemoveAt(sheetNo);
                if (sheetNo < rowBlocks.Count) rowBlocks.RemoveAt(sheetNo);
            }
            maxSheet -= count;
            ShiftSheetNumbers(sheetNo, -count);
            // The active and current sheet numbers are clamped to the last remaining sheet.
            if (selectSheetNo >= maxSheet) selectSheetNo = (ushort)(maxSheet - 1);
            if (currentSheetNo >= maxSheet) currentSheetNo = maxSheet - 1;
            return 0;
        }

        /// <summary>
        /// position 以降のシートを指す名前の itab と EXTERNSHEET の番号を delta だけずらします。
        /// delta が負のとき、削除されたシートを指す EXTERNSHEET は削除済み (0xFFFE) にします。
        /// </summary>
        private void ShiftSheetNumbers(int position, int delta)
        {
            for (XlsListNode node = name.firstNode; node != null; node = node.nextNode)
            {
                int itab = XlsBitConverter.ToUInt16(node.data, 8);
                // NAME itab is 1-based, so when inserting, itab position + 1 and above move up.
                // When deleting, the names of the removed sheets are already gone, and only itab
                // values past position + count move down.
                if (itab > position && (delta > 0 || itab > position - delta))
                {
                    Array.Copy(BitConverter.GetBytes((ushort)(itab + delta)), 0, node.data, 8, 2);
                }
            }
            for (XlsListNode node = nameXTI.firstNode; node != null; node = node.nextNode)
            {
                XTI xti = new XTI(node.data);
                if (xti.itabFirst >= 0xFFFE) continue;
                // XTIs whose first sheet was removed are marked 0xFFFE and skipped afterwards.
                // Others shift by delta, with the last sheet never set below the first. For
                // example, deleting sheets 1 and 2 turns an XTI starting at 3 into 1, and one
                // spanning 0 to 3 into 0 to 1.
                if (delta < 0 && xti.itabFirst >= position && xti.itabFirst < position - delta)
                {
                    xti.itabFirst = xti.itabLast = 0xFFFE;
                }
                else
                {
                    if (xti.itabFirst >= position) xti.itabFirst = (ushort)(xti.itabFirst + delta);
                    if (xti.itabLast >= position) xti.itabLast = (ushort)Math.Max(xti.itabFirst, xti.itabLast + delta);
                }
                xti.Update();
            }
            nameInfo.Attach(name, nameXTI);
        }

        /// <summary>
        /// シートの EXTERNSHEET の番号を返します (なければ追加します)
        /// </summary>
        internal int RefTableAccess(int sheetNo)
        {
            return nameInfo.SheetNoToIndex(sheetNo);
        }

        /// <summary>
        /// 名前 (NAME) の名前を返します
        /// </summary>
        /// <param name="nameNo">1 から始まる名前の番号</param>
        internal string GetName(int nameNo)
        {
            // Names are counted from 1 in list order, and "#NAME?" is returned when there are
            // fewer names than nameNo.
            int i = 1;
            for (XlsListNode node = name.firstNode; node != null; node = node.nextNode, i++)
            {
                if (i != nameNo) continue;
                byte[] b = node.data;
                int cch = b[3];
                // With bit 0x0020 set, byte 15 indexes builtInNames; a code outside the table
                // falls through to reading the stored text.
                if ((XlsBitConverter.ToUInt16(b, 0) & 0x0020) != 0 && b[15] < builtInNames.Length)
                {
                    return builtInNames[b[15]];
                }
                return XlsShared.GetUniString(b, 14, 1, (b[14] & 0x01) != 0 ? cch * 2 : cch);
            }
            return "#NAME?";
        }

        /// <summary>
        /// 描画グループの BLIP の数を返します
        /// </summary>
        /// <param name="count">BLIP (BSE) の数</param>
        /// <returns>0 (描画グループがなければ -1)</returns>
        internal int GetPatternCount(ref int count)
        {
            count = 0;
            byte[] group = DrawingGroupBytes();
            if (group == null) return -1;
            // Each OfficeArt header is 8 bytes: verInst, fbt and a 32-bit size. A header whose
            // version nibble is 0xF only skips its header, so the walk enters its children, while
            // other headers also skip their body. Records with fbt 0xF007 are counted.
            for (int pos = 0; pos + 8 <= group.Length; )
            {
                int verInst = XlsBitConverter.ToUInt16(group, pos);
                int fbt = XlsBitConverter.ToUInt16(group, pos + 2);
                int size = XlsBitConverter.ToInt32(group, pos + 4);
                if (fbt == 0xF007) count++;
                pos += 8 + ((verInst & 0x0F) == 0x0F ? 0 : size);
            }
            return 0;
        }

        private byte[] DrawingGroupBytes()
        {
            // The node data of the drawing group list is joined in order into one array, or null
            // when the list is empty.
            if (image97.dataCount == 0) return null;
            MemoryStream ms = new MemoryStream();
            for (XlsListNode node = image97.firstNode; node != null; node = node.nextNode)
            {
                ms.Write(node.data, 0, node.len);
            }
            return ms.ToArray();
        }

        /// <summary>
        /// 描画グループのレコードの中の OfficeArtFDGG (fbt 0xF006) の本体の位置を返します (なければ -1)
        /// </summary>
        internal static int GetFDGG(byte[] bytes, short length)
        {
            // The walk stops at the given length or at the array's end. An atom with a negative
            // size gives -1, so the position never moves backward.
            for (int pos = 0; bytes != null && pos + 8 <= length && pos + 8 <= bytes.Length; )
            {
                int verInst = XlsBitConverter.ToUInt16(bytes, pos);
                int fbt = XlsBitConverter.ToUInt16(bytes, pos + 2);
                int size = XlsBitConverter.ToInt32(bytes, pos + 4);
                if (fbt == 0xF006) return pos + 8;
                if ((verInst & 0x0F) != 0x0F && size < 0) return -1;
                pos += 8 + ((verInst & 0x0F) == 0x0F ? 0 : size);
            }
            return -1;
        }
    }
}
