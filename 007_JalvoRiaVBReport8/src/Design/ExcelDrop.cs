/*
 * Turns the clipboard formats of a spreadsheet drag into a DropData that names the dropped book,
 * sheet and cell range. GetDropData needs the "Link" format, which supplies the file, the sheet
 * and an R1C1 range; without it no DropData is returned. The "HTML Format" table then adds merged
 * cells offset by that range, and the binary "Hyperlink" format replaces the file and sheet names
 * when it parses. GetVariableData separately scans "SymbolicLink" text records, carrying the last
 * X/Y between records, to collect cells whose text starts with a keyword.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Drawing;
using System.Windows.Forms;
using JalvoRia.VBReport8;

namespace JalvoRia.VBReport8.Design
{
	internal class ExcelDrop
	{
		/// <summary>
		/// Size limits for each format, used to widen a whole-row or whole-column reference to the
		/// sheet's full width or height.
		/// </summary>
		internal const int XLS_MAX_ROW = 65536;
		internal const int XLS_MAX_COL = 256;
		internal const int XLSX_MAX_ROW = 1048576;
		internal const int XLSX_MAX_COL = 16384;

		public static DropData GetDropData(DragEventArgs e)
		{
			DropData dropData = new DropData(ExcelFileType.XLS);

			// A "Biff12" entry selects the larger XLSX limits; without it the XLS limits apply.
			dropData.fileType =
				e.Data.GetDataPresent("Biff12") ? ExcelFileType.XLSX : ExcelFileType.XLS;

			// Link must be read first because GetHTMLFormat offsets merged cells by the sx/sy it
			// sets.
			if (!GetLink(e, dropData))
			{
				return null;
			}
			GetHTMLFormat(e, dropData);
			GetHyperlink(e, dropData);

			// Removes surrounding quotes, then turns doubled quotes back into single ones through
			// '?', so 'Bob''s' becomes Bob's.
			dropData.sheetName = dropData.sheetName.TrimStart('\'');
			dropData.sheetName = dropData.sheetName.TrimEnd('\'');
			dropData.sheetName = dropData.sheetName.Replace("''", "?");
			dropData.sheetName = dropData.sheetName.Replace('?', '\'');

			return dropData;
		}

		/// <summary>
		/// The Link payload is decoded with the system ANSI code page and split into NUL-terminated
		/// fields. An "Excel" field is skipped, a field with brackets gives the book and sheet, and
		/// any other field is tried as an R1C1 reference. Returns true whenever the format exists,
		/// even if no field matched.
		/// </summary>
		private static bool GetLink(DragEventArgs e, DropData dropData)
		{
			string format = "Link";
			MemoryStream streamData = (MemoryStream)e.Data.GetData(format);
			if (streamData == null)
			{
				return false;
			}

			byte[] data = new byte[streamData.Length];
			data = streamData.ToArray();
			streamData.Close();

			System.Text.Encoding encode = System.Text.Encoding.GetEncoding(0);
			string word = encode.GetString(data);

			int startPos = 0;
			for (int i = 0; i < word.Length; i++)
			{
				// Only a zero character ends a field, so text after the last NUL is ignored.
				if (word[i] == 0)
				{
					string linkField = word.Substring(startPos, i - startPos);
					if (linkField.Length == 5 && String.Compare(linkField, "Excel", true) == 0)
					{
						startPos = i = i + 1;
						continue;
					}
					// '[Book.xls]Sheet1
					if (linkField.Contains("[") && linkField.Contains("]"))
					{
						string file = "";
						string sheet = "";
						if (GetBookInfo(linkField, ref file, ref sheet))
						{
							dropData.fileName = file;
							dropData.bookName = Path.GetFileNameWithoutExtension(file);
							dropData.sheetName = sheet;
						}
					}
					else
					{
						// Positions come back 1-based, with -1 for a missing axis; "R3C2:R5C4"
						// gives sx=2, sy=3, ex=4, ey=5 and cell "B3:D5".
						if (GetCellPos(linkField, ref dropData.sx, ref dropData.sy, ref dropData.ex, ref dropData.ey))
						{
							dropData.cellR1C1 = linkField;
							dropData.cell = GetA1String(dropData.sx - 1, dropData.sy - 1);
							// A single cell leaves ex and ey at -1, so "R3C2" yields just "B3".
							if (dropData.ex != -1 || dropData.ey != -1)
							{
								dropData.cell += ":" + GetA1String(dropData.ex - 1, dropData.ey - 1);
							}

							// Whole-row reference: "R3" gives sx=-1 and cell "3", then sx=0, ex is
							// the maximum column and ey copies sy=3.
							if (dropData.sx == -1)
							{
								dropData.sx = 0;
								dropData.ex = (dropData.fileType == ExcelFileType.XLS) ? XLS_MAX_COL : XLSX_MAX_COL;
								if (dropData.ey == -1)
								{
									dropData.ey = dropData.sy;
								}
							}
							// Whole-column reference: "C2" gives sy=-1 and cell "B", then sy=0, ey
							// is the maximum row and ex copies sx=2.
							if (dropData.sy == -1)
							{
								dropData.sy = 0;
								dropData.ey = (dropData.fileType == ExcelFileType.XLS) ? XLS_MAX_ROW : XLSX_MAX_ROW;
								if (dropData.ex == -1)
								{
									dropData.ex = dropData.sx;
								}
							}
						}
					}
					startPos = i = i + 1;
				}
			}

			return true;
		}

		/// <summary>
		/// HTML Format読み取り
		/// </summary>
		private static void GetHTMLFormat(DragEventArgs e, DropData dropData)
		{
			string format = "HTML Format";
			string word = (string)e.Data.GetData(format);
			if (word == null)
			{
				return;
			}
			MemoryStream ms;
			// Wraps the text in a stream so it can be read line by line.
			ms = new MemoryStream(System.Text.Encoding.Default.GetBytes(word));

			StreamReader sr = new StreamReader(ms);
			string line = "";
			// Counts assume each <tr, <td and </tr tag sits on its own line.
			int index = 0;	// index at loaded cell
			int row = 0;	// row count at loaded cell
			// Without this list, a cell under a rowspan would take the column index of the merged
			// block above it.
			List<Point> covered = new List<Point>();	// cells covered by merges from earlier rows
			while ((line = sr.ReadLine()) != null)
			{
				line = line.Trim().ToLower();

				if (line.IndexOf("<tr") < 0)
					continue;

				while ((line = sr.ReadLine()) != null)
				{
					line = line.Trim().ToLower();

					if (line.IndexOf("</tr") >= 0)
					{
						index = 0;
						row++;
						break;
					}

					if (line.IndexOf("<td") >= 0)
					{
						// Example: a cell with colspan=2 rowspan=3 at (0,0) covers (0,1), (1,1),
						// (0,2) and (1,2), so the first td of row 1 lands at index 2.
						while (covered.Contains(new Point(index, row)))
						{
							index++;
						}
						int posCol = line.IndexOf("colspan=");
						int posRow = line.IndexOf("rowspan=");
						int countCol = 1;
						int countRow = 1;

						if (posCol >= 0 || posRow >= 0)
						{
							if (posCol >= 0)
							{
								// The digits after "colspan=" (and after "rowspan=" below) are
								// parsed, skipping an opening quote.
								countCol = GetSpan(line, posCol);
							}
							if (posRow >= 0)
							{
								countRow = GetSpan(line, posRow);
							}
							// A merge is recorded whenever either attribute is present, even if
							// its value is 1.
							dropData.mergeCell.Add(new MergeCell(dropData.sx + index, dropData.sy + row , countCol, countRow));
							for (int r = 1; r < countRow; r++)
							{
								for (int c = 0; c < countCol; c++)
								{
									covered.Add(new Point(index + c, row + r));
								}
							}
						}

						// Advancing by the column span keeps the next td after the merged block.
						index += countCol;
					}
				}
			}
		}

		/// <summary>
		/// Skips the eight characters of "colspan=" or "rowspan=", then an optional quote, and
		/// parses the following digits. `colspan="3"` gives 3; no digits or an overflowing number
		/// gives 1.
		/// </summary>
		private static int GetSpan(string line, int pos)
		{
			int start = pos + 8;
			if (start < line.Length && (line[start] == '"' || line[start] == '\''))
			{
				start++;
			}
			int end = start;
			while (end < line.Length && line[end] >= '0' && line[end] <= '9')
			{
				end++;
			}
			int count;
			if (!int.TryParse(line.Substring(start, end - start), out count))
			{
				count = 1;
			}
			return count;
		}

		/// <summary>
		/// Reads SymbolicLink records, letting F records update the position, and returns the X/Y
		/// of the first B or C record. Coordinates a record omits keep their previous value,
		/// starting from (0,0).
		/// </summary>
		private static Point GetStartOffset(DragEventArgs e, DropData dropData)
		{
			string format = "SymbolicLink";
			MemoryStream streamData = (MemoryStream)e.Data.GetData(format);
			if (streamData == null)
			{
				return new Point(0, 0);
			}

			long streamSize = streamData.Length;
			byte[] data = new byte[streamData.Length];
			data = streamData.ToArray();
			StreamReader sr;
			sr = new StreamReader(streamData, System.Text.Encoding.Default);

			string line = "";
			int x = 0;
			int y = 0;
			while ((line = sr.ReadLine()) != null)
			{
				int pos = line.IndexOf(';');
				if (pos < 0)
				{
					continue;
				}
				string recordType = line.Substring(0, pos);
				switch (recordType)
				{
				case "B":
					x = GetX(line, x);
					y = GetY(line, y);
					streamData.Close();
					return new Point(x, y);
				case "C":
					x = GetX(line, x);
					y = GetY(line, y);
					streamData.Close();
					return new Point(x, y);
				case "F":
					x = GetX(line, x);
					y = GetY(line, y);
					break;
				}
			}
			streamData.Close();
			return new Point(x, y);
		}

		/// <summary>
		/// Walks the binary data at fixed offsets. It skips a 20-byte header, reads flags and skips
		/// a length-prefixed UTF-16 field when bits 0x04 and 0x10 are both set. Unless bit 0x100 is
		/// set, it skips 18 bytes and a length-prefixed byte block. Then it reads the file name in
		/// UTF-16, followed by a character-counted UTF-16 target cut at '!' to give the sheet.
		/// </summary>
		private static void GetHyperlink(DragEventArgs e, DropData dropData)
		{
			string format = "Hyperlink";
			MemoryStream streamData = (MemoryStream)e.Data.GetData(format);
			if (streamData == null)
			{
				return;
			}

			int flags = 0;
			int length = 0;
			int pos = 20;
			byte[] data = new byte[streamData.Length];
			data = streamData.ToArray();
			streamData.Close();

			// These saved values let the catch block restore the names taken from Link if parsing
			// fails.
			string bookOrg = dropData.fileName;
			string sheetOrg = dropData.sheetName;

			try
			{
				flags = BitConverter.ToInt32(data, pos);
				pos += 4;

				if ((flags & 0x04) == 0x04 && (flags & 0x10) == 0x10)
				{
					length = BitConverter.ToInt32(data, pos);
					pos += length * 2 + 4;
				}
				if ((flags & 0x100) != 0x100)
				{
					pos += 18;
					length = BitConverter.ToInt32(data, pos);
					pos += length + 4;
				}
				pos += 28;
				length = BitConverter.ToInt32(data, pos);
				// The length field is four bytes; the two further bytes skipped lie between it and
				// the name.
				pos += 6;
				byte[] fileNameBytes = new byte[length];
				Array.Copy(data, pos, fileNameBytes, 0, length);
				bookOrg = dropData.fileName;
				dropData.fileName = System.Text.Encoding.Unicode.GetString(fileNameBytes);
				dropData.bookName = Path.GetFileNameWithoutExtension(dropData.fileName);

				pos += length;
				length = BitConverter.ToInt32(data, pos);
				pos += 4;
				length *= 2;
				byte[] targetBytes = new byte[length];
				Array.Copy(data, pos, targetBytes, 0, length);
				dropData.sheetName = System.Text.Encoding.Unicode.GetString(targetBytes);
				// A target without '!' makes Substring throw, which falls into the catch and
				// restores the Link names.
				dropData.sheetName = dropData.sheetName.Substring(0, dropData.sheetName.IndexOf('!'));
			}
			catch (Exception)
			{
				dropData.fileName = bookOrg;
				dropData.bookName = Path.GetFileNameWithoutExtension(dropData.fileName);
				dropData.sheetName = sheetOrg;
			}
		}


		/// <summary>
		/// Each line is one record whose type precedes the first ';'. Both C and F records update
		/// the current position, and C records with text matching the keyword become entries.
		/// Returns null when the format is absent or nothing matched.
		/// </summary>
		public static VariableData[] GetVariableData(DragEventArgs e, string keyword, bool deleteKeyword)
		{
			string format = "SymbolicLink";
			MemoryStream streamData = (MemoryStream)e.Data.GetData(format);
			if (streamData == null)
			{
				return null;
			}

			long streamSize = streamData.Length;
			byte[] data = new byte[streamData.Length];
			data = streamData.ToArray();
			List<VariableData> list = new List<VariableData>();

			StreamReader sr;
			sr = new StreamReader(streamData, System.Text.Encoding.Default);

			string line = "";
			int x = 0;
			int y = 0;
			int pos;
			string recordType;
			while ((line = sr.ReadLine()) != null)
			{
				pos = line.IndexOf(';');
				if (pos < 0)
				{
					continue;
				}
				recordType = line.Substring(0, pos);
				switch (recordType)
				{
				case "C":
					x = GetX(line, x);
					y = GetY(line, y);
					string cellText = GetData(line);
					// Case-sensitive prefix test: with keyword "$", the text "$Name" matches and
					// gives "Name" when deleteKeyword is set.
					if (cellText == null || String.Compare(cellText, 0, keyword, 0, keyword.Length) != 0)
					{
						continue;
					}
					VariableData variable = new VariableData();
					if (deleteKeyword)
					{
						cellText = cellText.Substring(keyword.Length);
					}
					variable.name = cellText;
					variable.x = x;
					variable.y = y;
					list.Add(variable);
					continue;
				case "F":
					x = GetX(line, x);
					y = GetY(line, y);
					break;
				}
			}

			streamData.Close();
			if (list.Count == 0)
			{
				return null;
			}
			VariableData[] variables = new VariableData[list.Count];
			list.CopyTo(variables);

			return variables;
		}
		
		private static int GetX(string line, int x)
		{
			int recordX = GetPos(line, ";X");
			if (recordX == -1)
			{
				return x;
			}
			return recordX;
		}

		private static int GetY(string line, int y)
		{
			int recordY = GetPos(line, ";Y");
			if (recordY == -1)
			{
				return y;
			}
			return recordY;
		}
		/// <summary>
		/// Finds the two-character tag and parses the digits right after it, so ";X12;K1" with ";X"
		/// gives 12. Returns -1 when the tag is absent.
		/// </summary>
		private static int GetPos(string line, string xy)
		{
			int pos = line.IndexOf(xy);
			if (pos < 0)
			{
				return -1;
			}
			string value = line.Substring(pos + 2);
			for (int i = 0; i < value.Length; i++)
			{
				if (value[i] < '0' || value[i] > '9')
				{
					value = value.Substring(0, i);
					break;
				}

			}
			return int.Parse(value);
		}
		/// <summary>
		/// Takes the text after ;K" and cuts it before a following ;E, ;P or ;G field, also
		/// dropping the character just before that field (the closing quote). `K"$Name";E1` gives
		/// "$Name". A K value without a quote returns null.
		/// </summary>
		private static string GetData(string line)
		{
			int pos = line.IndexOf(";K\"");
			if (pos < 0)
			{
				return null;
			}
			string value = line.Substring(pos + 3);
			pos = value.IndexOf(";E");
			if (pos >= 0)
			{
				value = value.Substring(0, pos - 1);
			}
			pos = value.IndexOf(";P");
			if (pos >= 0)
			{
				value = value.Substring(0, pos - 1);
			}
			pos = value.IndexOf(";G");
			if (pos >= 0)
			{
				value = value.Substring(0, pos - 1);
			}
			if (value.Length > 0 && value[value.Length - 1] == '"')
			{
				value = value.Substring(0, value.Length - 1);
			}
			// Text from an escape character followed by a space onward is dropped.
			pos = value.IndexOf('\x1b');

			if (pos >= 0 && value[pos + 1] == ' ')
			{
				value = value.Substring(0, pos);
			}
			return (string)value.Clone();
		}

		/// <summary>
		/// "[Book.xls]Sheet1" gives file "Book.xls" and sheet "Sheet1"; every '[' is removed from
		/// the part before ']'. A missing ']' throws and returns false.
		/// </summary>
		private static bool GetBookInfo(string link, ref string fileName, ref string sheetName)
		{
			try
			{
				int closeBracketPos = link.IndexOf(']');
				fileName = link.Substring(0, closeBracketPos);
				sheetName = link.Substring(closeBracketPos + 1, link.Length - closeBracketPos - 1);
				fileName = fileName.Replace("[", "");
			}
			catch
			{
				return false;
			}
			return true;
		}

		/// <summary>
		/// Splits at the first colon. An empty end part leaves ex and ey unchanged.
		/// </summary>
		private static bool GetCellPos(string cell, ref int sx, ref int sy, ref int ex, ref int ey)
		{
			string start = cell.Trim();
			string end = "";

			int colonPos = 0;
			if (cell.Contains(":"))
			{
				colonPos = cell.IndexOf(':');
				start = cell.Substring(0, colonPos);
				end = cell.Substring(colonPos + 1, cell.Length - colonPos - 1);
			}
			if (!GetXY(start, ref sx, ref sy))
			{
				return false;
			}
			if (!GetXY(end, ref ex, ref ey))
			{
				return false;
			}
			return true;
		}

		/// <summary>
		/// "C5" sets x=5, y=-1; "R3" sets y=3, x=-1; "R3C5" reads the row between R and C and the
		/// column after C. Unparsable forms such as relative "R[1]C" set both to -1 and return
		/// false.
		/// </summary>
		private static bool GetXY(string cell, ref int x, ref int y)
		{
			if (cell.Length == 0)
			{
				return true;
			}

			string value;
			int n, m;
			try
			{
				value = "";

				m = cell.IndexOf('C');
				if (m == 0)
				{
					value = cell.Substring(m + 1, cell.Length - 1);
					x = int.Parse(value);
					y = -1;
					return true;
				}

				if (m < 0)
				{
					m = cell.IndexOf('R');
					value = cell.Substring(m + 1, cell.Length - 1);
					y = int.Parse(value);
					x = -1;
					return true;
				}

				n = cell.IndexOf('R');
				value = cell.Substring(n + 1, m - 1);
				string columnDigits = cell.Substring(m + 1, cell.Length - m - 1);

				y = int.Parse(value);
				x = int.Parse(columnDigits);
			}
			catch
			{
				x = y = -1;
				return false;
			}
			return true;
		}

		/// <summary>
		/// Converts a zero-based column and row to A1 text. For example, x=27 gives "AB", x=702
		/// gives "AAA" and y=2 appends "3". A column outside 0–16383 adds no letters, and a
		/// negative row adds no number.
		/// </summary>
		private static string GetA1String(int x, int y)
		{
			int i = 0;
			char[] columnLetters = new char[5];

			if (x >= 0 && x <= 16383)
			{
				if (x >= 26 + 26 * 26)
				{
					columnLetters[i++] = (char)('A' + (x - 26 - 26 * 26) / (26 * 26));
				}

				if (x >= 26)
				{
					columnLetters[i++] = (char)('A' + (x / 26 - 1) % 26);
				}
				columnLetters[i++] = (char)('A' + x % 26);
			}

			string value = new String(columnLetters, 0, i);
			if (y >= 0)
			{
				value += (y + 1).ToString();
			}
			return (string)value.Clone();
		}
	}


	#region DropData
	/// <summary>
	/// Drag Drop時の各種情報
	/// </summary>
	public class DropData
	{
		public ExcelFileType fileType;
		public string fileName;
		public string bookName;
		public string sheetName;
		public string cell;
		public string cellName;
		public string cellR1C1;
		public DropDataType dataType;
		public CellType cellType;
		/// <summary>
		/// Positions from the Link reference; -1 until set, then widened for whole rows or columns.
		/// </summary>
		public int sx;
		public int sy;
		public int ex;
		public int ey;
		/// <summary>
		/// Filled from the HTML table, offset by sx/sy.
		/// </summary>
		public List<MergeCell> mergeCell = new List<MergeCell>();

		public DropData(ExcelFileType type)
		{
			Init();
			fileType = type;
		}
		public DropData(ExcelFileType type, CellType cellType)
		{
			Init();
			fileType = type;
			this.cellType = cellType;
		}
		/// <summary>
		/// Empty strings, not null, let GetDropData trim the sheet name even when no field was
		/// found.
		/// </summary>
		private void Init()
		{
			fileName = bookName = sheetName = cell = cellName = cellR1C1 = "";
			dataType = DropDataType.Auto;
			cellType = CellType.Static;
			sx = sy = ex = ey = -1;
		}
	}

	/// <summary>
	/// A matched cell's text (keyword optionally removed) with its SymbolicLink X/Y.
	/// </summary>
	internal class VariableData
	{
		public string name;
		public int x;
		public int y;
	}

	/// <summary>
	/// Start position of a merge, offset by the drop's start, and its column and row spans.
	/// </summary>
	public class MergeCell
	{
		public int posX;
		public int posY;
		public int countX;
		public int countY;
		public MergeCell(int px, int py, int cx, int cy)
		{
			posX = px;
			posY = py;
			countX = cx;
			countY = cy;
		}
	}

	#endregion
}
