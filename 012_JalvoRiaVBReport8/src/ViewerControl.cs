/*
 * Shows a report's pages in a WinForms control, prints them and saves them as an Excel book, a PDF
 * or one BMP per page. Setting Document resets to page 1 and calls UpdateView, which clamps the
 * page, refreshes the toolbar, sizes the scroll area and invalidates the preview; preview_Paint
 * then places the page with PageBounds at the current zoom or fit mode and hands it to
 * Draw.DrawPage. Printing runs from PrintOut or the toolbar through Print, which turns a page
 * range into zero-based indexes and splits them into PrintDocument jobs by JobPages and
 * ForceCollate. Saving runs through Save, which resets ErrorNo, shows an optional progress dialog,
 * turns I/O failures into SaveAbort and sets IsSaved at the end. Callers read ErrorNo and
 * ErrorMessage after a call, because printing and saving record their failures there.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Imaging;
using System.Drawing.Printing;
using System.IO;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using JalvoRia.VBReport8.Xls;

namespace JalvoRia.VBReport8 {
  /// <summary>
  /// 帳票のビューア: ツールバー (ページ移動、拡大縮小、印刷、保存) と、Document のページを描く
  /// PreviewControl。印刷は PrintDocument で、保存は Excel (xls)、PDF、ページごとの BMP で行う。
  /// </summary>
  public class ViewerControl : UserControl {
    // ページの周りの余白 (ピクセル)
    private const int pageMargin = 10;
    /// <summary>
    /// Null means no report: PageCount is then 0, the preview paints nothing and the control is
    /// disabled.
    /// </summary>
    private Document document;
    /// <summary>
    /// One-based page number; UpdateView pulls it back to PageCount, or to 1 when there are no
    /// pages.
    /// </summary>
    private int viewPage = 1;
    /// <summary>
    /// Fixed zoom in percent, used only while fit is 0; the ViewZoom setter keeps it within 10 to
    /// 400.
    /// </summary>
    private int zoom = 100;
    // 0: ViewZoom の倍率, 1: ページ全体, 2: 横幅に合わせる, 3: 縦に合わせる
    private int fit = 1;
    /// <summary>
    /// The constructor still calls the ToolBarIcon setter, because that setter is what loads the
    /// button images and sets the toolbar height.
    /// </summary>
    private ToolBarIcon toolBarIcon = ToolBarIcon.Medium;
    private ReportFrame showReportFrame = ReportFrame.Show;
    private PrintButtonMode printButtonMode = PrintButtonMode.PrintOut;
    private SaveKind saveKind = SaveKind.Excel;
    /// <summary>
    /// Never null: the SaveFileName setter turns null into an empty string.
    /// </summary>
    private string saveFileName = "";
    private bool showProgressDialog = true;
    /// <summary>
    /// Set to false at the start of every save and to true in its finally block, so true means the
    /// save has finished, not that it succeeded.
    /// </summary>
    private bool isSaved;
    /// <summary>
    /// SetPrinter, Print and Save reset this to Success first, so it describes only the latest
    /// call.
    /// </summary>
    private ExceptionErrorCode errorNo = ExceptionErrorCode.Success;
    private string errorMessage = "";
    /// <summary>
    /// Shared by Copies, Duplex and the print dialog; it is replaced when that dialog returns OK,
    /// and every print job works on a clone of it.
    /// </summary>
    private PrinterSettings printerSettings = new PrinterSettings();
    /// <summary>
    /// Can differ from printerSettings.PrinterName after SetPrinter is given a printer that is not
    /// installed; Print checks for that mismatch and refuses to print.
    /// </summary>
    private string printerName;
    private bool colorMode = true;
    /// <summary>
    /// Null means the printer's own default; the getter falls back to it, and PrintJob sets a
    /// resolution only when this is set.
    /// </summary>
    private PrinterResolution printerResolution;
    private PaperSource paperSource;
    /// <summary>
    /// Zero or less puts all the selected pages into one job.
    /// </summary>
    private int jobPages;
    /// <summary>
    /// When true, each copy is printed as its own job of one copy.
    /// </summary>
    private bool forceCollate;
    private bool ignoreInvalidArea;
    /// <summary>
    /// Builds the numbered file name for each page in SaveBMP.
    /// </summary>
    private FormatFileName formatFileName = new FormatFileName();

    private ToolStrip toolStrip;
    private ToolStripButton firstButton, prevButton, nextButton, lastButton;
    private ToolStripTextBox pageBox;
    private ToolStripLabel pageLabel;
    private ToolStripButton zoomInButton, zoomOutButton, allButton, asideButton, lengthButton, saveButton;
    private ToolStripSplitButton printButton;
    private ToolStripMenuItem printMenuItem, printerSetupMenuItem;
    private StatusStrip statusStrip;
    private ToolStripStatusLabel statusLabel;
    private PreviewControl preview;

    /// <summary>
    /// The toolbar handlers all go through public properties or methods, so clamping, fit handling
    /// and UpdateView run the same way as they do for calling code.
    /// </summary>
    public ViewerControl() {
      // Starts as the default printer of a new PrinterSettings.
      this.printerName = this.printerSettings.PrinterName;
      this.toolStrip = new ToolStrip();
      this.toolStrip.GripStyle = ToolStripGripStyle.Hidden;
      // Going through ViewPage clamps the value: the previous button on page 1 asks for page 0 and
      // stays on page 1.
      this.firstButton = Button("最初のページ", delegate { this.ViewPage = 1; });
      this.prevButton = Button("前のページ", delegate { this.ViewPage--; });
      this.pageBox = new ToolStripTextBox();
      this.pageBox.TextBox.MinimumSize = new Size(40, 0);
      this.pageBox.TextBoxTextAlign = System.Windows.Forms.HorizontalAlignment.Right;
      this.pageBox.KeyDown += this.pageBox_KeyDown;
      // Mono のファイナライザはページ欄の TextBox を破棄しながら配置し直して落ちるので、破棄は Dispose だけでする
      GC.SuppressFinalize(this.pageBox);
      this.pageLabel = new ToolStripLabel("/ 0");
      this.nextButton = Button("次のページ", delegate { this.ViewPage++; });
      this.lastButton = Button("最後のページ", delegate { this.ViewPage = this.PageCount; });
      // ViewZoom is read before adding, so at a page fit of 73% zoom in gives a fixed 83% and
      // leaves fit mode.
      this.zoomInButton = Button("拡大", delegate { this.ViewZoom += 10; });
      this.zoomOutButton = Button("縮小", delegate { this.ViewZoom -= 10; });
      // Modes 1 to 3 match the fit field: whole page, page width, page height.
      this.allButton = Button("ページ全体", delegate { this.SetFit(1); });
      this.asideButton = Button("横幅に合わせる", delegate { this.SetFit(2); });
      this.lengthButton = Button("縦に合わせる", delegate { this.SetFit(3); });
      this.printButton = new ToolStripSplitButton("印刷");
      this.printButton.DisplayStyle = ToolStripItemDisplayStyle.Image;
      // The main part of the split button and its drop-down items act separately: the main part
      // follows PrintButtonMode, and the items always print or always open the printer setup.
      this.printButton.ButtonClick += delegate { this.PrintButtonClick(); };
      this.printMenuItem = new ToolStripMenuItem("印刷...", null, delegate { this.PrintWithDialog(); });
      // Passing the current printer name keeps SetPrinter from changing printers, so only the
      // dialog runs.
      this.printerSetupMenuItem = new ToolStripMenuItem("プリンタの設定...", null, delegate { this.SetPrinter(true, this.PrinterName); });
      this.printButton.DropDownItems.AddRange(new ToolStripItem[] { this.printMenuItem, this.printerSetupMenuItem });
      this.saveButton = Button("保存", delegate { this.SaveWithDialog(); });
      this.toolStrip.Items.AddRange(new ToolStripItem[] {
        this.firstButton, this.prevButton, this.pageBox, this.pageLabel, this.nextButton, this.lastButton,
        new ToolStripSeparator(), this.zoomInButton, this.zoomOutButton, this.allButton, this.asideButton, this.lengthButton,
        new ToolStripSeparator(), this.printButton, this.saveButton });
      this.statusStrip = new StatusStrip();
      this.statusLabel = new ToolStripStatusLabel();
      this.statusStrip.Items.Add(this.statusLabel);
      this.preview = new PreviewControl();
      this.preview.Dock = DockStyle.Fill;
      this.preview.Paint += this.preview_Paint;
      // Fit zoom depends on the preview's size, so every resize recomputes zoom, scroll size and
      // status text.
      this.preview.Resize += delegate { this.UpdateView(); };
      this.preview.MouseEnter += delegate { this.preview.Focus(); };
      // The Fill control is added first, so the tool strip and status strip added after it take
      // their edges first and the preview fills the rest.
      this.Controls.Add(this.preview);
      this.Controls.Add(this.statusStrip);
      this.Controls.Add(this.toolStrip);
      // The ToolBarIcon setter loads the images at size 24, and UpdateView then sets up the empty
      // state with blank page box and disabled navigation.
      this.Size = new Size(486, 380);
      this.ToolBarIcon = ToolBarIcon.Medium;
      this.UpdateView();
    }

    protected override void Dispose(bool disposing) {
      // Mono の ToolStrip は項目を破棄しないので、ページ欄は終了時のファイナライザで破棄され、落ちる
      if (disposing) {
        // The page box's finalizer was suppressed in the constructor, so this explicit Dispose is
        // the only place it gets disposed.
        this.pageBox.Dispose();
      }
      base.Dispose(disposing);
    }

    /// <summary>
    /// With DisplayStyle Image the text is not drawn, but it remains the item's text, which the
    /// tool strip shows as a tooltip by default; SaveWithDialog also uses the save button's text as
    /// a message box caption.
    /// </summary>
    private ToolStripButton Button(string text, EventHandler click) {
      ToolStripButton button = new ToolStripButton(text, null, click);
      button.DisplayStyle = ToolStripItemDisplayStyle.Image;
      return button;
    }

    #region 表示

    /// <summary>表示する帳票 (null は何も表示しない)</summary>
    [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
    public Document Document {
      get { return this.document; }
      set {
        // Enabled follows the document, and the page is reset to 1 before UpdateView so a new
        // report always opens at its first page.
        this.document = value;
        // The forms' designers disable the viewer until it has a report to show.
        this.Enabled = value != null;
        this.viewPage = 1;
        this.UpdateView();
      }
    }

    /// <summary>帳票を外します (Document は破棄しない)</summary>
    public void Clear() {
      // Going through the Document setter disables the control and clears the view; the old
      // Document object is left to its owner.
      this.Document = null;
    }

    /// <summary>総ページ数</summary>
    [Browsable(false)]
    public int PageCount {
      get { return this.document == null ? 0 : this.document.AllPage; }
    }

    /// <summary>表示中のページ (1 から。範囲外は最初か最後のページ)</summary>
    [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
    public int ViewPage {
      get { return this.viewPage; }
      set {
        // Clamps to the page range: 0 becomes 1, and 99 with 12 pages becomes 12. With no pages,
        // Min gives 0 and Max then gives 1.
        this.viewPage = Math.Max(1, Math.Min(value, this.PageCount));
        this.UpdateView();
      }
    }

    /// <summary>表示倍率 (%)。-1 はページ全体を表示する。読むと今の倍率を返す。</summary>
    [DefaultValue(-1)]
    public int ViewZoom {
      // In a fit mode this reports the zoom that fit currently produces, which changes with the
      // preview's size and the page's paper size.
      get { return this.fit == 0 ? this.zoom : this.FitZoom(); }
      set {
        // -1 is the same as the whole-page button.
        if (value == -1) {
          this.SetFit(1);
          return;
        }
        // Any other value switches to fixed zoom and clamps it: 500 becomes 400, and 0 or a
        // negative value becomes 10.
        this.fit = 0;
        this.zoom = Math.Max(10, Math.Min(value, 400));
        this.UpdateView();
      }
    }

    /// <summary>true でページ全体を表示する倍率にする (ページ全体のボタンと同じ)</summary>
    [DefaultValue(true)]
    public bool OverFit {
      get { return this.fit == 1; }
      // Setting false switches to fixed zoom while keeping the zoom the fit had produced, through
      // SetFit(0).
      set { this.SetFit(value ? 1 : 0); }
    }

    private void SetFit(int mode) {
      // The current fit zoom must be read into zoom before fit changes; otherwise leaving fit mode
      // would jump back to an old fixed zoom.
      if (mode == 0 && this.fit != 0) {
        this.zoom = this.ViewZoom;
      }
      this.fit = mode;
      this.UpdateView();
    }

    /// <summary>ページの枠と影</summary>
    [DefaultValue(ReportFrame.Show)]
    public ReportFrame ShowReportFrame {
      get { return this.showReportFrame; }
      // The frame changes only what is painted, not the page size, so a repaint is enough and
      // UpdateView is not needed.
      set { this.showReportFrame = value; this.preview.Invalidate(); }
    }

    /// <summary>ツールバーのアイコンの大きさ</summary>
    [DefaultValue(ToolBarIcon.Medium)]
    public ToolBarIcon ToolBarIcon {
      get { return this.toolBarIcon; }
      set {
        this.toolBarIcon = value;
        // Small gives 16 px, Large gives 32 px, and any other value gives 24 px.
        int size = value == ToolBarIcon.Small ? 16 : value == ToolBarIcon.Large ? 32 : 24;
        this.toolStrip.ImageScalingSize = new Size(size, size);
        // Each image is looked up by name plus size, for example toolStripFirstButton_Image24.
        this.firstButton.Image = Icon("toolStripFirstButton", size);
        this.prevButton.Image = Icon("toolStripPrevButton", size);
        this.nextButton.Image = Icon("toolStripNextButton", size);
        this.lastButton.Image = Icon("toolStripLastButton", size);
        this.zoomInButton.Image = Icon("toolStripZoomInButton", size);
        this.zoomOutButton.Image = Icon("toolStripZoomOutButton", size);
        this.allButton.Image = Icon("toolStripAllButton", size);
        this.asideButton.Image = Icon("toolStripAsideButton", size);
        this.lengthButton.Image = Icon("toolStripLengthButton", size);
        this.printButton.Image = Icon("toolStripSplitPrintButton", size);
        this.saveButton.Image = Icon("toolStripSaveButton", size);
        // Mono はアイコンの大きさを変えてもツールバーの高さを変えない
        this.toolStrip.AutoSize = false;
        // Fixed height of icon size plus 9, for example 33 px for 24 px icons.
        this.toolStrip.Height = size + 9;
      }
    }

    private static Image Icon(string name, int size) {
      // The returned image comes from ImageResource's resource manager and culture, and the cast
      // to Image is applied to whatever object it returns for that key.
      return (Image)ImageResource.ResourceManager.GetObject(name + "_Image" + size, ImageResource.Culture);
    }

    /// <summary>右下のサイズ変更グリップ</summary>
    [DefaultValue(true)]
    public bool SizingGrip {
      get { return this.statusStrip.SizingGrip; }
      set { this.statusStrip.SizingGrip = value; }
    }

    [DefaultValue(true)]
    public bool ShowPrevButton {
      get { return this.prevButton.Available; }
      // One flag covers both the first and previous buttons; the getter reads only the previous
      // button.
      set { this.firstButton.Available = this.prevButton.Available = value; }
    }

    [DefaultValue(true)]
    public bool ShowNextButton {
      get { return this.nextButton.Available; }
      // One flag covers both the next and last buttons; the getter reads only the next button.
      set { this.nextButton.Available = this.lastButton.Available = value; }
    }

    /// <summary>拡大、縮小、ページ全体のボタン</summary>
    [DefaultValue(true)]
    public bool ShowZoomButton {
      get { return this.zoomInButton.Available; }
      // One flag covers zoom in, zoom out and whole page; the getter reads only zoom in.
      set { this.zoomInButton.Available = this.zoomOutButton.Available = this.allButton.Available = value; }
    }

    [DefaultValue(true)]
    public bool ShowAsideButton {
      get { return this.asideButton.Available; }
      set { this.asideButton.Available = value; }
    }

    [DefaultValue(true)]
    public bool ShowLengthwiseButton {
      get { return this.lengthButton.Available; }
      set { this.lengthButton.Available = value; }
    }

    [DefaultValue(true)]
    public bool ShowPrintButton {
      get { return this.printButton.Available; }
      set { this.printButton.Available = value; }
    }

    [DefaultValue(true)]
    public bool EnablePrintButton {
      get { return this.printButton.Enabled; }
      // Enabled keeps the button visible but unclickable, while ShowPrintButton's Available
      // removes it from the toolbar.
      set { this.printButton.Enabled = value; }
    }

    [DefaultValue(true)]
    public bool ShowSaveButton {
      get { return this.saveButton.Available; }
      set { this.saveButton.Available = value; }
    }

    [DefaultValue(true)]
    public bool EnableSaveButton {
      get { return this.saveButton.Enabled; }
      set { this.saveButton.Enabled = value; }
    }

    /// <summary>ページの大きさ (1/100 mm。無い時は A4)</summary>
    private Size PaperSize(int index) {
      ViewData page = this.document.Pages[index];
      // Paper size is in 1/100 mm; a page with a zero or negative width or height is treated as
      // 21000 by 29700, that is 210 by 297 mm.
      return page.paperWidth > 0 && page.paperHeight > 0 ? new Size(page.paperWidth, page.paperHeight) : new Size(21000, 29700);
    }

    /// <summary>倍率 100% のページの大きさ (ピクセル)</summary>
    private SizeF PagePixels() {
      Size paper = this.PaperSize(this.viewPage - 1);
      using (Graphics g = this.CreateGraphics()) {
        // 1/100 mm becomes pixels through 2540 units per inch: 21000 at 96 dpi gives 21000 × 96 /
        // 2540 ≈ 793.7 px.
        return new SizeF(paper.Width * g.DpiX / 2540f, paper.Height * g.DpiY / 2540f);
      }
    }

    private int FitZoom() {
      // With no pages or in fixed mode the stored zoom is returned, so ViewZoom always has a
      // value.
      if (this.PageCount == 0 || this.fit == 0) {
        return this.zoom;
      }
      SizeF page = this.PagePixels();
      // Fitting only width or only height may leave the other direction scrolling, so the scroll
      // bar's thickness is reserved; a whole-page fit never scrolls and reserves nothing.
      int bar = this.preview.GetScrollBarSize.Width;
      // Example with a 600 × 400 preview and a 794 × 1123 px page: width zoom is 580 × 100 / 794 ≈
      // 73 and height zoom is 380 × 100 / 1123 ≈ 33.8, so whole page gives 33, and fit width with
      // a 17 px bar gives 563 × 100 / 794 ≈ 70.
      float widthZoom = (this.preview.Width - 2 * pageMargin - (this.fit == 1 ? 0 : bar)) * 100f / page.Width;
      float heightZoom = (this.preview.Height - 2 * pageMargin - (this.fit == 1 ? 0 : bar)) * 100f / page.Height;
      int fitZoom = (int)(this.fit == 1 ? Math.Min(widthZoom, heightZoom) : this.fit == 2 ? widthZoom : heightZoom);
      // Truncated to an int and never below 10, the same lower limit as the fixed zoom.
      return Math.Max(10, fitZoom);
    }

    /// <summary>ページのピクセルでの位置と大きさ (スクロールを含む)</summary>
    private Rectangle PageBounds() {
      SizeF page = this.PagePixels();
      float scale = this.ViewZoom / 100f;
      Size size = new Size((int)(page.Width * scale), (int)(page.Height * scale));
      Rectangle view = this.preview.ViewBounds;
      Point scroll = this.preview.ScrollPosition;
      // When the view is wider than the page plus both margins, the page is centred and scrolling
      // is ignored: view 800 and page 560 give x = 120. Otherwise it starts at the margin and
      // moves with the scroll position.
      int x = view.Width > size.Width + 2 * pageMargin ? (view.Width - size.Width) / 2 : pageMargin - scroll.X;
      int y = view.Height > size.Height + 2 * pageMargin ? (view.Height - size.Height) / 2 : pageMargin - scroll.Y;
      return new Rectangle(x, y, size.Width, size.Height);
    }

    private void UpdateView() {
      // Keeps the page valid after the document changes or shrinks.
      if (this.viewPage > this.PageCount) {
        this.viewPage = Math.Max(1, this.PageCount);
      }
      this.pageBox.Text = this.PageCount == 0 ? "" : this.viewPage.ToString();
      this.pageLabel.Text = "/ " + this.PageCount;
      // With no pages viewPage is 1, so both first and last are true and every navigation button
      // is disabled; on a single page the same happens.
      bool first = this.viewPage <= 1, last = this.viewPage >= this.PageCount;
      this.firstButton.Enabled = this.prevButton.Enabled = !first;
      this.nextButton.Enabled = this.lastButton.Enabled = !last;
      if (this.PageCount == 0) {
        this.preview.SetScrollInfo(0, 0);
        this.statusLabel.Text = "";
      } else {
        // 2 回: スクロールバーの有無で合わせる倍率が変わるため
        for (int i = 0; i < 2; i++) {
          Rectangle page = this.PageBounds();
          // The scroll area is the page plus the margin on every side.
          this.preview.SetScrollInfo(page.Width + 2 * pageMargin, page.Height + 2 * pageMargin);
        }
        this.statusLabel.Text = string.Format("ページ {0}/{1}  {2}%", this.viewPage, this.PageCount, this.ViewZoom);
      }
      this.preview.Invalidate();
    }

    private void pageBox_KeyDown(object sender, KeyEventArgs e) {
      int page;
      // Acts only on Enter with a whole number; other text is left as typed, and an out-of-range
      // number is clamped by ViewPage.
      if (e.KeyCode == Keys.Enter && int.TryParse(this.pageBox.Text, out page)) {
        this.ViewPage = page;
        // Keeps the Enter key from reaching the text box after the page has changed.
        e.SuppressKeyPress = true;
      }
    }

    private void preview_Paint(object sender, PaintEventArgs e) {
      if (this.PageCount == 0) {
        return;
      }
      Graphics g = e.Graphics;
      Rectangle page = this.PageBounds();
      if (this.showReportFrame == ReportFrame.Show) {
        // The shadow is offset by 4 px and painted before the white page, so only a strip along
        // the right and bottom edges stays visible.
        g.FillRectangle(Brushes.DimGray, page.X + 4, page.Y + 4, page.Width, page.Height);
      }
      g.FillRectangle(Brushes.White, page);
      if (this.showReportFrame == ReportFrame.Show) {
        // The black frame sits one pixel outside the page; with DrawRectangle's width + 1 it
        // covers the ring of pixels around the page.
        g.DrawRectangle(Pens.Black, page.X - 1, page.Y - 1, page.Width + 1, page.Height + 1);
      }
      // Clipping to the page stops the report's drawing from spilling over the margins; Save and
      // Restore then undo the clip for the rest of the paint.
      GraphicsState state = g.Save();
      g.SetClip(page);
      this.DrawPage(g, this.viewPage - 1, page);
      g.Restore(state);
    }

    /// <summary>index 番目のページを、用紙が g の target いっぱいになるように描きます</summary>
    private void DrawPage(Graphics g, int index, RectangleF target) {
      // The index is zero-based; Draw also receives the one-based page number, the page count and
      // the document's file name.
      Draw.DrawPage(g, this.document.Pages[index], target, index + 1, this.PageCount, this.document.FileName);
    }

    #endregion

    #region 印刷

    /// <summary>印刷の後でプリンタダイアログを開くかなど、PrintOut() の動き</summary>
    [DefaultValue(PrintButtonMode.PrintOut)]
    public PrintButtonMode PrintButtonMode {
      get { return this.printButtonMode; }
      set { this.printButtonMode = value; }
    }

    /// <summary>印刷と保存で進行状況ダイアログを表示するか</summary>
    [DefaultValue(true)]
    public bool ShowProgressDialog {
      get { return this.showProgressDialog; }
      set { this.showProgressDialog = value; }
    }

    [Browsable(false)]
    public string PrinterName {
      get { return this.printerName; }
    }

    [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
    public short Copies {
      get { return this.printerSettings.Copies; }
      set { this.printerSettings.Copies = value; }
    }

    [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
    public Duplex Duplex {
      get { return this.printerSettings.Duplex; }
      set { this.printerSettings.Duplex = value; }
    }

    /// <summary>カラーで印刷するか</summary>
    [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
    public bool ColorMode {
      get { return this.colorMode; }
      set { this.colorMode = value; }
    }

    [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
    public PrinterResolution PrinterResolution {
      get { return this.printerResolution ?? this.printerSettings.DefaultPageSettings.PrinterResolution; }
      set { this.printerResolution = value; }
    }

    [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
    public PaperSource PaperSource {
      get { return this.paperSource ?? this.printerSettings.DefaultPageSettings.PaperSource; }
      set { this.paperSource = value; }
    }

    /// <summary>1 つの印刷ジョブのページ数 (0 は全ページを 1 ジョブで)</summary>
    [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
    public int JobPages {
      get { return this.jobPages; }
      set { this.jobPages = value; }
    }

    /// <summary>true で部数ごとに 1 ジョブにして、部単位でそろえて印刷する</summary>
    [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
    public bool ForceCollate {
      get { return this.forceCollate; }
      set { this.forceCollate = value; }
    }

    /// <summary>true でプリンタの印字できない余白を考えずに、用紙の左上から描く</summary>
    [EditorBrowsable(EditorBrowsableState.Never)]
    public bool IgnoreInvalidArea {
      get { return this.ignoreInvalidArea; }
      set { this.ignoreInvalidArea = value; }
    }

    /// <summary>
    /// プリンタを選びます。showDialog でプリンタの設定ダイアログを開きます。無いプリンタは選べず
    /// (ErrorNo は InvalidPrinter)、そのまま印刷しても印刷しません。
    /// </summary>
    public bool SetPrinter(bool showDialog, string printerName) {
      this.SetError(ExceptionErrorCode.Success, "");
      // An empty name, or the printer that is already chosen, skips the lookup and keeps the
      // current printer.
      if (!string.IsNullOrEmpty(printerName) && printerName != this.printerSettings.PrinterName) {
        // Mono はインストールされていないプリンタ名を PrinterSettings に入れると例外になる
        this.printerName = printerName;
        bool found = false;
        foreach (string installed in PrinterSettings.InstalledPrinters) {
          // Installed printers are matched by exact, case-sensitive comparison.
          found |= installed == printerName;
        }
        if (!found) {
          this.SetError(ExceptionErrorCode.InvalidPrinter, "プリンタが見つかりません: " + printerName);
          return false;
        }
        this.printerSettings.PrinterName = printerName;
      }
      // Brings printerName back in line with the settings, which also clears the mismatch left by
      // an earlier failed call.
      this.printerName = this.printerSettings.PrinterName;
      if (showDialog) {
        using (PrintDialog dialog = new PrintDialog()) {
          dialog.PrinterSettings = this.printerSettings;
          dialog.UseEXDialog = true;
          // Cancelling returns false and leaves the previous settings in place.
          if (dialog.ShowDialog(this) != DialogResult.OK) {
            return false;
          }
          // The dialog's settings, including any changes to copies or duplex, become the control's
          // own.
          this.printerSettings = dialog.PrinterSettings;
          this.printerName = this.printerSettings.PrinterName;
        }
      }
      return true;
    }

    /// <summary>全ページを印刷します (PrintButtonMode が PrinterSetup の時はプリンタの設定を開きます)</summary>
    public void PrintOut() {
      if (this.printButtonMode == PrintButtonMode.PrinterSetup) {
        this.SetPrinter(true, this.PrinterName);
        return;
      }
      // The empty range is handed to FromTo, and the page loop in Print prints whatever pages it
      // accepts.
      this.Print(this.document == null ? "" : this.document.DocumentName, "", this.Copies);
    }

    /// <summary>ページの範囲 ("1,3,5,15-" の形、空は全ページ) を印刷します</summary>
    public void PrintOut(string documentName, string printPageInfo) {
      this.Print(documentName, printPageInfo, this.Copies);
    }

    private void PrintButtonClick() {
      if (this.printButtonMode == PrintButtonMode.PrinterSetup) {
        this.SetPrinter(true, this.PrinterName);
      } else {
        this.PrintWithDialog();
      }
    }

    /// <summary>PrintSetDialog で範囲と部数を選んで印刷します</summary>
    private void PrintWithDialog() {
      // The dialog starts with the current copies and the all-pages choice.
      using (PrintSetDialog dialog = new PrintSetDialog(this)) {
        dialog.Copies = this.Copies;
        dialog.PrintType = PrintType.All;
        // a report made in Excel mode offers printing through Excel, checked
        dialog.ShowUseExcelPrint = dialog.ExcelMode = this.document != null && this.document.ExcelMode;
        if (dialog.ShowDialog(this.FindForm()) != DialogResult.OK) {
          return;
        }
        this.Copies = dialog.Copies;
        // An empty page entry prints only the page currently shown.
        string pages = dialog.PrintPage.Length == 0 ? this.viewPage.ToString() : dialog.PrintPage;
        if (dialog.ExcelMode) {
          this.PrintWithExcel(pages, dialog.Copies);
        } else {
          this.Print(this.document == null ? "" : this.document.DocumentName, pages, dialog.Copies);
        }
      }
    }

    /// <summary>範囲のページを Excel (ExcelAutomation) で、選んだプリンタに印刷します</summary>
    private void PrintWithExcel(string printPageInfo, short copies) {
      // The document takes the chosen printer before ExcelAutomation prints it.
      this.document.PrinterName = this.PrinterName;
      using (ExcelAutomation automation = new ExcelAutomation(this.document)) {
        VBReport8.ErrorNo errorNo = automation.PrintOut(printPageInfo, copies);
        // Any result other than OK becomes PrintAbort, with the ErrorNo name as the message.
        this.SetError(errorNo == VBReport8.ErrorNo.OK ? ExceptionErrorCode.Success : ExceptionErrorCode.PrintAbort, errorNo == VBReport8.ErrorNo.OK ? "" : errorNo.ToString());
      }
    }

    /// <summary>範囲のページを印刷します。ForceCollate では部数だけジョブを分け、JobPages ごとにもジョブを分けます。</summary>
    internal void Print(string documentName, string printPageInfo, short copies) {
      this.SetError(ExceptionErrorCode.Success, "");
      // This mismatch exists only after SetPrinter was given a printer that is not installed.
      if (this.printerName != this.printerSettings.PrinterName) {
        this.SetError(ExceptionErrorCode.InvalidPrinter, "プリンタが見つかりません: " + this.printerName);
        return;
      }
      List<int> pages = new List<int>();
      // FromTo checks one-based page numbers, and the list stores zero-based indexes to match
      // Document.Pages.
      FromTo range = new FromTo(printPageInfo);
      for (int i = 1; i <= this.PageCount; i++) {
        if (range.Check(i)) {
          pages.Add(i - 1);
        }
      }
      // When no page is in the range nothing is printed, and ErrorNo stays Success.
      if (pages.Count == 0) {
        return;
      }
      // Pages are cut into chunks of JobPages: 10 pages with JobPages 4 give jobs of 4, 4 and 2
      // pages.
      int chunk = this.jobPages > 0 ? this.jobPages : pages.Count;
      // With ForceCollate and 3 copies, those 3 chunks become 9 jobs of one copy each; without it
      // they are 3 jobs, each asking the printer for 3 copies.
      int jobs = this.forceCollate ? copies : 1;
      ProgressDialog progress = this.OpenProgress();
      int done = 0;
      try {
        for (int job = 0; job < jobs; job++) {
          for (int from = 0; from < pages.Count; from += chunk) {
            List<int> part = pages.GetRange(from, Math.Min(chunk, pages.Count - from));
            // The progress total is pages times passes, and done carries the count across jobs by
            // reference.
            this.PrintJob(documentName, part, this.forceCollate ? (short)1 : copies, progress, ref done, pages.Count * jobs);
            // A cancel is checked after each job; the job in progress has already stopped at its
            // cancelled page.
            if (progress != null && progress.State) {
              this.SetError(ExceptionErrorCode.PrintAbort, "印刷を中止しました");
              return;
            }
          }
        }
      } finally {
        // The progress dialog is closed even when a job throws.
        this.CloseProgress(progress);
      }
    }

    private void PrintJob(string documentName, List<int> pages, short copies, ProgressDialog progress, ref int done, int total) {
      // next indexes this job's page list, while count continues the running total from earlier
      // jobs.
      int next = 0, count = done;
      using (PrintDocument print = new PrintDocument()) {
        // The clone lets this job set its own copy count without changing the control's settings.
        print.PrinterSettings = (PrinterSettings)this.printerSettings.Clone();
        print.PrinterSettings.Copies = copies;
        print.DocumentName = documentName;
        // StandardPrintController prints without the framework's own printing status dialog;
        // progress is shown through ProgressDialog instead.
        print.PrintController = new StandardPrintController();
        print.DefaultPageSettings.Color = this.colorMode;
        if (this.printerResolution != null) print.DefaultPageSettings.PrinterResolution = this.printerResolution;
        // Mono の印刷面 (libgdiplus) は 72 dpi でないとクリップがずれて、クリップした文字や図形が消える
        if (Environment.OSVersion.Platform == PlatformID.Unix) {
          print.DefaultPageSettings.PrinterResolution = new PrinterResolution { Kind = PrinterResolutionKind.Custom, X = 72, Y = 72 };
        }
        if (this.paperSource != null) print.DefaultPageSettings.PaperSource = this.paperSource;
        print.PrintPage += delegate (object sender, PrintPageEventArgs e) {
          // Draw はピクセルで描く。原点はプリンタの印字できる範囲の左上 (HardMargin は 1/100 インチ)。
          Graphics g = e.Graphics;
          // Each page uses its own paper size, so pages of different sizes can share a job.
          Size paper = this.PaperSize(pages[next]);
          // HardMargin is in 1/100 inch, so the origin moves back by margin × dpi / 100; a margin
          // of 25 at 600 dpi gives -150 px, so drawing starts at the paper's corner rather than at
          // the printable area.
          PointF origin = this.ignoreInvalidArea ? PointF.Empty : new PointF(-e.PageSettings.HardMarginX * g.DpiX / 100, -e.PageSettings.HardMarginY * g.DpiY / 100);
          // 用紙はプリンタの既定の向き (Mono は印刷中に向きを変えられない)。向きの違うページは 90 度回して描く
          if ((paper.Width > paper.Height) != (e.PageBounds.Width > e.PageBounds.Height)) {
            g.TranslateTransform(e.PageBounds.Width * g.DpiX / 100, 0);
            g.RotateTransform(90);
          }
          // The target is the paper size turned from 1/100 mm into printer pixels.
          this.DrawPage(g, pages[next], new RectangleF(origin, new SizeF(paper.Width * g.DpiX / 2540, paper.Height * g.DpiY / 2540)));
          next++;
          count++;
          if (progress != null) {
            progress.SetPage(total, count);
            // DoEvents lets the dialog's cancel button be handled between pages, and its State
            // becomes this page's cancel flag.
            Application.DoEvents();
            e.Cancel = progress.State;
          }
          // The job stops after the last page of its list or on cancel.
          e.HasMorePages = next < pages.Count && !e.Cancel;
        };
        print.Print();
      }
      // Writes the running count back, so the next job's progress continues from here.
      done = count;
    }

    private ProgressDialog OpenProgress() {
      // Without a dialog, printing and saving run with no way to cancel.
      if (!this.showProgressDialog) {
        return null;
      }
      ProgressDialog progress = new ProgressDialog();
      progress.Show(this.FindForm());
      // Lets the dialog paint before the long work starts on the UI thread.
      Application.DoEvents();
      return progress;
    }

    private void CloseProgress(ProgressDialog progress) {
      if (progress != null) {
        if (!progress.IsDisposed) {
          // State is the same flag that PrintJob and Step read as a cancel request.
          progress.State = true;
        }
        progress.Dispose();
      }
    }

    #endregion

    #region 保存

    /// <summary>保存ボタンで保存する形式</summary>
    [DefaultValue(SaveKind.Excel)]
    public SaveKind SaveKind {
      get { return this.saveKind; }
      set { this.saveKind = value; }
    }

    /// <summary>保存ボタンのダイアログに出すファイル名</summary>
    [DefaultValue("")]
    public string SaveFileName {
      get { return this.saveFileName; }
      set { this.saveFileName = value ?? ""; }
    }

    /// <summary>最後の保存が終わったか (結果は ErrorNo)</summary>
    [Browsable(false)]
    public bool IsSaved {
      get { return this.isSaved; }
    }

    [Browsable(false)]
    public ExceptionErrorCode ErrorNo {
      get { return this.errorNo; }
    }

    [Browsable(false)]
    public string ErrorMessage {
      get { return this.errorMessage; }
    }

    private void SetError(ExceptionErrorCode code, string message) {
      this.errorNo = code;
      this.errorMessage = message;
    }

    private void SaveWithDialog() {
      using (SaveFileDialog dialog = new SaveFileDialog()) {
        // The report's own file type decides whether the dialog offers .xlsx or .xls.
        bool xlsx = this.document != null && this.document.ExcelFileType == ExcelFileType.Xlsx;
        dialog.Filter = this.saveKind == SaveKind.PDF ? "PDF (*.pdf)|*.pdf" : this.saveKind == SaveKind.BMP ? "BMP (*.bmp)|*.bmp" : xlsx ? "Excel (*.xlsx)|*.xlsx" : "Excel (*.xls)|*.xls";
        dialog.FileName = this.saveFileName;
        if (dialog.ShowDialog(this.FindForm()) != DialogResult.OK) {
          return;
        }
        if (this.saveKind == SaveKind.PDF) {
          this.SavePDF(dialog.FileName);
        } else if (this.saveKind == SaveKind.BMP) {
          this.SaveBMP(dialog.FileName);
        } else {
          // The version is the chosen name's (.xlsx or .xls), so a name of the other kind gets SaveAs's answer.
          string extension = Path.GetExtension(dialog.FileName).ToLowerInvariant();
          // .xlsx gives Ver2007 and .xls gives Ver2003; any other extension follows the report, so
          // "report" for an xlsx report gives Ver2007.
          this.SaveAs(dialog.FileName, extension == ".xlsx" || (xlsx && extension != ".xls") ? ExcelVersion.Ver2007 : ExcelVersion.Ver2003);
        }
        if (this.errorNo != ExceptionErrorCode.Success) {
          // Failures are shown with the save button's text as the caption; calling code that uses
          // SaveAs or SavePDF reads ErrorNo itself.
          MessageBox.Show(this, this.errorMessage, this.saveButton.Text);
        }
      }
    }

    /// <summary>
    /// 帳票の全ページを 1 つのブックのシートにして保存します (xls の帳票は xls、xlsx の帳票は xlsx)。帳票のブックをエンジンで
    /// 開き、DefaultSheet を選んで書きます。
    /// </summary>
    public void SaveAs(string fileName, ExcelVersion version) {
      this.Save(delegate (ProgressDialog progress) {
        // A null document gives an empty list, which fails the check below.
        List<ReportInfo> infos = this.document == null ? new List<ReportInfo>() : this.document.ReportInfo;
        // An xlsx report is saved as Ver2007/Ver2010 (.xlsx), an xls report as the older versions.
        bool xlsx = this.document != null && this.document.ExcelFileType == ExcelFileType.Xlsx;
        // Ver2007 and Ver2010 are accepted only for xlsx reports, and every other version only for
        // xls reports.
        if (infos.Count == 0 || (version == ExcelVersion.Ver2007 || version == ExcelVersion.Ver2010) != xlsx) {
          this.SetError(ExceptionErrorCode.SaveAbort, "この形式で保存する帳票がありません");
          return;
        }
        // シートごとの ReportInfo は帳票のブックを持つ。エンジンはブックをまたいでシートを写せない
        // ので、1 つの帳票 (同じブック) のシートだけを保存できる。
        byte[] book = null;
        for (int i = 0; i < infos.Count; i++) {
          // A sheet whose book has not been written to a file yet is saved first, so its file name
          // can be read.
          if (infos[i].fileName.Length == 0) {
            this.document.Save(i);
          }
          byte[] next = File.ReadAllBytes(infos[i].fileName);
          // IStructuralEquatable compares the two files byte by byte; sheets from different books
          // stop the save.
          if (book != null && !((System.Collections.IStructuralEquatable)book).Equals(next, EqualityComparer<byte>.Default)) {
            this.SetError(ExceptionErrorCode.SaveAbort, "複数の帳票のブックは 1 つのブックにできません");
            return;
          }
          book = next;
          // There is one step per sheet plus one for the final write: 3 sheets give steps 1 to 3
          // of 4, then 4 of 4.
          if (!this.Step(progress, infos.Count + 1, i + 1)) {
            return;
          }
        }
        CoreComponent core = new CoreComponent();
        core.ExcelFileType = this.document.ExcelFileType;
        // The book is opened from the first sheet's file with fileName as the output; a negative
        // result means failure.
        if (core.OpenBook(fileName, infos[0].fileName) < 0) {
          this.SetError(ExceptionErrorCode.SaveAbort, core.ErrorNo.ToString() + ": " + fileName);
          return;
        }
        // DefaultSheet is one-based, so it becomes zero-based here, with 0 as the floor.
        core.ActiveSheet = Math.Max(0, this.document.DefaultSheet - 1);
        // Closing with true writes the book to fileName; its result is checked through ErrorNo.
        core.CloseBook(true);
        if (core.ErrorNo != VBReport8.ErrorNo.OK) {
          this.SetError(ExceptionErrorCode.SaveAbort, core.ErrorNo.ToString() + ": " + fileName);
        }
        this.Step(progress, infos.Count + 1, infos.Count + 1);
      });
    }

    /// <summary>PDF に保存します (1 ページに 1 つの PDF のページ。画像は帳票の PDFImageType と PDFQuality)</summary>
    public ExceptionErrorCode SavePDF(string fileName) {
      this.Save(delegate (ProgressDialog progress) {
        if (this.PageCount == 0) {
          this.SetError(ExceptionErrorCode.SaveAbort, "保存する帳票がありません");
          return;
        }
        using (JalvoRia.PDF.Document pdf = new JalvoRia.PDF.Document()) {
          // The callback returns true to stop drawing when Step reports a cancel; the file is
          // written only when DrawPdf returns true.
          if (Draw.DrawPdf(this.document, pdf, this.document.PDFImageType, this.document.PDFQuality, (page, total) => !this.Step(progress, total, page))) {
            using (FileStream stream = new FileStream(fileName, FileMode.Create)) {
              pdf.Save(stream);
            }
          }
        }
      });
      // Returns the code as well as recording it in ErrorNo.
      return this.errorNo;
    }

    /// <summary>ページごとに BMP に保存します。名前は FormatFileName で fileName に連番を付けます。</summary>
    private void SaveBMP(string fileName) {
      this.Save(delegate (ProgressDialog progress) {
        for (int i = 0; i < this.PageCount; i++) {
          Size paper = this.PaperSize(i);
          // The bitmap is the paper at 96 dpi with integer division: 21000 gives 21000 × 96 / 2540
          // = 793 px.
          using (Bitmap bitmap = new Bitmap(paper.Width * 96 / 2540, paper.Height * 96 / 2540)) {
            bitmap.SetResolution(96, 96);
            using (Graphics g = Graphics.FromImage(bitmap)) {
              g.Clear(Color.White);
              this.DrawPage(g, i, new RectangleF(0, 0, bitmap.Width, bitmap.Height));
            }
            // ストリームで書く: Bitmap.Save(ファイル名) は libgdiplus がパスを読むので、"\" で結んだ名前のまま作る
            using (FileStream stream = new FileStream(this.formatFileName.GetFileName(fileName, fileName, i + 1, ".bmp"), FileMode.Create)) {
              bitmap.Save(stream, ImageFormat.Bmp);
            }
          }
          // A cancel leaves the pages already written on disk.
          if (!this.Step(progress, this.PageCount, i + 1)) {
            return;
          }
        }
      });
    }

    /// <summary>保存の共通処理: 進行状況ダイアログ、書けない時と中止の SaveAbort、IsSaved</summary>
    private void Save(Action<ProgressDialog> save) {
      this.isSaved = false;
      this.SetError(ExceptionErrorCode.Success, "");
      ProgressDialog progress = this.OpenProgress();
      try {
        save(progress);
      } catch (Exception e) when (e is IOException || e is UnauthorizedAccessException || e is ExternalException) {
        this.SetError(ExceptionErrorCode.SaveAbort, e.Message);
      } finally {
        this.CloseProgress(progress);
        // Set even after a failure or cancel, so IsSaved only says the save has finished; ErrorNo
        // tells the result.
        this.isSaved = true;
      }
    }

    /// <summary>進行状況を出し、中止された時は SaveAbort にして false を返します</summary>
    private bool Step(ProgressDialog progress, int total, int done) {
      // With no dialog there is nothing to report to and no way to cancel, so the work always goes
      // on.
      if (progress == null) {
        return true;
      }
      progress.SetPage(total, done);
      Application.DoEvents();
      if (progress.State) {
        this.SetError(ExceptionErrorCode.SaveAbort, "保存を中止しました");
        return false;
      }
      return true;
    }

    #endregion
  }
}
