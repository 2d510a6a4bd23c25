/*
 * Reads and writes Excel BIFF workbooks kept in the "Workbook" stream of an OLE compound file.
 * OpenStorage runs LoadSheetList once over the global records. That pass decrypts records when the
 * file carries encryption info, fills the shared-string table and the XF style table, and builds a
 * linked list of sheets with their stream offsets. SeekSheetTop and LoadSheetArea then seek to a
 * sheet's offset. Cells are read by lookup with GetCellData, or in sequence with GetReadBin, which
 * keeps readOffset, readLength, isBlank and cellReadCtrl between calls. Every read lands in the
 * one shared buffer, so a record's bytes are valid only until the next read.
 */
using System;
using System.Runtime.InteropServices;
using System.Text;

using JalvoRia.VBReport8.UserFunction;
using JalvoRia.Ole;

namespace JalvoRia.Xls {
	internal class XlsStorage : OleStorage {
		public XlsStorage() {
		}

		/// <summary>
		/// Copies counters, flags, the xfno and version arrays and the shared-string state into
		/// destination, with fresh arrays so the two objects do not share them. The OLE storage and
		/// stream, buffer, crypt, sheet list, sysXfTable and cellReadCtrl are not assigned here, so
		/// destination keeps its own. destination.sysXf must already exist because it is passed by
		/// ref to XF.CopyTo.
		/// </summary>
		internal void CopyTo(ref XlsStorage destination) {
			destination.sheetCount = sheetCount;
			destination.excelVersion = excelVersion;
			sysXf.CopyTo(ref destination.sysXf);
			destination.isCompressionMode = isCompressionMode;
			destination.isLinkFilesMode = isLinkFilesMode;
			destination.isBlank = isBlank;
			destination.xfno = new short[xfno.Length];
			Array.Copy(xfno, destination.xfno, xfno.Length);
			destination.readOffset = readOffset;
			destination.readLength = readLength;
			destination.readSheetNo = readSheetNo;
			destination.X = X;
			destination.Y = Y;
			// version stays null until LoadSheetList sees record 0x1C1, so it is copied only when
			// present.
			if (version != null) {
				destination.version = new byte[version.Length];
				Array.Copy(version, destination.version, version.Length);
			}
			destination.sharedString = new SharedString();
			destination.sharedString.cellCount = sharedString.cellCount;
			destination.sharedString.stringCount = sharedString.stringCount;
			destination.sharedString.stringNo = sharedString.stringNo;
			destination.sharedString.orgStringCount = sharedString.orgStringCount;
			destination.sharedString.blockBuffer = new byte[sharedString.blockBuffer.Length];
			Array.Copy(sharedString.blockBuffer, destination.sharedString.blockBuffer, sharedString.blockBuffer.Length);
			destination.sharedString.blockPos = sharedString.blockPos;
			destination.sharedString.sstBucketSize = sharedString.sstBucketSize;
			destination.sharedString.absPos = sharedString.absPos;
			destination.sharedString.isHeader = sharedString.isHeader;
			destination.sharedString.isMemorySharedStringChange = sharedString.isMemorySharedStringChange;
		}

		/// <summary>
		/// The base class creates the compound file first. On success, the class id parsed from the
		/// fixed string is written and an empty "Workbook" stream is created for exclusive
		/// read-write. Any exception from these COM calls turns into a false result.
		/// </summary>
		internal override bool CreateStorage(string pwcsName) {
			if (!base.CreateStorage(pwcsName)) {
				return (false);
			}
			try {
				Guid guid_excel8;
				OleStorage.CLSIDFromString("{00020820-0000-0000-C000-000000000046}", out guid_excel8);
				OleStorage.WriteClassStg(storage, guid_excel8);
				storage.CreateStream("Workbook",
					 (uint)(OleStorage.STGM.CREATE | OleStorage.STGM.READWRITE | OleStorage.STGM.SHARE_EXCLUSIVE),
					 0, 0, out stream);
			} catch {
				return (false);
			}
			sharedString = new SharedString();
			return (true);
		}

		/// <summary>
		/// The order matters: the stream must be open and loaded before the records can be read.
		/// sharedString must exist before LoadSheetList, because that pass feeds SST data into it.
		/// </summary>
		internal override bool OpenStorage(string pwcsName) {
			if (!base.OpenStorage(pwcsName)) {
				return (false);
			}

			if (!OpenStream("Workbook")) return (false);
			if (!LoadMemory()) return (false);

			sharedString = new SharedString();
			storage.Stat(out statstg, 0);
			sheetCount = LoadSheetList();
			// A workbook with no sheet records, or one whose password check failed (LoadSheetList
			// then returns 0), is closed and reported as a failure.
			if (sheetCount <= 0) {
				CloseStorage();
				return (false);
			}
			return (true);
		}

		/// <summary>
		/// Opens an existing file for exclusive read-write, then deletes its "Workbook" stream and
		/// creates an empty one in its place, ready for records to be written. A nonzero HRESULT
		/// from StgOpenStorage, or any exception, yields false.
		/// </summary>
		internal bool CopyStream(string pwcsName, int version) {
			if (OleStorage.StgOpenStorage(pwcsName, null, (OleStorage.STGM.READWRITE | OleStorage.STGM.SHARE_EXCLUSIVE), IntPtr.Zero, 0, out storage) != 0) {
				return (false);
			}
			if (storage == null) return (false);
			try {
				storage.DestroyElement("Workbook");
				storage.CreateStream("Workbook",
					 (uint)(OleStorage.STGM.CREATE | OleStorage.STGM.READWRITE | OleStorage.STGM.SHARE_EXCLUSIVE),
					 0, 0, out stream);
			} catch {
				return (false);
			}
			sharedString = new SharedString();
			return (true);
		}

		/// <summary>
		/// Does the same stream reset as CopyStream, but keeps the current sharedString instead of
		/// creating a new one.
		/// </summary>
		internal bool ReOpen(string pwcsName) {
			if (OleStorage.StgOpenStorage(pwcsName, null, (OleStorage.STGM.READWRITE | OleStorage.STGM.SHARE_EXCLUSIVE), IntPtr.Zero, 0, out storage) != 0) {
				return (false);
			}
			if (storage == null) return (false);
			try {
				storage.DestroyElement("Workbook");
				storage.CreateStream("Workbook",
					 (uint)(OleStorage.STGM.CREATE | OleStorage.STGM.READWRITE | OleStorage.STGM.SHARE_EXCLUSIVE),
					 0, 0, out stream);
			} catch {
				return (false);
			}
			return (true);
		}

		/// <summary>
		/// The stream is closed before the storage that owns it.
		/// </summary>
		internal void CloseStorage() {
			sharedString = null;
			base.CloseStream();
			base.CloseStorage(true);
			return;
		}


		/// <summary>
		/// Writes a BIFF record header (2-byte id, then 2-byte length, in host byte order from
		/// BitConverter) followed by len bytes of data. A zero length writes the header alone. The
		/// result is always 0.
		/// </summary>
		internal int WriteRecord(short id, short len, byte[] data) {
			WriteStream(BitConverter.GetBytes(id), 2);
			WriteStream(BitConverter.GetBytes(len), 2);
			if (len != 0) {
				WriteStream(data, len);
			}
			return (0);
		}
		/// <summary>
		/// Walks the whole stream from its start and returns the number of sheet records found. It
		/// returns 0 when the encryption info is rejected or the password check fails, and also
		/// when Set_sst fails. The loop stops at EOF, at a short header, at a length outside
		/// 0..8224, or at a short read.
		/// </summary>
		internal int LoadSheetList() {
			short id = -1;
			short len = -1;
			short xfid = 0;

			XLBOUNDSHEET top = sheetList;
			int no = 0;

			Seek();
			bool isContinue = false;
			byte[] temp = new byte[8];

			while (ReadHeader(ref id, ref len) == 4) {
				if (len < 0 || len > 8224) break;
				// xfid remembers the last record that was not a CONTINUE. This lets CONTINUE
				// records that follow an SST be routed to the shared-string table.
				if (id != XlsRecordId.RECORD_CONTINUE) xfid = id;
				if (ReadStream(buffer, len) != len) break;
				if (id == XlsRecordId.RECORD_EOF) break;
#region 暗号化
				// Record 0x2F carries the encryption parameters. For non-XOR encryption, the whole
				// stream is copied into crypt and decrypted at once, and the read position is
				// restored afterwards.
				if ( id == 0x2F ) 
					{
					if (!crypt.SetEncryptInfo(XlsBitConverter.ToUInt16(buffer, 0), buffer, 2, len - 2)) 
						{
						return 0;
						}
						if (!crypt.CheckPassword()) 
						{
							return 0;
						}			
					if(!crypt.IsXOREncrypt())
					{
						crypt.allocStream((uint)Length);
						// シーク位置
						Int64 nBeforSeek = Seek(0,(int)OleStorage.STREAM_SEEK.CUR);
						Seek();
						ReadStream(crypt.pStrmp( (uint)0), (int)Length);
						Seek(nBeforSeek);
						crypt.StreamDecrypt();
					}
					}	
					// Once decryption is set up, this record and every later one is decrypted in
					// place in buffer. The position passed is the stream offset where this
					// record's data began, that is, the current position minus len.
					if (crypt.IsDecryptDone()) 
					{
						crypt.BiffRecDecrypt((uint)(Seek(0,1)-len),(ushort)id,(ushort)len,buffer); // レコード毎に解除
					}
#endregion 暗号化
#region 拡張 xf レコード
				// XF data is taken only while the first table entry has fStyle 0. Each XF is 20
				// bytes, so a 60-byte record yields three entries. Entries beyond the 21-slot
				// table are ignored.
				if (id == (short)FileFormat.RecName.XF && sysXfTable[0].fStyle == 0) {
					int xfCount = len / 20;
					for (int i = 0; i < xfCount && i < sysXfTable.Length; i++) {
						XF xf;
						xf = new XF(buffer, (i * 20));
						sysXfTable[i] = xf;
					}
				}
#endregion
#region 共有文字列レコード
				if (id == XlsRecordId.RECORD_SST || (id == XlsRecordId.RECORD_CONTINUE && xfid == XlsRecordId.RECORD_SST)) {
					// An SST record of exactly 8 bytes holds only its header. It is kept in temp,
					// and the next matching CONTINUE record is copied in with those 8 bytes placed
					// in front of it.
					if (id == XlsRecordId.RECORD_SST && len == temp.Length) {
						Array.Copy(buffer, temp, temp.Length);
						isContinue = true;
						continue;
					}
					if (!isContinue) {
						sharedString.BlockAreaCopy(buffer, len);
					}
					else {
						byte[] combined = new byte[len + temp.Length];
						Array.Copy(temp, combined, temp.Length);
						Array.Copy(buffer, 0, combined, temp.Length, len);
						sharedString.BlockAreaCopy(combined, (int)len);
						isContinue = false;
						combined = null;
					}
				}
				if (id == 0xFF) {
					if (!sharedString.Set_sst(buffer)) {
						return (0);
					}
				}
#endregion

				// Only the first 0x1C1 record is kept, as 8 raw bytes.
				if (id == 0x1C1 && version == null) {
					version = new byte[8];
					Array.Copy(buffer, version, 8);
				}
				// Each sheet record is appended to the linked list that starts at sheetList. The
				// flag decides whether the name bytes are decoded as UTF-16 or Latin-1. lbPlyPos
				// is the stream offset later used to seek to that sheet.
				if (id == 0x85) {
					BOUNDSHEET bs = new BOUNDSHEET(buffer);
					XLBOUNDSHEET xlbs = new XLBOUNDSHEET();
					xlbs.lbPlyPos = bs.lbPlyPos;
					xlbs.grbit = bs.grbit;
					xlbs.len = bs.cch;
					xlbs.next = null;
					xlbs.isValidData = false;

					if (bs.flag != 0) {
						xlbs.sheetName = System.Text.Encoding.Unicode.GetString(bs.rgch);
					}
					else {
					xlbs.sheetName = XlsShared.Latin1.GetString(bs.rgch);
					}
					if (top != null) {
						top.next = xlbs;
					}
					else {
						sheetList = xlbs;
					}
					top = xlbs;
					no++;
				}
			}

			// Runs after every SST and CONTINUE block has been gathered, so the table is complete
			// before any LABELSST lookup.
			sharedString.SetSharedString();
			return (no);
		}
		/// <summary>
		/// For each of the sheetCount sheets, seeks to its offset and scans until EOF or a 0x200
		/// dimensions record, then stores the row and column range on the list node. The sheet list
		/// must hold at least sheetCount nodes. A sheet whose seek fails keeps its previous range.
		/// Always returns 0.
		/// </summary>
		internal int LoadSheetArea() {
			short id = -1;
			short len = -1;
			XLBOUNDSHEET top = sheetList;

			int no = 0;
			while (no < sheetCount) {
				if (Seek(top.lbPlyPos) >= 0) {
					DIMENSIONS dims = new DIMENSIONS();

					while (ReadRecord(ref id, ref len) == 0) {
						if (id == XlsRecordId.RECORD_EOF) break;
						if (id == 0x200) {
							dims.SetBytes(buffer);

							top.sy = dims.rwMix;
							top.ey = dims.rwMac;
							top.sx = dims.colMic;
							top.ex = dims.colMac;
							// An end below its start is raised to the start, so a range never has
							// negative width.
							if (top.ex < top.sx) top.ex = top.sx;
							if (top.ey < top.sy) top.ey = top.sy;
							break;
						}
					}
				}
				no++;
				top = top.next;
			}
			return (0);
		}
		/// <summary>
		/// Matches by exact, case-sensitive comparison of both length and text. On a match it seeks
		/// to the sheet's offset and resets cellReadCtrl, so any pending multi-cell state from
		/// another sheet is dropped. Returns the sheet index, or -1 when no name matches or the
		/// seek fails.
		/// </summary>
		internal int SeekSheetTop(string sheetName) {
			XLBOUNDSHEET bs = sheetList;
			int sheetNo = 0;
			while (sheetNo < sheetCount) {
				if (sheetName.Length == (int)bs.len && String.Compare(bs.sheetName, 0, sheetName, 0, (int)bs.len, false) == 0) {
					if (Seek(bs.lbPlyPos) < 0) {
						return (-1);
					}
					cellReadCtrl = new CellReadCtrl();
					return (sheetNo);
				}
				sheetNo++;
				bs = bs.next;
			}
			return (-1);
		}

		/// <summary>
		/// Same as the name lookup but walks to the given index. A negative or too-large index
		/// returns -1.
		/// </summary>
		internal int SeekSheetTop(int sheetNo) {
			XLBOUNDSHEET bs = sheetList;
			int no = 0;
			while (no < sheetCount) {
				if (no == sheetNo) {
					if (Seek(bs.lbPlyPos) < 0) {
						return (-1);
					}
					cellReadCtrl = new CellReadCtrl();
					return (no);
				}
				no++;
				bs = bs.next;
			}
			return (-1);
		}

		/// <summary>
		/// Returns 0 with id and len set, and the data in buffer. It returns -1 on a short header,
		/// on a negative length, or on a length above 8224, the size of buffer. A zero-length
		/// record returns 0 without touching buffer, so buffer still holds the previous record's
		/// bytes.
		/// </summary>
		internal int ReadRecord(ref short id, ref short len) {
			short headerId = -1;
			short headerLen = -1;

			if (ReadHeader(ref headerId, ref headerLen) != 4) {
				return (-1);
			}
			id = headerId;
			len = headerLen;
			if (len < 0) {
				return (-1);
			}
			else if (len > 8224) {
				return (-1);
			}
			if (len <= 0) {
				return (0);
			}

			int biffSize = len;
			if (ReadStream(buffer, biffSize) != biffSize) {
				return (-1);
			}
			if (crypt.IsDecryptDone()) {
				crypt.BiffRecDecrypt((uint)(Seek(0, 1) - len), (ushort)id, (ushort)len, buffer);
			}
			return (0);
		}

		/// <summary>
		/// Scans records from stream offset pos until it finds the cell at column x, row y. It
		/// reports the cell through cellStatus and the matching out value. It returns -1 on EOF or
		/// on a 0xD7 record. It returns 0 on a match, and also when the stream runs out, in which
		/// case cellStatus stays CELL_VOID.
		/// </summary>
		internal int GetCellData(int x, int y,
			ref int cellStatus, ref int num, ref double dbl, ref string s, int pos) {
			short id = -1;
			short len = -1;
			cellStatus = (int)CellStatus.CELL_VOID;
			Seek(pos);

			int no;
			int ef;
			int ex;
			RK rk = null;
			bool isCanConvertLong = false;

			while (ReadRecord(ref id, ref len) == 0) {
				int id2 = id;
				// The switch uses only the low byte of the id, so records such as 0x204, 0x203,
				// 0x27E and 0x205 fall into the cases 0x04, 0x03, 0x7E and 0x05.
				switch (id2 & 0xFF) {
					case XlsRecordId.RECORD_EOF:
					case 0xD7:
						return (-1);
					case 0x04:
					case 0xD6:
						LABEL label;
						label = new LABEL(buffer);
						if (x == label.col && y == label.rw) {
							cellStatus = (int)CellStatus.CELL_STRING;
							if (label.cch != 0 && label.rgch != null) {
								s = XlsShared.GetUniString(label.rgch, 0, 1);
							}
							return (0);
						}
						break;
					case XlsRecordId.RECORD_LABELSST:
						LABELSST labelSst;
						labelSst = new LABELSST(buffer);
						if (x == labelSst.col && y == labelSst.rw) {
							cellStatus = (int)CellStatus.CELL_STRING;
							s = sharedString.GetString((int)labelSst.isst);
							return (0);
						}
						break;
					// A MULRK record holds row and first column, then 6-byte entries starting at
					// offset 4, then the last column in its final 2 bytes. With len 18, (18-6)/6
					// gives 2 entries. The count is also limited by the column span and by the
					// size of rkRec.
					case XlsRecordId.RECORD_MULRK:
						rk = new RK(buffer);
						cellReadCtrl.rkCount = 0;
						cellReadCtrl.sx = rk.col;
						cellReadCtrl.sy = rk.rw;
						if (len < 6) {
							cellReadCtrl.multiRKCount = 0;
							return (0);
						}
						cellReadCtrl.ex = XlsBitConverter.ToInt16(buffer, len - 2);
						cellReadCtrl.multiRKCount = Math.Min(cellReadCtrl.ex - cellReadCtrl.sx + 1,
							Math.Min((len - 6) / 6, cellReadCtrl.rkRec.Length));
						if (cellReadCtrl.multiRKCount < 1) {
							return (0);
						}
						no = cellReadCtrl.multiRKCount;
						for (int i = 0; i < no; i++) {
							RKREC t;
							t = new RKREC(buffer, (4 + (i * 6)));
							cellReadCtrl.rkRec[i] = t;
						}
						// The wanted column must fall within the decoded entries. Its entry index
						// is x minus the first column.
						if (x >= cellReadCtrl.sx && x - cellReadCtrl.sx < cellReadCtrl.multiRKCount && y == cellReadCtrl.sy) {
							cellStatus = (int)CellStatus.CELL_NUMERIC;
							cellReadCtrl.rkCount = x - cellReadCtrl.sx;
							dbl = RKToDouble(cellReadCtrl.rkRec[cellReadCtrl.rkCount].rk, ref isCanConvertLong);
							// Whole-number values are reported as CELL_INTEGER with num set, and
							// dbl keeps the same value.
							if (isCanConvertLong) {
								cellStatus = (int)CellStatus.CELL_INTEGER;
								num = (int)dbl;
							}
							return (0);
						}
						break;
					case XlsRecordId.RECORD_MULBLANK:
						MULBLANK blank;
						blank = new MULBLANK(buffer);
						ef = blank.colFirst;
						ex = blank.rw;
						if (len < 6) {
							break;
						}
						no = XlsBitConverter.ToInt16(buffer, len - 2);
						// Matches any column from colFirst up to the last column read from the
						// record's final 2 bytes.
						if (x >= ef && x <= no && y == ex) {
							cellStatus = (int)CellStatus.CELL_BLANK;
							return (0);
						}
						break;
					case 0x01:
						BLANK blankCell;
						blankCell = new BLANK(buffer);
						if (x == blankCell.col && y == blankCell.rw) {
							cellStatus = (int)CellStatus.CELL_BLANK;
							return (0);
						}
						break;
					case 0x03:
						NUMBER number;
						number = new NUMBER(buffer);
						if (x == number.col && y == number.rw) {
							cellStatus = (int)CellStatus.CELL_NUMERIC;
							dbl = number.num;
							return (0);
						}
						break;
					case 0x7E:
						rk = new RK(buffer);
						if (x == rk.col && y == rk.rw) {
							cellStatus = (int)CellStatus.CELL_NUMERIC;
							dbl = RKToDouble(rk.rkrec.rk, ref isCanConvertLong);
							if (isCanConvertLong) {
								cellStatus = (int)CellStatus.CELL_INTEGER;
								num = (int)dbl;
							}
							return (0);
						}
						break;
					case XlsRecordId.RECORD_FORMULA:
						FORMULA formula;
						formula = new FORMULA(buffer);
						if (x == formula.col && y == formula.rw) {
							cellStatus = (int)CellStatus.CELL_NUMERIC;

							// Bytes 12 and 13 equal to 0xFFFF mark a result that is not a number.
							// Byte 6 then gives the result kind and byte 8 gives its value.
							// Otherwise, the 8 bytes of formula.num are the numeric result.
							if(XlsBitConverter.ToInt16(buffer,12) == -1)
							{
								short resultType    = (short)buffer[6];
								short resultValue   = (short)buffer[8];

								switch (resultType) 
								{
									// A boolean result comes back as CELL_LOGICAL, with -1 for
									// true and 0 for false.
									case (short)ERROR_FLAG.BOOLERROR: 
										cellStatus = (int)CellStatus.CELL_LOGICAL;
										if (resultValue != 0) 
										{
											dbl = -1;
										} 
										else 
										{
											dbl = 0;
										}
										return(0);
									// Each error code is returned as its display text in s, with a
									// code from 1 to 7 in dbl. Unknown codes are treated as
									// #NULL!.
									case (short)ERROR_FLAG.FORMULAERROR: 
										cellStatus = (int)CellStatus.CELL_LOGICAL;
										switch (resultValue) 
										{
											case (short)ERROR_VALUE.NULL: 
												s = "#NULL!";
												dbl = 7;
												break;
											case (short)ERROR_VALUE.DIV: 
												s = "#DIV/0!";
												dbl = 1;
												break;
											case (short)ERROR_VALUE.VALUE: 
												s = "#VALUE!";
												dbl = 2;
												break;
											case (short)ERROR_VALUE.REF: 
												s = "#REF!";
												dbl = 3;
												break;
											case (short)ERROR_VALUE.NAME: 
												s = "#NAME?"; 
												dbl = 4;
												break;
											case (short)ERROR_VALUE.NUM: 
												s = "#NUM!";
												dbl = 5;
												break;
											case (short)ERROR_VALUE.NA: 
												s = "#N/A";
												dbl =6;
												break;
											default: 
												s = "#NULL!";
												dbl = 7;
												break;
										}
										return(0);
									case (short)ERROR_FLAG.STRING: 
										cellStatus = (int)CellStatus.CELL_STRING;
										s = "";
										return(0);
									default:
										// For other result kinds, the cell position is stored in X
										// and Y and the scan goes on. A following STRING record
										// for the same position then supplies the text.
										X = formula.col;
										Y = formula.rw;
										break;
								}
							}
							
							else
							{
								cellStatus = (int)CellStatus.CELL_NUMERIC;
								dbl = formula.num;
								return(0);
							}
						}
						break;
					case 0x07:
						// The explicit STRING id check filters out other ids whose low byte is
						// 0x07. The first 2 bytes hold the character count, and bit 0 of byte 2
						// marks two bytes per character, so 5 characters become 10 bytes. X and Y
						// are reset to 0xFFFF so that a later STRING record cannot match again.
						if (x == X && y == Y && id == (short)FileFormat.RecName.STRING) {
							cellStatus = (int)CellStatus.CELL_STRING;
							int textLen = XlsBitConverter.ToInt16(buffer, 0);
							if ((buffer[2] & 0x01) != 0) textLen *= 2;
							s = XlsShared.GetString(buffer, 2, textLen, true);
							x = 0;
							y = 0;
							X = Y = 0xFFFF;
							return (0);
						}
						break;
					case 0x05:
						BOOLERR boolerr;
						boolerr = new BOOLERR(buffer);
						if (x == boolerr.col && y == boolerr.rw) {
						cellStatus = (int)CellStatus.CELL_LOGICAL;
							// fError 0 means a boolean (-1 for true, 0 for false). Any other value
							// is treated as an error code and mapped like formula errors.
							if (boolerr.fError == 0)
							{
								if (boolerr.bBoolErr != 0)
								{
									dbl = -1;
								}
								else
								{
									dbl = 0;
								}
							}
							else
							{
								switch (boolerr.fError)
								{
									case (int)ERROR_VALUE.NULL: 
										s = "#NULL!";
										dbl = 7;
										break;
									case (int)ERROR_VALUE.DIV: 
										s = "#DIV/0!";
										dbl = 1;
										break;
									case (int)ERROR_VALUE.VALUE: 
										s = "#VALUE!";
										dbl = 2;
										break;
									case (int)ERROR_VALUE.REF: 
										s = "#REF!";
										dbl = 3;
										break;
									case (int)ERROR_VALUE.NAME: 
										s = "#NAME?"; 
										dbl = 4;
										break;
									case (int)ERROR_VALUE.NUM: 
										s = "#NUM!";
										dbl = 5;
										break;
									case (int)ERROR_VALUE.NA: 
										s = "#N/A";
										dbl =6;
										break;
									default: 
										s = "#NULL!";
										dbl = 7;
										break;
								}
							}
							return (0);

						}
						break;
				}
			}
			return (0);
		}

		/// <summary>
		/// Returns the next cell of the sheet each call, using the stream offset given by the
		/// caller. It returns the offset to pass next. It returns 0 at EOF, -1 at drawing or object
		/// records or when the stream ends, and readOffset unchanged when offset is negative, which
		/// also clears pending multi-cell state. A multi-cell record is handed out one cell per
		/// call: the returned offset stays at that record's start until its last cell is given out.
		/// </summary>
		internal int GetReadBin(int sheetNo,
			ref int x, ref int y, ref int xf,
			ref string s, ref int type,
			ref double dbl, ref int num,
			ref string formulaString,
			int offset, int sOffset) {
			short id = -1;
			short len = -1;
			int i = 0;
			// Switching to another sheet clears isBlank, so a pending MULRK run from the previous
			// sheet is not continued as numbers.
			if (readSheetNo != sheetNo) {
				isBlank = false;
				readSheetNo = sheetNo;
			}

			if (offset < 0) {
				cellReadCtrl = new CellReadCtrl();
				return (readOffset);
			}

			readOffset = offset;
			Seek(offset);

			bool isCanConvertLong = false;
			// When a multi-cell record is pending, the next cell comes from saved state with no
			// stream read. For a MULRK spanning columns 3 to 5, the first call returns column 3
			// from rkRec[0]. The next two calls return columns 4 and 5 from rkRec[1] and rkRec[2].
			// When the count reaches 0, readOffset moves past the whole record by readLength.
			if (offset > sOffset) {
				if (cellReadCtrl.multiRKCount > 0 && isBlank) {
					cellReadCtrl.rkCount++;
					x = cellReadCtrl.sx++;
					y = cellReadCtrl.sy;
					xf = cellReadCtrl.rkRec[cellReadCtrl.rkCount].ixfe;
					type = (int)CELL_TYPE.NUMERIC;
					cellReadCtrl.multiRKCount--;
					dbl = RKToDouble(cellReadCtrl.rkRec[cellReadCtrl.rkCount].rk, ref isCanConvertLong);
					if (cellReadCtrl.multiRKCount == 0) {
						readOffset = readOffset + readLength;
						readLength = 0;
					}
					return (readOffset);
				}
				else {
					isBlank = false;
					// The same one-per-call walk for a MULBLANK run, taking each XF index from
					// xfno.
					if (cellReadCtrl.multiRKCount > 0) {
						cellReadCtrl.rkCount++;
						x = cellReadCtrl.sx++;
						y = cellReadCtrl.sy;
						type = (int)CELL_TYPE.BLANK;
						xf = xfno[cellReadCtrl.rkCount];
						cellReadCtrl.multiRKCount--;
						if (cellReadCtrl.multiRKCount == 0) {
							readOffset = readOffset + readLength;
							readLength = 0;
						}
						return (readOffset);
					}
				}
			}

			RK rk = null;
			while (ReadRecord(ref id, ref len) == 0) {
				// Records with id 0x1BE are skipped, with readOffset moved past their 4-byte
				// header and data.
				if (id == 0x1BE) {
					readOffset = readOffset + len + 4;
					continue;
				}

				int id2 = id;
				switch (id2 & 0xFF) {
					case XlsRecordId.RECORD_OBJ:
					case 0x7F:
					case XlsRecordId.RECORD_MSODRAWING:
						return (-1);
					case XlsRecordId.RECORD_EOF:
						readOffset = 0;
						readLength = 0;
						return (0);
					case 0x01:
						BLANK blank;
						blank = new BLANK(buffer);
						x = blank.col;
						y = blank.rw;
						xf = blank.ixfe;
						type = (int)CELL_TYPE.BLANK;
						readOffset = readOffset + len + 4;
						return (readOffset);
					case 0x04:
					case 0xD6:
						LABEL label;
						label = new LABEL(buffer);
						x = label.col;
						y = label.rw;
						xf = label.ixfe;
						type = (int)CELL_TYPE.STRING;
						if (label.cch != 0 && label.rgch != null) {
							s = XlsShared.GetUniString(label.rgch, 0, 1);
						}
						readOffset = readOffset + len + 4;
						return (readOffset);
					case XlsRecordId.RECORD_MULBLANK:
						MULBLANK mulblank;
						mulblank = new MULBLANK(buffer);
						cellReadCtrl.rkCount = 0;
						cellReadCtrl.sx = mulblank.colFirst;
						cellReadCtrl.sy = mulblank.rw;
						if (len < 6) {
							cellReadCtrl.multiRKCount = 0;
							readOffset = readOffset + len + 4;
							return (readOffset);
						}
						cellReadCtrl.ex = XlsBitConverter.ToInt16(buffer, len - 2);
						// xfno holds 256 slots, so wider blank runs are cut to that many cells.
						int blankCount = Math.Min(mulblank.rgixfe.Length, xfno.Length);
						cellReadCtrl.multiRKCount = Math.Min(cellReadCtrl.ex - cellReadCtrl.sx + 1, blankCount);
						if (cellReadCtrl.multiRKCount < 1) {
							readOffset = readOffset + len + 4;
							return (readOffset);
						}
						Array.Copy(mulblank.rgixfe, xfno, blankCount);
						x = cellReadCtrl.sx++;
						y = cellReadCtrl.sy;
						type = (int)CELL_TYPE.BLANK;
						xf = xfno[cellReadCtrl.rkCount];
						cellReadCtrl.multiRKCount--;
						// readOffset is left at the record start while readLength keeps its full
						// size. It is added only once the last pending cell is given out.
						readLength = len + 4;
						return (readOffset);
					case XlsRecordId.RECORD_LABELSST:
						LABELSST labelSst;
						labelSst = new LABELSST(buffer);
						x = labelSst.col;
						y = labelSst.rw;
						xf = labelSst.ixfe;
						type = (int)CELL_TYPE.STRING;
						s = sharedString.GetString((int)labelSst.isst);
						readOffset = readOffset + len + 4;
						return (readOffset);
					case 0x03:
						NUMBER number;
						number = new NUMBER(buffer);
						x = number.col;
						y = number.rw;
						xf = number.ixfe;
						type = (int)CELL_TYPE.NUMERIC;
						dbl = number.num;
						readOffset = readOffset + len + 4;
						return (readOffset);
					case 0x7E:
						rk = new RK(buffer);
						x = rk.col;
						y = rk.rw;
						xf = rk.rkrec.ixfe;
						type = (int)CELL_TYPE.NUMERIC;
						dbl = RKToDouble(rk.rkrec.rk, ref isCanConvertLong);
						readOffset = readOffset + len + 4;
						return (readOffset);
					case XlsRecordId.RECORD_MULRK:
						rk = new RK(buffer);
						cellReadCtrl.rkCount = 0;
						cellReadCtrl.sx = rk.col;
						cellReadCtrl.sy = rk.rw;
						if (len < 6) {
							cellReadCtrl.multiRKCount = 0;
							readOffset = readOffset + len + 4;
							return (readOffset);
						}
						cellReadCtrl.ex = XlsBitConverter.ToInt16(buffer, len - 2);
						cellReadCtrl.multiRKCount = Math.Min(cellReadCtrl.ex - cellReadCtrl.sx + 1,
							Math.Min((len - 6) / 6, cellReadCtrl.rkRec.Length));
						if (cellReadCtrl.multiRKCount < 1) {
							readOffset = readOffset + len + 4;
							return (readOffset);
						}
						int no = cellReadCtrl.multiRKCount;
						i = 0;
						for (; i < no; i++) {
							RKREC t;
							t = new RKREC(buffer, (4 + (i * 6)));
							cellReadCtrl.rkRec[i] = t;
						}
						x = cellReadCtrl.sx++;
						y = cellReadCtrl.sy;
						xf = cellReadCtrl.rkRec[cellReadCtrl.rkCount].ixfe;
						type = (int)CELL_TYPE.NUMERIC;
						cellReadCtrl.multiRKCount--;
						dbl = RKToDouble(cellReadCtrl.rkRec[cellReadCtrl.rkCount].rk, ref isCanConvertLong);
						// isBlank set to true is what later calls use to tell a pending MULRK run
						// from a pending MULBLANK run.
						isBlank = true;

						readLength = len + 4;
						return (readOffset);
					case XlsRecordId.RECORD_FORMULA:
						formulaString = ParseFormula.FormulaToString(id, buffer, null);
						FORMULA formula;
						formula = new FORMULA(buffer);
						x = formula.col;
						y = formula.rw;
						xf = formula.ixfe;
						// Boolean and error results are returned as STRING cells with "TRUE",
						// "FALSE" or the error text. A string result returns s as null, and other
						// kinds skip ahead to the next record.
						if (XlsBitConverter.ToInt16(buffer, 12) == -1) {
							short resultType = buffer[6];
							short resultValue = buffer[8];

							switch (resultType) {
								case (short)ERROR_FLAG.BOOLERROR: 
									type = (int)CELL_TYPE.STRING;
									if (resultValue != 0) {
										s = "TRUE";
									}
									else {
										s = "FALSE";
									}
									readOffset = readOffset + len + 4;
									return (readOffset);

								case (short)ERROR_FLAG.FORMULAERROR: 
									type = (int)CELL_TYPE.STRING;
									switch (resultValue) {
										case (short)ERROR_VALUE.NULL: 
											s = "#NULL!";
											break;
										case (short)ERROR_VALUE.DIV: 
											s = "#DIV/0!";
											break;
										case (short)ERROR_VALUE.VALUE: 
											s = "#VALUE!";
											break;
										case (short)ERROR_VALUE.REF: 
											s = "#REF!";
											break;
										case (short)ERROR_VALUE.NAME: 
											s = "#NAME?";
											break;
										case (short)ERROR_VALUE.NUM: 
											s = "#NUM!";
											break;
										case (short)ERROR_VALUE.NA: 
											s = "#N/A";
											break;
										default: 
											s = "#NULL!";
											break;
									}
									readOffset = readOffset + len + 4;
									return (readOffset);
								case (short)ERROR_FLAG.STRING: 
									type = (int)CELL_TYPE.STRING;
									s = null;
									readOffset = readOffset + len + 4;
									return (readOffset);
								default: 
									// This advances past the formula but does not return. A STRING
									// record that follows is returned by the 0x07 case without
									// setting x or y, so they keep the formula's cell.
									readOffset = readOffset + len + 4;
									break;
							}
						}
						else {
							type = (int)CELL_TYPE.NUMERIC;
							dbl = formula.num;
							readOffset = readOffset + len + 4;
							return (readOffset);
						}
						break;
					case 0x07:
						if (id == (short)FileFormat.RecName.STRING) {
							type = (int)CELL_TYPE.STRING;
							int textLen = XlsBitConverter.ToInt16(buffer, 0);
							if ((buffer[2] & 0x01) != 0) textLen *= 2;
							s = XlsShared.GetString(buffer, 2, textLen, true);
							readOffset = readOffset + len + 4;
							return (readOffset);
						}
						break;
					case 0x05:
						BOOLERR boolerr;
						boolerr = new BOOLERR(buffer);
						x = boolerr.col;
						y = boolerr.rw;
						xf = boolerr.ixfe;
						type = (int)CELL_TYPE.STRING;
						if (boolerr.fError == 0) {
							if (boolerr.bBoolErr != 0) {
								s = "TRUE";
							}
							else {
								s = "FALSE";
							}
						}
						else {
							switch (boolerr.fError) {
								case (int)ERROR_VALUE.NULL: 
									s = "#NULL!";
									break;
								case (int)ERROR_VALUE.DIV: 
									s = "#DIV/0!";
									break;
								case (int)ERROR_VALUE.VALUE: 
									s = "#VALUE!";
									break;
								case (int)ERROR_VALUE.REF: 
									s = "#REF!";
									break;
								case (int)ERROR_VALUE.NAME: 
									s = "#NAME?";
									break;
								case (int)ERROR_VALUE.NUM: 
									s = "#NUM!";
									break;
								case (int)ERROR_VALUE.NA: 
									s = "#N/A";
									break;
								default: 
									s = "#NULL!";
									break;
							}
						}
						readOffset = readOffset + len + 4;
						return (readOffset);
					default:
						readOffset = readOffset + len + 4;
						break;
				}
			}
			return (-1);
		}

		/// <summary>
		/// Reads the 2-byte id and the 2-byte length in turn into a new 2-byte array. Returns 4
		/// when both reads give data, and 0 when either read returns nothing.
		/// </summary>
		internal int ReadHeader(ref short id, ref short len) {
			int bytesRead = 0;

			// Reading record ID
			byte[] headerBuffer = new byte[2];
			if (ReadStream(headerBuffer, 2) == 0) {
				return (0);
			}

			bytesRead += 2;
			id = XlsBitConverter.ToInt16(headerBuffer, 0);

			// Reading record length
			if (ReadStream(headerBuffer, 2) == 0) {
				return (0);
			}
			len = XlsBitConverter.ToInt16(headerBuffer, 0);

			bytesRead += 2;
			return (bytesRead);
		}

		/// <summary>
		/// True only for the single-cell record ids listed here, including 0x204 and 0x205.
		/// </summary>
		internal static bool IsValidDataId_SGL(int id) {
			switch (id) {
				case XlsRecordId.RECORD_BLANK:
				case XlsRecordId.RECORD_NUMBER:
				case 0x204:
				case XlsRecordId.RECORD_LABELSST:
				case XlsRecordId.RECORD_RK:
				case XlsRecordId.RECORD_FORMULA:
				case 0x205:
					return true;
			}
			return false;
		}

		internal static bool IsValidDataId_MUL(int id) {
			if (id == XlsRecordId.RECORD_MULBLANK || id == XlsRecordId.RECORD_MULRK) {
				return true;
			}
			return false;
		}

		/// <summary>
		/// Decodes a 32-bit RK value. If bit 1 is set, the upper 30 bits are a signed integer: 502
		/// &gt;&gt; 2 gives 125. Otherwise, those bits with the low two cleared become the high 32
		/// bits of a double whose low 32 bits are zero, on a little-endian host. If bit 0 is set,
		/// the value is then divided by 100, so 503 gives 1.25.
		/// </summary>
		internal static double RKToDouble(int rk, ref bool isCanConvertLong) {
			double dbl;
			if ((rk & 0x2) != 0) {
				dbl = (rk >> 2);
			}
			else {
				byte[] dblBuffer = new byte[8];
				Array.Copy(BitConverter.GetBytes(0), 0, dblBuffer, 0, 4);
				Array.Copy(BitConverter.GetBytes(((long)rk & 0xfffffffc)), 0, dblBuffer, 4, 4);
				dbl = BitConverter.ToDouble(dblBuffer, 0);
			}
			if ((rk & 0x1) != 0) {
				dbl = dbl / 100;
			}

			// isCanConvertLong is true for the plain-integer form, and otherwise only when the
			// value equals its int cast. For 503, 1.25 is not whole, so it stays false.
			isCanConvertLong = false;
			if ((rk & 0x3) == 0x2) {
				isCanConvertLong = true;
			}
			else {
				rk = (int)dbl;
				if (rk == dbl) {
					isCanConvertLong = true;
				}
			}
			return dbl;
		}

		internal CryptApi crypt = new CryptApi();
		/// <summary>
		/// Defaults to 2003.
		/// </summary>
		internal int excelVersion = 2003;
		internal int sheetCount;
		internal bool isCompressionMode;
		internal bool isLinkFilesMode;
		/// <summary>
		/// Shared record buffer sized to 8224, the largest length accepted by ReadRecord and
		/// LoadSheetList. It is overwritten by every record read.
		/// </summary>
		internal byte[] buffer = new byte[8224];
		internal XF sysXf = new XF();
		internal SharedString sharedString;
		internal XLBOUNDSHEET sheetList;
		internal CellReadCtrl cellReadCtrl = new CellReadCtrl();
		/// <summary>
		/// XF indexes of the current MULBLANK run, used by GetReadBin.
		/// </summary>
		internal short[] xfno = new short[256];
		internal byte[] version;
		/// <summary>
		/// True while a MULRK run from GetReadBin is being handed out.
		/// </summary>
		internal bool isBlank;
		/// <summary>
		/// Full byte size (data plus the 4-byte header) of the pending multi-cell record, added to
		/// readOffset when its last cell is returned.
		/// </summary>
		internal int readLength;
		internal int readOffset;
		internal int readSheetNo = -1;
		/// <summary>
		/// Column and row of a formula in GetCellData whose text is expected in a following STRING
		/// record. They are reset to 0xFFFF once used.
		/// </summary>
		internal ushort X;
		internal ushort Y;
		/// <summary>
		/// Default 21-entry XF table. While the first entry has fStyle 0, LoadSheetList overwrites
		/// entries from the file's XF records.
		/// </summary>
		internal XF[] sysXfTable = new XF[] {
			new XF(0, 0, 0xfff5, 0x0020, 0x0, 0, 0, 0, 0, 0, 0x20C0),
			new XF(1, 0, 0xfff5, 0x0020, 0xf400, 0, 0, 0, 0, 0, 0x20C0),
			new XF(1, 0, 0xfff5, 0x0020, 0xf400, 0, 0, 0, 0, 0, 0x20C0),
			new XF(2, 0, 0xfff5, 0x0020, 0xf400, 0, 0, 0, 0, 0, 0x20C0),
			new XF(2, 0, 0xfff5, 0x0020, 0xf400, 0, 0, 0, 0, 0, 0x20C0),
			new XF(0, 0, 0xfff5, 0x0020, 0xf400, 0, 0, 0, 0, 0, 0x20C0),
			new XF(0, 0, 0xfff5, 0x0020, 0xf400, 0, 0, 0, 0, 0, 0x20C0),
			new XF(0, 0, 0xfff5, 0x0020, 0xf400, 0, 0, 0, 0, 0, 0x20C0),
			new XF(0, 0, 0xfff5, 0x0020, 0xf400, 0, 0, 0, 0, 0, 0x20C0),
			new XF(0, 0, 0xfff5, 0x0020, 0xf400, 0, 0, 0, 0, 0, 0x20C0),
			new XF(0, 0, 0xfff5, 0x0020, 0xf400, 0, 0, 0, 0, 0, 0x20C0),
			new XF(0, 0, 0xfff5, 0x0020, 0xf400, 0, 0, 0, 0, 0, 0x20C0),
			new XF(0, 0, 0xfff5, 0x0020, 0xf400, 0, 0, 0, 0, 0, 0x20C0),
			new XF(0, 0, 0xfff5, 0x0020, 0xf400, 0, 0, 0, 0, 0, 0x20C0),
			new XF(0, 0, 0xfff5, 0x0020, 0xf400, 0, 0, 0, 0, 0, 0x20C0),
			new XF(0, 0, 0x0001, 0x0020, 0x0000, 0, 0, 0, 0, 0, 0x20C0),
			new XF(1, 9, 0xfff5, 0x0020, 0xf800, 0, 0, 0, 0, 0, 0x20C0),
			new XF(1, 38, 0xfff5, 0x0020, 0xf800, 0, 0, 0, 0, 0, 0x20C0),
			new XF(1, 40, 0xfff5, 0x0020, 0xf800, 0, 0, 0, 0, 0, 0x20C0),
			new XF(1, 6, 0xfff5, 0x0020, 0xf800, 0, 0, 0, 0, 0, 0x20C0),
			new XF(1, 8, 0xfff5, 0x0020, 0xf800, 0, 0, 0, 0, 0, 0x20C0)
		};

		private System.Runtime.InteropServices.ComTypes.STATSTG statstg;
	}
}
