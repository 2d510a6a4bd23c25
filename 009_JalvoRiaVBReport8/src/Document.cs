using System;
using System.Collections.Generic;
using System.Linq;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using JalvoRia.VBReport8.Xls;
using JalvoRia.Xls;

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
		private static string temporaryPath;
		private List<ReportInfo> reportInfo = new List<ReportInfo>();
		private List<ViewData> pages = new List<ViewData>();
		/// <summary>ReportInfo ごとのブックの内容</summary>
		private List<byte[]> books = new List<byte[]>();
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
			this.DocumentName = name ?? "";
		}

		/// <summary>
		/// 一時ファイルの格納場所 (未設定の時はシステムの一時フォルダ)
		/// </summary>
		public static string TemporaryPath
		{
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
			Tools.GetRandomFileName(TemporaryPath, "DC", this.ExcelFileType == ExcelFileType.xlsx ? "xlsx" : "xls", out fileName);
			return fileName;
		}

		/// <summary>シートを追加します (book は出力したブックの内容)</summary>
		internal void AddReport(ReportInfo info, byte[] book)
		{
			this.reportInfo.Add(info);
			this.books.Add(book);
		}

		/// <summary>Excel の用紙番号ごとの大きさ (幅, 高さ 0.1 mm。無い番号はブックの用紙の大きさ)</summary>
		private static readonly Dictionary<int, Size> paperSizes = new Dictionary<int, Size>
		{
			{ 1, new Size(2159, 2794) }, { 5, new Size(2159, 3556) }, { 7, new Size(1842, 2667) },
			{ 8, new Size(2970, 4200) }, { 9, new Size(2100, 2970) }, { 11, new Size(1480, 2100) },
			{ 12, new Size(2570, 3640) }, { 13, new Size(1820, 2570) }, { 43, new Size(1000, 1480) },
			{ 70, new Size(1050, 1480) },
		};

		/// <summary>
		/// 開いているブック (書き込みモード) のシート first 以降を読み、シートごとの ReportInfo
		/// と印刷するページの ViewData を加えます
		/// </summary>
		/// <remarks>
		/// Lengths in a ViewData are in 1/100 mm. Cell sizes, cell and shape rectangles are on the
		/// paper (the print scale applied); the *Org values are the sheet's own (unscaled).
		/// </remarks>
		internal void Read(CoreComponent core, int first, int count)
		{
			for (int sheet = first; sheet < first + count; sheet++)
			{
				core.SheetNo = sheet;
				ReportInfo info = new ReportInfo();
				info.sheetName = core.SheetName;
				int before = this.pages.Count;
				this.ReadSheet(core, info);
				info.realPageCount = this.pages.Count - before;
				this.AddReport(info, null);
			}
		}

		private void ReadSheet(CoreComponent core, ReportInfo info)
		{
			int paperKind = 9, scale = 100, orientation = 2, resolution = 0, order = 0, center = 0, pageStart = 0;
			core.GetPageMode2(ref paperKind, ref scale, ref orientation, ref resolution, ref pageStart);
			core.GetSheetMode(ref order, ref center);
			if (scale < 10 || scale > 400) { scale = 100; }
			int paperHeight = 0, paperWidth = 0;
			string paperName = "";
			Size size;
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
			for (bool isFirst = true; core.GetReadBin(ref x, ref y, ref xfno, ref text, ref type, ref dbl, ref num, ref formula, 0, ref next, isFirst, true); isFirst = false)
			{
				cells.Add(new object[] { x, y, xfno, text, type, dbl, formula });
				maxX = Math.Max(maxX, x);
				maxY = Math.Max(maxY, y);
				text = formula = null;
			}
			Calc calc = new Calc(cells);
			Rectangle[] merges = core.GetMergeCellScope() ?? new Rectangle[0];
			foreach (Rectangle merge in merges)
			{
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
				core.GetShapeInfo(ref shapeType, ref shapeData, ref position, ref textBox, i == 0);
				shapes.Add(new object[] { shapeData, position, textBox, shapeType });
				maxX = Math.Max(maxX, position.ex);
				maxY = Math.Max(maxY, position.ey);
			}
			Rectangle area = new Rectangle(0, 0, maxX, maxY);
			Rectangle[] printAreas = core.GetPrintArea();
			if (printAreas != null && printAreas.Length > 0)
			{
				area = printAreas[0];
				if (area.Width < 0) { area.Width = area.X; area.Height = area.Y; }
			}
			if (area.Width < area.X || area.Height < area.Y) { return; }

			// Column widths: 1/256 of the default character width (pixels at 96 dpi, as the
			// engine places shapes); row heights in points.
			int fontPixel = (int)(fonts[0].fontPoint * 96.0 / 72.0 + 0.5);
			double charWidth = Math.Max(1, (int)(fontPixel / 2.0 + 0.5));
			int[] widthOrg = new int[Math.Max(area.Width, maxX) + 2];
			int[] heightOrg = new int[Math.Max(area.Height, maxY) + 2];
			int[] cellWidth = new int[widthOrg.Length];
			int[] cellHeight = new int[heightOrg.Length];
			for (int i = 0; i < widthOrg.Length; i++)
			{
				widthOrg[i] = (int)Math.Round(core.GetColWidth(i) / 256.0 * charWidth * 2540 / 96);
				cellWidth[i] = widthOrg[i] * scale / 100;
			}
			for (int i = 0; i < heightOrg.Length; i++)
			{
				heightOrg[i] = (int)Math.Round(core.GetRowHeight(i) * 2540 / 72);
				cellHeight[i] = heightOrg[i] * scale / 100;
			}
			int vCount = 0, hCount = 0;
			core.GetBreakCount(ref vCount, ref hCount);
			int[] vBreaks = new int[vCount], hBreaks = new int[hCount];
			core.GetVBreak(vBreaks, vCount);
			core.GetHBreak(hBreaks, hCount);

			// The pages: columns and rows up to the printable size, or to a page break.
			if (orientation == 0)
			{
				int swap = paperWidth;
				paperWidth = paperHeight;
				paperHeight = swap;
			}
			Size printable = new Size(paperWidth * 10 - (margin.X + margin.Width) * 100, paperHeight * 10 - (margin.Y + margin.Height) * 100);
			List<Point> columns = Split(cellWidth, area.X, area.Width, printable.Width, vBreaks);
			// Print title rows are printed again above each page that starts below them.
			int titleTop = -1, titleEnd = int.MaxValue;
			foreach (Rectangle title in core.NameRangePos("Print_Titles") ?? new Rectangle[0])
			{
				if (title.X == 0 && title.Height < 65535) { titleTop = title.Y; titleEnd = title.Height; }
			}
			int titleHeight = titleTop < 0 ? 0 : Sum(cellHeight, titleTop, titleEnd + 1);
			List<Point> rows = Split(cellHeight, area.Y, area.Height, printable.Height, hBreaks, titleEnd, titleHeight);
			FromTo fromTo = new FromTo(info.pageInfo);
			int pageNo = 0;
			for (int outer = 0; outer < (order == 0 ? columns.Count : rows.Count); outer++)
			{
				for (int inner = 0; inner < (order == 0 ? rows.Count : columns.Count); inner++)
				{
					Point column = columns[order == 0 ? outer : inner];
					Point row = rows[order == 0 ? inner : outer];
					if (!fromTo.Check(++pageNo)) { continue; }
					ViewData view = new ViewData();
					view.sheetNo = this.reportInfo.Count;
					view.sheetName = info.sheetName;
					view.pageNo = pageStart > 0 ? pageStart + pageNo - 1 : 0;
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
					Rectangle cellsRect = new Rectangle(column.X, row.X, column.Y - column.X + 1, row.Y - row.X + 1);
					view.pageRect.Add(cellsRect);
					int titled = row.X > titleEnd ? titleHeight : 0;
					if (titled > 0) { view.pageRect.Add(new Rectangle(column.X, titleTop, column.Y - column.X + 1, titleEnd - titleTop + 1)); }
					view.pageRectCount = view.pageRect.Count;
					Size content = new Size(Sum(cellWidth, column.X, column.Y + 1), Sum(cellHeight, row.X, row.Y + 1) + titled);
					view.offset = new Point(view.marginArea.X + ((center & 1) != 0 ? Math.Max(0, (printable.Width - content.Width) / 2) : 0),
						view.marginArea.Y + titled + ((center & 2) != 0 ? Math.Max(0, (printable.Height - content.Height) / 2) : 0));
					this.ReadCells(core, view, cells, merges, calc);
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
				if (i > start && (length + lengths[i] > size - (start > titleEnd ? titleSize : 0) || Array.IndexOf(breaks, i) >= 0))
				{
					parts.Add(new Point(start, i - 1));
					start = i;
					length = 0;
				}
				length += lengths[i];
			}
			parts.Add(new Point(start, to));
			return parts;
		}

		internal static int Sum(int[] lengths, int from, int to)
		{
			int sum = 0;
			for (int i = from; i < to && i < lengths.Length; i++) { sum += lengths[i]; }
			return sum;
		}

		/// <summary>ページのセル (値は表示形式で整形した文字列)</summary>
		private void ReadCells(CoreComponent core, ViewData view, List<object[]> cells, Rectangle[] merges, Calc calc)
		{
			view.cellTextInfoList = new List<SerializeText>();
			foreach (object[] cell in cells)
			{
				int x = (int)cell[0], y = (int)cell[1], xfno = (int)cell[2], type = (int)cell[4];
				// The page's own cells, or its print title rows (pageRect[1]) just above them.
				Rectangle page = view.pageRect.Find(rect => rect.Contains(x, y));
				if (page.IsEmpty) { continue; }
				int top = view.offset.Y - (page == view.pageRect[0] ? 0 : Sum(view.cellHeight, page.Y, page.Bottom));
				Rectangle span = new Rectangle(x, y, 1, 1);
				foreach (Rectangle merge in merges)
				{
					if (merge.X == x && merge.Y == y) { span = new Rectangle(x, y, merge.Width - x + 1, merge.Height - y + 1); }
				}
				CellData data = new CellData();
				data.type = type;
				data.start = span;
				data.end = new Rectangle(view.offset.X + Sum(view.cellWidth, page.X, x), top + Sum(view.cellHeight, page.Y, y),
					Sum(view.cellWidth, x, span.Right), Sum(view.cellHeight, y, span.Bottom));
				data.formula = (string)cell[6];
				data.isValidFormula = !string.IsNullOrEmpty(data.formula);
				data.pos = -1;
				CellAttrInfo attr = xfno < view.attrInfo.Count ? view.attrInfo[xfno] : new CellAttrInfo();
				data.fmt = core.GetFormat(attr.ifmt);
				double value = (double)cell[5];
				object result = data.isValidFormula ? calc.Value(x, y) : null;
				if (result is string) { type = 1; cell[3] = result; }
				if (result is double) { type = 2; value = (double)result; }
				data.type = type;
				// Every cell has its attribute (xfno) there; a blank cell has no text.
				SerializeText serialize = new SerializeText();
				serialize.xfno = xfno;
				data.pos = view.cellTextInfoList.Count;
				view.cellTextInfoList.Add(serialize);
				if (type == 1 || type == 2)
				{
					int color = -1;
					bool isDateTime = false;
					string text = core.FormatCellData(type, type == 1 ? (string)cell[3] ?? "" : null, value, data.fmt, attr.ifmt, true, ref color, ref isDateTime);
					if (type == 2 && value < 0) { data.sign = 1; }
					TextInfo textInfo = new TextInfo();
					textInfo.text = text;
					textInfo.fontNo = attr.ifnt;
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
			Rectangle page = view.pageRect[0];
			view.shapeTextInfoList = new List<SerializeText>();
			Rectangle pageOrg = new Rectangle(Sum(view.widthOrg, 0, page.X), Sum(view.heightOrg, 0, page.Y),
				Sum(view.widthOrg, page.X, page.Right), Sum(view.heightOrg, page.Y, page.Bottom));
			foreach (object[] shape in shapes)
			{
				SHAPEDATA data = (SHAPEDATA)shape[0];
				SHAPEPOSITION position = (SHAPEPOSITION)shape[1];
				TEXTBOXINFO textBox = (TEXTBOXINFO)shape[2];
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
				info.shapeLine.width = data.lineWidth / 360;
				info.shapeLine.style = data.lineColor == uint.MaxValue ? 0xFFFFFFFF : data.lineDash;
				info.shapeLine.foreColor = ToColor(data.lineColor, view.palette);
				info.shapeLine.backColor = ToColor(data.lineBackColor, view.palette);
				info.shapeLine.arrowStyleS = (byte)data.arrowStyleS;
				info.shapeLine.arrowStyleE = (byte)data.arrowStyleE;
				info.shapeLine.arrowSizeS = (byte)data.arrowSizeS;
				info.shapeLine.arrowSizeE = (byte)data.arrowSizeE;
				info.shapeFill.style = data.isNoFill ? 0u : 1u + data.fillEffect;
				info.shapeFill.foreColor = ToColor(data.fillEffect == 1 ? data.foreColor : data.fillColor, view.palette);
				info.shapeFill.backColor = ToColor(data.backColor, view.palette);
				if (data.blipNo > 0)
				{
					info.image = core.GetImageData(data.blipNo);
					if (info.image != null)
					{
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
				return palette != null && index < palette.Length ? palette[index] : (index == 0x40 ? Color.Black : Color.White);
			}
			return Color.FromArgb((int)(color & 0xFF), (int)((color >> 8) & 0xFF), (int)((color >> 16) & 0xFF));
		}

		/// <summary>シート first 以降のブックの内容 (テンプレートのファイルが無い時はそれにもします)</summary>
		internal void SetBook(int first, byte[] book)
		{
			for (int i = first; i < this.books.Count; i++)
			{
				this.books[i] = book;
			}
			if (string.IsNullOrEmpty(this.FileName) && this.ReportType != ReportType.Create)
			{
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
			this.files.Add(fileName);
			this.reportInfo[index].fileName = fileName;
		}

		/// <summary>ページとシートの情報を消し、一時ファイルを削除します</summary>
		public void Clear()
		{
			foreach (ViewData page in this.pages)
			{
				page.Dispose();
			}
			this.pages.Clear();
			this.reportInfo.Clear();
			this.books.Clear();
			foreach (string file in this.files)
			{
				File.Delete(file);
			}
			this.files.Clear();
		}

		public void Dispose()
		{
			this.Clear();
		}

		/// <summary>
		/// シートの数式の値 (書き込んだ数式には結果が無いので、表示する前に計算します)
		/// </summary>
		/// <remarks>
		/// Numbers, strings, cells and ranges of the same sheet, + - * / ^ &amp; % and comparisons,
		/// SUM AVERAGE MIN MAX COUNT IF ROUND ROUNDUP ROUNDDOWN ABS INT. Anything else (another
		/// sheet, a name, another function, a circular reference) keeps the book's cached value.
		/// </remarks>
		private class Calc
		{
			private Dictionary<Point, object[]> cells = new Dictionary<Point, object[]>();
			private Dictionary<Point, object> values = new Dictionary<Point, object>();
			private string text;
			private int at;

			public Calc(List<object[]> cells)
			{
				foreach (object[] cell in cells) { this.cells[new Point((int)cell[0], (int)cell[1])] = cell; }
			}

			/// <summary>セルの値 (double か string。計算できない時はブックの値、計算中は null)</summary>
			public object Value(int x, int y)
			{
				Point key = new Point(x, y);
				object value;
				if (this.values.TryGetValue(key, out value)) { return value; }
				object[] cell;
				if (!this.cells.TryGetValue(key, out cell)) { return 0.0; }
				if (string.IsNullOrEmpty((string)cell[6])) { return (int)cell[4] == 2 ? cell[5] : (object)((string)cell[3] ?? ""); }
				this.values[key] = null;
				string saveText = this.text;
				int saveAt = this.at;
				this.text = (string)cell[6];
				this.at = 0;
				try
				{
					value = this.Compare();
					if (this.at < this.text.Length) { value = null; }
				}
				catch (Exception)
				{
					value = null;
				}
				this.text = saveText;
				this.at = saveAt;
				if (value == null) { value = (int)cell[4] == 2 ? cell[5] : (object)((string)cell[3] ?? ""); }
				this.values[key] = value;
				return value;
			}

			private bool Take(string token)
			{
				while (this.at < this.text.Length && this.text[this.at] == ' ') { this.at++; }
				if (string.Compare(this.text, this.at, token, 0, token.Length, true) != 0) { return false; }
				this.at += token.Length;
				return true;
			}

			private object Compare()
			{
				object left = this.Join();
				foreach (string op in new[] { "<>", "<=", ">=", "=", "<", ">" })
				{
					if (!this.Take(op)) { continue; }
					object right = this.Join();
					int c = left is string || right is string ? string.Compare(Text(left), Text(right), true) : Number(left).CompareTo(Number(right));
					bool result = op == "=" ? c == 0 : op == "<>" ? c != 0 : op == "<" ? c < 0 : op == ">" ? c > 0 : op == "<=" ? c <= 0 : c >= 0;
					return result ? 1.0 : 0.0;
				}
				return left;
			}

			private object Join()
			{
				object left = this.Sum();
				while (this.Take("&")) { left = Text(left) + Text(this.Sum()); }
				return left;
			}

			private object Sum()
			{
				object left = this.Product();
				while (true)
				{
					if (this.Take("+")) { left = Number(left) + Number(this.Product()); }
					else if (this.Take("-")) { left = Number(left) - Number(this.Product()); }
					else { return left; }
				}
			}

			private object Product()
			{
				object left = this.Power();
				while (true)
				{
					if (this.Take("*")) { left = Number(left) * Number(this.Power()); }
					else if (this.Take("/")) { left = Number(left) / Number(this.Power()); }
					else { return left; }
				}
			}

			private object Power()
			{
				object left = this.Unary();
				while (this.Take("^")) { left = Math.Pow(Number(left), Number(this.Unary())); }
				return left;
			}

			private object Unary()
			{
				if (this.Take("-")) { return -Number(this.Unary()); }
				if (this.Take("+")) { return this.Unary(); }
				object value = this.Term();
				while (this.Take("%")) { value = Number(value) / 100; }
				return value;
			}

			private object Term()
			{
				if (this.Take("("))
				{
					object value = this.Compare();
					this.Expect(")");
					return value;
				}
				if (this.Take("\""))
				{
					int end = this.text.IndexOf('"', this.at);
					string value = this.text.Substring(this.at, end - this.at);
					this.at = end + 1;
					return value;
				}
				int start = this.at;
				while (this.at < this.text.Length && (char.IsLetterOrDigit(this.text[this.at]) || this.text[this.at] == '.' || this.text[this.at] == '$')) { this.at++; }
				string word = this.text.Substring(start, this.at - start).Replace("$", "").ToUpperInvariant();
				double number;
				if (double.TryParse(word, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, out number)) { return number; }
				if (this.Take("(")) { return this.Function(word); }
				Point cell = Cell(word);
				object referred = this.Value(cell.X, cell.Y);
				if (referred == null || this.Take(":")) { throw new FormatException(); }
				return referred;
			}

			private void Expect(string token)
			{
				if (!this.Take(token)) { throw new FormatException(); }
			}

			/// <summary>"B7" を (列, 行) に (0 から)</summary>
			private static Point Cell(string word)
			{
				int i = 0, x = 0;
				for (; i < word.Length && word[i] >= 'A' && word[i] <= 'Z'; i++) { x = x * 26 + word[i] - 'A' + 1; }
				int y;
				if (i == 0 || i > 3 || !int.TryParse(word.Substring(i), out y) || y < 1) { throw new FormatException(); }
				return new Point(x - 1, y - 1);
			}

			/// <summary>引数 (範囲はその数値のセルを一つずつ)</summary>
			private List<object> Arguments()
			{
				List<object> values = new List<object>();
				if (this.Take(")")) { return values; }
				do
				{
					int start = this.at;
					Point from;
					try
					{
						while (this.at < this.text.Length && char.IsWhiteSpace(this.text[this.at])) { this.at++; }
						int begin = this.at;
						while (this.at < this.text.Length && (char.IsLetterOrDigit(this.text[this.at]) || this.text[this.at] == '$')) { this.at++; }
						from = Cell(this.text.Substring(begin, this.at - begin).Replace("$", "").ToUpperInvariant());
					}
					catch (FormatException)
					{
						from = new Point(-1, -1);
					}
					if (from.X >= 0 && this.Take(":"))
					{
						int begin = this.at;
						while (this.at < this.text.Length && (char.IsLetterOrDigit(this.text[this.at]) || this.text[this.at] == '$')) { this.at++; }
						Point to = Cell(this.text.Substring(begin, this.at - begin).Replace("$", "").ToUpperInvariant());
						foreach (KeyValuePair<Point, object[]> cell in this.cells)
						{
							Point p = cell.Key;
							if (p.X >= Math.Min(from.X, to.X) && p.X <= Math.Max(from.X, to.X) && p.Y >= Math.Min(from.Y, to.Y) && p.Y <= Math.Max(from.Y, to.Y))
							{
								object value = this.Value(p.X, p.Y);
								if (value is double) { values.Add(value); }
								if (value == null) { throw new FormatException(); }
							}
						}
						continue;
					}
					this.at = start;
					values.Add(this.Compare());
				}
				while (this.Take(","));
				this.Expect(")");
				return values;
			}

			private object Function(string name)
			{
				if (name == "IF")
				{
					List<object> args = this.Arguments();
					return Number(args[0]) != 0 ? args[1] : args.Count > 2 ? args[2] : 0.0;
				}
				List<double> numbers = this.Arguments().ConvertAll(Number);
				switch (name)
				{
					case "SUM": return numbers.Count == 0 ? 0.0 : Sum(numbers);
					case "AVERAGE": return Sum(numbers) / numbers.Count;
					case "MIN": return numbers.Count == 0 ? 0.0 : numbers.Min();
					case "MAX": return numbers.Count == 0 ? 0.0 : numbers.Max();
					case "COUNT": return (double)numbers.Count;
					case "ABS": return Math.Abs(numbers[0]);
					case "INT": return Math.Floor(numbers[0]);
					case "ROUND": return Round(numbers[0], numbers[1], 0.5);
					case "ROUNDUP": return Round(numbers[0], numbers[1], 1 - 1e-9);
					case "ROUNDDOWN": return Round(numbers[0], numbers[1], 0);
				}
				throw new FormatException();
			}

			private static double Sum(List<double> numbers)
			{
				double sum = 0;
				foreach (double number in numbers) { sum += number; }
				return sum;
			}

			/// <summary>桁数 digits で 0 から離れる方へ add を足して切り捨て</summary>
			private static double Round(double value, double digits, double add)
			{
				double scale = Math.Pow(10, (int)digits);
				return Math.Sign(value) * Math.Floor(Math.Abs(value) * scale + add) / scale;
			}

			private static double Number(object value)
			{
				if (value is double) { return (double)value; }
				double number;
				if (string.IsNullOrEmpty((string)value)) { return 0; }
				if (double.TryParse((string)value, out number)) { return number; }
				throw new FormatException();
			}

			private static string Text(object value)
			{
				return value is double ? ((double)value).ToString(System.Globalization.CultureInfo.InvariantCulture) : (string)value ?? "";
			}
		}
	}
}
