/*
 * Turns the sheets of a book open in the xls engine into printable pages. Read sets each sheet on
 * the core in turn. ReadSheet then reads the page setup, cell attributes, fonts, cells, merged
 * ranges and shapes, sizes columns and rows in 1/100 mm, and splits the used or print area into
 * pages with Split. For each page it builds a ViewData, which ReadCells and ReadShapes fill.
 * reportInfo and books are parallel lists added to together by AddReport, so SetBook and Save
 * address a sheet's book by the same index as its ReportInfo. Save writes temporary files that
 * Clear, and so Dispose, deletes again.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using JalvoRia.VBReport8.Xls;
using JalvoRia.Xls;
using NPOI.SS.UserModel;

namespace JalvoRia.VBReport8
{
	/// <summary>
	/// 帳票ドキュメント
	/// </summary>
	/// <remarks>
	/// The pages of the reports started under one name: one ViewData per printed page, filled
	/// from the xls engine when a report ends. Each output sheet has a ReportInfo; its book is
	/// kept in memory and written to a file by Save. The report API (008) also keeps its work
	/// files in the temporary folder.
	/// </remarks>
	public class Document : IDisposable
	{
		/// <summary>
		/// Static, so one setting applies to every Document.
		/// </summary>
		private static string temporaryPath;
		/// <summary>
		/// Index i here matches index i in books, because AddReport appends to both at once.
		/// </summary>
		private List<ReportInfo> reportInfo = new List<ReportInfo>();
		private List<ViewData> pages = new List<ViewData>();
		/// <summary>ReportInfo ごとのブックの内容</summary>
		private List<byte[]> books = new List<byte[]>();
		/// <summary>
		/// Every temporary file Save writes, kept so Clear can delete it.
		/// </summary>
		private List<string> files = new List<string>();

		public Document()
		{
			this.DefaultCell = "A1";
			this.PrinterName = "";
			this.DocumentName = "";
			this.FileName = "";
		}

		public Document(string name) : this()
		{
			// A null name is stored as an empty string, like the parameterless constructor's
			// default.
			this.DocumentName = name ?? "";
		}

		/// <summary>
		/// 一時ファイルの格納場所 (未設定の時はシステムの一時フォルダ)
		/// </summary>
		public static string TemporaryPath
		{
			// Read on each access, so clearing the value falls back to the system temporary folder
			// again.
			get { return string.IsNullOrEmpty(temporaryPath) ? Path.GetTempPath() : temporaryPath; }
			set { temporaryPath = value; }
		}

		/// <summary>レポートID (Report.Start の名前)</summary>
		public string DocumentName { get; set; }

		/// <summary>出力したシートごとの情報</summary>
		public List<ReportInfo> ReportInfo { get { return this.reportInfo; } }

		/// <summary>印刷するページ (1 ページに 1 つ)</summary>
		public List<ViewData> Pages { get { return this.pages; } }

		public ReportType ReportType { get; set; }

		/// <summary>テンプレートのファイル名 (ReportType.File 以外では出力したブック)</summary>
		public string FileName { get; set; }

		public ExcelFileType ExcelFileType { get; set; }

		/// <summary>Excel で印刷するかどうか (作った CellReport の ExcelMode。ビューアの印刷の設定の初めの値)</summary>
		public bool ExcelMode { get; set; }

		/// <summary>保存したブックで選択するシート (1 から。0 は初めのシート)</summary>
		public int DefaultSheet { get; set; }

		/// <summary>保存したブックで選択するセル ("A1" の形)</summary>
		public string DefaultCell { get; set; }

		/// <summary>総ページ数</summary>
		public int AllPage { get { return this.pages.Count; } }

		public string PrinterName { get; set; }

		/// <summary>PDF に保存する時の画像の形式と品質 (CellReport.GetDocument がその時の帳票の PDF の設定を渡します)</summary>
		public ImageType PDFImageType { get; set; }

		public int PDFQuality { get; set; }

		/// <summary>一時フォルダの使われていない Excel ファイル名</summary>
		public string GetRandomExcelName()
		{
			string fileName;
			// The extension follows this document's ExcelFileType: xlsx for xlsx, xls for any
			// other value.
			Tools.GetRandomFileName(TemporaryPath, "DC", this.ExcelFileType == ExcelFileType.xlsx ? "xlsx" : "xls", out fileName);
			return fileName;
		}

		/// <summary>シートを追加します (book は出力したブックの内容)</summary>
		internal void AddReport(ReportInfo info, byte[] book)
		{
			this.reportInfo.Add(info);
			this.books.Add(book);
		}

		/// <summary>Excel の用紙番号ごとの大きさ (幅, 高さ 0.1 mm。無い番号はブックの用紙の大きさ。xlsx のコアも使います)</summary>
		internal static readonly Dictionary<int, Size> paperSizes = new Dictionary<int, Size>
		{
			{ 1, new Size(2159, 2794) }, { 5, new Size(2159, 3556) }, { 7, new Size(1842, 2667) },
			{ 8, new Size(2970, 4200) }, { 9, new Size(2100, 2970) }, { 11, new Size(1480, 2100) },
			{ 12, new Size(2570, 3640) }, { 13, new Size(1820, 2570) }, { 43, new Size(1000, 1480) },
			{ 70, new Size(1050, 1480) },
		};

		/// <summary>
		/// 開いているブックのシート first 以降を読み、シートごとの ReportInfo と印刷するページの
		/// ViewData を加えます (数式の値は book (同じブックを NPOI で開いたもの) で計算します)
		/// </summary>
		/// <remarks>
		/// Lengths in a ViewData are in 1/100 mm. Cell sizes, cell and shape rectangles are on the
		/// paper (the print scale applied); the *Org values are the sheet's own (unscaled).
		/// </remarks>
		internal void Read(CoreComponent core, int first, int count, IWorkbook book)
		{
			// Without an NPOI workbook no evaluator is made, and formula cells keep the values the
			// engine reads.
			IFormulaEvaluator evaluator = book == null ? null : book.GetCreationHelper().CreateFormulaEvaluator();
			for (int sheet = first; sheet < first + count; sheet++)
			{
				// Every later core call in ReadSheet reads this sheet, so SheetNo must be set
				// first.
				core.SheetNo = sheet;
				ReportInfo info = new ReportInfo();
				info.sheetName = core.SheetName;
				int before = this.pages.Count;
				this.ReadSheet(core, info, evaluator, book == null ? null : book.GetSheetAt(sheet));
				// Counts only the pages ReadSheet added, which are the ones FromTo lets through; a
				// sheet with an empty area counts 0.
				info.realPageCount = this.pages.Count - before;
				// Added after ReadSheet, so during ReadSheet reportInfo.Count is still the index
				// this info will take; the pages' sheetNo relies on that.
				this.AddReport(info, null);
			}
		}

		private void ReadSheet(CoreComponent core, ReportInfo info, IFormulaEvaluator evaluator, ISheet formulas)
		{
			// These starting values stand if the engine leaves a ref unchanged.
			int paperKind = 9, scale = 100, orientation = 2, resolution = 0, order = 0, center = 0, pageStart = 0;
			core.GetPageMode2(ref paperKind, ref scale, ref orientation, ref resolution, ref pageStart);
			core.GetSheetMode(ref order, ref center);
			// A scale outside 10 to 400, for example 0, is treated as 100.
			if (scale < 10 || scale > 400) { scale = 100; }
			int paperHeight = 0, paperWidth = 0;
			string paperName = "";
			Size size;
			// Paper kinds in the table use its size; any other kind asks the engine, and a
			// non-positive answer falls back to 2100 x 2970.
			if (paperSizes.TryGetValue(paperKind, out size))
			{
				paperWidth = size.Width;
				paperHeight = size.Height;
			}
			else
			{
				core.GetPaperSize(ref paperHeight, ref paperWidth, ref paperName);
				if (paperWidth <= 0 || paperHeight <= 0) { paperWidth = 2100; paperHeight = 2970; }
			}
			Rectangle margin = new Rectangle(20, 25, 20, 25);
			short header = 13, footer = 13;
			// The margin Rectangle holds four margins, not a box: X and Width are the horizontal
			// pair and Y and Height the vertical pair, as the printable size shows; they are
			// multiplied by 100 later.
			core.GetMargin(ref margin, ref header, ref footer);
			string headerString = "", footerString = "";
			core.GetHeaderFooter(ref headerString, ref footerString);

			// The book's attributes, formats, fonts (font number 4 does not exist: a copy of 0
			// keeps the list indexed by number) and palette.
			int attrCount = 0, formatCount = 0, fontCount = 0;
			core.GetAttrCount(ref attrCount, ref formatCount, ref fontCount);
			List<CellAttrInfo> attrs = new List<CellAttrInfo>();
			for (int i = 0; i < attrCount; i++)
			{
				CellAttrInfo attr = new CellAttrInfo();
				core.GetAttr(i, ref attr);
				attrs.Add(attr);
			}
			List<FontInfo> fonts = new List<FontInfo>();
			// The loop runs to fontCount inclusive, giving fontCount + 1 entries; entry 0 is later
			// used as the default font.
			for (int i = 0; i <= fontCount; i++)
			{
				FontInfo font = new FontInfo();
				core.GetFontInfo(i == 4 ? 0 : i, ref font.fontName, ref font.fontPoint, ref font.fontColor, ref font.fontStyle, ref font.fontULine);
				fonts.Add(font);
			}
			Color[] palette = core.GetPalette();

			// The cells, and the used range (cells, merged cells, shapes) unless a print area is set.
			List<object[]> cells = new List<object[]>();
			int x = 0, y = 0, xfno = 0, type = 0, num = 0, next = 0, maxX = -1, maxY = -1;
			double dbl = 0;
			string text = null, formula = null;
			// isFirst is true only on the first call, and the loop stops when GetReadBin returns
			// false. With no cells, maxX and maxY stay -1.
			for (bool isFirst = true; core.GetReadBin(ref x, ref y, ref xfno, ref text, ref type, ref dbl, ref num, ref formula, 0, ref next, isFirst, true); isFirst = false)
			{
				// A successful evaluation replaces the type and value read from the book; the
				// formula text stays stored.
				if (!string.IsNullOrEmpty(formula) && evaluator != null) { Evaluate(evaluator, formulas, x, y, ref type, ref text, ref dbl); }
				// ReadCells reads this array by position: x, y, attribute number, text, type,
				// number and formula.
				cells.Add(new object[] { x, y, xfno, text, type, dbl, formula });
				maxX = Math.Max(maxX, x);
				maxY = Math.Max(maxY, y);
				// text and formula are passed by ref, so they are cleared before the next call to
				// stop one cell's values carrying over.
				text = formula = null;
			}
			Rectangle[] merges = core.GetMergeCellScope() ?? new Rectangle[0];
			foreach (Rectangle merge in merges)
			{
				// Width and Height of a merged range hold its last column and row, as ReadCells
				// shows (merge.Width - x + 1), so they extend the used range directly.
				maxX = Math.Max(maxX, merge.Width);
				maxY = Math.Max(maxY, merge.Height);
			}
			List<object[]> shapes = new List<object[]>();
			int shapeCount = 0, shapePos = 0;
			core.GetShapeCount(ref shapeCount, ref shapePos);
			for (int i = 0; i < shapeCount; i++)
			{
				int shapeType = 0;
				SHAPEDATA shapeData = new SHAPEDATA();
				SHAPEPOSITION position = new SHAPEPOSITION();
				TEXTBOXINFO textBox = new TEXTBOXINFO();
				shapeData.Init(0);
				textBox.Init();
				// The last argument is true only for the first shape.
				core.GetShapeInfo(ref shapeType, ref shapeData, ref position, ref textBox, i == 0);
				// ReadShapes reads this array by position: data, position, text box and shape
				// type.
				shapes.Add(new object[] { shapeData, position, textBox, shapeType });
				maxX = Math.Max(maxX, position.ex);
				maxY = Math.Max(maxY, position.ey);
			}
			// Width and Height here are the last column and row, inclusive; maxX 5 means columns 0
			// to 5.
			Rectangle area = new Rectangle(0, 0, maxX, maxY);
			Rectangle[] printAreas = core.GetPrintArea();
			if (printAreas != null && printAreas.Length > 0)
			{
				area = printAreas[0];
				// A negative width makes the area a single cell, ending where it starts.
				if (area.Width < 0) { area.Width = area.X; area.Height = area.Y; }
			}
			// An inverted area, such as a sheet with no cells, merges or shapes (maxX -1), adds no
			// pages; Read then records 0 pages for it.
			if (area.Width < area.X || area.Height < area.Y) { return; }

			// Column widths: 1/256 of the default character width (pixels at 96 dpi, as the
			// engine places shapes); row heights in points.
			int fontPixel = (int)(fonts[0].fontPoint * 96.0 / 72.0 + 0.5);
			double charWidth = Math.Max(1, (int)(fontPixel / 2.0 + 0.5));
			// The +2 makes one index past the area end valid, for Sum bounds and shape anchors.
			int[] widthOrg = new int[Math.Max(area.Width, maxX) + 2];
			int[] heightOrg = new int[Math.Max(area.Height, maxY) + 2];
			int[] cellWidth = new int[widthOrg.Length];
			int[] cellHeight = new int[heightOrg.Length];
			for (int i = 0; i < widthOrg.Length; i++)
			{
				// Example: a width of 2560 (10 characters) with charWidth 8 is 80 px, so 80 * 2540
				// / 96 = 2116.67, rounded to 2117. At scale 50, cellWidth is 2117 * 50 / 100 =
				// 1058 by integer division.
				widthOrg[i] = (int)Math.Round(core.GetColWidth(i) / 256.0 * charWidth * 2540 / 96);
				cellWidth[i] = widthOrg[i] * scale / 100;
			}
			for (int i = 0; i < heightOrg.Length; i++)
			{
				// Example: a 15-point row is 15 * 2540 / 72 = 529 hundredths of a millimetre.
				heightOrg[i] = (int)Math.Round(core.GetRowHeight(i) * 2540 / 72);
				cellHeight[i] = heightOrg[i] * scale / 100;
			}
			int vCount = 0, hCount = 0;
			core.GetBreakCount(ref vCount, ref hCount);
			int[] vBreaks = new int[vCount], hBreaks = new int[hCount];
			// Split starts a new part at any index listed in these arrays.
			core.GetVBreak(vBreaks, vCount);
			core.GetHBreak(hBreaks, hCount);

			// The pages: columns and rows up to the printable size, or to a page break.
			if (orientation == 0)
			{
				int swap = paperWidth;
				paperWidth = paperHeight;
				paperHeight = swap;
			}
			// Printable size in 1/100 mm. For 2100 x 2970 with 20 and 25 margins: 21000 - 4000 =
			// 17000 wide and 29700 - 5000 = 24700 high.
			Size printable = new Size(paperWidth * 10 - (margin.X + margin.Width) * 100, paperHeight * 10 - (margin.Y + margin.Height) * 100);
			List<Point> columns = Split(cellWidth, area.X, area.Width, printable.Width, vBreaks);
			// Print title rows are printed again above each page that starts below them.
			int titleTop = -1, titleEnd = int.MaxValue;
			foreach (Rectangle title in core.NameRangePos("Print_Titles") ?? new Rectangle[0])
			{
				// Only ranges whose first column is 0 and whose end row is under 65535 count as
				// title rows; if several match, the last one wins.
				if (title.X == 0 && title.Height < 65535) { titleTop = title.Y; titleEnd = title.Height; }
			}
			int titleHeight = titleTop < 0 ? 0 : Sum(cellHeight, titleTop, titleEnd + 1);
			// Row parts that start below the title rows get titleHeight less room, because those
			// rows are printed again above them.
			List<Point> rows = Split(cellHeight, area.Y, area.Height, printable.Height, hBreaks, titleEnd, titleHeight);
			// pageNo below still counts the pages FromTo rejects, so page numbers stay as if every
			// page were printed.
			FromTo fromTo = new FromTo(info.pageInfo);
			// A sheet that sets no first page number goes on from the document's page before it.
			int pageNo = 0, pageBefore = this.pages.Count == 0 ? 0 : this.pages[this.pages.Count - 1].pageNo;
			// Order 0 puts columns on the outer loop, so pages run down the rows first, then
			// across.
			for (int outer = 0; outer < (order == 0 ? columns.Count : rows.Count); outer++)
			{
				for (int inner = 0; inner < (order == 0 ? rows.Count : columns.Count); inner++)
				{
					Point column = columns[order == 0 ? outer : inner];
					Point row = rows[order == 0 ? inner : outer];
					if (!fromTo.Check(++pageNo)) { continue; }
					ViewData view = new ViewData();
					// The index this sheet's ReportInfo will have once Read adds it.
					view.sheetNo = this.reportInfo.Count;
					view.sheetName = info.sheetName;
					// Example: pageStart 5 makes the third page 7. With no start, a sheet after
					// one ending on page 4 begins at 5.
					view.pageNo = pageStart > 0 ? pageStart + pageNo - 1 : pageBefore + pageNo;
					view.scale = scale;
					view.paperKind = paperKind;
					view.paperInfo = new PaperInfo { Kind = paperKind, PaperName = paperName, Width = paperWidth * 10, Height = paperHeight * 10 };
					view.paperName = paperName;
					view.orientation = orientation;
					view.resolution = resolution;
					view.paperWidth = paperWidth * 10;
					view.paperHeight = paperHeight * 10;
					view.paperWidthOrg = paperWidth;
					view.paperHeightOrg = paperHeight;
					view.marginOrg = margin;
					view.marginArea = new Rectangle(margin.X * 100, margin.Y * 100, margin.Width * 100, margin.Height * 100);
					view.headerOrg = header;
					view.footerOrg = footer;
					view.headerMargin = header * 100;
					view.footerMargin = footer * 100;
					view.headerString = headerString;
					view.footerString = footerString;
					view.order = order;
					view.center = center;
					// Attributes and fonts are copied into new lists per page, while the size
					// arrays below are the same arrays for every page of the sheet.
					view.attrInfo = new List<CellAttrInfo>(attrs);
					view.attrCount = attrs.Count;
					view.fontInfo = new List<FontInfo>(fonts);
					view.fontCount = fonts.Count;
					view.palette = palette;
					view.defFontName = fonts[0].fontName;
					view.defFontPoint = fonts[0].fontPoint;
					view.defFontColor = fonts[0].fontColor;
					view.defFontStyle = fonts[0].fontStyle;
					view.defFontULine = fonts[0].fontULine;
					view.widthOrg = widthOrg;
					view.heightOrg = heightOrg;
					view.cellWidth = cellWidth;
					view.cellHeight = cellHeight;
					view.breakV.AddRange(vBreaks);
					view.breakH.AddRange(hBreaks);
					view.mergeRectArray = merges;
					view.printAreas = printAreas;
					// Width and height here are counts of columns and rows; columns 0 to 5 give a
					// width of 6.
					Rectangle cellsRect = new Rectangle(column.X, row.X, column.Y - column.X + 1, row.Y - row.X + 1);
					view.pageRect.Add(cellsRect);
					// A page starting below the title rows gets them as pageRect[1] and is pushed
					// down by their height.
					int titled = row.X > titleEnd ? titleHeight : 0;
					if (titled > 0) { view.pageRect.Add(new Rectangle(column.X, titleTop, column.Y - column.X + 1, titleEnd - titleTop + 1)); }
					view.pageRectCount = view.pageRect.Count;
					Size content = new Size(Sum(cellWidth, column.X, column.Y + 1), Sum(cellHeight, row.X, row.Y + 1) + titled);
					// Bit 1 centres across and bit 2 centres down within the printable size; a
					// content larger than that is not shifted back. Example: width 12000 in 17000
					// with a 2000 left margin gives X = 2000 + 2500 = 4500.
					view.offset = new Point(view.marginArea.X + ((center & 1) != 0 ? Math.Max(0, (printable.Width - content.Width) / 2) : 0),
						view.marginArea.Y + titled + ((center & 2) != 0 ? Math.Max(0, (printable.Height - content.Height) / 2) : 0));
					// Both methods scan the whole sheet's cells and shapes for each page.
					this.ReadCells(core, view, cells, merges);
					this.ReadShapes(core, view, shapes);
					view.isComplete = true;
					this.pages.Add(view);
				}
			}
		}

		/// <summary>from から to までを size 以内の区切り (始め, 終わり) に分けます (titleEnd より後で始まる区切りは titleSize を除いた大きさ)</summary>
		private static List<Point> Split(int[] lengths, int from, int to, int size, int[] breaks, int titleEnd = int.MaxValue, int titleSize = 0)
		{
			List<Point> parts = new List<Point>();
			int start = from, length = 0;
			for (int i = from; i <= to; i++)
			{
				// The i > start test keeps at least one item per part, so a single column wider
				// than the page still gets a part. Example: lengths 3000, 3000, 3000 with size
				// 7000 give (0, 1) and then (2, 2).
				if (i > start && (length + lengths[i] > size - (start > titleEnd ? titleSize : 0) || Array.IndexOf(breaks, i) >= 0))
				{
					parts.Add(new Point(start, i - 1));
					start = i;
					length = 0;
				}
				length += lengths[i];
			}
			// The last open part is always added, even when it ends at to with room to spare.
			parts.Add(new Point(start, to));
			return parts;
		}

		internal static int Sum(int[] lengths, int from, int to)
		{
			int sum = 0;
			// Sums the half-open range from to to-1, stopping at the array end; from >= to gives
			// 0.
			for (int i = from; i < to && i < lengths.Length; i++) { sum += lengths[i]; }
			return sum;
		}

		/// <summary>
		/// セルの数式の値 (真偽値とエラーは xls のエンジンが読むように文字列。計算できない時と循環参照はブックの値のまま)
		/// </summary>
		private static void Evaluate(IFormulaEvaluator evaluator, ISheet sheet, int x, int y, ref int type, ref string text, ref double value)
		{
			try
			{
				// A missing row or cell, or any failed evaluation, throws into the catch, and the
				// cell keeps the values read from the book.
				CellValue result = evaluator.Evaluate(sheet.GetRow(y).GetCell(x));
				switch (result.CellType)
				{
					// Type 2 is a number and 1 is text, the same codes ReadCells formats. Blank
					// and other result types leave the cell unchanged.
					case CellType.Numeric: type = 2; value = result.NumberValue; break;
					case CellType.String: type = 1; text = result.StringValue; break;
					case CellType.Boolean: type = 1; text = result.BooleanValue ? "TRUE" : "FALSE"; break;
					case CellType.Error:
						// NPOI's own codes (below 0: a circular reference) are no Excel value.
						if (result.ErrorValue >= 0) { type = 1; text = FormulaError.ForInt(result.ErrorValue).String; }
						break;
				}
			}
			catch (Exception)
			{
			}
		}

		/// <summary>ページのセル (値は表示形式で整形した文字列)</summary>
		private void ReadCells(CoreComponent core, ViewData view, List<object[]> cells, Rectangle[] merges)
		{
			view.cellTextInfoList = new List<SerializeText>();
			foreach (object[] cell in cells)
			{
				int x = (int)cell[0], y = (int)cell[1], xfno = (int)cell[2], type = (int)cell[4];
				// The page's own cells, or its print title rows (pageRect[1]) just above them.
				Rectangle page = view.pageRect.Find(rect => rect.Contains(x, y));
				if (page.IsEmpty) { continue; }
				// offset.Y already includes the title height, so title rows are placed that far
				// above it, directly over the page's own rows.
				int top = view.offset.Y - (page == view.pageRect[0] ? 0 : Sum(view.cellHeight, page.Y, page.Bottom));
				Rectangle span = new Rectangle(x, y, 1, 1);
				foreach (Rectangle merge in merges)
				{
					// Only a merge whose top left is this cell widens it. A merge from (2, 3) to
					// (4, 3) gives a span 3 wide and 1 high; covered cells keep 1 x 1.
					if (merge.X == x && merge.Y == y) { span = new Rectangle(x, y, merge.Width - x + 1, merge.Height - y + 1); }
				}
				CellData data = new CellData();
				data.type = type;
				data.start = span;
				// Position from the page's first column and row plus the offset, and size as the
				// scaled sum of the spanned columns and rows, all in 1/100 mm.
				data.end = new Rectangle(view.offset.X + Sum(view.cellWidth, page.X, x), top + Sum(view.cellHeight, page.Y, y),
					Sum(view.cellWidth, x, span.Right), Sum(view.cellHeight, y, span.Bottom));
				data.formula = (string)cell[6];
				data.isValidFormula = !string.IsNullOrEmpty(data.formula);
				data.pos = -1;
				// An attribute number beyond the list falls back to a new CellAttrInfo.
				CellAttrInfo attr = xfno < view.attrInfo.Count ? view.attrInfo[xfno] : new CellAttrInfo();
				data.fmt = core.GetFormat(attr.ifmt);
				double value = (double)cell[5];
				// Every cell has its attribute (xfno) there; a blank cell has no text.
				SerializeText serialize = new SerializeText();
				serialize.xfno = xfno;
				// Blank cells get an entry too, so pos always points at the cell's own
				// SerializeText.
				data.pos = view.cellTextInfoList.Count;
				view.cellTextInfoList.Add(serialize);
				if (type == 1 || type == 2)
				{
					int color = -1;
					bool isDateTime = false;
					string text = core.FormatCellData(type, type == 1 ? (string)cell[3] ?? "" : null, value, data.fmt, attr.ifmt, true, ref color, ref isDateTime);
					// Only negative numbers are marked; text and zero keep the default sign.
					if (type == 2 && value < 0) { data.sign = 1; }
					TextInfo textInfo = new TextInfo();
					textInfo.text = text;
					textInfo.fontNo = attr.ifnt;
					// The formatted colour is used only if it is a valid palette index; -1 means
					// none.
					if (color >= 0 && view.palette != null && color < view.palette.Length) { textInfo.color = view.palette[color]; }
					serialize.textInfoList.Add(textInfo);
				}
				view.cellData.Add(data);
			}
			view.dataCount = view.cellData.Count;
		}

		/// <summary>ページに掛かる図形と画像</summary>
		private void ReadShapes(CoreComponent core, ViewData view, List<object[]> shapes)
		{
			// Shapes are tested against the page's own cells only, in unscaled lengths; title rows
			// are not checked.
			Rectangle page = view.pageRect[0];
			view.shapeTextInfoList = new List<SerializeText>();
			Rectangle pageOrg = new Rectangle(Sum(view.widthOrg, 0, page.X), Sum(view.heightOrg, 0, page.Y),
				Sum(view.widthOrg, page.X, page.Right), Sum(view.heightOrg, page.Y, page.Bottom));
			foreach (object[] shape in shapes)
			{
				SHAPEDATA data = (SHAPEDATA)shape[0];
				SHAPEPOSITION position = (SHAPEPOSITION)shape[1];
				TEXTBOXINFO textBox = (TEXTBOXINFO)shape[2];
				// Anchor offsets are 1024ths of the column width and 256ths of the row height.
				// Example: column 2 with offset 512 and widths of 2000 gives 4000 + 1000 = 5000.
				int sx = Sum(view.widthOrg, 0, position.sx) + view.widthOrg[position.sx] * position.sxh / 1024;
				int sy = Sum(view.heightOrg, 0, position.sy) + view.heightOrg[position.sy] * position.syv / 256;
				int ex = Sum(view.widthOrg, 0, position.ex) + view.widthOrg[position.ex] * position.exh / 1024;
				int ey = Sum(view.heightOrg, 0, position.ey) + view.heightOrg[position.ey] * position.eyv / 256;
				Rectangle rectOrg = new Rectangle(sx, sy, ex - sx, ey - sy);
				// A straight line may have no width or height: it counts as one unit wide.
				if (!new Rectangle(sx, sy, Math.Max(1, ex - sx), Math.Max(1, ey - sy)).IntersectsWith(pageOrg))
				{
					continue;
				}
				ShapeInfo info = new ShapeInfo();
				info.shapeType = data.figureNo >> 4;
				info.name = data.name ?? "";
				info.angle = data.angle;
				info.yellowPoint1 = data.yellowPoint1;
				info.yellowPoint2 = data.yellowPoint2;
				info.rectRelative = rectOrg;
				// The offset from the page's top left is scaled and added to the page offset, like
				// the cells.
				info.rect = new Rectangle(view.offset.X + (sx - pageOrg.X) * view.scale / 100, view.offset.Y + (sy - pageOrg.Y) * view.scale / 100,
					rectOrg.Width * view.scale / 100, rectOrg.Height * view.scale / 100);
				if ((int)shape[3] == 5)
				{
					// A chart (OBJ ot 5): its picture comes from Excel (graphImage); rect is its cells
					// (top left, bottom right), as ExcelAutomation.Save finds it, rectRelative its place
					// on the paper.
					info.drawType = 5;
					info.shapeType = 0;
					info.rectRelative = info.rect;
					info.rect = new Rectangle(position.sx, position.sy, position.ex, position.ey);
				}
				// Integer division, so a width under 360 becomes 0.
				info.shapeLine.width = data.lineWidth / 360;
				// An all-ones line colour gives the style all ones; otherwise the dash number is
				// used.
				info.shapeLine.style = data.lineColor == uint.MaxValue ? 0xFFFFFFFF : data.lineDash;
				info.shapeLine.foreColor = ToColor(data.lineColor, view.palette);
				info.shapeLine.backColor = ToColor(data.lineBackColor, view.palette);
				info.shapeLine.arrowStyleS = (byte)data.arrowStyleS;
				info.shapeLine.arrowStyleE = (byte)data.arrowStyleE;
				info.shapeLine.arrowSizeS = (byte)data.arrowSizeS;
				info.shapeLine.arrowSizeE = (byte)data.arrowSizeE;
				// No fill gives 0; otherwise 1 plus the fill effect, where effect 1 takes its
				// colour from foreColor.
				info.shapeFill.style = data.isNoFill ? 0u : 1u + data.fillEffect;
				info.shapeFill.foreColor = ToColor(data.fillEffect == 1 ? data.foreColor : data.fillColor, view.palette);
				info.shapeFill.backColor = ToColor(data.backColor, view.palette);
				if (data.blipNo > 0)
				{
					info.image = core.GetImageData(data.blipNo);
					if (info.image != null)
					{
						// These two leading four-byte values mark a metafile; anything else is
						// drawn as a bitmap.
						bool metafile = info.image.Length > 4 && (BitConverter.ToInt32(info.image, 0) == 1 || BitConverter.ToUInt32(info.image, 0) == 0x9AC6CDD7);
						info.imageType = metafile ? typeof(Metafile) : typeof(Bitmap);
						info.drawType = 1;
					}
				}
				if (textBox.textData != null && !string.IsNullOrEmpty(textBox.textData.s))
				{
					SerializeText serialize = new SerializeText();
					TextInfo textInfo = new TextInfo();
					textInfo.text = textBox.textData.s;
					// The font of the first text run, or 0 when there are no runs.
					textInfo.fontNo = textBox.textData.fntNo != null && textBox.textData.fntNo.Length > 0 ? textBox.textData.fntNo[0] : 0;
					serialize.textInfoList.Add(textInfo);
					info.shapeText.pos = view.shapeTextInfoList.Count;
					view.shapeTextInfoList.Add(serialize);
				}
				if (textBox.textBox != null)
				{
					// 0x00 left / top, 0x10 centre, 0x20 right / bottom (the engine gives 1, 2, 3).
					info.shapeText.alcH = (byte)(Math.Max(0, textBox.textBox.alcH - 1) << 4);
					info.shapeText.alcV = (byte)(Math.Max(0, textBox.textBox.alcV - 1) << 4);
					info.shapeText.alcO97 = (byte)textBox.textBox.rot;
				}
				// The margins are multiplied by 10.
				info.shapeText.margin = new Rectangle(data.textMargin.X * 10, data.textMargin.Y * 10, data.textMargin.Width * 10, data.textMargin.Height * 10);
				view.shapeInfo.Add(info);
			}
			view.shapeCount = view.shapeInfo.Count;
		}

		/// <summary>図形の色 (0x00BBGGRR、0x01000000 | n はパレットの n 番)</summary>
		private static Color ToColor(uint color, Color[] palette)
		{
			if ((color & 0x01000000) != 0)
			{
				int index = (int)(color & 0xFFFF);
				// The palette index is the low 16 bits. An index outside the palette gives black
				// for 0x40 and white for anything else.
				return palette != null && index < palette.Length ? palette[index] : (index == 0x40 ? Color.Black : Color.White);
			}
			// The low byte is red, so 0x00336699 gives R 0x99, G 0x66, B 0x33.
			return Color.FromArgb((int)(color & 0xFF), (int)((color >> 8) & 0xFF), (int)((color >> 16) & 0xFF));
		}

		/// <summary>シート first 以降のブックの内容 (テンプレートのファイルが無い時はそれにもします)</summary>
		internal void SetBook(int first, byte[] book)
		{
			for (int i = first; i < this.books.Count; i++)
			{
				// Every sheet from first onwards gets the same array.
				this.books[i] = book;
			}
			if (string.IsNullOrEmpty(this.FileName) && this.ReportType != ReportType.Create)
			{
				// With no template and a type other than Create, the first sheet's book is written
				// to a temporary file that becomes FileName. Its ReportInfo name is cleared, while
				// files still lists the file for Clear to delete.
				this.Save(first);
				this.FileName = this.reportInfo[first].fileName;
				this.reportInfo[first].fileName = "";
			}
		}

		/// <summary>
		/// index 番目のシートのブックを一時ファイルに書き、ReportInfo の fileName にします
		/// </summary>
		public void Save(int index)
		{
			string fileName = this.GetRandomExcelName();
			File.WriteAllBytes(fileName, this.books[index]);
			// Tracked so Clear deletes it.
			this.files.Add(fileName);
			this.reportInfo[index].fileName = fileName;
		}

		/// <summary>ページとシートの情報を消し、一時ファイルを削除します</summary>
		public void Clear()
		{
			foreach (ViewData page in this.pages)
			{
				// Pages are disposed before the lists are emptied, and only then are the temporary
				// files deleted.
				page.Dispose();
			}
			this.pages.Clear();
			this.reportInfo.Clear();
			this.books.Clear();
			foreach (string file in this.files)
			{
				// File.Delete does not throw for a file that no longer exists.
				File.Delete(file);
			}
			this.files.Clear();
		}

		public void Dispose()
		{
			// A second call finds empty lists and does nothing further.
			this.Clear();
		}
	}
}
