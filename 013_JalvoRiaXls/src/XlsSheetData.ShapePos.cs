/*
 * Reads a shape's anchor (start and end cell plus sub-cell offsets) from the tail of a drawing
 * record and turns it into sheet cell positions. Grouped shapes take two steps: the group's own
 * record measures the group's width and height into the static col and row arrays. Later child
 * records then scale their coordinates against the group's ex/ey and walk those same arrays, so
 * the group record must be read first. Anchors are swapped by orientation, and a paper name is
 * resolved to a printer paper number. Bit helpers read and write a flag array.
 */
namespace JalvoRia.Xls {
	using System;
	using System.Drawing.Printing;
	using System.Runtime.InteropServices;

	internal partial class XlsSheetData : XlsDisposable {
		private void GetShapePos(byte[] bytes, int len, ref SHAPEPOSITION shapePosition, int orientation, ref SHAPEGROUP shapeGroup) {
			bool firstPicture = (XlsBitConverter.ToUInt16(bytes, len - 30) == 0xF00F); // ドローイングの初めのオブジェクトかどうか
			shapePosition.sx = XlsBitConverter.ToUInt16(bytes, len - 24);				// イメージ左上端列
			shapePosition.sxh = XlsBitConverter.ToUInt16(bytes, len - 22);				// イメージ左上端列からのオフセット
			shapePosition.sy = XlsBitConverter.ToUInt16(bytes, len - 20);				// イメージ左上端行
			shapePosition.syv = XlsBitConverter.ToUInt16(bytes, len - 18);				// イメージ左上端行からのオフセット
			shapePosition.ex = XlsBitConverter.ToUInt16(bytes, len - 16);				// イメージ右下端列
			shapePosition.exh = XlsBitConverter.ToUInt16(bytes, len - 14);				// イメージ右下端列からのオフセット
			shapePosition.ey = XlsBitConverter.ToUInt16(bytes, len - 12);				// イメージ右下端行
			shapePosition.eyv = XlsBitConverter.ToUInt16(bytes, len - 10);				// イメージ右下端行からのオフセット

			// オフセットが各列、行のサイズを超えた場合は正規化する
			if (shapePosition.sxh > 1024) {
				shapePosition.sxh = 1024;
			}
			if (shapePosition.syv > 255) {
				shapePosition.syv = 255;
			}
			if (shapePosition.exh > 1024) {
				shapePosition.exh = 1024;
			}
			if (shapePosition.eyv > 255) {
				shapePosition.eyv = 255;
			}

			// Group化されているオブジェクトの場合
			if (shapeGroup.isGroup) {
				// Child records first have the group's start column and row taken off. This is
				// checked before the block below clears isGroupFirst, so the group's own record is
				// never shifted.
				if (firstPicture && !shapeGroup.isGroupFirst) {
					if (shapeGroup.sx > 0) {
						shapePosition.sx = (ushort)(shapePosition.sx - shapeGroup.sx);
						shapePosition.ex = (ushort)(shapePosition.ex - shapeGroup.sx);
					}
					if (shapeGroup.sy > 0) {
						shapePosition.sy = (ushort)(shapePosition.sy - shapeGroup.sy);
						shapePosition.ey = (ushort)(shapePosition.ey - shapeGroup.sy);
					}
				}
				if (shapeGroup.isGroupFirst) {
					// 元のオブジェクトサイズを計算する
					GetColWidth(-1);
					int maxX = (shapePosition.sx == shapePosition.ex ? (shapePosition.ex + 1) : shapePosition.ex);
					maxX = (shapePosition.exh > 0 ? (shapePosition.ex + 1) : (int)shapePosition.ex);
					int i, k;
					int j = shapePosition.sx;
					// k counts the columns measured and becomes maxX; i < col.Length caps it at
					// 256. A partial first or last column adds only its covered share: width 100
					// with sxh 512 adds (int)(100*512/1024+0.5) = 50.
					for (i = 0, k = 0; j < maxX && i < col.Length; j++, i++, k++) {
						int hw = -1;
						col[i] = GetColWidth(j);
						if (j == shapePosition.sx && shapePosition.sxh > 0) {
							hw = (int)(col[i] * ((1024 - shapePosition.sxh) / (double)(1024)) + 0.5);
						}
						if (j == shapePosition.ex && shapePosition.exh > 0) {
							hw = (int)(col[i] * (shapePosition.exh / (double)(1024)) + 0.5);
						}
						if (hw < 0)
							hw = col[i];
						shapeGroup.width += hw;
					}
					shapeGroup.maxX = (short)k;
					GetRowHeight(-1);
					maxX = (shapePosition.sy == shapePosition.ey ? (shapePosition.ey + 1) : shapePosition.ey);
					maxX = (shapePosition.eyv > 0 ? (shapePosition.ey + 1) : (int)shapePosition.ey);
					j = shapePosition.sy;
					for (i = 0, k = 0; j < maxX && i < row.Length; j++, i++, k++) {
						int hh = -1;
						// Row heights are stored scaled by 20, and the partial first and last rows
						// use a 1/256 scale.
						row[i] = (int)(GetRowHeight(j) * 20.0);
						if (j == shapePosition.sy && shapePosition.syv > 0) {
							hh = (int)(row[i] * ((256 - shapePosition.syv) / (double)(256)) + 0.5);
						}
						if (j == shapePosition.ey && shapePosition.eyv > 0) {
							hh = (int)(row[i] * (shapePosition.eyv / (double)(256)) + 0.5);
						}
						if (hh < 0)
							hh = row[i];
						shapeGroup.height += hh;
					}
					shapeGroup.maxY = (short)k;
					// Each corner is packed as cell*scale+offset, so that a child position can be
					// rebuilt by adding offsets: sx 2, sxh 100 gives 2148.
					shapeGroup.wsx = (uint)shapePosition.sx * 1024 + shapePosition.sxh;
					shapeGroup.wsy = (uint)shapePosition.sy * 256 + shapePosition.syv;
					shapeGroup.wex = (uint)shapePosition.ex * 1024 + shapePosition.exh;
					shapeGroup.wey = (uint)shapePosition.ey * 256 + shapePosition.eyv;
					shapeGroup.isGroupFirst = false;
					// Once the group is measured, every field of its own anchor is set to 0xffff.
					shapePosition.sx = shapePosition.sy = shapePosition.ex = 0xffff;
					shapePosition.ey = 0xffff;
					shapePosition.sxh = shapePosition.exh = shapePosition.syv = 0xffff;
					shapePosition.eyv = 0xffff;
				}
				// The child coordinate is read as a share of the group's ex/ey, turned into a
				// distance across the group, and walked through col until one column holds the
				// rest. Example: width 300, col [100,100,100], wsx 2048, child sx 50, ex 100; wh =
				// 150, then 50 at i = 1; 50/100*1024 = 512; k = 2048+512+1024 = 3584, so sx = 3
				// and sxh = 512.
				if (firstPicture && !shapeGroup.isGroupFirst) {
					double c = shapePosition.sx / (double)shapeGroup.ex;
					int wh = (int)(shapeGroup.width * c);
					int i;
					for (i = 0; i < shapeGroup.maxX; i++) {
						if (col[i] >= wh) {
							break;
						}
						wh -= col[i];
					}
					if (i < shapeGroup.maxX)
						wh = (int)(wh / (double)col[i] * 1024);
					uint k;
					k = (uint)(shapeGroup.wsx + wh + 1024 * i);
					shapePosition.sx = (ushort)(k / 1024);
					shapePosition.sxh = (ushort)(k % 1024);
					c = shapePosition.sy / (double)shapeGroup.ey;
					wh = (int)(shapeGroup.height * c);
					for (i = 0; i < shapeGroup.maxY; i++) {
						if (row[i] >= wh) {
							break;
						}
						wh -= row[i];
					}
					if (i < shapeGroup.maxY)
						wh = (int)(wh / (double)row[i] * 256);
					k = (uint)(shapeGroup.wsy + wh + 256 * i);
					shapePosition.sy = (ushort)(k / 256);
					shapePosition.syv = (ushort)(k % 256);
					c = shapePosition.ex / (double)shapeGroup.ex;
					wh = (int)(shapeGroup.width * c);
					for (i = 0; i < shapeGroup.maxX; i++) {
						if (col[i] >= wh) {
							break;
						}
						wh -= col[i];
					}
					if (i < shapeGroup.maxX)
						wh = (int)(wh / (double)col[i] * 1024);
					k = (uint)(shapeGroup.wsx + wh + 1024 * i);
					shapePosition.ex = (ushort)(k / 1024);
					shapePosition.exh = (ushort)(k % 1024);
					c = shapePosition.ey / (double)shapeGroup.ey;
					wh = (int)(shapeGroup.height * c);
					for (i = 0; i < shapeGroup.maxY; i++) {
						if (row[i] >= wh) {
							break;
						}
						wh -= row[i];
					}
					if (i < shapeGroup.maxY)
						wh = (int)(wh / (double)row[i] * 256);
					k = (uint)(shapeGroup.wsy + wh + 256 * i);
					shapePosition.ey = (ushort)(k / 256);
					shapePosition.eyv = (ushort)(k % 256);
				}
			} else {
				// A first object outside a group gets a fixed anchor at cell 0 with offset 1 at
				// both corners.
				if (firstPicture) {
					shapePosition.sx = 0;
					shapePosition.sxh = 1;
					shapePosition.sy = 0;
					shapePosition.syv = 1;
					shapePosition.ex = 0;
					shapePosition.exh = 1;
					shapePosition.ey = 0;
					shapePosition.eyv = 1;
				}
			}
			// Case 1 swaps the start and end columns, case 2 swaps the rows, and case 3 swaps
			// both. Any other value leaves the anchor as it is.
			switch (orientation) {
				case 1:
					ushort tmpSx = shapePosition.sx;
					ushort tmpSxh = shapePosition.sxh;
					shapePosition.sx = shapePosition.ex;
					shapePosition.sxh = shapePosition.exh;
					shapePosition.ex = tmpSx;
					shapePosition.exh = tmpSxh;
					break;
				case 2:
					ushort tmpSy = shapePosition.sy;
					ushort tmpSyv = shapePosition.syv;
					shapePosition.sy = shapePosition.ey;
					shapePosition.syv = shapePosition.eyv;
					shapePosition.ey = tmpSy;
					shapePosition.eyv = tmpSyv;
					break;
				case 3:
					tmpSx = shapePosition.sx;
					tmpSxh = shapePosition.sxh;
					tmpSy = shapePosition.sy;
					tmpSyv = shapePosition.syv;
					shapePosition.sx = shapePosition.ex;
					shapePosition.sxh = shapePosition.exh;
					shapePosition.ex = tmpSx;
					shapePosition.exh = tmpSxh;
					shapePosition.sy = shapePosition.ey;
					shapePosition.syv = shapePosition.eyv;
					shapePosition.ey = tmpSy;
					shapePosition.eyv = tmpSyv;
					break;
			}
		}
		/// <summary>
		/// Returns -1 when no source knows the name. Names are matched as a case-sensitive prefix
		/// of paperName.Length characters, so the first listed name that begins with paperName
		/// wins.
		/// </summary>
		private int GetPaperNumber(string paperName, string printerName) {
			int paperKind = -1;
			int capabilityCount;
			try {
				// Called with a null buffer, so it only returns how many papers there are. A
				// missing winspool entry point or library counts as zero papers, which skips
				// straight to the fallback.
				capabilityCount = DeviceCapabilities(printerName, "", DC_PAPERNAMES, IntPtr.Zero, IntPtr.Zero);
			}
			catch (Exception e) when (e is EntryPointNotFoundException || e is DllNotFoundException) {
				capabilityCount = 0;
			}
			if (capabilityCount > 0) {
				IntPtr buf = Marshal.AllocHGlobal(capabilityCount * 64);
				DeviceCapabilities(printerName, "", DC_PAPERNAMES, buf, IntPtr.Zero);
				long bufVal = buf.ToInt64();
				int i;
				for (i = 0; i < capabilityCount; i++) {
					// Each name takes a fixed 64-byte ANSI slot, so name i starts at i*64.
					string nm = Marshal.PtrToStringAnsi(new IntPtr(bufVal + (i * 64)));
					if (String.Compare(nm, 0, paperName, 0, paperName.Length, false) == 0)
						break;
				}
				Marshal.FreeHGlobal(buf);
				// The paper numbers come back as 16-bit values in the same order as the names, so
				// index i picks the match. paperKind stays -1 when no printer papers are reported or
				// nothing matches.
				if (i != capabilityCount) {
					buf = Marshal.AllocHGlobal(capabilityCount * 2);
					DeviceCapabilities(printerName, "", DC_PAPERS, buf, IntPtr.Zero);
					bufVal = buf.ToInt64();
					paperKind = Marshal.ReadInt16(new IntPtr(bufVal + (i * 2)));
					Marshal.FreeHGlobal(buf);
				}
			}
			// Where that call can't run here (no winspool) or finds no paper, the platform's printer papers
			// with a paper number are matched the same way (Mono gives CUPS's A sizes none), then the
			// standard paper of that name (PaperKind, whose numbers are the DEVMODE paper numbers).
			if (paperKind == -1) {
				// Custom sizes are skipped. Any exception from reading PaperSizes is swallowed, so
				// the name lookup below still runs.
				PrinterSettings settings = new PrinterSettings();
				if (!string.IsNullOrEmpty(printerName))
					settings.PrinterName = printerName;
				try {
					foreach (PaperSize paper in settings.PaperSizes) {
						if (paper.Kind != PaperKind.Custom && String.Compare(paper.PaperName, 0, paperName, 0, paperName.Length, false) == 0)
							return paper.RawKind;
					}
				}
				catch (Exception) {
				}
				PaperKind kind;
				// ignoreCase is true, so "a4" also parses. Enum.TryParse also accepts numeric
				// strings.
				if (Enum.TryParse(paperName, true, out kind) && kind != PaperKind.Custom)
					return (int)kind;
			}
			return paperKind;
		}
		private int IsBitOn(byte[] bytes, int index) {
			// Bits are numbered from the low bit of each byte upward. The result is the masked bit
			// and not 0 or 1: index 10 reads byte 1 with mask 4 and returns 4 when set.
			return bytes[index / 8] & (1 << (index % 8));
		}
		private void BitSet(ref byte[] bytes, int index) {
			bytes[index / 8] |= (byte)(1 << (index % 8));
		}
		private void BitClear(ref byte[] bytes, int index) {
			// XOR with 0xFF builds a mask of every bit except the target. Index 3 gives 0xF7.
			bytes[index / 8] &= (byte)(0xFF ^ (1 << (index % 8)));
		}
		/// <summary>
		/// These are static, so every XlsSheetData instance and every call shares them. They hold
		/// the group's column widths and row heights between the group record and its children.
		/// </summary>
		private static int[] col = new int[256];
		private static int[] row = new int[256];
	}
}
