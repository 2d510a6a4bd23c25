/*
 * Routes each CoreComponent call either to the base xls engine or, when ExcelFileType is Xlsx, to
 * an NPOI XSSFWorkbook held in book, with sheet as the current sheet. A typical call first checks
 * the book with XlsxValid and resolves its cells with Targets, from the state left by Cell or Pos.
 * It then edits values, styles, rows, columns, page setup or drawings and records the result in
 * xlsxError, which the hidden ErrorNo returns. An open call (OpenBook, OpenBookEmbed or
 * CreateBook) must come first; it resets the per-book caches, and CloseBook writes and releases
 * the book. Read members such as GetReadBin and GetShapeInfo walk the current sheet through
 * cursors that are kept between calls.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Text.RegularExpressions;
using JalvoRia.VBReport8.Xls;
using JalvoRia.Xls;
using NPOI.HSSF.UserModel;
using NPOI.OpenXmlFormats.Dml;
using NPOI.SS.UserModel;
using NPOI.SS.Util;
using NPOI.XSSF.UserModel;
using BorderStyle = JalvoRia.VBReport8.BorderStyle;
using FontStyle = System.Drawing.FontStyle;
using HorizontalAlignment = JalvoRia.VBReport8.HorizontalAlignment;
using VerticalAlignment = JalvoRia.VBReport8.VerticalAlignment;

namespace JalvoRia.VBReport8
{
	/// <summary>
	/// CellReport のコアの xlsx 側 (ExcelFileType が xlsx の時に、xls のエンジンと同じ呼び出しを NPOI の XSSF で行います)
	/// </summary>
	/// <remarks>
	/// Each engine member the facades and CellReport call is hidden here by a member that hands an
	/// xls book on to XlsCore and works on the .xlsx book itself otherwise, with the error numbers
	/// the xls engine gives for the same mistakes. Cells are named as for xls: A1, A1:C3, a defined
	/// name, a **variable (all its places on the sheet), several joined by commas, or a Pos.
	/// </remarks>
	internal partial class CoreComponent
	{
		/// <summary>
		/// The open workbook. It is null before an open call and after CloseBook or Dispose, and
		/// XlsxValid and the NoBook checks test that.
		/// </summary>
		private XSSFWorkbook book;
		/// <summary>
		/// Current sheet for cell, row, column and page calls. StartXlsx sets it to sheet 0, and
		/// SheetNo, CopySheet and DeleteSheet move it; it is null when the book has no sheets.
		/// </summary>
		private ISheet sheet;
		/// <summary>
		/// Output path from the open call. CloseBook(true) creates or overwrites this file with the
		/// workbook.
		/// </summary>
		private string bookFile;
		/// <summary>テンプレートを開けなかったか (xls と同じく、開き直すまでシートの無いブック: SheetNotFound)</summary>
		private bool openFailed;
		/// <summary>
		/// Result of the last xlsx call. SetXlsxError stores it, so it is never negative.
		/// </summary>
		private ErrorNo xlsxError = ErrorNo.OK;
		/// <summary>
		/// The text from the last Cell call with non-empty text, plus its offsets. Targets adds
		/// cellOffsetX and cellOffsetY to both corners of every parsed range and to every variable
		/// place.
		/// </summary>
		private string cellText;
		private int cellOffsetX;
		private int cellOffsetY;
		/// <summary>
		/// Pos arguments as given: X and Y are the start column and row, and Width and Height hold
		/// the end column and row (-1 for a single cell), not a size.
		/// </summary>
		private Rectangle cellPos = new Rectangle(-1, -1, -1, -1);
		/// <summary>
		/// Chooses which selection Targets reads: true after Pos, false after a Cell call with
		/// non-empty text. XlsxBox overrides it for each border strip and then restores it.
		/// </summary>
		private bool isPos;
		/// <summary>シートごとの変数名 (**name) の位置 (値を書いた後も残ります)</summary>
		private Dictionary<ISheet, List<KeyValuePair<string, Point>>> varNames = new Dictionary<ISheet, List<KeyValuePair<string, Point>>>();
		/// <summary>
		/// Derived style indexes, keyed by the original style index plus a change key. Formatting
		/// many cells that share one style then creates one new style, not one per cell.
		/// </summary>
		private Dictionary<string, short> styles = new Dictionary<string, short>();
		/// <summary>
		/// Row copy buffer: pairs of column index and snapshot cell, null until RowCopy runs.
		/// rowClipHeight stays -1 when the source row did not exist.
		/// </summary>
		private List<KeyValuePair<int, ICell>> rowClip;
		private float rowClipHeight = -1;
		/// <summary>
		/// Column copy buffer: pairs of row index and snapshot cell, with the source column width
		/// in 1/256 character units.
		/// </summary>
		private List<KeyValuePair<int, ICell>> columnClip;
		private int columnClipWidth = -1;
		/// <summary>
		/// Rectangular buffer from Copy, one inner list per row. An entry is null where the source
		/// cell did not exist, so pasting it removes the destination cell.
		/// </summary>
		private List<List<ICell>> blockClip;

		/// <summary>
		/// Zero-based last row and last column of an .xlsx sheet (1,048,576 rows and 16,384
		/// columns). Targets, ParseA1 and the row and column argument checks all test against
		/// these.
		/// </summary>
		private const int maxRow = 1048575;
		private const int maxColumn = 16383;

		private bool IsXlsx
		{
			get { return this.ExcelFileType == ExcelFileType.Xlsx; }
		}

		private void SetXlsxError(ErrorNo errorNo)
		{
			// Only the size of the number is kept, so a negative ErrorNo passed in is reported as
			// positive.
			this.xlsxError = (ErrorNo)Math.Abs((int)errorNo);
		}

		/// <summary>ブックの無い時のエラー</summary>
		private ErrorNo NoBook
		{
			// openFailed tells a failed open (SheetNotFound) apart from a book that was never
			// opened (NotOpened).
			get { return this.openFailed ? ErrorNo.SheetNotFound : ErrorNo.NotOpened; }
		}

		/// <summary>xlsx のブックが開いているか (開いていなければ NotOpened、開けなかった後は SheetNotFound)</summary>
		private bool XlsxValid()
		{
			if (this.book == null)
			{
				this.SetXlsxError(this.NoBook);
				return false;
			}
			if (this.sheet == null)
			{
				this.SetXlsxError(ErrorNo.SheetNotFound);
				return false;
			}
			// Success clears any earlier error, so a caller that sets nothing afterwards reports
			// OK.
			this.SetXlsxError(ErrorNo.OK);
			return true;
		}

		protected override void Dispose(bool disposing)
		{
			// Closes the workbook without writing it, and only on explicit disposal. Changes are
			// kept only if CloseBook(true) ran first.
			if (disposing && this.book != null)
			{
				this.book.Close();
				this.book = null;
				this.ReleaseBook();
			}
			base.Dispose(disposing);
		}

		/// <summary>ブックと共に終わるもの (写したセルの作業ブック、読んだ図形の画像) を放します</summary>
		private void ReleaseBook()
		{
			// The clip workbook holds only snapshot cells and is separate from book, so it is
			// closed on its own.
			if (this.clipBook != null) { this.clipBook.Close(); }
			this.clipBook = null;
			this.clipSheet = null;
			this.clipStyles.Clear();
			this.blockClip = null;
			this.readImages.Clear();
		}

		#region ブックとシート

		public new ErrorNo ErrorNo
		{
			// On an xlsx book this returns the error stored by the xlsx members, not the base
			// engine's.
			get { return this.IsXlsx ? this.xlsxError : base.ErrorNo; }
		}

		public new int OpenBook(string fileName, string templateName)
		{
			// Each xlsx member starts with this test and hands the call to the base engine unless
			// the file type is Xlsx.
			if (!this.IsXlsx) { return base.OpenBook(fileName, templateName); }
			if (this.book != null)
			{
				this.SetXlsxError(ErrorNo.AlreadyOpened);
				return -1;
			}
			// A missing template sets openFailed, so later calls report SheetNotFound instead of
			// NotOpened, through NoBook and XlsxValid.
			if (string.IsNullOrEmpty(templateName) || !File.Exists(templateName))
			{
				this.openFailed = true;
				this.SetXlsxError(ErrorNo.TemplateNotFound);
				return -1;
			}
			// The template is read fully into memory, so the template file is not held open.
			// fileName is only written at CloseBook.
			return this.OpenXlsx(fileName, File.ReadAllBytes(templateName));
		}

		public new int OpenBookEmbed(string fileName, byte[] bytes)
		{
			if (!this.IsXlsx) { return base.OpenBookEmbed(fileName, bytes); }
			if (this.book != null)
			{
				this.SetXlsxError(ErrorNo.AlreadyOpened);
				return -1;
			}
			// Null bytes report TemplateNotFound but, unlike a missing file in OpenBook, leave
			// openFailed unchanged.
			if (bytes == null)
			{
				this.SetXlsxError(ErrorNo.TemplateNotFound);
				return -1;
			}
			return this.OpenXlsx(fileName, bytes);
		}

		private int OpenXlsx(string fileName, byte[] bytes)
		{
			try
			{
				// Any exception while NPOI parses the bytes leaves book null and becomes
				// OpenFailed, with openFailed set.
				using (MemoryStream stream = new MemoryStream(bytes))
				{
					this.book = new XSSFWorkbook(stream);
				}
			}
			catch (Exception)
			{
				this.openFailed = true;
				this.SetXlsxError(ErrorNo.OpenFailed);
				return -1;
			}
			return this.StartXlsx(fileName);
		}

		/// <summary>新しい xlsx のブック (シート 1 枚)</summary>
		public new int CreateBook(string fileName, int sheetMax, xlsVersion fileVersion)
		{
			if (!this.IsXlsx) { return base.CreateBook(fileName, sheetMax, fileVersion); }
			if (this.book != null)
			{
				this.SetXlsxError(ErrorNo.AlreadyOpened);
				return -1;
			}
			this.book = new XSSFWorkbook();
			// At least one sheet is always created: sheetMax 0 or less still gives Sheet1, and
			// sheetMax 3 gives Sheet1 to Sheet3.
			for (int i = 0; i < Math.Max(sheetMax, 1); i++)
			{
				// A4, as the xls engine's new book.
				this.book.CreateSheet("Sheet" + (i + 1)).PrintSetup.PaperSize = 9;
			}
			return this.StartXlsx(fileName);
		}

		private int StartXlsx(string fileName)
		{
			// Every open path ends here. Clearing the caches stops variable places, style indexes
			// and palette slots from an earlier book being applied to this one.
			this.bookFile = fileName;
			this.openFailed = false;
			this.sheet = this.book.NumberOfSheets > 0 ? this.book.GetSheetAt(0) : null;
			this.varNames.Clear();
			this.styles.Clear();
			this.palette = null;
			this.paletteSlots.Clear();
			this.SetXlsxError(ErrorNo.OK);
			return 0;
		}

		/// <summary>ブックを閉じます (true は作業ファイルに書き込みます)</summary>
		public new void CloseBook(bool closeMode)
		{
			if (!this.IsXlsx)
			{
				base.CloseBook(closeMode);
				return;
			}
			if (this.book == null)
			{
				this.SetXlsxError(ErrorNo.NotOpened);
				return;
			}
			this.SetXlsxError(ErrorNo.OK);
			// A write exception is recorded as WriteFailed, but the book is still closed and
			// released below, so it cannot be saved again through this object.
			try
			{
				if (closeMode)
				{
					// Formulas are evaluated before writing, so the saved cells hold cached
					// results.
					this.EvaluateFormulas();
					using (FileStream stream = new FileStream(this.bookFile, FileMode.Create))
					{
						this.book.Write(stream);
					}
				}
			}
			catch (Exception)
			{
				this.SetXlsxError(ErrorNo.WriteFailed);
			}
			this.book.Close();
			this.book = null;
			this.sheet = null;
			this.ReleaseBook();
		}

		/// <summary>数式の結果を入れておきます (読むだけのソフトのため。計算できない式は読み込み時の再計算に任せます)</summary>
		private void EvaluateFormulas()
		{
			this.book.SetForceFormulaRecalculation(true);
			IFormulaEvaluator evaluator = this.book.GetCreationHelper().CreateFormulaEvaluator();
			// Every formula cell in every sheet is evaluated in place. An exception from one cell
			// is swallowed so the remaining cells are still evaluated.
			foreach (ISheet each in this.book)
			{
				foreach (IRow row in each)
				{
					foreach (ICell cell in row)
					{
						if (cell.CellType != CellType.Formula) { continue; }
						try { evaluator.EvaluateFormulaCell(cell); }
						catch (Exception) { }
					}
				}
			}
		}

		/// <summary>数式を計算するブック (xlsx は開いているブック、xls は書き込んだ fileName を HSSF で開いたもの。開けない時は null)</summary>
		internal IWorkbook FormulaBook(string fileName)
		{
			// For xlsx the open workbook itself is returned, so changes made through it are what
			// CloseBook writes. For xls the file is opened read-only and any failure gives null.
			if (this.IsXlsx) { return this.book; }
			try
			{
				using (FileStream stream = File.OpenRead(fileName)) { return new HSSFWorkbook(stream); }
			}
			catch (Exception)
			{
				return null;
			}
		}

		public new int SheetCount
		{
			get
			{
				if (!this.IsXlsx) { return base.SheetCount; }
				// -1 means no book is open.
				return this.book == null ? -1 : this.book.NumberOfSheets;
			}
		}

		public new int SheetNo
		{
			set
			{
				if (!this.IsXlsx)
				{
					base.SheetNo = value;
					return;
				}
				if (this.book == null)
				{
					this.SetXlsxError(ErrorNo.NotOpened);
					return;
				}
				// A value equal to the sheet count gets SheetNotFound, and values below 0 or above
				// the count get InvalidParameter. With 3 sheets, 3 gives SheetNotFound and 4 gives
				// InvalidParameter.
				if (value < 0 || value > this.book.NumberOfSheets)
				{
					this.SetXlsxError(ErrorNo.InvalidParameter);
					return;
				}
				if (value == this.book.NumberOfSheets)
				{
					this.SetXlsxError(ErrorNo.SheetNotFound);
					return;
				}
				this.sheet = this.book.GetSheetAt(value);
				this.SetXlsxError(ErrorNo.OK);
			}
		}

		public new string SheetName
		{
			get
			{
				if (!this.IsXlsx) { return base.SheetName; }
				return this.XlsxValid() ? this.sheet.SheetName : "";
			}
			set
			{
				if (!this.IsXlsx)
				{
					base.SheetName = value;
					return;
				}
				// An empty or null name is ignored without touching the error. Names over 31
				// characters are rejected.
				if (string.IsNullOrEmpty(value) || !this.XlsxValid()) { return; }
				if (value.Length > 31)
				{
					this.SetXlsxError(ErrorNo.InvalidParameter);
					return;
				}
				int index = this.book.GetSheetIndex(this.sheet);
				int other = this.book.GetSheetIndex(value);
				// The temporary name is "~" plus 29 random hex digits, 30 characters, which is
				// within the 31-character limit and unlikely to equal an existing name.
				if (other >= 0 && other != index)
				{
					// A sheet still carrying the name (a page not yet renamed) steps aside.
					this.book.SetSheetName(other, "~" + Guid.NewGuid().ToString("N").Substring(0, 29));
				}
				this.book.SetSheetName(index, value);
			}
		}

		public new string SheetName2(int sheetNo)
		{
			if (!this.IsXlsx) { return base.SheetName2(sheetNo); }
			if (this.book == null)
			{
				this.SetXlsxError(ErrorNo.NotOpened);
				return "";
			}
			if (sheetNo < 0 || sheetNo >= this.book.NumberOfSheets)
			{
				this.SetXlsxError(ErrorNo.InvalidParameter);
				return "";
			}
			return this.book.GetSheetName(sheetNo);
		}

		public new int ActiveSheet
		{
			set
			{
				if (!this.IsXlsx)
				{
					base.ActiveSheet = value;
					return;
				}
				if (this.book == null)
				{
					this.SetXlsxError(ErrorNo.NotOpened);
					return;
				}
				if (value < 0 || value >= this.book.NumberOfSheets)
				{
					this.SetXlsxError(ErrorNo.InvalidParameter);
					return;
				}
				// Copied pages keep the template's tab selection: only the active sheet stays selected.
				for (int i = 0; i < this.book.NumberOfSheets; i++)
				{
					// Each sheet's selected flag is rewritten, including sheets that were not
					// selected before.
					this.book.GetSheetAt(i).IsSelected = i == value;
				}
				this.book.SetActiveSheet(value);
				this.SetXlsxError(ErrorNo.OK);
			}
		}

		/// <summary>シートを写して insertPosition に入れます</summary>
		public new void CopySheet(int sheetNo, int insertPosition, string sheetName)
		{
			if (!this.IsXlsx)
			{
				base.CopySheet(sheetNo, insertPosition, sheetName);
				return;
			}
			if (this.book == null)
			{
				this.SetXlsxError(ErrorNo.NotOpened);
				return;
			}
			// insertPosition may equal the sheet count, which appends. An out-of-range sheetNo is
			// left to the calls in the try block, where any exception becomes CopyFailed.
			if (sheetNo < 0 || insertPosition < 0 || insertPosition > this.book.NumberOfSheets
				|| (sheetName != null && sheetName.Length > 31))
			{
				this.SetXlsxError(ErrorNo.InvalidParameter);
				return;
			}
			try
			{
				ISheet copy = this.book.CloneSheet(sheetNo);
				CopyPrintSetup(this.book.GetSheetAt(sheetNo).PrintSetup, copy.PrintSetup);
				string area = this.book.GetPrintArea(sheetNo);  // NPOI's clone leaves the print area behind
				// The regex removes everything up to each '!', so "Sheet1!$A$1:$C$5" becomes
				// "$A$1:$C$5" and the area is set on the copy without naming the source sheet.
				if (area != null) { this.book.SetPrintArea(this.book.GetSheetIndex(copy), Regex.Replace(area, "[^,]*!", "")); }
				// The current sheet's index is taken before any reordering, so the sheet can be
				// found again after its position shifts.
				int selected = this.book.GetSheetIndex(this.sheet);
				// CloneSheet appends the copy at the end, so it is moved only when insertPosition
				// is before that last slot.
				if (insertPosition < this.book.NumberOfSheets - 1)
				{
					this.book.SetSheetOrder(copy.SheetName, insertPosition);
				}
				if (!string.IsNullOrEmpty(sheetName))
				{
					this.book.SetSheetName(insertPosition, sheetName);
				}
				// A current sheet at or after the insert position has moved one place right:
				// current 2 with insert at 1 becomes index 3. Otherwise it keeps its index, and -1
				// falls back to sheet 0.
				this.sheet = this.book.GetSheetAt(selected >= insertPosition ? selected + 1 : Math.Max(selected, 0));
				this.SetXlsxError(ErrorNo.OK);
			}
			catch (Exception)
			{
				this.SetXlsxError(ErrorNo.CopyFailed);
			}
		}

		/// <summary>用紙の設定を写します (NPOI はシートの複製で用紙の設定を落とします)</summary>
		private static void CopyPrintSetup(IPrintSetup from, IPrintSetup to)
		{
			// These eleven IPrintSetup fields are copied one by one.
			to.PaperSize = from.PaperSize;
			to.Scale = from.Scale;
			to.Landscape = from.Landscape;
			to.LeftToRight = from.LeftToRight;
			to.FitWidth = from.FitWidth;
			to.FitHeight = from.FitHeight;
			to.UsePage = from.UsePage;
			to.PageStart = from.PageStart;
			to.NoColor = from.NoColor;
			to.Draft = from.Draft;
			to.Copies = from.Copies;
		}

		public new void DeleteSheet(int sheetNo, int deleteCount)
		{
			if (!this.IsXlsx)
			{
				base.DeleteSheet(sheetNo, deleteCount);
				return;
			}
			if (this.book == null)
			{
				this.SetXlsxError(ErrorNo.NotOpened);
				return;
			}
			int count = this.book.NumberOfSheets;
			if (sheetNo < 0 || sheetNo >= count)
			{
				this.SetXlsxError(ErrorNo.SheetNotFound);
				return;
			}
			if (deleteCount <= 0 || sheetNo + deleteCount > count)
			{
				this.SetXlsxError(ErrorNo.InvalidParameter);
				return;
			}
			int selected = this.book.GetSheetIndex(this.sheet);
			// Sheets are removed at the same index each time because each removal shifts the later
			// sheets left. The variable cache of each removed sheet is dropped first.
			for (int i = 0; i < deleteCount; i++)
			{
				this.varNames.Remove(this.book.GetSheetAt(sheetNo));
				this.book.RemoveSheetAt(sheetNo);
			}
			// As in the xls engine: a selection past the new end moves to the last sheet.
			if (selected >= count - deleteCount) { selected = count - deleteCount - 1; }
			// With 5 sheets, current 4, deleting 2 from index 3: 4 is at least 3, so the current
			// sheet becomes 2, the new last one. If every sheet is removed, sheet becomes null and
			// later calls report SheetNotFound.
			this.sheet = this.book.NumberOfSheets > 0 ? this.book.GetSheetAt(Math.Max(selected, 0)) : null;
			this.SetXlsxError(ErrorNo.OK);
		}

		#endregion

		#region セルの指定と変数名

		public new CoreComponent Cell(string cell)
		{
			return this.Cell(cell, 0, 0);
		}

		public new CoreComponent Cell(string cell, int cx, int cy)
		{
			// The base Cell runs on both paths. For xlsx only non-empty text replaces the stored
			// selection and offsets, so Cell("") keeps the previous target.
			base.Cell(cell, cx, cy);
			if (!string.IsNullOrEmpty(cell))
			{
				this.cellText = cell;
				this.cellOffsetX = cx;
				this.cellOffsetY = cy;
				this.isPos = false;
			}
			return this;
		}

		public new CoreComponent Pos(int sx, int sy)
		{
			return this.Pos(sx, sy, -1, -1);
		}

		public new CoreComponent Pos(int sx, int sy, int ex, int ey)
		{
			// End values of -1 stand for a single cell, and Targets expands them to the start
			// column and row.
			base.Pos(sx, sy, ex, ey);
			this.cellPos = new Rectangle(sx, sy, ex, ey);
			this.isPos = true;
			return this;
		}

		/// <summary>
		/// 指定のセルの範囲 (X, Y が左上、Width, Height が右下の列と行)。見つからなければ null でエラーを残します
		/// </summary>
		private List<Rectangle> Targets(ErrorNo invalid = ErrorNo.InvalidCell)
		{
			List<Rectangle> targets = new List<Rectangle>();
			if (this.isPos)
			{
				Rectangle rc = this.cellPos;
				if (rc.X < 0 || rc.Y < 0 || rc.X > maxColumn || rc.Y > maxRow)
				{
					this.SetXlsxError(invalid);
					return null;
				}
				// Pos(2, 5) becomes columns 2..2 and rows 5..5. Pos selections get no Cell
				// offsets.
				targets.Add(new Rectangle(rc.X, rc.Y, rc.Width < 0 ? rc.X : rc.Width, rc.Height < 0 ? rc.Y : rc.Height));
				return targets;
			}
			// Each comma-separated part is resolved in turn, and one bad part fails the whole
			// call. For "A1,QQQQ1" the second part fails, so null is returned with the given
			// error.
			foreach (string part in (this.cellText ?? "").Split(','))
			{
				string name = part.Trim();
				// A **name part expands to every place of that variable on the current sheet, each
				// shifted by the offsets. A name with no places gives VarNameNotFound.
				if (XlsVarName.IsKeyword(name))
				{
					List<Point> places = this.VarPlaces(this.sheet, name);
					if (places.Count == 0)
					{
						this.SetXlsxError(ErrorNo.VarNameNotFound);
						return null;
					}
					foreach (Point p in places)
					{
						int x = p.X + this.cellOffsetX, y = p.Y + this.cellOffsetY;
						targets.Add(new Rectangle(x, y, x, y));
					}
					continue;
				}
				Rectangle rc;
				// A1 notation is tried before defined names, so a name that also parses as a cell
				// reference always means the cell.
				if (!ParseA1(name, out rc) && !this.NameArea(name, out rc))
				{
					this.SetXlsxError(invalid);
					return null;
				}
				// Offsets move both corners: "B2:C3" with cx 1 and cy 2 becomes columns 2..3 and
				// rows 3..4.
				rc = new Rectangle(rc.X + this.cellOffsetX, rc.Y + this.cellOffsetY, rc.Width + this.cellOffsetX, rc.Height + this.cellOffsetY);
				if (rc.X < 0 || rc.Y < 0)
				{
					this.SetXlsxError(invalid);
					return null;
				}
				targets.Add(rc);
			}
			return targets.Count > 0 ? targets : null;
		}

		/// <summary>
		/// Matches optional $ anchors, 1 to 3 letters and 1 to 7 digits, with an optional second
		/// corner after a colon, for example "$B$3:D10". The pattern accepts either letter case.
		/// </summary>
		private static readonly Regex a1Pattern = new Regex(@"^\$?([A-Za-z]{1,3})\$?(\d{1,7})(?::\$?([A-Za-z]{1,3})\$?(\d{1,7}))?$");

		private static bool ParseA1(string text, out Rectangle rc)
		{
			rc = Rectangle.Empty;
			Match m = a1Pattern.Match(text);
			if (!m.Success) { return false; }
			int sx = CellReference.ConvertColStringToIndex(m.Groups[1].Value);
			// Rows become zero-based, so "A0" gives -1 and fails the sy < 0 check.
			int sy = int.Parse(m.Groups[2].Value) - 1;
			int ex = m.Groups[3].Success ? CellReference.ConvertColStringToIndex(m.Groups[3].Value) : sx;
			int ey = m.Groups[4].Success ? int.Parse(m.Groups[4].Value) - 1 : sy;
			if (sx > maxColumn || ex > maxColumn || sy < 0 || ey < 0 || sy > maxRow || ey > maxRow) { return false; }
			// Corners are put in order, so "C3:A1" gives the same rectangle as "A1:C3".
			rc = new Rectangle(Math.Min(sx, ex), Math.Min(sy, ey), Math.Max(sx, ex), Math.Max(sy, ey));
			return true;
		}

		/// <summary>名前の定義の範囲 (このシートのもの、またはブック全体のもの)</summary>
		private bool NameArea(string text, out Rectangle rc)
		{
			rc = Rectangle.Empty;
			int index = this.book.GetSheetIndex(this.sheet);
			foreach (IName name in this.book.GetAllNames())
			{
				// Names are compared without regard to case. A name scoped to another sheet is
				// skipped, and a workbook-level name (SheetIndex -1) matches from any sheet.
				if (string.Compare(name.NameName, text, true) != 0 || (name.SheetIndex != -1 && name.SheetIndex != index)) { continue; }
				try
				{
					// Only the cell coordinates of the reference are used, on the current sheet.
					// If AreaReference cannot parse the formula, the search stops with false
					// instead of trying later names.
					AreaReference area = new AreaReference(name.RefersToFormula, this.book.SpreadsheetVersion);
					rc = new Rectangle(area.FirstCell.Col, area.FirstCell.Row, area.LastCell.Col, area.LastCell.Row);
					return true;
				}
				catch (Exception)
				{
					return false;
				}
			}
			return false;
		}

		/// <summary>変数名の位置 (シートを初めて見た時に、**name の文字列のセルから集めます)</summary>
		private List<KeyValuePair<string, Point>> Vars(ISheet target)
		{
			List<KeyValuePair<string, Point>> list;
			// The cache is filled the first time a sheet is used. A ** text written into a cell
			// after that is not picked up unless the list is changed by ShiftVars or RowCopyEx.
			if (this.varNames.TryGetValue(target, out list)) { return list; }
			list = new List<KeyValuePair<string, Point>>();
			foreach (IRow row in target)
			{
				foreach (ICell cell in row)
				{
					if (cell.CellType == CellType.String && XlsVarName.IsKeyword(cell.StringCellValue))
					{
						// The full cell text is the key, and VarPlaces compares with ==, so
						// lookups are exact and case-sensitive.
						list.Add(new KeyValuePair<string, Point>(cell.StringCellValue, new Point(cell.ColumnIndex, cell.RowIndex)));
					}
				}
			}
			this.varNames[target] = list;
			return list;
		}

		private List<Point> VarPlaces(ISheet target, string name)
		{
			// Places come back in scan order, row by row and left to right within a row. An
			// unknown name gives an empty list.
			return this.Vars(target).FindAll(v => v.Key == name).ConvertAll(v => v.Value);
		}

		/// <summary>行や列の挿入・削除で変数名の位置を動かします (削除された位置のものは消えます)</summary>
		private void ShiftVars(bool rows, int from, int count)
		{
			List<KeyValuePair<string, Point>> list = this.Vars(this.sheet);
			// The loop runs backwards so RemoveAt does not skip an entry. For an insert (rows,
			// from 5, count 2) a variable at row 7 moves to 9 and one at row 4 stays put. For a
			// delete (from 5, count -2) variables in rows 5 and 6 are removed and one at row 9
			// moves to 7.
			for (int i = list.Count - 1; i >= 0; i--)
			{
				Point p = list[i].Value;
				int rowOrColumn = rows ? p.Y : p.X;
				if (rowOrColumn < from) { continue; }
				if (count < 0 && rowOrColumn < from - count)
				{
					list.RemoveAt(i);
					continue;
				}
				list[i] = new KeyValuePair<string, Point>(list[i].Key, rows ? new Point(p.X, p.Y + count) : new Point(p.X + count, p.Y));
			}
		}

		public new CellPosition[] GetVarNames()
		{
			if (!this.IsXlsx) { return base.GetVarNames(); }
			if (!this.XlsxValid()) { return null; }
			List<KeyValuePair<string, Point>> list = this.Vars(this.sheet);
			// Returns null, not an empty array, when the sheet has no variables. Places reflect
			// row and column inserts and deletes made through this class.
			if (list.Count == 0) { return null; }
			return list.ConvertAll(v => new CellPosition(v.Value.X, v.Value.Y) { VarName = v.Key }).ToArray();
		}

		private ICell GetCell(ISheet target, int x, int y)
		{
			// Missing rows and cells are created, so writing through EachCell always creates
			// cells. The read paths call GetRow and GetCell directly so they create nothing.
			IRow row = target.GetRow(y) ?? target.CreateRow(y);
			return row.GetCell(x) ?? row.CreateCell(x);
		}

		/// <summary>指定の各セルに処理をします (見つからないセルはエラーを残して何もしません)</summary>
		private bool EachCell(Action<ICell> action, ErrorNo invalid = ErrorNo.InvalidCell)
		{
			if (!this.XlsxValid()) { return false; }
			List<Rectangle> targets = this.Targets(invalid);
			if (targets == null) { return false; }
			foreach (Rectangle rc in targets)
			{
				// Width and Height are inclusive end coordinates, so A1:B2 visits four cells.
				// Parts of a comma list that overlap visit the same cell again.
				for (int y = rc.Y; y <= rc.Height; y++)
				{
					for (int x = rc.X; x <= rc.Width; x++)
					{
						action(this.GetCell(this.sheet, x, y));
					}
				}
			}
			return true;
		}

		/// <summary>最初に指定されたセル (読み出し用。無ければ null)</summary>
		private ICell FirstCell()
		{
			if (!this.XlsxValid()) { return null; }
			List<Rectangle> targets = this.Targets();
			if (targets == null) { return null; }
			// Reads only the top-left cell of the first target and creates nothing. An absent row
			// or cell gives null.
			IRow row = this.sheet.GetRow(targets[0].Y);
			return row == null ? null : row.GetCell(targets[0].X);
		}

		private Rectangle? FirstTarget()
		{
			if (!this.XlsxValid()) { return null; }
			List<Rectangle> targets = this.Targets();
			// When Targets fails, its error stays recorded.
			return targets == null ? (Rectangle?)null : targets[0];
		}

		#endregion

		#region 値と数式

		public new object Value
		{
			get
			{
				if (!this.IsXlsx) { return base.Value; }
				return this.ReadValue(this.FirstCell(), false);
			}
			set
			{
				if (!this.IsXlsx)
				{
					base.Value = value;
					return;
				}
				// attr -1 leaves every target cell's style as it is.
				this.WriteValue(value, -1);
			}
		}

		public new string Str
		{
			get
			{
				if (!this.IsXlsx) { return base.Str; }
				object value = this.ReadValue(this.FirstCell(), true);
				return value == null ? "" : Convert.ToString(value);
			}
			set
			{
				if (!this.IsXlsx)
				{
					base.Str = value;
					return;
				}
				// Text is stored as text, never as a formula, even when it starts with '='. Null
				// blanks the cells but keeps their style.
				this.EachCell(cell => this.SetString(cell, value));
			}
		}

		public new void Value2(object value, int attr)
		{
			if (!this.IsXlsx)
			{
				base.Value2(value, attr);
				return;
			}
			this.WriteValue(value, attr);
		}

		private void SetString(ICell cell, string value)
		{
			if (value == null) { cell.SetBlank(); }
			else { cell.SetCellValue(value); }
		}

		private void SetAttrNo(ICell cell, int attr)
		{
			// attr is a cell style index. Values outside the book's styles, including the -1 from
			// Value, leave the style unchanged.
			if (attr >= 0 && attr < this.book.NumCellStyles)
			{
				cell.CellStyle = this.book.GetCellStyleAt(attr);
			}
		}

		/// <summary>値を型に合わせて書きます (日付はシリアル値、"=" で始まる文字列は数式)</summary>
		private void WriteValue(object value, int attr)
		{
			if (value == null) { return; }
			double number = 0;
			bool isNumber = true;
			string text = null;
			try
			{
				switch (Type.GetTypeCode(value.GetType()))
				{
					// Integer types up to 32 bits go through Convert.ToInt32, so a UInt32 above
					// Int32.MaxValue throws OverflowException and is reported as InvalidData.
					case TypeCode.SByte: case TypeCode.Byte: case TypeCode.Int16: case TypeCode.UInt16:
					case TypeCode.Int32: case TypeCode.UInt32:
						number = Convert.ToInt32(value);
						break;
					case TypeCode.Double: case TypeCode.Single: case TypeCode.Decimal:
					case TypeCode.Int64: case TypeCode.UInt64:
						number = Convert.ToDouble(value);
						break;
					case TypeCode.DateTime:
						// Dates become OLE Automation serial numbers, whole days plus the time of
						// day as a fraction, so noon adds 0.5.
						number = Convert.ToDateTime(value).ToOADate();
						break;
					default:
						isNumber = false;
						text = value.ToString();
						break;
				}
			}
			catch (Exception)
			{
				this.SetXlsxError(ErrorNo.InvalidData);
				return;
			}
			// NaN and infinities are refused before any cell is touched.
			if (isNumber && (double.IsNaN(number) || double.IsInfinity(number)))
			{
				this.SetXlsxError(ErrorNo.InvalidData);
				return;
			}
			// A string that starts with '=' and is longer than one character becomes a formula
			// only when no attr is given. Value2 with an attr writes it as plain text, and a lone
			// "=" is always text.
			if (!isNumber && attr < 0 && text.Length > 1 && text[0] == '=')
			{
				this.Func2(text, null);
				return;
			}
			this.EachCell(cell =>
			{
				// The number or text is worked out once, then written to every target cell
				// together with the optional style.
				if (isNumber) { cell.SetCellValue(number); }
				else { cell.SetCellValue(text); }
				this.SetAttrNo(cell, attr);
			});
		}

		/// <summary>セルの値 (数値は double、真偽値とエラーは xls と同じ文字列)</summary>
		private object ReadValue(ICell cell, bool asText)
		{
			if (cell == null) { return asText ? "" : null; }
			// Formula cells are read by their cached result type; nothing is recalculated here.
			CellType type = cell.CellType == CellType.Formula ? cell.CachedFormulaResultType : cell.CellType;
			switch (type)
			{
				case CellType.Numeric:
					// asText uses Convert.ToString on the double, so no number format is applied
					// and the decimal separator follows the current culture.
					return asText ? (object)Convert.ToString(cell.NumericCellValue) : cell.NumericCellValue;
				case CellType.String:
					return cell.StringCellValue;
				case CellType.Boolean:
					// Booleans come back as "TRUE" or "FALSE" strings in both modes, and errors as
					// their text form such as "#DIV/0!".
					return cell.BooleanCellValue ? "TRUE" : "FALSE";
				case CellType.Error:
					return FormulaError.ForInt(cell.ErrorCellValue).String;
				default:
					return asText ? "" : null;
			}
		}

		/// <summary>数式を書きます (先頭の = は付けても付けなくても構いません)</summary>
		public new void Func2(string function, object answer)
		{
			if (!this.IsXlsx)
			{
				base.Func2(function, answer);
				return;
			}
			if (string.IsNullOrEmpty(function) || !this.XlsxValid()) { return; }
			// A one-character input, even "=", is InvalidFormula. Empty input or no valid book
			// returns early.
			if (function.Length <= 1)
			{
				this.SetXlsxError(ErrorNo.InvalidFormula);
				return;
			}
			string formula = function[0] == '=' ? function.Substring(1) : function;
			ErrorNo error = ErrorNo.OK;
			// A formula NPOI rejects only marks InvalidFormula, and the remaining cells are still
			// tried. The result is applied afterwards only when targets resolved; otherwise the
			// Targets error stays.
			bool done = this.EachCell(cell =>
			{
				try
				{
					cell.SetCellFormula(formula);
				}
				catch (Exception)
				{
					error = ErrorNo.InvalidFormula;
				}
			});
			if (done) { this.SetXlsxError(error); }
		}

		public new void Clear()
		{
			if (!this.IsXlsx)
			{
				base.Clear();
				return;
			}
			// Removes whole cells, value and style. EachCell creates missing cells first, so
			// clearing an empty range creates cells and then removes them.
			this.EachCell(cell => cell.Row.RemoveCell(cell), ErrorNo.ClearFailed);
		}

		public new void Clear(CellClearMode cellClearMode)
		{
			if (!this.IsXlsx)
			{
				base.Clear(cellClearMode);
				return;
			}
			if (cellClearMode == CellClearMode.All)
			{
				this.Clear();
				return;
			}
			if (cellClearMode == CellClearMode.Format)
			{
				// Style 0 is the workbook's default style, so Format mode resets the look while
				// keeping values.
				this.EachCell(cell => cell.CellStyle = this.book.GetCellStyleAt(0), ErrorNo.ClearFailed);
				return;
			}
			// Other modes blank the values and keep the styles.
			this.EachCell(cell => cell.SetBlank(), ErrorNo.ClearFailed);
		}

		/// <summary>セルの範囲をコピーします (cell が空ならコピーバッファに入れるだけ)</summary>
		public new void Copy(string cell)
		{
			if (!this.IsXlsx)
			{
				base.Copy(cell);
				return;
			}
			if (!this.XlsxValid()) { return; }
			// Only the first target rectangle is buffered. Further comma parts must still resolve
			// but are not copied.
			List<Rectangle> source = this.Targets(ErrorNo.CopyFailed);
			if (source == null) { return; }
			Rectangle rc = source[0];
			this.blockClip = new List<List<ICell>>();
			for (int y = rc.Y; y <= rc.Height; y++)
			{
				List<ICell> line = new List<ICell>();
				for (int x = rc.X; x <= rc.Width; x++)
				{
					// Each cell is snapshotted into the clip workbook, so later edits to the
					// source do not change what is pasted.
					line.Add(this.Snapshot(this.sheet.GetRow(y) == null ? null : this.sheet.GetRow(y).GetCell(x)));
				}
				this.blockClip.Add(line);
			}
			if (string.IsNullOrEmpty(cell)) { return; }
			Rectangle dest;
			// The destination is parsed directly, without Cell offsets or **variables. Only its
			// top-left corner is used, so the block keeps its own size.
			if (!ParseA1(cell, out dest) && !this.NameArea(cell, out dest))
			{
				this.SetXlsxError(ErrorNo.CopyFailed);
				return;
			}
			this.PasteBlock(dest.X, dest.Y);
		}

		public new void Paste()
		{
			if (!this.IsXlsx)
			{
				base.Paste();
				return;
			}
			// Pastes the last Copy block at the top-left of the current target. Here Cell offsets
			// and variables do apply.
			Rectangle? rc = this.FirstTarget();
			if (rc == null)
			{
				this.SetXlsxError(ErrorNo.PasteFailed);
				return;
			}
			this.PasteBlock(rc.Value.X, rc.Value.Y);
		}

		private void PasteBlock(int x, int y)
		{
			if (this.blockClip == null)
			{
				this.SetXlsxError(ErrorNo.PasteFailed);
				return;
			}
			// The block is placed row by row from (x, y). A null snapshot removes the destination
			// cell, so empty source positions clear their destinations.
			for (int i = 0; i < this.blockClip.Count; i++)
			{
				for (int j = 0; j < this.blockClip[i].Count; j++)
				{
					this.PutCell(this.blockClip[i][j], this.GetCell(this.sheet, x + j, y + i));
				}
			}
			this.SetXlsxError(ErrorNo.OK);
		}

		/// <summary>セルの値と書式を写しておきます (後で元が変わっても貼り付けは写した時のもの)</summary>
		private ICell Snapshot(ICell cell)
		{
			if (cell == null) { return null; }
			// The clip workbook is created on first use and kept until ReleaseBook. Every snapshot
			// goes into row 0 of its single sheet.
			if (this.clipSheet == null)
			{
				this.clipBook = new XSSFWorkbook();
				this.clipSheet = this.clipBook.CreateSheet("clip");
			}
			IRow row = this.clipSheet.GetRow(0) ?? this.clipSheet.CreateRow(0);
			// LastCellNum is -1 on an empty row, so the first snapshot lands in column 0, the next
			// in column 1, and so on.
			ICell copy = row.CreateCell(row.LastCellNum < 0 ? 0 : row.LastCellNum);
			CopyValue(cell, copy);
			// Only the style index is kept, because the clip workbook has its own style table.
			// PutCell looks that index up in the main book.
			this.clipStyles[copy] = cell.CellStyle.Index;
			return copy;
		}

		private XSSFWorkbook clipBook;
		private ISheet clipSheet;
		private Dictionary<ICell, short> clipStyles = new Dictionary<ICell, short>();

		private void PutCell(ICell from, ICell to)
		{
			if (from == null)
			{
				to.Row.RemoveCell(to);
				return;
			}
			CopyValue(from, to);
			short style;
			// The index is applied only if the current book has that many styles; otherwise the
			// destination keeps its style.
			if (this.clipStyles.TryGetValue(from, out style) && style < this.book.NumCellStyles)
			{
				to.CellStyle = this.book.GetCellStyleAt(style);
			}
		}

		private static void CopyValue(ICell from, ICell to)
		{
			// Formula text is copied unchanged, so references are not moved to match the new
			// position. A formula NPOI rejects becomes a blank cell.
			switch (from.CellType)
			{
				case CellType.Numeric: to.SetCellValue(from.NumericCellValue); break;
				case CellType.String: to.SetCellValue(from.StringCellValue); break;
				case CellType.Boolean: to.SetCellValue(from.BooleanCellValue); break;
				case CellType.Error: to.SetCellErrorValue(from.ErrorCellValue); break;
				case CellType.Formula:
					try { to.SetCellFormula(from.CellFormula); }
					catch (Exception) { to.SetBlank(); }
					break;
				default: to.SetBlank(); break;
			}
		}

		#endregion

		#region 書式

		public new int AttrNo
		{
			get
			{
				if (!this.IsXlsx) { return base.AttrNo; }
				// Returns 15 when no book, sheet or target resolves. Otherwise it returns the
				// cell's style index, the row style when the cell is absent, or 0.
				if (!this.XlsxValid()) { return 15; }
				Rectangle? rc = this.FirstTarget();
				if (rc == null) { return 15; }
				IRow row = this.sheet.GetRow(rc.Value.Y);
				ICell cell = row == null ? null : row.GetCell(rc.Value.X);
				return cell == null ? (row != null && row.RowStyle != null ? row.RowStyle.Index : 0) : cell.CellStyle.Index;
			}
			set
			{
				if (this.IsXlsx)
				{
					this.EachCell(cell => this.SetAttrNo(cell, value));
					return;
				}
				// On the xls path the current value is written again with the new attribute:
				// through Value2 when there is a value, or Str2 with null when the cell is empty.
				object cellValue = base.Value;
				if (cellValue == null)
				{
					base.Str2(null, value);
				}
				else
				{
					base.Value2(cellValue, value);
				}
			}
		}

		/// <summary>
		/// 各セルの書式を変えます (同じ元の書式と同じ変更には同じ新しい書式を使います)
		/// </summary>
		private void Restyle(string key, Action<XSSFCellStyle> change)
		{
			this.EachCell(cell =>
			{
				// A cell with style 7 and key "wrap|True" gives "7|wrap|True". The first such cell
				// creates and caches a new style, later style-7 cells reuse it, and style-3 cells
				// get their own.
				string full = cell.CellStyle.Index + "|" + key;
				short index;
				if (!this.styles.TryGetValue(full, out index))
				{
					XSSFCellStyle style = (XSSFCellStyle)this.book.CreateCellStyle();
					// The new style starts as a full copy of the cell's current style, so only
					// what change sets differs.
					style.CloneStyleFrom(cell.CellStyle);
					change(style);
					index = style.Index;
					this.styles[full] = index;
				}
				cell.CellStyle = this.book.GetCellStyleAt(index);
			});
		}

		/// <summary>書式のフォントを写して変えます</summary>
		private void Refont(string key, Action<XSSFFont> change)
		{
			this.Restyle("font|" + key, style =>
			{
				XSSFFont old = style.GetFont();
				// A new font is built rather than the shared one changed, because other styles may
				// use the same font. Only the properties listed below carry over.
				XSSFFont font = (XSSFFont)this.book.CreateFont();
				font.FontName = old.FontName;
				font.FontHeight = old.FontHeight;
				font.IsBold = old.IsBold;
				font.IsItalic = old.IsItalic;
				font.IsStrikeout = old.IsStrikeout;
				font.Underline = old.Underline;
				font.TypeOffset = old.TypeOffset;
				// An RGB font colour is kept as RGB; otherwise the indexed colour number is
				// copied.
				if (old.GetXSSFColor() != null) { font.SetColor(old.GetXSSFColor()); }
				else { font.Color = old.Color; }
				font.Charset = old.Charset;
				change(font);
				style.SetFont(font);
			});
		}

		public new string Format
		{
			set
			{
				if (!this.IsXlsx)
				{
					base.Format = value;
					return;
				}
				if (string.IsNullOrEmpty(value)) { return; }
				// The length check comes before the book check, so a format over 255 characters
				// reports InvalidParameter even with no book open.
				if (value.Length > 255)
				{
					this.SetXlsxError(ErrorNo.InvalidParameter);
					return;
				}
				// Japanese tokens become their English forms before the format is registered:
				// "[赤]#,##0" becomes "[Red]#,##0" and "G/標準" becomes "General".
				string format = value.Replace("G/標準", "General").Replace("g/標準", "General").Replace("赤", "Red").Replace("色", "Color")
					.Replace("青", "Blue").Replace("緑", "Green").Replace("黄", "Yellow").Replace("白", "White").Replace("黒", "Black")
					.Replace("水", "Cyan").Replace("紫", "Magenta");
				if (this.book == null)
				{
					this.SetXlsxError(this.NoBook);
					return;
				}
				// GetFormat registers the format string if needed and returns its number. That
				// number is also part of the style cache key.
				short number = this.book.CreateDataFormat().GetFormat(format);
				this.Restyle("format|" + number, style => style.DataFormat = number);
			}
		}

		public new string FontName
		{
			set
			{
				if (!this.IsXlsx)
				{
					base.FontName = value;
					return;
				}
				if (string.IsNullOrEmpty(value)) { return; }
				// Names over 32 characters are refused, and an empty name is ignored.
				if (value.Length > 32)
				{
					this.SetXlsxError(ErrorNo.InvalidParameter);
					return;
				}
				this.Refont("name|" + value, font => font.FontName = value);
			}
		}

		public new double FontPoint
		{
			set
			{
				if (!this.IsXlsx)
				{
					base.FontPoint = value;
					return;
				}
				// Sizes outside 1 to 409 points are refused with InvalidParameter.
				if (value < 1 || value > 409)
				{
					this.SetXlsxError(ErrorNo.InvalidParameter);
					return;
				}
				this.Refont("point|" + value, font => font.FontHeightInPoints = value);
			}
		}

		public new FontStyle FontStyle
		{
			set
			{
				if (!this.IsXlsx)
				{
					base.FontStyle = value;
					return;
				}
				this.Refont("style|" + (int)value, font =>
				{
					// Bold, italic and strikeout are each set from the flags, so a flag that is
					// left out turns that attribute off. Underline is not taken from these flags.
					font.IsBold = (value & FontStyle.Bold) != 0;
					font.IsItalic = (value & FontStyle.Italic) != 0;
					font.IsStrikeout = (value & FontStyle.Strikeout) != 0;
				});
			}
		}

		public new FontULine FontULine
		{
			set
			{
				if (!this.IsXlsx)
				{
					base.FontULine = value;
					return;
				}
				// The numeric value is passed straight to NPOI's FontUnderlineType.
				this.Refont("uline|" + (int)value, font => font.Underline = (FontUnderlineType)(int)value);
			}
		}

		/// <summary>
		/// パレット番号 (下位 24 ビット、8 から 63) の色を RGB で (0 と範囲外は自動の色で null)。
		/// xlsx のブックは色の番号を自分のパレットで読むので、番号ではなく既定のパレットの RGB を書きます
		/// </summary>
		private static XSSFColor PaletteColor(int value)
		{
			// The top byte is dropped because Pattern values carry the fill pattern there, so
			// 0x0100000A keeps palette index 10.
			int index = value & 0x00FFFFFF;
			byte[] rgb = index == 0 || index >= 64 ? null : IndexedColorRgb(index);
			return rgb == null ? null : new XSSFColor(rgb);
		}

		private static XSSFColor RgbColor(Color color)
		{
			return new XSSFColor(new byte[] { color.R, color.G, color.B });
		}

		public new Pattern Pattern
		{
			set
			{
				if (!this.IsXlsx)
				{
					base.Pattern = value;
					return;
				}
				// Bits 24 to 30 hold the fill pattern number, and anything above 18 becomes 0 (no
				// fill). 0x0100000A gives pattern 1 with palette colour 10.
				int fls = ((int)value >> 24) & 0x7F;
				if (fls > 18) { fls = 0; }
				XSSFColor color = PaletteColor((int)value);
				this.Restyle("pattern|" + (int)value, style =>
				{
					style.FillPattern = (FillPattern)fls;
					// A palette number with no colour sets the automatic foreground colour.
					if (color != null) { style.SetFillForegroundColor(color); }
					else { style.FillForegroundColor = IndexedColors.Automatic.Index; }
				});
			}
		}

		public new HorizontalAlignment HorizontalAlignment
		{
			set
			{
				if (!this.IsXlsx)
				{
					base.HorizontalAlignment = value;
					return;
				}
				// 22 gives NPOI alignment 2 with the indent unchanged; 3 gives Left with indent 3.
				int num = (int)value;
				this.Restyle("align|" + num, style =>
				{
					// 20 and above are an alignment (+ 20); below 20 a left alignment with that indent.
					style.Alignment = num >= 20 ? (NPOI.SS.UserModel.HorizontalAlignment)(num - 20) : NPOI.SS.UserModel.HorizontalAlignment.Left;
					if (num < 20) { style.Indention = (short)num; }
				});
			}
		}

		public new VerticalAlignment VerticalAlignment
		{
			set
			{
				if (!this.IsXlsx)
				{
					base.VerticalAlignment = value;
					return;
				}
				// The value is one above NPOI's number, so 1 maps to NPOI's 0.
				this.Restyle("valign|" + (int)value, style => style.VerticalAlignment = (NPOI.SS.UserModel.VerticalAlignment)((int)value - 1));
			}
		}

		public new Orientation Orientation
		{
			set
			{
				if (!this.IsXlsx)
				{
					base.Orientation = value;
					return;
				}
				int num = (int)value;
				// 101, 102 and 103 map to rotations 0xFF, 90 and -90. Other values outside -90..90
				// become 0, and values in that range are used as given.
				short rotation = (short)(num == 101 ? 0xFF : num == 102 ? 90 : num == 103 ? -90 : (num < -90 || num > 90) ? 0 : num);
				this.Restyle("rotation|" + rotation, style => style.Rotation = rotation);
			}
		}

		public new bool WrapText
		{
			set
			{
				if (!this.IsXlsx)
				{
					base.WrapText = value;
					return;
				}
				this.Restyle("wrap|" + value, style => style.WrapText = value);
			}
		}

		public new bool ShrinkToFit
		{
			set
			{
				if (!this.IsXlsx)
				{
					base.ShrinkToFit = value;
					return;
				}
				this.Restyle("shrink|" + value, style => style.ShrinkToFit = value);
			}
		}

		public new bool Locked
		{
			get
			{
				if (!this.IsXlsx) { return base.Locked; }
				ICell cell = this.FirstCell();
				// With no cell to read, the result is true.
				return cell == null || cell.CellStyle.IsLocked;
			}
			set
			{
				if (!this.IsXlsx)
				{
					base.Locked = value;
					return;
				}
				this.Restyle("locked|" + value, style => style.IsLocked = value);
			}
		}

		public new bool MergeCells
		{
			set
			{
				if (!this.IsXlsx)
				{
					base.MergeCells = value;
					return;
				}
				if (!this.XlsxValid()) { return; }
				List<Rectangle> targets = this.Targets();
				if (targets == null) { return; }
				foreach (Rectangle rc in targets)
				{
					// Every merged region that overlaps the target is removed first, walking
					// backwards so a removal does not shift indexes still to be checked. With
					// false, that is all that happens.
					for (int i = this.sheet.NumMergedRegions - 1; i >= 0; i--)
					{
						CellRangeAddress merged = this.sheet.GetMergedRegion(i);
						if (merged.FirstRow <= rc.Height && merged.LastRow >= rc.Y && merged.FirstColumn <= rc.Width && merged.LastColumn >= rc.X)
						{
							this.sheet.RemoveMergedRegion(i);
						}
					}
					// A single cell is never merged, so setting true on one cell only clears the
					// merges that overlap it.
					if (value && (rc.Width > rc.X || rc.Height > rc.Y))
					{
						this.sheet.AddMergedRegion(new CellRangeAddress(rc.Y, rc.Height, rc.X, rc.Width));
					}
				}
			}
		}

		/// <summary>セルの色 (xlColor はパレット番号、Color は RGB)</summary>
		private void XlsxColor(string which, xlColor? index, Color? rgb)
		{
			// The key holds the palette number in decimal or the ARGB value in hex, for example
			// "back|10" or "fore|FFFF0000".
			string key = which + "|" + (index.HasValue ? ((int)index.Value).ToString() : rgb.Value.ToArgb().ToString("X"));
			XSSFColor color = rgb.HasValue ? RgbColor(rgb.Value) : PaletteColor((int)index.Value);
			this.Restyle(key, style =>
			{
				// "back" sets the pattern background colour; any other which sets the foreground
				// colour, which is the colour a solid fill shows.
				if (which == "back")
				{
					if (color != null) { style.SetFillBackgroundColor(color); }
					else { style.FillBackgroundColor = IndexedColors.Automatic.Index; }
				}
				else
				{
					if (color != null) { style.SetFillForegroundColor(color); }
					else { style.FillForegroundColor = IndexedColors.Automatic.Index; }
				}
			});
		}

		private void XlsxFontColor(xlColor? index, Color? rgb)
		{
			string key = index.HasValue ? ((int)index.Value).ToString() : rgb.Value.ToArgb().ToString("X");
			this.Refont("color|" + key, font =>
			{
				// An explicit RGB takes priority over the palette number, and a palette number
				// with no colour gives the automatic colour.
				XSSFColor color = rgb.HasValue ? RgbColor(rgb.Value) : PaletteColor((int)index.Value);
				if (color != null) { font.SetColor(color); }
				else { font.Color = IndexedColors.Automatic.Index; }
			});
		}

		/// <summary>罫線 (which: top, bottom, left, right, up, down)</summary>
		private void XlsxBorder(string which, BorderStyle borderStyle, xlColor? index, Color? rgb)
		{
			NPOI.SS.UserModel.BorderStyle line = (NPOI.SS.UserModel.BorderStyle)(((int)borderStyle >> 24) & 0x0F);
			string key = "border|" + which + "|" + (int)borderStyle + "|" + (index.HasValue ? ((int)index.Value).ToString() : rgb.Value.ToArgb().ToString("X"));
			XSSFColor color = rgb.HasValue ? RgbColor(rgb.Value) : PaletteColor((int)index.Value);
			short palette = IndexedColors.Automatic.Index;
			this.Restyle(key, style =>
			{
				switch (which)
				{
					case "top":
						style.BorderTop = line;
						if (color != null) { style.SetTopBorderColor(color); } else { style.TopBorderColor = palette; }
						break;
					case "bottom":
						style.BorderBottom = line;
						if (color != null) { style.SetBottomBorderColor(color); } else { style.BottomBorderColor = palette; }
						break;
					case "left":
						style.BorderLeft = line;
						if (color != null) { style.SetLeftBorderColor(color); } else { style.LeftBorderColor = palette; }
						break;
					case "right":
						style.BorderRight = line;
						if (color != null) { style.SetRightBorderColor(color); } else { style.RightBorderColor = palette; }
						break;
					// "up" and "down" share one diagonal line style and colour per cell, so
					// setting one after the other changes the direction and replaces the first.
					default:
						style.BorderDiagonalLineStyle = line;
						style.BorderDiagonal = line == NPOI.SS.UserModel.BorderStyle.None ? BorderDiagonal.None
							: which == "up" ? BorderDiagonal.Forward : BorderDiagonal.Backward;
						if (color != null) { style.SetDiagonalBorderColor(color); } else { style.BorderDiagonalColor = palette; }
						break;
				}
			});
		}

		/// <summary>
		/// 範囲に罫線を引きます (Ltc は格子、Over/Under/Left/Right はその辺、それ以外は囲み)
		/// </summary>
		private void XlsxBox(BoxType boxType, BorderStyle borderStyle, xlColor? index, Color? rgb)
		{
			if (!this.XlsxValid()) { return; }
			List<Rectangle> targets = this.Targets();
			if (targets == null) { return; }
			bool savedPos = this.isPos;
			Rectangle savedRect = this.cellPos;
			foreach (Rectangle rc in targets)
			{
				bool all = boxType == BoxType.Ltc;
				// all is true only for Ltc. box is true for values outside 1..5, which draw the
				// outline. Otherwise only the side matching boxType is drawn.
				bool box = (int)boxType < 1 || (int)boxType > 5;
				// Outer edges are drawn as strips: top borders on the first row, bottom borders on
				// the last row, and side borders on the first and last columns.
				this.SideBorder(rc.X, rc.Y, rc.Width, rc.Y, "top", all || box || boxType == BoxType.Over, borderStyle, index, rgb);
				this.SideBorder(rc.X, rc.Height, rc.Width, rc.Height, "bottom", all || box || boxType == BoxType.Under, borderStyle, index, rgb);
				this.SideBorder(rc.X, rc.Y, rc.X, rc.Height, "left", all || box || boxType == BoxType.Left, borderStyle, index, rgb);
				this.SideBorder(rc.Width, rc.Y, rc.Width, rc.Height, "right", all || box || boxType == BoxType.Right, borderStyle, index, rgb);
				if (all)
				{
					// For the grid every cell also gets all four borders, so inner lines are set
					// on both neighbouring cells.
					this.SideBorder(rc.X, rc.Y, rc.Width, rc.Height, "top", true, borderStyle, index, rgb);
					this.SideBorder(rc.X, rc.Y, rc.Width, rc.Height, "left", true, borderStyle, index, rgb);
					this.SideBorder(rc.X, rc.Y, rc.Width, rc.Height, "bottom", true, borderStyle, index, rgb);
					this.SideBorder(rc.X, rc.Y, rc.Width, rc.Height, "right", true, borderStyle, index, rgb);
				}
			}
			// SideBorder retargets through isPos and cellPos, so the caller's selection is put
			// back for later calls.
			this.isPos = savedPos;
			this.cellPos = savedRect;
		}

		private void SideBorder(int sx, int sy, int ex, int ey, string which, bool draw, BorderStyle borderStyle, xlColor? index, Color? rgb)
		{
			if (!draw) { return; }
			this.isPos = true;
			// With isPos set, Targets reads this rectangle without Cell offsets, so each strip
			// lands exactly where it was computed.
			this.cellPos = new Rectangle(sx, sy, ex, ey);
			this.XlsxBorder(which, borderStyle, index, rgb);
		}

		#endregion

		#region 行と列

		public new double ColWidth
		{
			get
			{
				if (!this.IsXlsx) { return base.ColWidth; }
				Rectangle? rc = this.FirstTarget();
				// NPOI widths are in 1/256 of a character, so 2560 reads as 10.0. No target gives
				// 0.
				return rc == null ? 0 : this.sheet.GetColumnWidth(rc.Value.X) / 256.0;
			}
			set
			{
				if (!this.IsXlsx)
				{
					base.ColWidth = value;
					return;
				}
				if (!this.XlsxValid()) { return; }
				if (value < 0)
				{
					this.SetXlsxError(ErrorNo.InvalidParameter);
					return;
				}
				List<Rectangle> targets = this.Targets();
				if (targets == null) { return; }
				foreach (Rectangle rc in targets)
				{
					for (int x = rc.X; x <= rc.Width; x++)
					{
						// 10.5 characters become 2688 units, and every column of each target gets
						// the same width.
						this.sheet.SetColumnWidth(x, (int)(value * 256));
					}
				}
			}
		}

		public new double RowHeight
		{
			get
			{
				if (!this.IsXlsx) { return base.RowHeight; }
				Rectangle? rc = this.FirstTarget();
				if (rc == null) { return 0; }
				IRow row = this.sheet.GetRow(rc.Value.Y);
				// A row that does not exist reports the sheet's default height.
				return row == null ? this.sheet.DefaultRowHeightInPoints : row.HeightInPoints;
			}
			set
			{
				if (!this.IsXlsx)
				{
					base.RowHeight = value;
					return;
				}
				if (!this.XlsxValid()) { return; }
				if (value < 0)
				{
					this.SetXlsxError(ErrorNo.InvalidParameter);
					return;
				}
				List<Rectangle> targets = this.Targets();
				if (targets == null) { return; }
				foreach (Rectangle rc in targets)
				{
					// Missing rows are created so the height can be stored.
					for (int y = rc.Y; y <= rc.Height; y++)
					{
						(this.sheet.GetRow(y) ?? this.sheet.CreateRow(y)).HeightInPoints = (float)value;
					}
				}
			}
		}

		public new bool Break
		{
			set
			{
				if (!this.IsXlsx)
				{
					base.Break = value;
					return;
				}
				if (!this.XlsxValid()) { return; }
				Rectangle? rc = this.FirstTarget();
				if (rc == null)
				{
					this.SetXlsxError(ErrorNo.BreakFailed);
					return;
				}
				// The break goes above the cell's row, as in the xls engine.
				int row = rc.Value.Y - 1;
				// A target on row 0 has no row above it, so nothing is set and no error is raised.
				if (row < 0) { return; }
				if (value) { this.sheet.SetRowBreak(row); }
				else { this.sheet.RemoveRowBreak(row); }
			}
		}

		private bool RowArgs(int sy, int count)
		{
			if (!this.XlsxValid()) { return false; }
			if (sy < 0 || sy > maxRow)
			{
				this.SetXlsxError(ErrorNo.InvalidCell);
				return false;
			}
			// sy 1048570 with count 10 would end past the sheet's 1,048,576 rows, so it is
			// rejected.
			if (count <= 0 || sy + count > maxRow + 1)
			{
				this.SetXlsxError(ErrorNo.InvalidParameter);
				return false;
			}
			return true;
		}

		public new void RowInsert(int sy, int count)
		{
			if (!this.IsXlsx)
			{
				base.RowInsert(sy, count);
				return;
			}
			if (!this.RowArgs(sy, count)) { return; }
			// Rows are shifted only when something exists at or below sy. Everything from sy to
			// the last row moves down by count, taking its row heights with it.
			if (sy <= this.sheet.LastRowNum)
			{
				this.sheet.ShiftRows(sy, this.sheet.LastRowNum, count, true, false);
			}
			// Variable places move after the rows, so later **name targets follow their cells.
			this.ShiftVars(true, sy, count);
		}

		public new void RowDelete(int sy, int count)
		{
			if (!this.IsXlsx)
			{
				base.RowDelete(sy, count);
				return;
			}
			if (!this.RowArgs(sy, count)) { return; }
			// The deleted rows are removed first, then merged regions inside them, and then the
			// rows below are shifted up.
			for (int y = sy; y < sy + count; y++)
			{
				IRow row = this.sheet.GetRow(y);
				if (row != null) { this.sheet.RemoveRow(row); }
			}
			for (int i = this.sheet.NumMergedRegions - 1; i >= 0; i--)
			{
				CellRangeAddress merged = this.sheet.GetMergedRegion(i);
				// Only merges lying wholly inside the deleted band are dropped; merges that reach
				// outside it are kept.
				if (merged.FirstRow >= sy && merged.LastRow < sy + count) { this.sheet.RemoveMergedRegion(i); }
			}
			// Deleting rows 3 and 4 (sy 3, count 2) on a sheet ending at row 10 moves rows 5 to 10
			// up to 3 to 8.
			if (sy + count <= this.sheet.LastRowNum)
			{
				this.sheet.ShiftRows(sy + count, this.sheet.LastRowNum, -count, true, false);
			}
			this.ShiftVars(true, sy, -count);
		}

		/// <summary>行をコピーバッファに入れ、dy が -1 でなければそこに貼り付けます</summary>
		public new void RowCopy(int sy, int dy)
		{
			if (!this.IsXlsx)
			{
				base.RowCopy(sy, dy);
				return;
			}
			if (!this.XlsxValid()) { return; }
			// dy -1 only fills the buffer. Copying a row onto itself is rejected as InvalidCell.
			if (sy < 0 || sy > maxRow || ((dy < 0 || dy > maxRow) && dy != -1) || sy == dy)
			{
				this.SetXlsxError(ErrorNo.InvalidCell);
				return;
			}
			IRow row = this.sheet.GetRow(sy);
			this.rowClip = new List<KeyValuePair<int, ICell>>();
			// The height is kept only when the source row exists; -1 marks a missing row.
			this.rowClipHeight = row == null ? -1 : row.HeightInPoints;
			if (row != null)
			{
				foreach (ICell cell in row)
				{
					this.rowClip.Add(new KeyValuePair<int, ICell>(cell.ColumnIndex, this.Snapshot(cell)));
				}
			}
			if (dy != -1) { this.RowPaste(dy); }
		}

		public new void RowPaste(int dy)
		{
			if (!this.IsXlsx)
			{
				base.RowPaste(dy);
				return;
			}
			if (!this.XlsxValid()) { return; }
			if (dy < 0 || dy > maxRow)
			{
				this.SetXlsxError(ErrorNo.InvalidCell);
				return;
			}
			if (this.rowClip == null)
			{
				this.SetXlsxError(ErrorNo.PasteFailed);
				return;
			}
			IRow row = this.sheet.GetRow(dy) ?? this.sheet.CreateRow(dy);
			// A buffered height of -1 or 0 keeps the destination row's own height.
			if (this.rowClipHeight > 0) { row.HeightInPoints = this.rowClipHeight; }
			foreach (KeyValuePair<int, ICell> cell in this.rowClip)
			{
				// Only columns that had cells in the source are written, so other cells in the
				// destination row stay as they were.
				this.PutCell(cell.Value, row.GetCell(cell.Key) ?? row.CreateCell(cell.Key));
			}
		}

		/// <summary>今のシートの sy から count 行を sheetNo のシートの dy に写します (数式は行の差だけずらします)</summary>
		public new void RowCopyEx(int sheetNo, int sy, int dy, int count)
		{
			if (!this.IsXlsx)
			{
				base.RowCopyEx(sheetNo, sy, dy, count);
				return;
			}
			if (!this.XlsxValid()) { return; }
			// count is used only as the loop limit here, so zero or a negative count copies
			// nothing.
			if (sy < 0 || sy > maxRow || dy < 0 || dy > maxRow || dy + count > maxRow + 1)
			{
				this.SetXlsxError(ErrorNo.InvalidCell);
				return;
			}
			if (sheetNo < 0 || sheetNo >= this.book.NumberOfSheets)
			{
				this.SetXlsxError(ErrorNo.SheetNotFound);
				return;
			}
			XSSFSheet target = (XSSFSheet)this.book.GetSheetAt(sheetNo);
			CellCopyPolicy policy = new CellCopyPolicy();
			for (int i = 0; i < count; i++)
			{
				XSSFRow source = (XSSFRow)this.sheet.GetRow(sy + i);
				// Source rows that do not exist are skipped, so their destination rows keep their
				// content.
				if (source == null) { continue; }
				XSSFRow row = (XSSFRow)(target.GetRow(dy + i) ?? target.CreateRow(dy + i));
				row.CopyRowFrom(source, policy);
			}
			// Variables in the copied rows are found at their new places on the target sheet.
			List<KeyValuePair<string, Point>> list = this.Vars(target);
			foreach (KeyValuePair<string, Point> v in this.Vars(this.sheet))
			{
				if (v.Value.Y >= sy && v.Value.Y < sy + count)
				{
					// A variable at row 12 with sy 10 and dy 40 lands at row 42 on the target. The
					// target's cache is built first, so its own variables stay beside the copied
					// ones.
					list.Add(new KeyValuePair<string, Point>(v.Key, new Point(v.Value.X, v.Value.Y - sy + dy)));
				}
			}
		}

		private bool ColumnArgs(int sx, int count)
		{
			if (!this.XlsxValid()) { return false; }
			if (sx < 0 || sx > maxColumn)
			{
				this.SetXlsxError(ErrorNo.InvalidCell);
				return false;
			}
			// sx 16380 with count 5 would end past column 16,384, so it is rejected.
			if (count <= 0 || sx + count > maxColumn + 1)
			{
				this.SetXlsxError(ErrorNo.InvalidParameter);
				return false;
			}
			return true;
		}

		private int LastColumn()
		{
			int last = -1;
			// LastCellNum is one past the last cell, hence the -1. An empty sheet gives -1, so
			// insert and delete then skip the shift.
			foreach (IRow row in this.sheet) { last = Math.Max(last, row.LastCellNum - 1); }
			return last;
		}

		public new void ColumnInsert(int sx, int count)
		{
			if (!this.IsXlsx)
			{
				base.ColumnInsert(sx, count);
				return;
			}
			if (!this.ColumnArgs(sx, count)) { return; }
			int last = this.LastColumn();
			// Columns from sx to the last used column move right by count, and variable places
			// follow.
			if (sx <= last) { ((XSSFSheet)this.sheet).ShiftColumns(sx, last, count); }
			this.ShiftVars(false, sx, count);
		}

		public new void ColumnDelete(int sx, int count)
		{
			if (!this.IsXlsx)
			{
				base.ColumnDelete(sx, count);
				return;
			}
			if (!this.ColumnArgs(sx, count)) { return; }
			// In every row the cells of the deleted columns are removed before the columns to
			// their right shift left by count.
			foreach (IRow row in this.sheet)
			{
				for (int x = sx; x < sx + count; x++)
				{
					ICell cell = row.GetCell(x);
					if (cell != null) { row.RemoveCell(cell); }
				}
			}
			int last = this.LastColumn();
			if (sx + count <= last) { ((XSSFSheet)this.sheet).ShiftColumns(sx + count, last, -count); }
			this.ShiftVars(false, sx, -count);
		}

		public new void ColumnCopy(int sx, int dx)
		{
			if (!this.IsXlsx)
			{
				base.ColumnCopy(sx, dx);
				return;
			}
			if (!this.XlsxValid()) { return; }
			// dx -1 only fills the buffer, and copying a column onto itself is rejected.
			if (sx < 0 || sx > maxColumn || ((dx < 0 || dx > maxColumn) && dx != -1) || sx == dx)
			{
				this.SetXlsxError(ErrorNo.InvalidCell);
				return;
			}
			this.columnClip = new List<KeyValuePair<int, ICell>>();
			// The width is kept in raw 1/256 character units.
			this.columnClipWidth = (int)this.sheet.GetColumnWidth(sx);
			foreach (IRow row in this.sheet)
			{
				ICell cell = row.GetCell(sx);
				// Rows with no cell in column sx are not recorded, so ColumnPaste leaves those
				// rows untouched.
				if (cell != null) { this.columnClip.Add(new KeyValuePair<int, ICell>(row.RowNum, this.Snapshot(cell))); }
			}
			if (dx != -1) { this.ColumnPaste(dx); }
		}

		public new void ColumnPaste(int dx)
		{
			if (!this.IsXlsx)
			{
				base.ColumnPaste(dx);
				return;
			}
			if (!this.XlsxValid()) { return; }
			if (dx < 0 || dx > maxColumn)
			{
				this.SetXlsxError(ErrorNo.InvalidCell);
				return;
			}
			if (this.columnClip == null)
			{
				this.SetXlsxError(ErrorNo.PasteFailed);
				return;
			}
			// The destination always gets the buffered width, even when the source had the default
			// width.
			this.sheet.SetColumnWidth(dx, this.columnClipWidth);
			foreach (KeyValuePair<int, ICell> cell in this.columnClip)
			{
				this.PutCell(cell.Value, this.GetCell(this.sheet, dx, cell.Key));
			}
		}

		#endregion

		#region ページ設定

		public new void SetPrintCenter(int center)
		{
			if (!this.IsXlsx)
			{
				base.SetPrintCenter(center);
				return;
			}
			if (!this.XlsxValid()) { return; }
			// Bits only switch centring on; a 0 bit leaves the current setting, so centring cannot
			// be turned off this way.
			if ((center & 1) != 0) { this.sheet.HorizontallyCenter = true; }
			if ((center & 2) != 0) { this.sheet.VerticallyCenter = true; }
		}

		/// <summary>印刷の設定 (true はそのまま、false は消します。order は 1 が左から右)</summary>
		public new void SetSheetMode(bool gridline, bool blackWhite, bool draft, bool headNo, int comment, int order)
		{
			if (!this.IsXlsx)
			{
				base.SetSheetMode(gridline, blackWhite, draft, headNo, comment, order);
				return;
			}
			if (!this.XlsxValid()) { return; }
			// Each flag can only clear its setting, and true leaves the template's value. order -2
			// leaves page order alone, 1 sets LeftToRight, and any other value clears it.
			if (!gridline) { this.sheet.IsPrintGridlines = false; }
			if (!blackWhite) { this.sheet.PrintSetup.NoColor = false; }
			if (!draft) { this.sheet.PrintSetup.Draft = false; }
			if (!headNo) { this.sheet.IsPrintRowAndColumnHeadings = false; }
			if (order != -2) { this.sheet.PrintSetup.LeftToRight = order == 1; }
		}

		/// <summary>余白 (mm。負の値は既定の 20, 20, 25, 25, 13, 13)</summary>
		public new void SetMargin2(int left, int right, int top, int bottom, int header, int footer)
		{
			if (!this.IsXlsx)
			{
				base.SetMargin2(left, right, top, bottom, header, footer);
				return;
			}
			if (!this.XlsxValid()) { return; }
			if (left > 1000 || right > 1000 || top > 1000 || bottom > 1000)
			{
				this.SetXlsxError(ErrorNo.InvalidParameter);
				return;
			}
			// Millimetres become the inches NPOI stores, so 20 mm gives about 0.787 in. Only left,
			// right, top and bottom are limited to 1000.
			this.sheet.SetMargin(MarginType.LeftMargin, (left < 0 ? 20 : left) / 25.4);
			this.sheet.SetMargin(MarginType.RightMargin, (right < 0 ? 20 : right) / 25.4);
			this.sheet.SetMargin(MarginType.TopMargin, (top < 0 ? 25 : top) / 25.4);
			this.sheet.SetMargin(MarginType.BottomMargin, (bottom < 0 ? 25 : bottom) / 25.4);
			this.sheet.SetMargin(MarginType.HeaderMargin, (header < 0 ? 13 : header) / 25.4);
			this.sheet.SetMargin(MarginType.FooterMargin, (footer < 0 ? 13 : footer) / 25.4);
		}

		/// <summary>向き (0 横、2 縦)、倍率、用紙、開始ページ (-2 はそのまま)</summary>
		public new void SetPageMode2(int orientation, int scale, int paperSize, int pageStart)
		{
			if (!this.IsXlsx)
			{
				base.SetPageMode2(orientation, scale, paperSize, pageStart);
				return;
			}
			if (!this.XlsxValid()) { return; }
			IPrintSetup setup = this.sheet.PrintSetup;
			// orientation 0 sets landscape, and any other value except -2 sets portrait.
			if (orientation != -2) { setup.Landscape = orientation == 0; }
			// Scales outside 10 to 400 become 100: 5 becomes 100 and 150 stays.
			if (scale != -2) { setup.Scale = (short)((scale < 10 || scale > 400) ? 100 : scale); }
			if (paperSize != -2) { setup.PaperSize = (short)paperSize; }
			if (pageStart != -2)
			{
				// A negative start page becomes 1, and the custom start-page flag is on only when
				// the start is not 1.
				setup.PageStart = (short)(pageStart < 0 ? 1 : pageStart);
				setup.UsePage = setup.PageStart != 1;
			}
		}

		/// <summary>用紙の大きさ (mm) を一番近い定型の用紙にします (xlsx は用紙を番号でしか持てません)</summary>
		public new void SetPaperSize(double height, double width, string paperName, string printerName)
		{
			if (!this.IsXlsx)
			{
				base.SetPaperSize(height, width, paperName, printerName);
				return;
			}
			if (!this.XlsxValid()) { return; }
			// A4 (9) is the result if the table yields nothing closer. paperName and printerName
			// are not used here.
			int best = 9;
			double nearest = double.MaxValue;
			double small = Math.Min(width, height), large = Math.Max(width, height);
			foreach (KeyValuePair<int, Size> paper in Document.paperSizes)
			{
				// Table sizes are divided by 10 to compare in millimetres. The distance adds the
				// differences of the short and long sides, so input orientation does not matter:
				// an entry of 2100 by 2970 would match 297 by 210 with distance 0.
				double distance = Math.Abs(paper.Value.Width / 10.0 - small) + Math.Abs(paper.Value.Height / 10.0 - large);
				if (distance < nearest)
				{
					nearest = distance;
					best = paper.Key;
				}
			}
			this.sheet.PrintSetup.PaperSize = (short)best;
		}

		public new void PrintArea(int sx, int sy, int ex, int ey)
		{
			if (!this.IsXlsx)
			{
				base.PrintArea(sx, sy, ex, ey);
				return;
			}
			if (!this.XlsxValid()) { return; }
			// Corners are put in order, and columns and rows are zero-based.
			this.book.SetPrintArea(this.book.GetSheetIndex(this.sheet), Math.Min(sx, ex), Math.Max(sx, ex), Math.Min(sy, ey), Math.Max(sy, ey));
		}

		public new void PrintTitle(int sy, int ey, int sx, int ex)
		{
			if (!this.IsXlsx)
			{
				base.PrintTitle(sy, ey, sx, ex);
				return;
			}
			if (!this.XlsxValid()) { return; }
			if (sx == -1 && sy == -1 && ex == -1 && ey == -1)
			{
				this.SetXlsxError(ErrorNo.InvalidCell);
				return;
			}
			if (sy != -1 || ey != -1)
			{
				// A missing end takes the start and a missing start takes the end, so
				// PrintTitle(2, -1, -1, -1) repeats row 2 only.
				this.sheet.RepeatingRows = new CellRangeAddress(sy == -1 ? ey : sy, ey == -1 ? sy : ey, -1, -1);
			}
			if (sx != -1 || ex != -1)
			{
				this.sheet.RepeatingColumns = new CellRangeAddress(-1, -1, sx == -1 ? ex : sx, ex == -1 ? sx : ex);
			}
		}

		public new void Header(string left, string center, string right)
		{
			if (!this.IsXlsx)
			{
				base.Header(left, center, right);
				return;
			}
			if (!this.XlsxValid()) { return; }
			// CRLF becomes LF, and a null section becomes empty.
			this.sheet.Header.Left = (left ?? "").Replace("\r\n", "\n");
			this.sheet.Header.Center = (center ?? "").Replace("\r\n", "\n");
			this.sheet.Header.Right = (right ?? "").Replace("\r\n", "\n");
		}

		public new void Footer(string left, string center, string right)
		{
			if (!this.IsXlsx)
			{
				base.Footer(left, center, right);
				return;
			}
			if (!this.XlsxValid()) { return; }
			// Same handling as Header, applied to the footer sections.
			this.sheet.Footer.Left = (left ?? "").Replace("\r\n", "\n");
			this.sheet.Footer.Center = (center ?? "").Replace("\r\n", "\n");
			this.sheet.Footer.Right = (right ?? "").Replace("\r\n", "\n");
		}

		#endregion

		#region 図形

		/// <summary>
		/// 図形を置くシートと位置 (xls と同じく、セルの範囲から始まり、ピクセルのオフセットと幅・高さで決めます)
		/// </summary>
		private XSSFClientAnchor XlsxAnchor(int sx, int sy, int ex, int ey, int w, int h, int rowOffset, int sheetNo, out XSSFSheet target)
		{
			target = null;
			if (this.book == null)
			{
				this.SetXlsxError(this.NoBook);
				return null;
			}
			// Sheet 0 and out-of-range numbers fall back to the current sheet.
			target = (XSSFSheet)(sheetNo > 0 && sheetNo < this.book.NumberOfSheets ? this.book.GetSheetAt(sheetNo) : this.sheet);
			// target can be null only when the current sheet is null.
			if (target == null)
			{
				this.SetXlsxError(ErrorNo.SheetNotFound);
				return null;
			}
			this.SetXlsxError(ErrorNo.OK);
			// The position starts from the first target of the current selection, measured with
			// the column widths and row heights of the target sheet, which may differ from the
			// current one.
			List<Rectangle> targets = this.Targets();
			if (targets == null)
			{
				this.SetXlsxError(ErrorNo.InvalidCell);
				return null;
			}
			Rectangle rc = targets[0];
			XSSFSheet xlsxSheet = target;
			Func<int, double> colWidth = x => xlsxSheet.GetColumnWidthInPixels(x);
			// Row heights go from points to pixels at 96 DPI, so 15 pt is 20 px.
			Func<int, double> rowHeight = y => (xlsxSheet.GetRow(y) == null ? xlsxSheet.DefaultRowHeightInPoints : xlsxSheet.GetRow(y).HeightInPoints) * 96.0 / 72;
			int col1, col2, row1, row2;
			double dx1, dx2, dy1, dy2;
			// sx and sy are pixel offsets from the start cell and may run across cells. A 30 px
			// offset over 64 px columns stays in the first column at 30 px.
			Walk(colWidth, rc.X, Math.Max(sx, 0), out col1, out dx1);
			Walk(rowHeight, rc.Y, Math.Max(sy, 0), out row1, out dy1);
			// The end is chosen in this order: a width w measured from the start point; ex as an
			// offset from the range's last column; or the right edge of that column.
			if (w != -1) { Walk(colWidth, col1, dx1 + w, out col2, out dx2); }
			else if (ex != -1) { Walk(colWidth, rc.Width, ex, out col2, out dx2); }
			else
			{
				col2 = rc.Width;
				dx2 = colWidth(col2);
			}
			if (h != -1) { Walk(rowHeight, row1, dy1 + h, out row2, out dy2); }
			else if (ey != -1) { Walk(rowHeight, rc.Height, ey, out row2, out dy2); }
			else
			{
				row2 = rc.Height;
				dy2 = rowHeight(row2);
			}
			// 9525 EMU make one pixel at 96 DPI. rowOffset shifts both anchor rows without
			// changing the offsets.
			const int emu = 9525;
			return new XSSFClientAnchor((int)(dx1 * emu), (int)(dy1 * emu), (int)(dx2 * emu), (int)(dy2 * emu),
				col1, row1 + rowOffset, col2, row2 + rowOffset);
		}

		/// <summary>start の列 (行) から length ピクセル進んだ列 (行) とその中の位置</summary>
		private static void Walk(Func<int, double> size, int start, double length, out int index, out double offset)
		{
			index = start;
			// With 64 px columns, start 0 and length 150 end at index 2 with offset 22. The walk
			// stops at any column or row of zero size and puts the remaining length inside it.
			while (length > size(index) && size(index) > 0)
			{
				length -= size(index);
				index++;
			}
			offset = length;
		}

		/// <summary>描画の色 (0 は既定、0x08 で始まる値や 64 未満はパレット番号、それ以外は RGB)</summary>
		private Color? DrawColor(uint value)
		{
			if (value == 0) { return null; }
			// 0x0800000A is palette 10 and 12 is palette 12. Other values are read from their low
			// 24 bits by Color.FromArgb, so 0x00FF0000 has red 255.
			int index = (value >> 24) == 0x08 || value < 64 ? (int)(value & 0x00FFFFFF) : -1;
			if (index < 0) { return Color.FromArgb((int)(value & 0x00FFFFFF)); }
			byte[] rgb = IndexedColorRgb(index);
			return rgb == null ? (Color?)null : Color.FromArgb(rgb[0], rgb[1], rgb[2]);
		}

		private static byte[] IndexedColorRgb(int index)
		{
			NPOI.HSSF.Util.HSSFColor color;
			// Looks the index up in HSSF's built-in palette; an index not in that table gives
			// null.
			return NPOI.HSSF.Util.HSSFColor.GetIndexHash().TryGetValue(index, out color) ? color.GetTriplet() : null;
		}

		private void LineLook(XSSFShape shape, bool fill)
		{
			Color line = this.DrawColor(this.drawValue.lineColor) ?? Color.Black;
			// A LineStyle.None dash hides the line. Otherwise colour and width are set, with width
			// converted from EMU at 12700 per point (9525 gives 0.75 pt), and a non-zero dash is
			// used as NPOI's LineStyle.
			if (this.drawValue.lineDash == (ushort)JalvoRia.VBReport8.LineStyle.None)
			{
				shape.LineStyle = NPOI.SS.UserModel.LineStyle.None;
			}
			else
			{
				shape.SetLineStyleColor(line.R, line.G, line.B);
				shape.LineWidth = this.drawValue.lineWeight / 12700.0;
				if (this.drawValue.lineDash != 0) { shape.LineStyle = (NPOI.SS.UserModel.LineStyle)this.drawValue.lineDash; }
			}
			if (!fill) { return; }
			// isNoFill wins over a fill colour; with no colour given, the fill is white.
			if (this.drawValue.isNoFill)
			{
				shape.IsNoFill = true;
				return;
			}
			Color back = this.DrawColor(this.drawValue.fillColor) ?? Color.White;
			shape.SetFillColor(back.R, back.G, back.B);
		}

		private void XlsxAddImage(string fileName, int sxoff, int syoff, int exoff, int eyoff, int width, int height, int rowOffset, int sheetNo)
		{
			if (string.IsNullOrEmpty(fileName)) { return; }
			if (this.book == null)
			{
				this.SetXlsxError(this.NoBook);
				return;
			}
			// The file is checked before the anchor, so a missing file reports FileNotFound even
			// when the target cell is invalid.
			if (!File.Exists(fileName))
			{
				this.SetXlsxError(ErrorNo.FileNotFound);
				return;
			}
			XSSFSheet target;
			XSSFClientAnchor anchor = this.XlsxAnchor(sxoff, syoff, exoff, eyoff, width, height, rowOffset, sheetNo, out target);
			if (anchor == null) { return; }
			byte[] data = File.ReadAllBytes(fileName);
			PictureType type;
			// The picture type comes from the extension. Other extensions are decoded by
			// System.Drawing and stored as PNG, and a file it cannot decode is InvalidData.
			switch (Path.GetExtension(fileName).ToLowerInvariant())
			{
				case ".png": type = PictureType.PNG; break;
				case ".jpg": case ".jpeg": type = PictureType.JPEG; break;
				case ".emf": type = PictureType.EMF; break;
				case ".wmf": type = PictureType.WMF; break;
				case ".gif": type = PictureType.GIF; break;
				default:
					// Other pictures (BMP and the rest) go in as PNG.
					try
					{
						using (Image image = Image.FromFile(fileName))
						using (MemoryStream png = new MemoryStream())
						{
							image.Save(png, System.Drawing.Imaging.ImageFormat.Png);
							data = png.ToArray();
						}
					}
					catch (Exception)
					{
						this.SetXlsxError(ErrorNo.InvalidData);
						return;
					}
					type = PictureType.PNG;
					break;
			}
			// The picture data is stored in the workbook and anchored on the sheet that XlsxAnchor
			// chose, which is not always the current sheet.
			int picture = this.book.AddPicture(data, type);
			((XSSFDrawing)target.CreateDrawingPatriarch()).CreatePicture(anchor, picture);
		}

		/// <summary>xls の図形の番号を DrawingML の図形にします</summary>
		private static int ShapeOf(int shapeType)
		{
			switch (shapeType)
			{
				case 1: return (int)ShapeTypes.Rectangle;
				case 2: return (int)ShapeTypes.RoundedRectangle;
				case 3: return (int)ShapeTypes.Ellipse;
				case 4: return (int)ShapeTypes.Diamond;
				case 5: return (int)ShapeTypes.Triangle;
				case 6: return (int)ShapeTypes.RightTriangle;
				case 7: return (int)ShapeTypes.Parallelogram;
				case 8: return (int)ShapeTypes.Trapezoid;
				case 9: return (int)ShapeTypes.Hexagon;
				case 10: return (int)ShapeTypes.Octagon;
				case 11: return (int)ShapeTypes.Plus;
				case 12: return (int)ShapeTypes.Star5;
				case 13: return (int)ShapeTypes.RightArrow;
				case 20: return (int)ShapeTypes.Line;
				// Unknown numbers become a rectangle. OfficeShape maps the types back.
				default: return (int)ShapeTypes.Rectangle;
			}
		}

		private XSSFSimpleShape XlsxShape(int shapeType, int sxoff, int syoff, int exoff, int eyoff, int width, int height, int rowOffset, int sheetNo, bool textBox)
		{
			if (this.book == null)
			{
				this.SetXlsxError(this.NoBook);
				return null;
			}
			if (shapeType < 0)
			{
				this.SetXlsxError(ErrorNo.InvalidParameter);
				return null;
			}
			XSSFSheet target;
			XSSFClientAnchor anchor = this.XlsxAnchor(sxoff, syoff, exoff, eyoff, width, height, rowOffset, sheetNo, out target);
			if (anchor == null) { return null; }
			XSSFDrawing drawing = (XSSFDrawing)target.CreateDrawingPatriarch();
			// Text boxes keep NPOI's text box shape, and other shapes take their type from
			// ShapeOf.
			XSSFSimpleShape shape = textBox ? drawing.CreateTextbox(anchor) : drawing.CreateSimpleShape(anchor);
			if (!textBox) { shape.ShapeType = ShapeOf(shapeType); }
			return shape;
		}

		private void XlsxAddLine(int shapeType, int sxoff, int syoff, int exoff, int eyoff, int width, int height, int rowOffset, int sheetNo)
		{
			// The shape is always created as type 20 whatever shapeType holds. A negative
			// shapeType returns before any line look is applied.
			XSSFSimpleShape shape = this.XlsxShape(20, sxoff, syoff, exoff, eyoff, width, height, rowOffset, sheetNo, false);
			if (shape == null) { return; }
			if (shapeType < 0) { return; }
			this.LineLook(shape, false);
			CT_LineProperties line = shape.GetCTShape().spPr.ln;
			if (line == null) { return; }
			// 0xFFFF and 0 both mean no arrow. Other values are cast to DrawingML line-end types
			// for the start (head) and end (tail).
			if (this.drawValue.arrowStyleS != 0xFFFF && this.drawValue.arrowStyleS != 0)
			{
				line.headEnd = new CT_LineEndProperties { type = (ST_LineEndType)this.drawValue.arrowStyleS };
			}
			if (this.drawValue.arrowStyleE != 0xFFFF && this.drawValue.arrowStyleE != 0)
			{
				line.tailEnd = new CT_LineEndProperties { type = (ST_LineEndType)this.drawValue.arrowStyleE };
			}
		}

		private void XlsxAddShape(int shapeType, int sxoff, int syoff, int exoff, int eyoff, int width, int height, int rowOffset, int sheetNo)
		{
			XSSFSimpleShape shape = this.XlsxShape(shapeType, sxoff, syoff, exoff, eyoff, width, height, rowOffset, sheetNo, false);
			if (shape != null) { this.LineLook(shape, true); }
		}

		private void XlsxAddTextBox(int shapeType, string text, int sxoff, int syoff, int exoff, int eyoff, int width, int height, int rowOffset, int sheetNo)
		{
			XSSFSimpleShape shape = this.XlsxShape(shapeType, sxoff, syoff, exoff, eyoff, width, height, rowOffset, sheetNo, true);
			if (shape == null) { return; }
			this.LineLook(shape, true);
			if (string.IsNullOrEmpty(text)) { return; }
			XSSFFont font = (XSSFFont)this.book.CreateFont();
			if (!string.IsNullOrEmpty(this.drawValue.fontName)) { font.FontName = this.drawValue.fontName; }
			// fontPoint is in hundredths of a point, so 1050 gives 10.5 pt.
			if (this.drawValue.fontPoint > 0) { font.FontHeightInPoints = this.drawValue.fontPoint / 100.0; }
			// Style bits: 1 is bold, 2 is italic and 8 is strikeout.
			font.IsBold = (this.drawValue.fontStyle & 1) != 0;
			font.IsItalic = (this.drawValue.fontStyle & 2) != 0;
			font.IsStrikeout = (this.drawValue.fontStyle & 8) != 0;
			if (this.drawValue.fontULine > 0) { font.Underline = (FontUnderlineType)this.drawValue.fontULine; }
			// A negative colour keeps the default. The 0x08000000 tag makes DrawColor read the
			// value as a palette number.
			Color? color = this.drawValue.fontColor < 0 ? null : this.DrawColor((uint)this.drawValue.fontColor | 0x08000000);
			if (color.HasValue) { font.SetColor(new XSSFColor(new byte[] { color.Value.R, color.Value.G, color.Value.B })); }
			XSSFRichTextString rich = new XSSFRichTextString(text);
			rich.ApplyFont(font);
			shape.SetText(rich);
			// The anchor's low bits are the vertical place (1 top, 2 middle, 3 bottom); 0x10 centres across.
			int anchor = this.drawValue.textAnchor;
			shape.VerticalAlignment = (anchor & 0x0F) == 2 ? NPOI.SS.UserModel.VerticalAlignment.Center
				: (anchor & 0x0F) == 3 ? NPOI.SS.UserModel.VerticalAlignment.Bottom : NPOI.SS.UserModel.VerticalAlignment.Top;
			// 0xFFFF takes the alignment from the anchor: 2 (centre) when bit 0x10 is set, else 1
			// (left). Values 2, 3, 4 and 7 map to centre, right, justify and distributed, and
			// anything else to left.
			int align = this.drawValue.textAlign == 0xFFFF ? ((anchor & 0x10) != 0 ? 2 : 1) : this.drawValue.textAlign;
			foreach (XSSFTextParagraph paragraph in shape.TextParagraphs)
			{
				paragraph.TextAlign = align == 2 ? NPOI.XSSF.UserModel.TextAlign.CENTER : align == 3 ? NPOI.XSSF.UserModel.TextAlign.RIGHT : align == 4 ? NPOI.XSSF.UserModel.TextAlign.JUSTIFY : align == 7 ? NPOI.XSSF.UserModel.TextAlign.DIST : NPOI.XSSF.UserModel.TextAlign.LEFT;
			}
			// Values 1, 2 and 3 select stacked, vertical and vertical-270 text; any other value
			// keeps horizontal text.
			if (this.drawValue.textVertical == 1) { shape.TextDirection = TextDirection.STACKED; }
			else if (this.drawValue.textVertical == 2) { shape.TextDirection = TextDirection.VERTICAL; }
			else if (this.drawValue.textVertical == 3) { shape.TextDirection = TextDirection.VERTICAL_270; }
		}

		#endregion
		#region 帳票のページの読み出し (Document.Read が呼びます)

		/// <summary>エラー値を戻します (Document.Read の読み出しの後)</summary>
		internal new void SetError(ErrorNo err)
		{
			// The error goes to whichever engine is active, so ErrorNo reads it back.
			if (this.IsXlsx) { this.SetXlsxError(err); }
			else { base.SetError(err); }
		}

		/// <summary>ページ設定 (pageStart: シートの先頭ページ番号、シートが決めていない時は 0)</summary>
		internal new void GetPageMode2(ref int paperSize, ref int scale, ref int orientation, ref int resolution, ref int pageStart)
		{
			if (!this.IsXlsx)
			{
				base.GetPageMode2(ref paperSize, ref scale, ref orientation, ref resolution, ref pageStart);
				return;
			}
			if (!this.XlsxValid()) { return; }
			IPrintSetup setup = this.sheet.PrintSetup;
			// A sheet without page setup prints on A4, as a new xls book does.
			paperSize = ((XSSFSheet)this.sheet).GetCTWorksheet().IsSetPageSetup() && setup.PaperSize > 0 ? setup.PaperSize : 9;
			// A scale of 0 reads as 100. orientation is 0 for landscape and 2 for portrait, the
			// same codes SetPageMode2 takes, and resolution is always 0.
			scale = setup.Scale > 0 ? setup.Scale : 100;
			orientation = setup.Landscape ? 0 : 2;
			resolution = 0;
			// pageStart is 0 unless the sheet uses its own first page number.
			pageStart = setup.UsePage ? setup.PageStart : 0;
		}

		public new void GetSheetMode(ref int order, ref int center)
		{
			if (!this.IsXlsx)
			{
				base.GetSheetMode(ref order, ref center);
				return;
			}
			if (!this.XlsxValid()) { return; }
			order = this.sheet.PrintSetup.LeftToRight ? 1 : 0;
			// Horizontal centring is bit 1 and vertical is bit 2, the same bits SetPrintCenter
			// reads.
			center = (this.sheet.HorizontallyCenter ? 1 : 0) | (this.sheet.VerticallyCenter ? 2 : 0);
		}

		/// <summary>用紙の大きさ (0.1 mm。xlsx は用紙の番号だけなので、その番号の大きさ。表に無い番号は 0)</summary>
		public new void GetPaperSize(ref int height, ref int width, ref string paperName)
		{
			if (!this.IsXlsx)
			{
				base.GetPaperSize(ref height, ref width, ref paperName);
				return;
			}
			int paperSize = 0, scale = 0, orientation = 0, resolution = 0, pageStart = 0;
			this.GetPageMode2(ref paperSize, ref scale, ref orientation, ref resolution, ref pageStart);
			Size size;
			// TryGetValue leaves size at 0 by 0 for an unknown number. With no valid book,
			// paperSize stays 0 and the same happens. paperName is not set.
			Document.paperSizes.TryGetValue(paperSize, out size);
			height = size.Height;
			width = size.Width;
		}

		/// <summary>余白 (mm。X 左、Y 上、Width 右、Height 下)</summary>
		public new void GetMargin(ref Rectangle margin, ref short header, ref short footer)
		{
			if (!this.IsXlsx)
			{
				base.GetMargin(ref margin, ref header, ref footer);
				return;
			}
			if (!this.XlsxValid()) { return; }
			// Inches become whole millimetres, rounded, so 0.75 in gives 19 mm.
			Func<MarginType, int> marginMm = type => (int)Math.Round(this.sheet.GetMargin(type) * 25.4);
			margin = new Rectangle(marginMm(MarginType.LeftMargin), marginMm(MarginType.TopMargin), marginMm(MarginType.RightMargin), marginMm(MarginType.BottomMargin));
			header = (short)marginMm(MarginType.HeaderMargin);
			footer = (short)marginMm(MarginType.FooterMargin);
		}

		/// <summary>ヘッダーとフッター (Excel の &amp;L &amp;C &amp;R の形)</summary>
		public new void GetHeaderFooter(ref string header, ref string footer)
		{
			if (!this.IsXlsx)
			{
				base.GetHeaderFooter(ref header, ref footer);
				return;
			}
			if (!this.XlsxValid()) { return; }
			// Only non-empty sections are output, so left "A" and right "B" give "&LA&RB".
			Func<IHeaderFooter, string> raw = part => (part.Left.Length > 0 ? "&L" + part.Left : "")
				+ (part.Center.Length > 0 ? "&C" + part.Center : "") + (part.Right.Length > 0 ? "&R" + part.Right : "");
			header = raw(this.sheet.Header);
			footer = raw(this.sheet.Footer);
		}

		/// <summary>書式、表示形式、フォントの数 (フォントの番号は xls と同じく 4 を飛ばします)</summary>
		public new void GetAttrCount(ref int attr, ref int format, ref int font)
		{
			if (!this.IsXlsx)
			{
				base.GetAttrCount(ref attr, ref format, ref font);
				return;
			}
			if (this.book == null) { return; }
			attr = this.book.NumCellStyles;
			// These are NPOI's own counts; the font count does not include the skipped number 4.
			format = this.book.GetStylesSource().GetNumberFormats().Count;
			font = this.book.NumberOfFonts;
		}

		private static short FontNo(int index)
		{
			// Indexes 0 to 3 stay, and 4 and above add one, so NPOI font 4 is reported as 5.
			return (short)(index < 4 ? index : index + 1);
		}

		public new void GetFontInfo(int fntNo, ref string fontName, ref double fontPoint, ref int fontColor, ref int fontStyle, ref int fontULine)
		{
			if (!this.IsXlsx)
			{
				base.GetFontInfo(fntNo, ref fontName, ref fontPoint, ref fontColor, ref fontStyle, ref fontULine);
				return;
			}
			if (this.book == null) { return; }
			// Reverses FontNo, so 5 becomes index 4. The number 4 itself maps to index 3, and
			// out-of-range numbers read font 0.
			int index = fntNo < 4 ? fntNo : fntNo - 1;
			if (index < 0 || index >= this.book.NumberOfFonts) { index = 0; }
			XSSFFont font = (XSSFFont)this.book.GetFontAt((short)index);
			fontName = font.FontName;
			fontPoint = font.FontHeightInPoints;
			// RGB colours are turned into palette numbers by PaletteOf. Indexed colours 1 to 63
			// pass through, and anything else becomes 64 (automatic).
			fontColor = font.GetXSSFColor() != null ? this.PaletteOf(font.GetXSSFColor()) : (font.Color > 0 && font.Color < 64 ? font.Color : 64);
			// Any underline sets the Underline flag in fontStyle as well as the kind in fontULine.
			fontStyle = (int)((font.IsBold ? FontStyle.Bold : 0) | (font.IsItalic ? FontStyle.Italic : 0)
				| (font.Underline != FontUnderlineType.None ? FontStyle.Underline : 0) | (font.IsStrikeout ? FontStyle.Strikeout : 0));
			fontULine = (int)font.Underline;
		}

		private Color[] palette;

		/// <summary>既定のパレット (0 から 63。xlsx の色はこの一番近い色の番号で読みます)</summary>
		public new Color[] GetPalette()
		{
			if (!this.IsXlsx) { return base.GetPalette(); }
			if (this.palette == null)
			{
				// Entries 0 to 7 are fixed basic colours. Entries 8 to 63 come from HSSF's indexed
				// table, or Black where it has none.
				Color[] basic = { Color.Black, Color.White, Color.Red, Color.Lime, Color.Blue, Color.Yellow, Color.Magenta, Color.Cyan };
				this.palette = new Color[64];
				for (int i = 0; i < 64; i++)
				{
					byte[] rgb = IndexedColorRgb(i);
					this.palette[i] = i < 8 ? basic[i] : rgb == null ? Color.Black : Color.FromArgb(rgb[0], rgb[1], rgb[2]);
				}
			}
			// A copy is returned, so callers cannot change the cached palette that PaletteOf
			// extends.
			return (Color[])this.palette.Clone();
		}

		private Dictionary<int, short> paletteSlots = new Dictionary<int, short>();

		/// <summary>
		/// 色のパレットでの番号 (自動は 64)。既定のパレットに無い RGB は、xls のブックがパレットを
		/// 変えるのと同じく、63 番から順にその色に置き換えた番号です (空きが無くなれば一番近い色)
		/// </summary>
		private short PaletteOf(XSSFColor color)
		{
			if (color == null || color.IsAuto) { return 64; }
			byte[] rgb = color.RGB;
			// A colour with no RGB falls back to its indexed number when it is 1 to 63, else 64.
			if (rgb == null) { return (short)(color.Indexed > 0 && color.Indexed < 64 ? color.Indexed : 64); }
			// Makes sure the palette exists before it is read or extended below.
			this.GetPalette();
			int key = rgb[0] << 16 | rgb[1] << 8 | rgb[2];
			short slot;
			if (this.paletteSlots.TryGetValue(key, out slot)) { return slot; }
			Color wanted = Color.FromArgb(rgb[0], rgb[1], rgb[2]);
			// found is the palette index that ToXlColor returns for the colour.
			int found = (int)this.ToXlColor(wanted);
			// free is 63 minus the number of distinct RGB values already looked up, whether they
			// matched or not. An unmatched colour first takes slot 63; after a matched colour is
			// also recorded, the next unmatched one takes 61.
			int free = 63 - this.paletteSlots.Count;
			// An exact palette match keeps its own index. Once free would drop below 8,
			// ToXlColor's index is used instead.
			if (this.palette[found].ToArgb() != wanted.ToArgb() && free >= 8)
			{
				this.palette[free] = wanted;
				found = free;
			}
			// Results are cached per RGB value, so within one book the same colour always gets the
			// same number.
			this.paletteSlots[key] = (short)found;
			return (short)found;
		}

		public new void GetAttr(int xfno, ref CellAttrInfo attr)
		{
			if (!this.IsXlsx)
			{
				base.GetAttr(xfno, ref attr);
				return;
			}
			if (this.book == null || xfno < 0 || xfno >= this.book.NumCellStyles) { return; }
			XSSFCellStyle style = (XSSFCellStyle)this.book.GetCellStyleAt(xfno);
			// Font numbers go through FontNo, so ifnt matches GetFontInfo's numbering.
			attr.ifnt = FontNo(style.FontIndex);
			attr.ifmt = style.DataFormat;
			attr.alc = (short)style.Alignment;
			attr.fWrap = (short)(style.WrapText ? 1 : 0);
			attr.alcV = (short)style.VerticalAlignment;
			// Negative rotations are stored above 90, so -45 becomes 135. Non-negative values pass
			// through.
			attr.trot = style.Rotation < 0 ? (short)(90 - style.Rotation) : style.Rotation;
			attr.cIndent = style.Indention;
			attr.fShrinkToFit = (short)(style.ShrinkToFit ? 1 : 0);
			attr.dgTop = (short)style.BorderTop;
			attr.dgBottom = (short)style.BorderBottom;
			attr.dgLeft = (short)style.BorderLeft;
			attr.dgRight = (short)style.BorderRight;
			attr.dgDiag = (short)style.BorderDiagonalLineStyle;
			attr.grbitDiag = (short)style.BorderDiagonal;
			// Border and fill colours become palette numbers, with 64 for automatic.
			attr.icvTop = this.PaletteOf(style.TopBorderXSSFColor);
			attr.icvBottom = this.PaletteOf(style.BottomBorderXSSFColor);
			attr.icvLeft = this.PaletteOf(style.LeftBorderXSSFColor);
			attr.icvRight = this.PaletteOf(style.RightBorderXSSFColor);
			attr.icvDiag = this.PaletteOf(style.DiagonalBorderXSSFColor);
			attr.fls = (short)style.FillPattern;
			attr.icvFore = this.PaletteOf(style.FillForegroundXSSFColor);
			attr.icvBack = this.PaletteOf(style.FillBackgroundXSSFColor);
			// As the xls engine reads an XF: a solid fill's colour goes in icvBack.
			if (style.FillPattern == FillPattern.SolidForeground)
			{
				short fore = attr.icvFore;
				attr.icvFore = attr.icvBack;
				attr.icvBack = fore;
			}
			attr.fLocked = (short)(style.IsLocked ? 1 : 0);
			attr.fHidden = (short)(style.IsHidden ? 1 : 0);
		}

		public new string GetFormat(int fmtNo)
		{
			if (!this.IsXlsx) { return base.GetFormat(fmtNo); }
			// With no book the result is ""; a number GetFormat does not know gives "General".
			return this.book == null ? "" : this.book.CreateDataFormat().GetFormat((short)fmtNo) ?? "General";
		}

		/// <summary>値を表示形式で文字列にします (xls と同じ整形。ブックの中身は使いません)</summary>
		public new string FormatCellData(int dataType, string stringData, double dblData, string format, int formatNo, bool formatMode, ref int color, ref bool isDateTime)
		{
			if (!this.IsXlsx) { return base.FormatCellData(dataType, stringData, dblData, format, formatNo, formatMode, ref color, ref isDateTime); }
			int fontColor = -1;
			string source = stringData ?? "";
			if (dataType == 2 || dataType == 3) { source = "\u0001" + (string.IsNullOrEmpty(stringData) ? dblData.ToString() : stringData); }
			string formatted = JalvoRia.VBReport8.Format.FormatString(source, dblData, format, formatNo, ref fontColor, ref isDateTime, formatMode);
			if (formatted.Length == 0) { return formatted; }
			// The caller's colour is changed only when the formatter chose one.
			if (fontColor != -1) { color = fontColor; }
			if (formatted[0] != '\0' && (dataType == 2 || dataType == 3 || formatted[0] == '\u0002')) { formatted = formatted.Substring(1); }
			return formatted;
		}

		private List<ICell> readCells;
		/// <summary>
		/// readIndex is also the shape cursor in GetShapeInfo, so reading cells and shapes in turn
		/// moves the same position.
		/// </summary>
		private int readIndex;

		/// <summary>シートのセルを 1 つずつ (type 0 空白、1 文字列、2 数値、3 真偽値とエラー。数式は計算した値と式)</summary>
		public new bool GetReadBin(ref int x, ref int y, ref int xfno, ref string s, ref int type, ref double dbl, ref int num, ref string formulaString, int offset, ref int next, bool isFirst, bool mode)
		{
			if (!this.IsXlsx) { return base.GetReadBin(ref x, ref y, ref xfno, ref s, ref type, ref dbl, ref num, ref formulaString, offset, ref next, isFirst, mode); }
			if (!this.XlsxValid()) { return false; }
			if (isFirst)
			{
				// isFirst takes a list of all existing cells on the current sheet, row by row.
				// Each later call returns one cell and advances readIndex.
				this.readCells = new List<ICell>();
				foreach (IRow row in this.sheet)
				{
					foreach (ICell each in row) { this.readCells.Add(each); }
				}
				this.readIndex = 0;
			}
			if (this.readCells == null || this.readIndex >= this.readCells.Count)
			{
				// At the end next becomes -1 and false is returned. offset and mode are not used
				// on this path.
				next = -1;
				return false;
			}
			ICell cell = this.readCells[this.readIndex++];
			x = cell.ColumnIndex;
			y = cell.RowIndex;
			xfno = cell.CellStyle.Index;
			CellType cellType = cell.CellType;
			// A formula cell gives its text in formulaString and takes its type from the cached
			// result. Other cells leave formulaString as passed in.
			if (cellType == CellType.Formula)
			{
				formulaString = cell.CellFormula;
				cellType = cell.CachedFormulaResultType;
			}
			switch (cellType)
			{
				case CellType.String: type = 1; s = cell.StringCellValue; break;
				case CellType.Numeric: type = 2; dbl = cell.NumericCellValue; break;
				// Booleans read as type 3 with 1 or 0 and errors as type 3 with the error code, so
				// the two differ only in dbl. num is not set.
				case CellType.Boolean: type = 3; dbl = cell.BooleanCellValue ? 1 : 0; break;
				case CellType.Error: type = 3; dbl = cell.ErrorCellValue; break;
				default: type = 0; break;
			}
			next = this.readIndex;
			return true;
		}

		public new Rectangle[] GetMergeCellScope()
		{
			if (!this.IsXlsx) { return base.GetMergeCellScope(); }
			if (!this.XlsxValid() || this.sheet.NumMergedRegions == 0) { return null; }
			List<Rectangle> merges = new List<Rectangle>();
			for (int i = 0; i < this.sheet.NumMergedRegions; i++)
			{
				CellRangeAddress merged = this.sheet.GetMergedRegion(i);
				// Rectangles hold the end column and row in Width and Height. No merges gives
				// null.
				merges.Add(new Rectangle(merged.FirstColumn, merged.FirstRow, merged.LastColumn, merged.LastRow));
			}
			return merges.ToArray();
		}

		public new Rectangle[] GetPrintArea()
		{
			if (!this.IsXlsx) { return base.GetPrintArea(); }
			if (!this.XlsxValid()) { return null; }
			string area = this.book.GetPrintArea(this.book.GetSheetIndex(this.sheet));
			if (string.IsNullOrEmpty(area)) { return null; }
			try
			{
				// Only an area that AreaReference can parse as one range is returned; otherwise
				// the result is null.
				AreaReference reference = new AreaReference(area, this.book.SpreadsheetVersion);
				return new[] { new Rectangle(reference.FirstCell.Col, reference.FirstCell.Row, reference.LastCell.Col, reference.LastCell.Row) };
			}
			catch (Exception)
			{
				return null;
			}
		}

		/// <summary>名前の範囲 (xlsx は印刷タイトルだけ。xls と同じく、行のタイトルは全部の列、列のタイトルは全部の行の範囲)</summary>
		public new Rectangle[] NameRangePos(string cellName)
		{
			if (!this.IsXlsx) { return base.NameRangePos(cellName); }
			if (!this.XlsxValid()) { return null; }
			List<Rectangle> areas = new List<Rectangle>();
			// Only Print_Titles, in any case, is known. Other names give an empty array, while an
			// invalid book gives null.
			if (string.Compare(cellName, "Print_Titles", true) != 0) { return areas.ToArray(); }
			CellRangeAddress rows = this.sheet.RepeatingRows, columns = this.sheet.RepeatingColumns;
			// Column titles come before row titles, and each band spans the whole other axis up to
			// maxRow or maxColumn.
			if (columns != null) { areas.Add(new Rectangle(columns.FirstColumn, 0, columns.LastColumn, maxRow)); }
			if (rows != null) { areas.Add(new Rectangle(0, rows.FirstRow, maxColumn, rows.LastRow)); }
			return areas.ToArray();
		}

		/// <summary>列の幅 (文字の幅の 1/256)</summary>
		public new int GetColWidth(int col)
		{
			if (!this.IsXlsx) { return base.GetColWidth(col); }
			// Raw 1/256 character units, or 0 with no valid book.
			return this.XlsxValid() ? (int)this.sheet.GetColumnWidth(col) : 0;
		}

		/// <summary>行の高さ (ポイント)</summary>
		public new double GetRowHeight(int row)
		{
			if (!this.IsXlsx) { return base.GetRowHeight(row); }
			if (!this.XlsxValid()) { return 0; }
			IRow each = this.sheet.GetRow(row);
			// A row that does not exist reports the sheet's default height.
			return each == null ? this.sheet.DefaultRowHeightInPoints : each.HeightInPoints;
		}

		public new void GetBreakCount(ref int vCount, ref int hCount)
		{
			if (!this.IsXlsx)
			{
				base.GetBreakCount(ref vCount, ref hCount);
				return;
			}
			if (!this.XlsxValid()) { return; }
			vCount = this.sheet.ColumnBreaks.Length;
			hCount = this.sheet.RowBreaks.Length;
		}

		/// <summary>改ページ (xls と同じく、新しいページの最初の列)</summary>
		public new void GetVBreak(int[] vBreak, int count)
		{
			if (!this.IsXlsx)
			{
				base.GetVBreak(vBreak, count);
				return;
			}
			if (!this.XlsxValid()) { return; }
			int[] breaks = this.sheet.ColumnBreaks;
			// A stored column break of 9 reads as 10, the first column of the next page. This
			// matches Break, which stores the row above the target.
			for (int i = 0; i < count && i < breaks.Length; i++) { vBreak[i] = breaks[i] + 1; }
		}

		/// <summary>改ページ (xls と同じく、新しいページの最初の行)</summary>
		public new void GetHBreak(int[] hBreak, int count)
		{
			if (!this.IsXlsx)
			{
				base.GetHBreak(hBreak, count);
				return;
			}
			if (!this.XlsxValid()) { return; }
			int[] breaks = this.sheet.RowBreaks;
			// A stored row break of 9 reads as 10, matching Break's store of the row above the
			// target.
			for (int i = 0; i < count && i < breaks.Length; i++) { hBreak[i] = breaks[i] + 1; }
		}

		private List<XSSFShape> readShapes;
		private List<byte[]> readImages = new List<byte[]>();

		public new void GetShapeCount(ref int count, ref int pos)
		{
			if (!this.IsXlsx)
			{
				base.GetShapeCount(ref count, ref pos);
				return;
			}
			if (!this.XlsxValid()) { return; }
			XSSFDrawing drawing = ((XSSFSheet)this.sheet).GetDrawingPatriarch();
			// Only shapes with a client anchor are listed. count is the list length and pos is 0.
			this.readShapes = drawing == null ? new List<XSSFShape>() : drawing.GetShapes().FindAll(shape => shape.GetAnchor() is XSSFClientAnchor);
			count = this.readShapes.Count;
			pos = 0;
		}

		/// <summary>図形の種類と位置と線・塗り・文字 (xls の図形と同じ形で)</summary>
		public new void GetShapeInfo(ref int shapeType, ref SHAPEDATA shapeData, ref SHAPEPOSITION shapePosition, ref TEXTBOXINFO textBoxInfo, bool isFirst)
		{
			if (!this.IsXlsx)
			{
				base.GetShapeInfo(ref shapeType, ref shapeData, ref shapePosition, ref textBoxInfo, isFirst);
				return;
			}
			// isFirst rewinds the shared readIndex. Before GetShapeCount, or past the end, the
			// call returns with the outputs unchanged.
			if (isFirst) { this.readIndex = 0; }
			if (this.readShapes == null || this.readIndex >= this.readShapes.Count) { return; }
			XSSFShape shape = this.readShapes[this.readIndex++];
			XSSFClientAnchor anchor = (XSSFClientAnchor)shape.GetAnchor();
			XSSFSheet xlsxSheet = (XSSFSheet)this.sheet;
			// Column widths use 9525 EMU per pixel and row heights 12700 EMU per point, with a
			// minimum of 1 so the divisions below never divide by zero.
			Func<int, double> colEmu = col => Math.Max(1, xlsxSheet.GetColumnWidthInPixels(col) * 9525.0);
			Func<int, double> rowEmu = row => Math.Max(1, (xlsxSheet.GetRow(row) == null ? xlsxSheet.DefaultRowHeightInPoints : xlsxSheet.GetRow(row).HeightInPoints) * 12700.0);
			shapePosition.sx = (ushort)anchor.Col1;
			// Anchor offsets become 1024ths of a column and 256ths of a row, capped at 1023 and
			// 255. A Dx1 of 304800 EMU in a 64 px column (609600 EMU) gives 512.
			shapePosition.sxh = (ushort)Math.Min(1023, anchor.Dx1 * 1024 / colEmu(anchor.Col1));
			shapePosition.sy = (ushort)anchor.Row1;
			shapePosition.syv = (ushort)Math.Min(255, anchor.Dy1 * 256 / rowEmu(anchor.Row1));
			shapePosition.ex = (ushort)anchor.Col2;
			shapePosition.exh = (ushort)Math.Min(1023, anchor.Dx2 * 1024 / colEmu(anchor.Col2));
			shapePosition.ey = (ushort)anchor.Row2;
			shapePosition.eyv = (ushort)Math.Min(255, anchor.Dy2 * 256 / rowEmu(anchor.Row2));
			shapeData.name = shape.ShapeName ?? "";
			XSSFPicture picture = shape as XSSFPicture;
			if (picture != null)
			{
				// Pictures are reported as shape 75, with their bytes kept in readImages. blipNo
				// is the 1-based position that GetImageData takes.
				shapeType = 75;
				shapeData.figureNo = 75 << 4;
				this.readImages.Add(picture.PictureData.Data);
				shapeData.blipNo = this.readImages.Count;
				shapeData.lineColor = uint.MaxValue;
				shapeData.isNoFill = true;
				return;
			}
			XSSFSimpleShape simple = shape as XSSFSimpleShape;
			// Connector properties are read as well; other shape kinds have none and return after
			// the type is set.
			NPOI.OpenXmlFormats.Dml.Spreadsheet.CT_ShapeProperties properties = simple != null ? simple.GetCTShape().spPr
				: shape is XSSFConnector ? ((XSSFConnector)shape).GetCTConnector().spPr : null;
			// Shapes that are not simple shapes read as 20, text boxes as 202, and other simple
			// shapes go back through OfficeShape.
			shapeType = simple == null ? 20 : simple is XSSFTextBox ? 202 : OfficeShape(simple.ShapeType);
			// figureNo is the type shifted left 4 bits, so 202 gives 3232.
			shapeData.figureNo = shapeType << 4;
			if (properties == null) { return; }
			CT_LineProperties line = properties.ln;
			if (line != null)
			{
				// A line with no fill reads as lineColor uint.MaxValue. An RGB line colour goes
				// through Bgr, and the width stays in EMU.
				if (line.noFill != null) { shapeData.lineColor = uint.MaxValue; }
				else if (line.solidFill != null && line.solidFill.srgbClr != null) { shapeData.lineColor = Bgr(line.solidFill.srgbClr.val); }
				if (line.w > 0) { shapeData.lineWidth = line.w; }
				if (line.headEnd != null) { shapeData.arrowStyleS = (ushort)line.headEnd.type; }
				if (line.tailEnd != null) { shapeData.arrowStyleE = (ushort)line.tailEnd.type; }
			}
			// Lines always count as unfilled.
			shapeData.isNoFill = properties.noFill != null || shapeType == 20;
			if (properties.solidFill != null && properties.solidFill.srgbClr != null) { shapeData.fillColor = Bgr(properties.solidFill.srgbClr.val); }
			if (simple != null && !string.IsNullOrEmpty(simple.Text))
			{
				textBoxInfo.textData.s = simple.Text;
				// One font number covers the whole text, taken from its first run.
				textBoxInfo.textData.fntNo = new short[] { this.TextFontNo(simple) };
				textBoxInfo.textBox.alcV = (short)(simple.VerticalAlignment == NPOI.SS.UserModel.VerticalAlignment.Center ? 2 : simple.VerticalAlignment == NPOI.SS.UserModel.VerticalAlignment.Bottom ? 3 : 1);
				NPOI.XSSF.UserModel.TextAlign align = simple.TextParagraphs.Count > 0 ? simple.TextParagraphs[0].TextAlign : NPOI.XSSF.UserModel.TextAlign.LEFT;
				textBoxInfo.textBox.alcH = (short)(align == NPOI.XSSF.UserModel.TextAlign.CENTER ? 2 : align == NPOI.XSSF.UserModel.TextAlign.RIGHT ? 3 : 1);
			}
		}

		/// <summary>テキストボックスの文字のフォント (ブックの同じ名前と大きさのフォントの番号。無ければ 0)</summary>
		private short TextFontNo(XSSFSimpleShape shape)
		{
			if (shape.TextParagraphs.Count == 0 || shape.TextParagraphs[0].TextRuns.Count == 0) { return 0; }
			XSSFTextRun run = shape.TextParagraphs[0].TextRuns[0];
			for (int i = 0; i < this.book.NumberOfFonts; i++)
			{
				IFont font = this.book.GetFontAt((short)i);
				// The first run's family and size are matched to the first book font with the same
				// name and a size within 0.01 pt, and the FontNo-adjusted number is returned.
				if (font.FontName == run.FontFamily && Math.Abs(font.FontHeightInPoints - run.FontSize) < 0.01) { return FontNo(i); }
			}
			return 0;
		}

		/// <summary>RGB を図形の色 0x00BBGGRR に</summary>
		private static uint Bgr(byte[] rgb)
		{
			// Red 0x12, green 0x34 and blue 0x56 give 0x563412. Short or null input gives 0.
			return rgb == null || rgb.Length < 3 ? 0u : (uint)(rgb[0] | rgb[1] << 8 | rgb[2] << 16);
		}

		/// <summary>DrawingML の図形を xls の図形の番号に (ShapeOf の逆。無いものは四角形)</summary>
		private static int OfficeShape(int shapeType)
		{
			// Each known number is tried through ShapeOf, and the first that maps to the DrawingML
			// type wins. Numbers that map to a rectangle, such as 1, are found before the
			// fallback.
			foreach (int office in new[] { 1, 2, 3, 4, 5, 6, 7, 8, 9, 10, 11, 12, 13, 20 })
			{
				if (ShapeOf(office) == shapeType) { return office; }
			}
			return 1;
		}

		public new byte[] GetImageData(int index)
		{
			if (!this.IsXlsx) { return base.GetImageData(index); }
			// A 1-based index into the pictures collected by GetShapeInfo; 0 or out of range gives
			// null.
			return index > 0 && index <= this.readImages.Count ? this.readImages[index - 1] : null;
		}

		#endregion
	}
}
