/*
 * Builds Excel reports through a CoreComponent that holds the open book and its current sheet,
 * which the Cell, Pos, row and column calls act on. The Report, Page, Section, PDF and Cell
 * objects exposed as properties are each built with this component. The internal methods here
 * carry a book through its life: open a template or new book, start pages or sections, fill cells,
 * then end the book and save, print or write it as PDF. Errors are not thrown; each operation
 * stores an ErrorNo, read back through ErrorNo and ErrorMessage. Section reports keep counters of
 * details and inserted rows, which shift where detail and footer cells land.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using JalvoRia.VBReport8.Xls;

namespace JalvoRia.VBReport8
{
	/// <summary>
	/// セルレポート (Excel のテンプレートから帳票を作るコンポーネント)
	/// </summary>
	/// <remarks>
	/// Report.File opens the template; each page is a copy of one of its sheets, added after
	/// them. Report.End deletes the template sheets, names the pages and writes the report to a
	/// work file, which Report.SaveAs copies. With Page.Repeat the next pages are stacked down
	/// one sheet: each is filled on a fresh copy of the template sheet just before that sheet
	/// (SheetNo + 1; the stacking sheet is SheetNo + 2) and its rows are copied down by
	/// RowOffset. A section page grows by the detail rows of the template, inserted above the
	/// footer.
	/// </remarks>
	public class CellReport : Component
	{
		#region メンバ変数

		/// <summary>
		/// Owns the open book and its current sheet (SheetNo); every sheet, row and cell operation
		/// here goes through it.
		/// </summary>
		private CoreComponent coreComponent = new CoreComponent();
		private Report report;
		private Page page;
		private Section section;
		private PDFOption pdf;
		private Cell cell;
		private SectionHeader sectionHeader;
		private SectionFooter sectionFooter;
		private SectionDetail sectionDetail;

		/// <summary>
		/// Holds the result of the last operation. Each call overwrites it, so read it right after
		/// the call of interest.
		/// </summary>
		private ErrorNo errorNo = ErrorNo.OK;
		private ScaleMode scaleMode = ScaleMode.Pixel;
		/// <summary>作成中の帳票を書き込む一時ファイル</summary>
		private List<string> workFiles = new List<string>();
		/// <summary>
		/// True while a book is open in coreComponent; the save, print and PDF methods test it and
		/// end the book first.
		/// </summary>
		private bool isOpened;
		/// <summary>
		/// True for a book made by ReportCreate. PageStart then accepts an unknown sheet name as
		/// the page's name instead of failing with SheetNotFound.
		/// </summary>
		private bool isCreate;
		/// <summary>テンプレートのシート名 (ブックの先頭からのシート)</summary>
		private List<string> templateNames = new List<string>();
		/// <summary>作成したページのテンプレートのシート番号と名前</summary>
		private List<KeyValuePair<int, string>> pages = new List<KeyValuePair<int, string>>();
		/// <summary>
		/// True between NewPage and PageEnd. Without it, PageNext and PageEnd do nothing and
		/// SetPageName fails.
		/// </summary>
		private bool isPageStart;
		/// <summary>新しいブックで Page.Start に渡したページの名前</summary>
		private string startName;
		/// <summary>
		/// Counts each new sheet and each repeat position, so a sheet stacked with three positions
		/// adds three.
		/// </summary>
		private int totalPage;
		/// <summary>作成した帳票 (Report.Start の名前ごと)</summary>
		private Documents documents = new Documents();
		/// <summary>作成中の帳票のドキュメント</summary>
		private Document document;

		/// <summary>
		/// These are the Page.Repeat settings. repeatRows is the number of rows per position (0
		/// means no repeat), repeatCount is the number of positions per sheet (-1 means no limit),
		/// and repeatIndex is the position being filled on the current sheet.
		/// </summary>
		private int repeatRows;
		private int repeatCount = -1;
		private int repeatIndex;
		/// <summary>
		/// True while the next position is filled on its own copy of the template. That copy sits
		/// before the page, so it shifts OutputSheetNo up by one.
		/// </summary>
		private bool inRepeatNext;

		private bool isSectionStart;
		private bool isSectionPageRepeat;
		/// <summary>
		/// Set once DetailNext ends a page by a break or the detail limit; the next page is only
		/// made by the next DetailStart.
		/// </summary>
		private bool isSectionPageFull;
		/// <summary>
		/// Counts the pages of the current section from 1 and is passed to SectionNewPage and
		/// SectionEndPage.
		/// </summary>
		private int sectionPageNo;
		/// <summary>
		/// detailTop and detailHeight locate the template's detail rows; detailHeight stays 1 until
		/// SectionDetail parses a range.
		/// </summary>
		private int detailTop;
		private int detailHeight = 1;
		/// <summary>
		/// detailIndex is the slot being filled (-1 before a page's first DetailStart), detailCount
		/// counts finished details on the page, and insertedRows is how far the footer has moved
		/// down.
		/// </summary>
		private int detailIndex = -1;
		private int detailCount;
		private int insertedRows;
		/// <summary>
		/// 0 means no detail limit per page. Above 0, it ends the page and sets how many slots
		/// SectionReportToFill fills.
		/// </summary>
		private int maxDetailCount;

		#endregion

		#region コンストラクタ

		public CellReport()
		{
			// The facade objects are made once and returned by the properties for the component's
			// whole life.
			this.report = new Report(this);
			this.page = new Page(this);
			this.section = new Section(this);
			this.pdf = new PDFOption(this);
			this.cell = new Cell(this);
			this.sectionHeader = new SectionHeader(this);
			this.sectionFooter = new SectionFooter(this);
			this.sectionDetail = new SectionDetail(this);
		}

		public CellReport(IContainer container) : this()
		{
			// Adding itself to the container lets the container dispose this component, which also
			// deletes its work files.
			container.Add(this);
		}

		protected override void Dispose(bool disposing)
		{
			if (disposing)
			{
				// Disposing clears the documents and deletes every temporary work file this
				// component created, so reports must be saved, printed or exported before
				// disposal.
				this.coreComponent.Dispose();
				this.documents.AllClear();
				foreach (string file in this.workFiles)
				{
					File.Delete(file);
				}
				this.workFiles.Clear();
			}
			base.Dispose(disposing);
		}

		#endregion

		#region イベント

		/// <summary>レポートの開始 (データから作る時)</summary>
		public event EventHandler RunReportStart;

		/// <summary>ページの開始 (データから作る時)</summary>
		public event EventHandler RunPageStart;

		/// <summary>セクションが次のページに移った時 (ヘッダーを繰り返す時)</summary>
		public event SectionNewPageEventHandler SectionNewPage;

		/// <summary>セクションのページが終わる時 (フッターを繰り返す時)</summary>
		public event SectionEndPageEventHandler SectionEndPage;

		/// <summary>PDF の 1 ページを保存した時 (Stop で保存を止めます)</summary>
		public event PDFPageSavedEventHandler PDFPageSaved;

		internal void OnRunReportStart()
		{
			if (this.RunReportStart != null) { this.RunReportStart(this, EventArgs.Empty); }
		}

		internal void OnRunPageStart()
		{
			if (this.RunPageStart != null) { this.RunPageStart(this, EventArgs.Empty); }
		}

		/// <summary>
		/// デザイン (CellInfoEditor で作ったブックの CellInfo) をそのデータセットから帳票にします。
		/// 終わると帳票は閉じているので、Report.SaveAs で保存します。
		/// </summary>
		/// <param name="cellInfo">ブックの CellInfo (CellDesigner.GetCellInfo)</param>
		/// <param name="fileName">テンプレートのファイル (空は新しいブック)</param>
		/// <param name="sheetName">テンプレートのシート名</param>
		/// <param name="version">新しいブックのバージョン</param>
		/// <param name="pageInfo">ページの識別</param>
		public ErrorNo Run(Design.CellInfo cellInfo, string fileName, string sheetName, ExcelVersion version, string pageInfo)
		{
			// A ReportManager working through this component turns the design into a report; its
			// result becomes errorNo, which is also returned.
			ReportManager reportManager = new ReportManager(this);
			reportManager.FileName = fileName;
			reportManager.SheetName = sheetName;
			reportManager.ExcelVersion = version;
			reportManager.PageInfo = pageInfo;
			this.SetError(reportManager.Run(cellInfo));
			return this.errorNo;
		}

		#endregion

		#region プロパティ

		public Report Report { get { return this.report; } }

		public Page Page { get { return this.page; } }

		public Section Section { get { return this.section; } }

		public PDFOption PDF { get { return this.pdf; } }

		internal CoreComponent CoreComponent { get { return this.coreComponent; } }

		/// <summary>テンプレートのファイル名</summary>
		public string FileName { get; set; }

		/// <summary>Excel のテンプレートを使うかどうか</summary>
		public bool ExcelMode { get; set; }

		public ExcelFileType ExcelFileType
		{
			get { return this.coreComponent.ExcelFileType; }
			set { this.coreComponent.ExcelFileType = value; }
		}

		public ScaleMode ScaleMode
		{
			get { return this.scaleMode; }
			set { this.scaleMode = value; }
		}

		/// <summary>一時ファイルの格納場所 (null はシステムの一時フォルダ)</summary>
		public string TemporaryPath
		{
			// The path lives in the static Document setting, so it applies to every CellReport;
			// the core also gets it for its own temporary files.
			get { return Document.TemporaryPath; }
			set
			{
				Document.TemporaryPath = value;
				this.coreComponent.TemporaryPath = value;
			}
		}

		public ErrorNo ErrorNo { get { return this.errorNo; } }

		public string ErrorMessage
		{
			get
			{
				string message;
				// A code missing from the table gets a generic text that carries the code's
				// number.
				return errorMessages.TryGetValue(this.errorNo, out message)
					? message : string.Format("エラーが発生しました。(エラー番号 {0})", (int)this.errorNo);
			}
		}

		internal bool IsSectionStart { get { return this.isSectionStart; } }

		/// <summary>ページの繰り返しで、次の位置を作成中かどうか</summary>
		internal bool InRepeatNext { get { return this.inRepeatNext; } }

		/// <summary>作成中の位置のシートの前のシート番号 (+1 が作成中、+2 が繰り返し先のシート)</summary>
		internal int SheetNo { get { return this.OutputSheetNo - 2; } }

		/// <summary>繰り返し先のシートでの作成中の位置の行</summary>
		internal int RowOffset { get { return this.repeatIndex * this.repeatRows; } }

		/// <summary>
		/// When set, EndSectionPage adds empty detail slots up to maxDetailCount before the page
		/// ends.
		/// </summary>
		internal bool SectionReportToFill { get; set; }

		internal int SectionMaxDetailCount { set { this.maxDetailCount = value; } }

		/// <summary>ページ内の明細の番号 (-1 は新しいページ)</summary>
		internal int SectionDetailIndex { get { return this.detailIndex; } }

		internal string PDFTitle { get; set; }
		internal string PDFAuthor { get; set; }
		internal string PDFSubject { get; set; }
		internal string PDFApplication { get; set; }
		internal string PDFProducer { get; set; }
		internal ImageType PDFImageType { get; set; }
		internal string[] PDFEmbedFonts { get; set; }
		internal int PDFQuality { get; set; }
		internal int PDFPatternQuality { get; set; }
		internal bool PDFIsReplaceYenSign { get; set; }
		internal string PDFOwnerPassword { get; set; }
		internal string PDFUserPassword { get; set; }
		internal PDFEncryptionType PDFEncryptionType { get; set; }
		internal PDFPermit PDFPermit { get; set; }
		internal string[][] PDFEUDCFiles { get; set; }

		/// <summary>作成中のページのシート番号</summary>
		private int OutputSheetNo
		{
			// Template sheets come first, then one sheet per page, so the last page sits at
			// templateNames.Count + pages.Count - 1. While a repeat position is filled, its fresh
			// copy sits before the page, adding one. For example, 2 template sheets and 3 pages
			// give sheet 4, or 5 during a repeat.
			get { return this.templateNames.Count + this.pages.Count - 1 + (this.inRepeatNext ? 1 : 0); }
		}

		#endregion

		#region セル

		public Cell Cell(string cell)
		{
			// Every Cell and Pos overload selects the range in the core and returns the same
			// shared Cell object, not a new one per range.
			this.coreComponent.Cell(cell);
			return this.cell;
		}

		public Cell Cell(string cell, int x, int y)
		{
			this.coreComponent.Cell(cell, x, y);
			return this.cell;
		}

		public Cell Pos(int sx, int sy)
		{
			this.coreComponent.Pos(sx, sy);
			return this.cell;
		}

		public Cell Pos(int sx, int sy, int ex, int ey)
		{
			this.coreComponent.Pos(sx, sy, ex, ey);
			return this.cell;
		}

		/// <summary>セクションのフッターのセル (挿入した明細の行だけ下に移ります)</summary>
		internal Cell FooterCell(string cell)
		{
			// The footer moves down by every detail row inserted so far. For example, with detail
			// height 2 and three details, insertedRows is 4, so a footer cell on row 10 is written
			// on row 14.
			return this.Cell(cell, 0, this.insertedRows);
		}

		internal void SetError(ErrorNo errorNo)
		{
			// Records the code without raising anything; the next operation overwrites it.
			this.errorNo = errorNo;
		}

		#endregion

		#region 行と列

		public void RowInsert(int sy) { this.RowInsert(sy, 1); }

		public void RowInsert(int sy, int count)
		{
			// The row and column methods act on the core's current sheet and copy its ErrorNo back
			// afterwards.
			this.coreComponent.RowInsert(sy, count);
			this.SetError(this.coreComponent.ErrorNo);
		}

		public void RowDelete(int sy) { this.RowDelete(sy, 1); }

		public void RowDelete(int sy, int count)
		{
			this.coreComponent.RowDelete(sy, count);
			this.SetError(this.coreComponent.ErrorNo);
		}

		/// <summary>行をコピーバッファに入れます</summary>
		public void RowCopy(int sy) { this.RowCopy(sy, -1); }

		public void RowCopy(int sy, int dy)
		{
			this.coreComponent.RowCopy(sy, dy);
			this.SetError(this.coreComponent.ErrorNo);
		}

		/// <summary>コピーバッファの行を挿入します</summary>
		public void RowInsertCopied(int sy) { this.RowInsertCopied(sy, 1); }

		public void RowInsertCopied(int sy, int count)
		{
			// Blank rows are inserted first, then the copy buffer is pasted into each, so count 3
			// at row 5 fills rows 5, 6 and 7.
			this.coreComponent.RowInsert(sy, count);
			for (int i = 0; i < count; i++)
			{
				this.coreComponent.RowPaste(sy + i);
			}
			this.SetError(this.coreComponent.ErrorNo);
		}

		public void ColumnInsert(int sx) { this.ColumnInsert(sx, 1); }

		public void ColumnInsert(int sx, int count)
		{
			this.coreComponent.ColumnInsert(sx, count);
			this.SetError(this.coreComponent.ErrorNo);
		}

		public void ColumnDelete(int sx) { this.ColumnDelete(sx, 1); }

		public void ColumnDelete(int sx, int count)
		{
			this.coreComponent.ColumnDelete(sx, count);
			this.SetError(this.coreComponent.ErrorNo);
		}

		/// <summary>列をコピーバッファに入れます</summary>
		public void ColumnCopy(int sx) { this.ColumnCopy(sx, -1); }

		public void ColumnCopy(int sx, int dx)
		{
			this.coreComponent.ColumnCopy(sx, dx);
			this.SetError(this.coreComponent.ErrorNo);
		}

		/// <summary>コピーバッファの列を挿入します</summary>
		public void ColumnInsertCopied(int sx) { this.ColumnInsertCopied(sx, 1); }

		public void ColumnInsertCopied(int sx, int count)
		{
			// Follows the same two steps as RowInsertCopied, applied to columns.
			this.coreComponent.ColumnInsert(sx, count);
			for (int i = 0; i < count; i++)
			{
				this.coreComponent.ColumnPaste(sx + i);
			}
			this.SetError(this.coreComponent.ErrorNo);
		}

		#endregion

		#region レポート

		internal void ReportStart(string name)
		{
			if (this.isOpened)
			{
				// A book still open is closed before the page, repeat and template state is reset
				// for the new report.
				this.coreComponent.CloseBook(false);
			}
			this.isOpened = false;
			this.isPageStart = false;
			this.isSectionStart = false;
			this.inRepeatNext = false;
			this.repeatRows = 0;
			this.repeatCount = -1;
			this.totalPage = 0;
			this.pages.Clear();
			this.templateNames.Clear();
			// A null name is keyed as empty. An existing document of that name is reused, which is
			// why ReportEnd records its ReportInfo.Count before reading the next book into it.
			this.document = this.documents[name ?? ""];
			if (this.document == null)
			{
				this.document = new Document(name);
				this.documents.Add(this.document);
			}
			this.SetError(ErrorNo.OK);
		}

		/// <summary>Report.Start の名前の帳票 (無い時は null)</summary>
		public Document GetDocument(string name)
		{
			Document document = this.documents[name ?? ""];
			if (document != null)
			{
				// The viewer saves the PDF with the report's picture settings as they are now.
				document.PDFImageType = this.PDFImageType;
				document.PDFQuality = this.PDFQuality;
			}
			return document;
		}

		/// <summary>FileName のテンプレートを開きます</summary>
		internal void ReportFile()
		{
			// The type is set before SetDocument and NewWorkFile, which copy it into the document
			// and choose the work file's extension from it. Only an .xlsx extension (in any case)
			// gives xlsx; a null FileName gives xls.
			this.ExcelFileType = string.Compare(Path.GetExtension(this.FileName), ".xlsx", true) == 0 ? ExcelFileType.xlsx : ExcelFileType.xls;
			this.isCreate = false;
			this.SetDocument(ReportType.File, this.FileName);
			this.Open(this.coreComponent.OpenBook(this.NewWorkFile(), this.FileName ?? ""));
		}

		/// <summary>ストリームから読んだテンプレートを開きます</summary>
		internal void ReportStream(byte[] bytes)
		{
			// ReportEmbed opens the bytes; SetDocument then runs again only to mark the document
			// as Stream instead of Embed.
			this.ReportEmbed(bytes);
			this.SetDocument(ReportType.Stream, "");
		}

		/// <summary>埋め込みのテンプレートを開きます</summary>
		internal void ReportEmbed(byte[] bytes)
		{
			this.isCreate = false;
			this.SetDocument(ReportType.Embed, "");
			this.Open(this.coreComponent.OpenBookEmbed(this.NewWorkFile(), bytes));
		}

		/// <summary>新しいブックに帳票を作ります</summary>
		internal void ReportCreate(ExcelVersion version)
		{
			// Ver2007 and Ver2010 make an .xlsx book, the older versions an .xls book.
			this.ExcelFileType = (version == ExcelVersion.Ver2007 || version == ExcelVersion.Ver2010) ? ExcelFileType.xlsx : ExcelFileType.xls;
			this.isCreate = true;
			this.SetDocument(ReportType.Create, "");
			this.Open(this.coreComponent.CreateBook(this.NewWorkFile(), 1, (xlsVersion)0));
		}

		private void SetDocument(ReportType reportType, string fileName)
		{
			// Opening a book without Report.Start first starts an unnamed report.
			if (this.document == null)
			{
				this.ReportStart("");
			}
			this.document.ReportType = reportType;
			this.document.FileName = fileName ?? "";
			this.document.ExcelFileType = this.ExcelFileType;
			this.document.ExcelMode = this.ExcelMode;
		}

		private void Open(int result)
		{
			// A negative result from the core keeps isOpened false, records no template names and
			// reports the core's error.
			if (result < 0)
			{
				this.SetError(this.coreComponent.ErrorNo);
				return;
			}
			this.isOpened = true;
			// Every sheet of the opened book counts as a template. Pages are appended after them,
			// and ReportEnd deletes them all.
			for (int i = 0; i < this.coreComponent.SheetCount; i++)
			{
				this.templateNames.Add(this.coreComponent.SheetName2(i));
			}
			this.SetError(ErrorNo.OK);
		}

		private string NewWorkFile()
		{
			string fileName;
			// Each opened book gets its own random RP file in TemporaryPath. The last entry in
			// workFiles belongs to the current report, and Dispose deletes them all.
			Tools.GetRandomFileName(Document.TemporaryPath, "RP", this.ExcelFileType == ExcelFileType.xlsx ? "xlsx" : "xls", out fileName);
			this.workFiles.Add(fileName);
			return fileName;
		}

		/// <summary>
		/// 帳票を閉じます (テンプレートのシートを削除し、ページに名前を付けて書き込みます)
		/// </summary>
		internal void ReportEnd()
		{
			if (!this.isOpened)
			{
				return;
			}
			// Ending the section and the page copies any pending repeat position into its sheet,
			// so no work copy is left behind.
			this.SectionEnd();
			this.PageEnd();
			if (this.pages.Count > 0)
			{
				// The template sheets are the first templateNames.Count sheets, so deleting them
				// leaves the pages at sheets 0 to pages.Count - 1, in order.
				this.coreComponent.DeleteSheet(0, this.templateNames.Count);
				HashSet<string> names = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
				for (int i = 0; i < this.pages.Count; i++)
				{
					// A page with no name set takes its template's name. Names are cut to 31
					// characters, Excel's sheet name limit.
					string name = this.pages[i].Value ?? this.templateNames[this.pages[i].Key];
					if (name.Length > 31) { name = name.Substring(0, 31); }
					string unique = name;
					// Names are compared ignoring case. A clash gets " (2)", " (3)" and so on,
					// with the base shortened to stay within 31 characters. For example, three
					// pages from template Sheet1 are named Sheet1, Sheet1 (2) and Sheet1 (3).
					for (int n = 2; names.Contains(unique); n++)
					{
						string suffix = string.Format(" ({0})", n);
						unique = name.Substring(0, Math.Min(name.Length, 31 - suffix.Length)) + suffix;
					}
					names.Add(unique);
					this.coreComponent.SheetNo = i;
					this.coreComponent.SheetName = unique;
				}
				this.coreComponent.ActiveSheet = 0;
			}
			// The document's ReportInfo.Count before reading is passed to SetBook as the position
			// of this book's entries.
			int first = this.document.ReportInfo.Count;
			string workFile = this.workFiles[this.workFiles.Count - 1];
			bool xlsx = this.ExcelFileType == ExcelFileType.xlsx;
			// The core's error at this point is kept, because reopening and reading can overwrite
			// it; for xls it is replaced by the error of writing the book.
			ErrorNo errorNo = this.coreComponent.ErrorNo;
			if (!xlsx)
			{
				// The xls engine writes its book first and opens it again, so that NPOI computes the
				// Document's formulas over that book (an .xlsx book is computed open, then written).
				this.coreComponent.CloseBook(true);
				errorNo = this.coreComponent.ErrorNo;
				this.coreComponent.OpenBook(workFile, "");
			}
			this.document.Read(this.coreComponent, 0, this.pages.Count, this.coreComponent.FormulaBook(workFile));
			// The kept error is put back in the core in place of Read's. For xlsx, the final
			// CloseBook writes the book and its error becomes the result; for xls, the earlier
			// write's error is the result.
			this.coreComponent.SetError(errorNo);
			this.coreComponent.CloseBook(xlsx);
			this.isOpened = false;
			this.SetError(xlsx ? this.coreComponent.ErrorNo : errorNo);
			// The written work file's bytes are stored in the document only when there were pages
			// and the file exists.
			if (this.pages.Count > 0 && File.Exists(this.workFiles[this.workFiles.Count - 1]))
			{
				this.document.SetBook(first, File.ReadAllBytes(this.workFiles[this.workFiles.Count - 1]));
			}
		}

		/// <summary>作成した帳票をファイルに保存します</summary>
		internal void ReportSaveAs(string fileName, ExcelVersion version)
		{
			if (this.isOpened)
			{
				this.ReportEnd();
			}
			// The book is written in its own format: an .xlsx book as Ver2007/Ver2010, an .xls book as the older versions.
			if ((version == ExcelVersion.Ver2007 || version == ExcelVersion.Ver2010) != (this.ExcelFileType == ExcelFileType.xlsx))
			{
				this.SetError(ErrorNo.InvalidParameter);
				return;
			}
			// With no written work file there is nothing to copy; the copy overwrites fileName if
			// it already exists.
			if (this.workFiles.Count == 0 || !File.Exists(this.workFiles[this.workFiles.Count - 1]))
			{
				this.SetError(ErrorNo.NotOpened);
				return;
			}
			try
			{
				File.Copy(this.workFiles[this.workFiles.Count - 1], fileName, true);
				this.SetError(ErrorNo.OK);
			}
			catch (Exception)
			{
				this.SetError(ErrorNo.WriteFailed);
			}
		}

		/// <summary>帳票を印刷します (ViewerControl と同じ印刷。空のプリンタ名は通常使うプリンタ)</summary>
		internal void ReportPrintOut(string printerName, string printPageInfo, int copies)
		{
			if (this.isOpened)
			{
				this.ReportEnd();
			}
			if (this.document == null)
			{
				this.SetError(ErrorNo.NotOpened);
				return;
			}
			using (ViewerControl viewer = new ViewerControl())
			{
				// The report is printed through a viewer built on the document, with no progress
				// dialog. If SetPrinter fails, nothing prints, and the result follows the viewer's
				// ErrorNo either way.
				viewer.ShowProgressDialog = false;
				viewer.Document = this.document;
				if (viewer.SetPrinter(false, printerName))
				{
					viewer.Print(this.document.DocumentName, printPageInfo, (short)copies);
				}
				this.SetError(viewer.ErrorNo == ExceptionErrorCode.Success ? ErrorNo.OK : ErrorNo.PrintFailed);
			}
		}

		/// <summary>
		/// 作成した帳票を PDF にします (PDF のオプションを使い、ページごとに PDFPageSaved を起こします)
		/// </summary>
		internal void ReportSavePDF(Stream stream)
		{
			if (this.isOpened)
			{
				this.ReportEnd();
			}
			// A document with no pages is treated as not opened.
			if (this.document == null || this.document.AllPage == 0)
			{
				this.SetError(ErrorNo.NotOpened);
				return;
			}
			using (JalvoRia.PDF.Document pdf = new JalvoRia.PDF.Document())
			{
				pdf.Title = this.PDFTitle;
				pdf.Author = this.PDFAuthor;
				pdf.Subject = this.PDFSubject;
				pdf.Creator = this.PDFApplication;
				pdf.Producer = this.PDFProducer;
				// A PatternQuality of 0 or less falls back to 75.
				pdf.Resources.PatternQuality = this.PDFPatternQuality > 0 ? this.PDFPatternQuality : 75;
				pdf.Resources.EmbedFonts = this.PDFEmbedFonts;
				pdf.Resources.ReplaceYenSign = this.PDFIsReplaceYenSign;
				pdf.Encrypt(this.PDFEncryptionType, this.PDFOwnerPassword, this.PDFUserPassword, this.PDFPermit);
				// DrawPdf calls back after each page and receives the handler's Stop. DrawPdf
				// returning false is reported as UserStopped, and nothing is written to the
				// stream.
				bool saved = Draw.DrawPdf(this.document, pdf, this.PDFImageType, this.PDFQuality, (pageNo, totalPage) =>
				{
					PDFPageSavedEventArgs e = new PDFPageSavedEventArgs(pageNo, totalPage);
					if (this.PDFPageSaved != null) { this.PDFPageSaved(this, e); }
					return e.Stop;
				});
				if (!saved)
				{
					this.SetError(ErrorNo.UserStopped);
					return;
				}
				try
				{
					// Only an exception from Save maps to StreamWrite; the early returns still
					// dispose the PDF document through using.
					pdf.Save(stream);
				}
				catch (Exception)
				{
					this.SetError(ErrorNo.StreamWrite);
					return;
				}
			}
			this.SetError(ErrorNo.OK);
		}

		/// <summary>作成した帳票を PDF ファイルに保存します</summary>
		internal void ReportSavePDF(string fileName)
		{
			// The whole PDF is built in memory first, so the file is written only after every page
			// was drawn and saved; a failed file write gives WriteFailed.
			MemoryStream stream = new MemoryStream();
			this.ReportSavePDF(stream);
			if (this.errorNo != ErrorNo.OK)
			{
				return;
			}
			try
			{
				File.WriteAllBytes(fileName, stream.ToArray());
			}
			catch (Exception)
			{
				this.SetError(ErrorNo.WriteFailed);
			}
		}

		#endregion

		#region ページ

		internal void PageStart()
		{
			this.PageStart("", "");
		}

		/// <summary>
		/// テンプレートのシートを写して新しいページを始めます
		/// </summary>
		/// <param name="sheetName">シート名 (空はテンプレートの先頭のシート。新しいブックではページの名前)</param>
		/// <param name="pageInfo">出力ファイルの識別番号</param>
		internal void PageStart(string sheetName, string pageInfo)
		{
			if (!this.isOpened)
			{
				this.SetError(ErrorNo.NotOpened);
				return;
			}
			// Starting a page ends the current one, which flushes a pending repeat position.
			this.PageEnd();
			int templateNo = 0;
			if (!string.IsNullOrEmpty(sheetName))
			{
				// Template names match ignoring case; an empty name means the first template
				// sheet.
				templateNo = this.templateNames.FindIndex(name => string.Compare(name, sheetName, true) == 0);
			}
			// An unknown name fails with SheetNotFound unless the book is new. In that case the
			// page copies sheet 0, and the name becomes startName, which later pages made by
			// PageNext or a new section page reuse.
			if (templateNo < 0 && !this.isCreate)
			{
				this.SetError(ErrorNo.SheetNotFound);
				return;
			}
			this.startName = templateNo < 0 ? sheetName : null;
			this.NewPage(Math.Max(templateNo, 0), this.startName);
		}

		private void NewPage(int templateNo, string name)
		{
			// The template is copied to the end of the book, so pages appear in the order they
			// were started.
			this.coreComponent.CopySheet(templateNo, this.coreComponent.SheetCount, null);
			// If the copy fails, the page is not recorded and isPageStart stays false, since every
			// caller ends the page first.
			if (this.coreComponent.ErrorNo != ErrorNo.OK)
			{
				this.SetError(this.coreComponent.ErrorNo);
				return;
			}
			this.pages.Add(new KeyValuePair<int, string>(templateNo, name));
			this.coreComponent.SheetNo = this.OutputSheetNo;
			this.isPageStart = true;
			// A new sheet starts at its first repeat position.
			this.repeatIndex = 0;
			this.totalPage++;
			this.SetError(this.coreComponent.ErrorNo);
		}

		/// <summary>
		/// 次のページに移ります (繰り返しでは同じシートの次の位置)
		/// </summary>
		/// <param name="pageBreak">繰り返しの位置の前で改ページするかどうか</param>
		internal void PageNext(bool pageBreak)
		{
			if (!this.isPageStart)
			{
				return;
			}
			int templateNo = this.pages[this.pages.Count - 1].Key;
			// A new sheet is started when no repeat is set or the sheet already holds repeatCount
			// positions. For example, repeatCount 3 keeps indexes 0, 1 and 2 on one sheet; at
			// index 2, 2 + 1 >= 3 starts a new sheet. A repeatCount of -1 never does.
			if (this.repeatRows <= 0 || (this.repeatCount >= 0 && this.repeatIndex + 1 >= this.repeatCount))
			{
				this.PageEnd();
				this.NewPage(templateNo, this.startName);
				return;
			}
			// The position just filled is copied into the page before the next one begins.
			this.FlushRepeat();
			this.repeatIndex++;
			int output = this.OutputSheetNo;
			if (pageBreak)
			{
				// The break goes on the page at the new position's first row. For example, with
				// repeatRows 20 and the new repeatIndex 1, that is row 20.
				this.coreComponent.Pos(0, this.RowOffset).Break = true;
			}
			// A fresh copy of the template sheet goes just before the page; the next position
			// is filled there.
			this.coreComponent.CopySheet(templateNo, output, null);
			// From here OutputSheetNo counts the copy, so it again names the page, now one sheet
			// later.
			this.inRepeatNext = true;
			this.coreComponent.SheetNo = output;
			// Each repeat position counts as a page in totalPage.
			this.totalPage++;
			this.SetError(this.coreComponent.ErrorNo);
		}

		/// <summary>
		/// 繰り返しの位置の行を繰り返し先のシートに写し、作成に使ったシートを削除します
		/// </summary>
		private void FlushRepeat()
		{
			if (!this.inRepeatNext)
			{
				return;
			}
			// The work copy sits just before the page. Its first repeatRows rows go to the page at
			// RowOffset; for example, repeatRows 20 at repeatIndex 2 land at row 40.
			int workSheetNo = this.OutputSheetNo - 1;
			this.coreComponent.SheetNo = workSheetNo;
			this.coreComponent.RowCopyEx(workSheetNo + 1, 0, this.RowOffset, this.repeatRows);
			// The copy's error is kept before DeleteSheet can overwrite it.
			ErrorNo copyError = this.coreComponent.ErrorNo;
			this.coreComponent.DeleteSheet(workSheetNo, 1);
			// Clearing inRepeatNext lowers OutputSheetNo by one, which matches the page's index
			// after the delete.
			this.inRepeatNext = false;
			this.coreComponent.SheetNo = this.OutputSheetNo;
			this.SetError(copyError);
		}

		internal void PageEnd()
		{
			if (!this.isPageStart)
			{
				return;
			}
			this.FlushRepeat();
			this.isPageStart = false;
		}

		/// <summary>
		/// ページの繰り返しを設定します
		/// </summary>
		/// <param name="row">次の位置までの行数</param>
		/// <param name="count">1 シートの位置の数 (-1 は制限なし)</param>
		internal void PageRepeat(int row, int count)
		{
			// A row count of 0 or less is rejected and the earlier settings stay; accepted
			// settings hold until the next report start resets them.
			if (row <= 0)
			{
				this.SetError(ErrorNo.InvalidParameter);
				return;
			}
			this.repeatRows = row;
			this.repeatCount = count;
		}

		internal int GetTotalPage()
		{
			return this.totalPage;
		}

		/// <summary>作成中のページの名前 (レポートの終了時に付けます)</summary>
		internal void SetPageName(string name)
		{
			if (!this.isPageStart)
			{
				this.SetError(ErrorNo.NotOpened);
				return;
			}
			int last = this.pages.Count - 1;
			// An empty name is stored as null, so ReportEnd falls back to the template's sheet
			// name.
			this.pages[last] = new KeyValuePair<int, string>(this.pages[last].Key, string.IsNullOrEmpty(name) ? null : name);
		}

		/// <summary>作成中のページの変数名 (**name) の位置</summary>
		internal CellPositionCollection PageVarNames()
		{
			CellPositionCollection varNames = new CellPositionCollection();
			CellPosition[] positions = this.coreComponent.GetVarNames();
			// A null result from the core gives an empty collection.
			if (positions != null)
			{
				foreach (CellPosition position in positions)
				{
					varNames.Add(position);
				}
			}
			this.SetError(this.coreComponent.ErrorNo);
			return varNames;
		}

		#endregion

		#region セクション

		internal void SectionStart(bool isPageRepeat)
		{
			this.SectionStart("", isPageRepeat);
		}

		/// <summary>
		/// セクションのページを始めます
		/// </summary>
		/// <param name="sheetName">テンプレートのシート名</param>
		/// <param name="isPageRepeat">ページごとにヘッダーとフッターを繰り返す (SectionNewPage と SectionEndPage を起こす) かどうか</param>
		internal void SectionStart(string sheetName, bool isPageRepeat)
		{
			// A running section is ended first, which completes its last page.
			this.SectionEnd();
			this.PageStart(sheetName, "");
			// If the page could not start, no section starts and the error from PageStart remains.
			if (!this.isPageStart)
			{
				return;
			}
			this.isSectionStart = true;
			this.isSectionPageRepeat = isPageRepeat;
			this.isSectionPageFull = false;
			this.sectionPageNo = 1;
			this.detailIndex = -1;
			this.detailCount = 0;
			this.insertedRows = 0;
		}

		internal void SectionEnd()
		{
			if (!this.isSectionStart)
			{
				return;
			}
			// A page already ended by DetailNext is not filled or announced a second time.
			if (!this.isSectionPageFull)
			{
				this.EndSectionPage();
			}
			this.isSectionStart = false;
			this.PageEnd();
		}

		/// <summary>ヘッダーの範囲 (ヘッダーはページの先頭に残るので、範囲を確かめるだけです)</summary>
		internal void SectionHeader(string cell)
		{
			this.CheckRange(cell);
		}

		/// <summary>フッターの範囲 (フッターは明細の行と一緒に下に移ります)</summary>
		internal void SectionFooter(string cell)
		{
			this.CheckRange(cell);
		}

		/// <summary>明細の範囲 (この行が明細 1 件ごとに写されます)</summary>
		internal SectionDetail SectionDetail(string cell)
		{
			int sx = 0, sy = 0, ex = 0, ey = 0;
			// Only a valid range changes the detail rows; otherwise the earlier value, or the
			// default single row, stays. For example, sy 4 and ey 5 give detailTop 4 and
			// detailHeight 2.
			if (this.CheckRange(cell, ref sx, ref sy, ref ex, ref ey))
			{
				this.detailTop = sy;
				this.detailHeight = ey - sy + 1;
			}
			return this.sectionDetail;
		}

		private bool CheckRange(string cell)
		{
			int sx = 0, sy = 0, ex = 0, ey = 0;
			return this.CheckRange(cell, ref sx, ref sy, ref ex, ref ey);
		}

		private bool CheckRange(string cell, ref int sx, ref int sy, ref int ex, ref int ey)
		{
			int sRelative = 0, eRelative = 0;
			// An empty range is ignored without setting an error; a range that cannot be parsed
			// sets InvalidCell.
			if (string.IsNullOrEmpty(cell))
			{
				return false;
			}
			if (!XlsCore.XlsSharedA1toXYW(cell, ref sx, ref sy, ref ex, ref ey, ref sRelative, ref eRelative))
			{
				this.SetError(ErrorNo.InvalidCell);
				return false;
			}
			return true;
		}

		/// <summary>
		/// 明細を 1 件始めます (ページがいっぱいなら次のページを作ります)
		/// </summary>
		internal void DetailStart()
		{
			if (!this.isSectionStart)
			{
				this.SetError(ErrorNo.NotOpened);
				return;
			}
			// A page filled by DetailNext is replaced only here, so a section whose last detail
			// fills a page gets no empty extra page.
			if (this.isSectionPageFull)
			{
				this.NewSectionPage();
			}
			if (this.detailCount > 0)
			{
				// The first detail uses the template's own detail rows; each later one first gets
				// a fresh copy of them inserted below.
				this.InsertDetail(this.detailCount);
			}
			this.detailIndex = this.detailCount;
		}

		internal Cell DetailCell(string cell)
		{
			// Detail cells shift by whole slots, and detailIndex -1 counts as slot 0. For example,
			// detailIndex 2 and detailHeight 2 move "A5" down 4 rows.
			return this.Cell(cell, 0, Math.Max(this.detailIndex, 0) * this.detailHeight);
		}

		internal Cell DetailPos(int sx, int sy)
		{
			return this.Pos(sx, sy + Math.Max(this.detailIndex, 0) * this.detailHeight);
		}

		/// <summary>
		/// 明細を 1 件終えます
		/// </summary>
		/// <param name="breakPage">この明細でページを終えるかどうか</param>
		internal void DetailNext(bool breakPage)
		{
			if (!this.isSectionStart || this.detailIndex < 0)
			{
				// With no detail started there is nothing to finish.
				return;
			}
			this.detailCount++;
			// The page ends on an explicit break or when detailCount reaches a positive
			// maxDetailCount; the next page waits for the next DetailStart.
			if (breakPage || (this.maxDetailCount > 0 && this.detailCount >= this.maxDetailCount))
			{
				this.EndSectionPage();
				this.isSectionPageFull = true;
				this.detailIndex = -1;
			}
		}

		/// <summary>
		/// テンプレートの明細の行を index 件目の位置に挿入します (フッターは下に移ります)
		/// </summary>
		private void InsertDetail(int index)
		{
			int output = this.OutputSheetNo;
			// For example, detailTop 5, detailHeight 2 and index 3 insert two rows at row 11 of
			// the page.
			int y = this.detailTop + index * this.detailHeight;
			this.coreComponent.RowInsert(y, this.detailHeight);
			// The rows are copied from the template sheet, not the page, so each inserted slot
			// starts unfilled; the current sheet then switches back to the page.
			this.coreComponent.SheetNo = this.pages[this.pages.Count - 1].Key;
			this.coreComponent.RowCopyEx(output, this.detailTop, y, this.detailHeight);
			ErrorNo copyError = this.coreComponent.ErrorNo;
			this.coreComponent.SheetNo = output;
			// insertedRows is what FooterCell adds to footer rows.
			this.insertedRows += this.detailHeight;
			this.SetError(copyError);
		}

		/// <summary>
		/// セクションのページを終えます (埋める指定なら空の明細を足し、SectionEndPage を起こします)
		/// </summary>
		private void EndSectionPage()
		{
			if (this.SectionReportToFill)
			{
				// Slot 0 always exists as the template's own rows, so filling starts at 1 even
				// with no details. For example, maxDetailCount 5 and detailCount 2 insert slots 2,
				// 3 and 4, while maxDetailCount 0 adds nothing.
				for (int index = Math.Max(this.detailCount, 1); index < this.maxDetailCount; index++)
				{
					this.InsertDetail(index);
				}
			}
			if (this.isSectionPageRepeat && this.SectionEndPage != null)
			{
				// This fires only when pages repeat headers and footers. The handler gets the
				// template sheet name, the section's page number and the footer object, whose
				// cells sit below the filler rows too.
				this.SectionEndPage(this, new SectionEndPageEventArgs(this.SectionSheetName, this.sectionPageNo, this.sectionFooter));
			}
		}

		/// <summary>
		/// セクションの次のページを作ります (SectionNewPage を起こします)
		/// </summary>
		private void NewSectionPage()
		{
			this.PageEnd();
			// The next page copies the same template and reuses the name given at PageStart.
			this.NewPage(this.pages[this.pages.Count - 1].Key, this.startName);
			this.isSectionPageFull = false;
			this.sectionPageNo++;
			this.detailCount = 0;
			this.insertedRows = 0;
			if (this.isSectionPageRepeat && this.SectionNewPage != null)
			{
				this.SectionNewPage(this, new SectionNewPageEventArgs(this.SectionSheetName, this.sectionPageNo, this.sectionHeader));
			}
		}

		private string SectionSheetName
		{
			get { return this.templateNames[this.pages[this.pages.Count - 1].Key]; }
		}

		#endregion

		#region エラーメッセージ

		/// <summary>
		/// Codes absent from this table are shown by ErrorMessage with a generic text.
		/// </summary>
		private static readonly Dictionary<ErrorNo, string> errorMessages = new Dictionary<ErrorNo, string>
		{
			{ ErrorNo.OK, "" },
			{ ErrorNo.NotOpened, "帳票が開かれていません。" },
			{ ErrorNo.ClearFailed, "セルをクリアできませんでした。" },
			{ ErrorNo.CopyFailed, "コピーできませんでした。" },
			{ ErrorNo.PasteFailed, "貼り付けできませんでした。" },
			{ ErrorNo.InvalidCell, "セルの位置が正しくありません。" },
			{ ErrorNo.InvalidParameter, "引数が正しくありません。" },
			{ ErrorNo.StringTooLong, "文字列が長すぎます。" },
			{ ErrorNo.VarNameNotFound, "変数名が見つかりません。" },
			{ ErrorNo.WriteFailed, "書き込みできませんでした。" },
			{ ErrorNo.InvalidFormula, "数式が正しくありません。" },
			{ ErrorNo.AlreadyOpened, "既に開かれています。" },
			{ ErrorNo.BookNotSelected, "ブックが選択されていません。" },
			{ ErrorNo.FileNotFound, "ファイルが見つかりません。" },
			{ ErrorNo.FileNameTooLong, "ファイル名が長すぎます。" },
			{ ErrorNo.SheetNotFound, "シートが見つかりません。" },
			{ ErrorNo.TemplateNotFound, "テンプレートファイルが見つかりません。" },
			{ ErrorNo.TemporaryFile, "一時ファイルを作成できませんでした。" },
			{ ErrorNo.OpenFailed, "ファイルを開けませんでした。" },
			{ ErrorNo.Timeout, "タイムアウトしました。" },
			{ ErrorNo.InvalidData, "データが正しくありません。" },
			{ ErrorNo.BreakFailed, "改ページを設定できませんでした。" },
			{ ErrorNo.StreamWrite, "ストリームに書き込みできませんでした。" },
			{ ErrorNo.RangeOver, "値が範囲を超えています。" },
			{ ErrorNo.CantUpdateNewExcelFile, "新しい Excel ファイルを更新できません。" },
			{ ErrorNo.NullReferenceException, "データがありません。" },
			{ ErrorNo.SectionCopyError, "セクションの中ではコピーと貼り付けはできません。" },
			{ ErrorNo.ExcelNotInstalled, "Excel がインストールされていません。" },
			{ ErrorNo.ExcelObjectIsInvalid, "Excel のオブジェクトが正しくありません。" },
			{ ErrorNo.ExcelObjectVersionIsInvalid, "Excel のバージョンが正しくありません。" },
			{ ErrorNo.UserStopped, "中止しました。" },
			{ ErrorNo.UserStoppedAfterPrint, "印刷の後に中止しました。" },
			{ ErrorNo.PrintFailed, "印刷できませんでした。" },
		};

		#endregion
	}
}
