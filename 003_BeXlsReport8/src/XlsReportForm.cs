/*
 * Wraps a report engine component (cellReport1) and its viewer control in a Windows Forms window.
 * A host program drives it by method calls to build, preview, print and save spreadsheet-based
 * reports. The caller opens a report with ReportStart, opens pages with PageBegin, then fills and
 * formats cells through the Cell, Row, Column and PageAttr methods. Showing the form, or calling
 * Output, SaveAs or WritePDF, closes any open page and report and loads the document named by the
 * first ReportStart into the viewer. The flags m_bReportStart and m_bPageStart track what is open,
 * so end calls can repeat and many cell writes are skipped when no page is open. Write-only
 * properties set before display decide which print and save buttons appear, and a custom save path
 * forwards the click to a host window as a window message.
 */
using System;
using System.Runtime.InteropServices;
using System.Drawing;
using System.Drawing.Printing;
using System.ComponentModel;
using System.Windows.Forms;
using JalvoRia.VBReport8;
using BorderStyle = JalvoRia.VBReport8.BorderStyle;
using HorizontalAlignment = JalvoRia.VBReport8.HorizontalAlignment;

namespace BeXlsReport8
{
	/// <summary>
	/// XlsReportForm の概要の説明です。
	/// </summary>
	public class XlsReportForm : System.Windows.Forms.Form
	{
        /// <summary>
        /// Plain user32 import used by the custom save handlers when SendInProcess declines the
        /// message; the handlers always pass 0 for wParam and lParam.
        /// </summary>
        [DllImport("User32.dll")]
        public static extern int SendMessage(IntPtr hWnd, int Msg, int wParam, int lParam);

        // Mono's user32 SendMessage delivers nothing (it returns 0): there a window of this process gets the
        // message through its own WndProc, as Windows Forms dispatches it. False where user32 is to send it.
        private static bool SendInProcess(IntPtr hWnd, int Msg)
        {
            // Only on Unix is a control looked up; on every other platform target stays null, so
            // the method returns false and the caller falls back to user32.
            Control target = Environment.OSVersion.Platform == PlatformID.Unix ? Control.FromHandle(hWnd) : null;
            // A handle that does not belong to a control of this process also yields null here, so
            // such windows still go through the SendMessage fallback.
            if (target == null) return false;
            // WndProc is protected, so it is reached by reflection; the message carries zero
            // wParam and lParam, the same values the SendMessage fallback passes, so the receiver
            // sees the same message either way.
            typeof(Control).GetMethod("WndProc", System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic).Invoke(target, new object[] { Message.Create(hWnd, Msg, IntPtr.Zero, IntPtr.Zero) });
            // True tells the caller that delivery already happened and SendMessage must not be
            // called as well, or the host would get the message twice.
            return true;
        }

        /// <summary>
        /// Container that owns cellReport1, which InitializeComponent creates with this container,
        /// so disposing it in Dispose also disposes the report engine.
        /// </summary>
        private System.ComponentModel.IContainer components;
        /// <summary>
        /// Report engine that receives every page, cell, row and column call; its document is later
        /// handed to viewerControl1 through GetDocument.
        /// </summary>
        private JalvoRia.VBReport8.CellReport cellReport1;
        /// <summary>
        /// Viewer that displays, prints and saves the finished document; the designer creates it
        /// with Enabled false and with its own save button hidden.
        /// </summary>
        private JalvoRia.VBReport8.ViewerControl viewerControl1;
        private System.Windows.Forms.ToolStripTextBox toolStripTextBox1;
        /// <summary>
        /// Host-side save button used only in custom save mode; it stays hidden unless SaveCustom
        /// is true and SaveCustomToMenu is false.
        /// </summary>
        private System.Windows.Forms.Button buttonSave;
        /// <summary>
        /// Menu strip is created hidden and is shown only when custom save is routed to the menu.
        /// </summary>
        private System.Windows.Forms.MenuStrip menuStrip1;
        private System.Windows.Forms.ToolStripMenuItem ファイルFToolStripMenuItem;
        /// <summary>
        /// Menu entry whose click goes to ToolStripMenuItemSave_Click, which does the same as
        /// buttonSave_Click.
        /// </summary>
        private System.Windows.Forms.ToolStripMenuItem ToolStripMenuItemSave;

        // 帳票開始状態
        bool m_bReportStart;
        // ページ開始状態
        bool m_bPageStart;
        // 印刷状態
        int m_nPrintStat;
        // 出力状態
        int m_nOutputState;
        // 保存形式
        int m_nSaveKind;
        // 保存ユーザー処理
        bool m_bSaveCustom;
        // 保存ユーザー処理をメニューに配置する
        bool m_bSaveCustomToMenu;
        // 保存ユーザーメニューサイズ
        int m_nSaveMenuSize;

        // メッセージ送信先ウインドウ
        IntPtr m_hSendWnd = IntPtr.Zero;
        // メッセージ送信用メッセージID
        int m_nSaveMessageID = -1;
        // 帳票名(プレビュー時にCellReportコントロールに設定する)
        string m_strDocument = string.Empty;
        // ビューア上のツールボタンのサイズ(S,M,L)
        int m_nToolSize = 1;

		/// <summary>
		/// Only builds the designer controls; no report is started here, so m_bReportStart and
		/// m_bPageStart begin as false.
		/// </summary>
		public XlsReportForm()
		{
			//
			// Windows フォーム デザイナ サポートに必要です。
			//
			InitializeComponent();
		}
		/// <summary>
		/// 使用中のリソースをすべてクリーンアップします。
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			// Managed resources are released only on an explicit Dispose, not from the finalizer
			// path.
			if( disposing )
			{
				// components can be null only if InitializeComponent did not run to the point of
				// creating it.
				if (components != null) 
				{
					// Disposes cellReport1 with the container; viewerControl1 and the buttons are
					// child controls and are disposed by the base Form.
					components.Dispose();
				}
			}
			// Always runs, so the window handle and child controls are released even when
			// disposing is false.
			base.Dispose( disposing );
		}

		#region Windows フォーム デザイナ生成コード
		/// <summary>
		/// デザイナ サポートに必要なメソッドです。このメソッドの内容を
		/// コード エディタで変更しないでください。
		/// </summary>
		private void InitializeComponent()
		{
            this.components = new System.ComponentModel.Container();
            this.cellReport1 = new JalvoRia.VBReport8.CellReport(this.components);
            this.viewerControl1 = new JalvoRia.VBReport8.ViewerControl();
            this.toolStripTextBox1 = new System.Windows.Forms.ToolStripTextBox();
            this.buttonSave = new System.Windows.Forms.Button();
            this.menuStrip1 = new System.Windows.Forms.MenuStrip();
            this.ファイルFToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.ToolStripMenuItemSave = new System.Windows.Forms.ToolStripMenuItem();
            this.menuStrip1.SuspendLayout();
            this.SuspendLayout();
            // 
            // cellReport1
            // 
            this.cellReport1.TemporaryPath = null;
            // 
            // viewerControl1
            // 
            this.viewerControl1.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.viewerControl1.Enabled = false;
            this.viewerControl1.Location = new System.Drawing.Point(0, 0);
            this.viewerControl1.MinimumSize = new System.Drawing.Size(64, 64);
            this.viewerControl1.Name = "viewerControl1";
            this.viewerControl1.ShowAsideButton = false;
            this.viewerControl1.ShowLengthwiseButton = false;
            this.viewerControl1.ShowReportFrame = JalvoRia.VBReport8.ReportFrame.None;
            this.viewerControl1.ShowSaveButton = false;
            this.viewerControl1.Size = new System.Drawing.Size(784, 457);
            this.viewerControl1.SizingGrip = false;
            this.viewerControl1.TabIndex = 0;
            // 
            // toolStripTextBox1
            // 
            this.toolStripTextBox1.Name = "toolStripTextBox1";
            this.toolStripTextBox1.Size = new System.Drawing.Size(100, 37);
            // 
            // buttonSave
            // 
            this.buttonSave.FlatAppearance.BorderSize = 0;
            this.buttonSave.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.buttonSave.Image = global::BeXlsReport8.Properties.Resources.sys256;
            this.buttonSave.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft;
            this.buttonSave.Location = new System.Drawing.Point(535, 3);
            this.buttonSave.Name = "buttonSave";
            this.buttonSave.Size = new System.Drawing.Size(80, 35);
            this.buttonSave.TabIndex = 1;
            this.buttonSave.Text = "保存";
            this.buttonSave.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            this.buttonSave.UseVisualStyleBackColor = true;
            this.buttonSave.Click += new System.EventHandler(this.buttonSave_Click);
            // 
            // menuStrip1
            // 
            this.menuStrip1.AutoSize = false;
            this.menuStrip1.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.ファイルFToolStripMenuItem});
            this.menuStrip1.Location = new System.Drawing.Point(0, 0);
            this.menuStrip1.Name = "menuStrip1";
            this.menuStrip1.Size = new System.Drawing.Size(784, 24);
            this.menuStrip1.TabIndex = 2;
            this.menuStrip1.Text = "menuStrip1";
            this.menuStrip1.Visible = false;
            // 
            // ファイルFToolStripMenuItem
            // 
            this.ファイルFToolStripMenuItem.DropDownItems.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.ToolStripMenuItemSave});
            this.ファイルFToolStripMenuItem.Name = "ファイルFToolStripMenuItem";
            this.ファイルFToolStripMenuItem.Size = new System.Drawing.Size(67, 20);
            this.ファイルFToolStripMenuItem.Text = "ファイル(&F)";
            // 
            // ToolStripMenuItemSave
            // 
            this.ToolStripMenuItemSave.Image = global::BeXlsReport8.Properties.Resources.sys256;
            this.ToolStripMenuItemSave.Name = "ToolStripMenuItemSave";
            this.ToolStripMenuItemSave.Size = new System.Drawing.Size(121, 22);
            this.ToolStripMenuItemSave.Text = "保存(&S)...";
            this.ToolStripMenuItemSave.Click += new System.EventHandler(this.ToolStripMenuItemSave_Click);
            // 
            // XlsReportForm
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(250)))), ((int)(((byte)(250)))), ((int)(((byte)(250)))));
            this.ClientSize = new System.Drawing.Size(784, 457);
            this.Controls.Add(this.buttonSave);
            this.Controls.Add(this.viewerControl1);
            this.Controls.Add(this.menuStrip1);
            this.MainMenuStrip = this.menuStrip1;
            this.Name = "XlsReportForm";
            this.StartPosition = System.Windows.Forms.FormStartPosition.Manual;
            this.Text = "ﾌﾟﾚﾋﾞｭｰ";
            this.Load += new System.EventHandler(this.XlsReportForm_Load);
            this.menuStrip1.ResumeLayout(false);
            this.menuStrip1.PerformLayout();
            this.ResumeLayout(false);
        }
		#endregion

        //----------------------------------------------
        //  印刷状態(印刷ボタン)
        //----------------------------------------------
        public int PrintStatus
        {
            // Read only in XlsReportForm_Load, so it must be set before the form is shown. 0 shows
            // an enabled print button, 1 shows it disabled, 2 hides it, and any other value leaves
            // the viewer's own setting.
            set { m_nPrintStat = value; }
        }

        //----------------------------------------------
        //  出力状態(保存ボタン)
        //----------------------------------------------
        public int OutputStatus
        {
            // Consulted in XlsReportForm_Load only when SaveCustom is false. It uses the same 0, 1
            // and 2 codes as PrintStatus, applied to the viewer's save button.
            set { m_nOutputState = value; }
        }

        //----------------------------------------------
        //  保存形式
        //----------------------------------------------
        public int SaveKind
        {
            // Mapped in XlsReportForm_Load: 0 Excel, 1 PDF, 2 BMP; any other value keeps the
            // viewer's default save kind.
            set { m_nSaveKind = value; }
        }

        //----------------------------------------------
        //  ツールサイズ(小,中,大)
        //----------------------------------------------
        public int ToolSize
        {
            // Mapped in XlsReportForm_Load: 0 Small, 1 Medium, 2 Large toolbar icons; the field
            // starts at 1, so Medium applies when this is never set.
            set { m_nToolSize = value; }
        }

        //----------------------------------------------
        //  保存ユーザー処理
        //----------------------------------------------
        public bool SaveCustom
        {
            // When true, XlsReportForm_Load hides the viewer's own save button, and the save
            // clicks send m_nSaveMessageID to m_hSendWnd instead of saving.
            set { m_bSaveCustom = value; }
        }

        //----------------------------------------------
        //  保存ユーザー処理をメニューに配置する
        //----------------------------------------------
        public bool SaveCustomToMenu
        {
            // Has effect only together with SaveCustom: true shows the menu strip and hides
            // buttonSave, false shows buttonSave.
            set { m_bSaveCustomToMenu = value; }
        }

        //----------------------------------------------
        //  保存ユーザーメニューサイズ(小,中,大)
        //----------------------------------------------
        public int SaveMenuSize
        {
            // The only property with a getter; the value is read back by XlsReportForm_Load to
            // size the menu strip.
            get { return m_nSaveMenuSize; }
            // 0, 1 and 2 pick strip heights 24, 32 and 48 with font sizes 9, 14 and 18; any other
            // value keeps height 24 and size 9.
            set { m_nSaveMenuSize = value; }
        }

        //----------------------------------------------
        //  保存ユーザー処理メッセージID(ウインドウメッセージ)
        //----------------------------------------------
        public int SaveMessageID
        {
            // Message number sent on a custom save click; the field starts at -1 when never set.
            set { m_nSaveMessageID = value; }
        }

        //----------------------------------------------
        //  保存ユーザー処理メッセージ送信ウインドウ(ウインドウメッセージ)
        //----------------------------------------------
        public IntPtr SendWnd
        {
            // Target window for the custom save message; IntPtr.Zero remains the default if the
            // host never sets it.
            set { m_hSendWnd = value; }
        }

        //----------------------------------------------
		//  フォームの開始処理 
		//----------------------------------------------
        private void XlsReportForm_Load(object sender, System.EventArgs e)
		{
			// The same clear, close and load sequence as Output, SaveAs and WritePDF, so the
			// preview shows whatever pages were built before the form was shown.
			viewerControl1.Clear();
			// The page is closed before the report because ReportEnd only ends the report, and an
			// open page must be finished first.
			PageEnd();
			ReportEnd();

            // Loads the document named by the first ReportStart call, or an empty name when no
            // report was ever started.
            viewerControl1.Document = cellReport1.GetDocument(m_strDocument);

            // 印刷ボタンの設定
            if (m_nPrintStat==0) {
                // Code 0: the print button is usable.
                viewerControl1.EnablePrintButton = true;
                viewerControl1.ShowPrintButton = true;
            }
            else if (m_nPrintStat == 1) {
                // Code 1: the print button is visible but greyed out.
                viewerControl1.EnablePrintButton = false;
                viewerControl1.ShowPrintButton = true;
            }
            else if (m_nPrintStat == 2) {
                // Code 2: the print button is removed.
                viewerControl1.EnablePrintButton = false;
                viewerControl1.ShowPrintButton = false;
            }
            // 保存ボタンの設定
            if (m_bSaveCustom) {
                // In custom mode the viewer's built-in save is both disabled and hidden, so saving
                // can only go through buttonSave or the menu.
                viewerControl1.EnableSaveButton = false;
                viewerControl1.ShowSaveButton = false;
                if (m_bSaveCustomToMenu) {
                    // The menu takes the place of the floating button, so only one custom save
                    // entry is ever visible.
                    buttonSave.Visible = false;
                    // These defaults cover SaveMenuSize values outside 0 to 2.
                    int stripHeight = 24;
                    int fontSize = 9;
                    switch (m_nSaveMenuSize) {
                        case 0: stripHeight = 24; fontSize = 9; break;
                        case 1: stripHeight = 32; fontSize = 14; break;
                        case 2: stripHeight = 48; fontSize = 18; break;
                    }
                    // Moves the viewer below the strip with a 3-pixel gap. For SaveMenuSize 1 the
                    // top becomes 35, and with the designer client height of 457 the height
                    // becomes 422.
                    viewerControl1.Top = stripHeight+3;
                    // Height is cut by the same amount the viewer moved down, so its bottom edge
                    // stays at the bottom of the client area.
                    viewerControl1.Height = this.ClientSize.Height - (stripHeight + 3);

                    // buttonSave is already hidden at this point, so this only changes its
                    // position.
                    buttonSave.Top = 30;
                    menuStrip1.Height = stripHeight;
                    // A new font object is made at the chosen point size, so the strip text scales
                    // with the strip height.
                    menuStrip1.Font = new System.Drawing.Font("Yu Gothic UI", fontSize);
                    menuStrip1.Visible = true;
                }
                else {
                    // The button keeps its designer location at the top of the window, over the
                    // viewer.
                    buttonSave.Visible = true;
                }
            }
            else {
                // Save button states use the same 0, 1 and 2 codes as the print button; other
                // values leave the viewer's setting.
                if (m_nOutputState == 0) {
                    viewerControl1.EnableSaveButton = true;
                    viewerControl1.ShowSaveButton = true;
                }
                else if (m_nOutputState == 1) {
                    viewerControl1.EnableSaveButton = false;
                    viewerControl1.ShowSaveButton = true;
                }
                else if (m_nOutputState == 2) {
                    viewerControl1.EnableSaveButton = false;
                    viewerControl1.ShowSaveButton = false;
                }

                // Without custom save, the host button is never visible.
                buttonSave.Visible = false;
            }

            // Sets the format the viewer's own save button writes; it has no effect on SaveAs or
            // WritePDF, which choose their format directly.
            switch (m_nSaveKind) {
                case 0:
                    viewerControl1.SaveKind = JalvoRia.VBReport8.SaveKind.Excel;
                    break;
                case 1:
                    viewerControl1.SaveKind = JalvoRia.VBReport8.SaveKind.PDF;
                    break;
                case 2:
                    viewerControl1.SaveKind = JalvoRia.VBReport8.SaveKind.BMP;
                    break;
            }
            // Icon size is applied last among the toolbar settings; unmapped values keep the
            // viewer's current icon size.
            switch (m_nToolSize) {
                case 0:
                    viewerControl1.ToolBarIcon = JalvoRia.VBReport8.ToolBarIcon.Small;
                    break;
                case 1:
                    viewerControl1.ToolBarIcon = JalvoRia.VBReport8.ToolBarIcon.Medium;
                    break;
                case 2:
                    viewerControl1.ToolBarIcon = JalvoRia.VBReport8.ToolBarIcon.Large;
                    break;
            }

            // ビューの表示倍率をページ全体にする
            viewerControl1.ViewZoom = -1;
        }

        //----------------------------------------------
		//  プレビュー倍率取得 
		//----------------------------------------------
        public int GetScaleMode()
        {
            // Turns the engine's scale mode into the host's numeric code. Code 4 is not used, and
            // any unlisted mode returns -1.
            switch (cellReport1.ScaleMode)
            {
                case ScaleMode.unit_PERCENT:
                    return 1;
                case ScaleMode.unit_PAGE:
                    return 2;
                case ScaleMode.unit_ORGSIZE:
                    return 3;
                case ScaleMode.unit_MMORSIZE:
                    return 5;
                case ScaleMode.unit_CMORSIZE:
                    return 6;
                case ScaleMode.unit_INCHORSIZE:
                    return 7;
                default:
                    return -1;
            }
        }

        //----------------------------------------------
		//  プレビュー倍率設定
		//----------------------------------------------
        public void SetScaleMode(int nScaleMode)
        {
            // Inverse of GetScaleMode for codes 1, 2, 3, 5, 6 and 7; any other code, including 4
            // and -1, leaves the current mode unchanged.
            switch (nScaleMode)
            {
                case 1:
                    cellReport1.ScaleMode = ScaleMode.unit_PERCENT;
                    break;
                case 2:
                    cellReport1.ScaleMode = ScaleMode.unit_PAGE;
                    break;
                case 3:
                    cellReport1.ScaleMode = ScaleMode.unit_ORGSIZE;
                    break;
                case 5:
                    cellReport1.ScaleMode = ScaleMode.unit_MMORSIZE;
                    break;
                case 6:
                    cellReport1.ScaleMode = ScaleMode.unit_CMORSIZE;
                    break;
                case 7:
                    cellReport1.ScaleMode = ScaleMode.unit_INCHORSIZE;
                    break;
            }
        }

        //----------------------------------------------
        //  印刷設定ダイアログ表示
        //----------------------------------------------
        public bool PrintSetup()
        {
            // The printer name currently selected in the viewer is passed back in, so the dialog
            // opens on that printer.
            string printerName = viewerControl1.PrinterName;
            // Returns the viewer's result, which the host can use to tell whether the setup was
            // accepted.
            return viewerControl1.SetPrinter(true, printerName);
        }

        //----------------------------------------------
        //  直接出力
        //----------------------------------------------
        public void Output()
        {
            // Direct print without showing the form: the same close and load sequence as
            // XlsReportForm_Load.
            viewerControl1.Clear();
            PageEnd();
            ReportEnd();

            viewerControl1.Document = cellReport1.GetDocument(m_strDocument);
            // Prints through the viewer using its current printer settings, such as those chosen
            // in PrintSetup.
            viewerControl1.PrintOut();
        }

        //----------------------------------------------
        //  ページ指定出力
        //----------------------------------------------
        public void Output(string strOutputPage)
        {
            viewerControl1.Clear();
            PageEnd();
            ReportEnd();

            viewerControl1.Document = cellReport1.GetDocument(m_strDocument);
            // Passes the document name together with the page string, so only the requested pages
            // are printed; the format of strOutputPage is handled by the viewer.
            viewerControl1.PrintOut(m_strDocument, strOutputPage);
        }

        //----------------------------------------------
        //  Excel保存
        //----------------------------------------------
        public void SaveAs(string strSaveName, int nVersion)
        {
            // Any open page and report are finished before saving, so the saved file includes the
            // last page written.
            viewerControl1.Clear();
            PageEnd();
            ReportEnd();

            viewerControl1.Document = cellReport1.GetDocument(m_strDocument);

            // The progress dialog stays off after this call until SetShowProgressDialog turns it
            // back on.
            viewerControl1.ShowProgressDialog = false;
            // Takes a year number. For example, 2007 saves with ExcelVersion.Ver2007; any year not
            // listed writes no file, even though the document has already been loaded.
            switch (nVersion)
            {
                case 2000:
                    viewerControl1.SaveAs(strSaveName, ExcelVersion.Ver2000);
                    break;
                case 2002:
                    viewerControl1.SaveAs(strSaveName, ExcelVersion.Ver2002);
                    break;
                case 2003:
                    viewerControl1.SaveAs(strSaveName, ExcelVersion.Ver2003);
                    break;
                case 2007:
                    viewerControl1.SaveAs(strSaveName, ExcelVersion.Ver2007);
                    break;
                case 2010:
                    viewerControl1.SaveAs(strSaveName, ExcelVersion.Ver2010);
                    break;
            }
        }

        //----------------------------------------------
        //  PDF保存
        //----------------------------------------------
        public int WritePDF(string strFileName, int nImageType, int nQuality)
        {
            // Image settings are stored on cellReport1.PDF and persist for later PDF writes. Codes
            // 0 to 3 pick JPEG, GIF, PNG or TIFF, and any other code keeps the current type.
            switch (nImageType)
            {
                case 0:
                    cellReport1.PDF.ImageType = ImageType.JPEG;
                    break;
                case 1:
                    cellReport1.PDF.ImageType = ImageType.GIF;
                    break;
                case 2:
                    cellReport1.PDF.ImageType = ImageType.PNG;
                    break;
                case 3:
                    cellReport1.PDF.ImageType = ImageType.TIFF;
                    break;
            }
            // -1 means "keep the current quality"; any other value, including 0, is passed on as
            // is.
            if (nQuality != -1)
            {
                cellReport1.PDF.Quality = nQuality;
            }

            // The PDF settings are applied before the document is finalized and loaded.
            viewerControl1.Clear();
            PageEnd();
            ReportEnd();

            viewerControl1.Document = cellReport1.GetDocument(m_strDocument);
            viewerControl1.ShowProgressDialog = false;
            // Returns the viewer's save result as an int, so the host can compare it with its own
            // codes.
            return (int)viewerControl1.SavePDF(strFileName);
        }

        //----------------------------------------------
        //  プログレスダイアログ表示設定
        //----------------------------------------------
        public void SetShowProgressDialog(bool bShow)
        {
            // Also undoes the ShowProgressDialog = false left behind by SaveAs and WritePDF.
            viewerControl1.ShowProgressDialog = bShow;
        }

        //----------------------------------------------
		//  エラー番号取得 
		//----------------------------------------------
        public int GetErrorNo()
        {
            // The engine's error number is cast to int so a host that uses numeric codes can read
            // it.
            return (int)cellReport1.ErrorNo;
        }
        
        //----------------------------------------------
		//  エラーメッセージ取得 
		//----------------------------------------------
        public string GetErrorMessage()
        {
            return cellReport1.ErrorMessage;
        }
        
        //----------------------------------------------
		//  エクセルファイル名を設定
		//----------------------------------------------
        public void SetExcelPath(string strExcelPath)
        {
            // Setting a template path also switches Excel mode on; call SetOptionExcelMode
            // afterwards to override that.
            cellReport1.FileName = strExcelPath;
            // Setting Excel mode here means callers of SetExcelPath do not need a separate
            // SetOptionExcelMode(true).
            cellReport1.ExcelMode = true;
        }

        //----------------------------------------------
		//  エクセルモード設定
		//----------------------------------------------
        public void SetOptionExcelMode(bool bMode)
        {
            cellReport1.ExcelMode = bMode;
        }

        //----------------------------------------------
		//  ビュー名を設定
		//----------------------------------------------
        public void SetOptionViewCaption(string strCaption)
        {
            // Sets the window caption shown in the preview.
            this.Text = strCaption;
        }

        //----------------------------------------------
		//  保存名称を設定
		//----------------------------------------------
        public void SetOptionSaveName(string strSaveName)
        {
            // Default file name used by the viewer's own save action.
            viewerControl1.SaveFileName = strSaveName;
        }

        //----------------------------------------------
		//  フィットモードを設定
		//----------------------------------------------
         public void SetOptionOverFit(bool bFit)
        {
            // Same property that toolStripButtonZoomAll_Click sets to true.
            viewerControl1.OverFit = bFit;
        }

        //----------------------------------------------
		//  表示倍率設定
		//----------------------------------------------
        public void SetOptionViewZoom(int nViewZoom)
        {
            // Replaces the value set in XlsReportForm_Load only if called after the form has
            // loaded; before that, Load overwrites it with -1.
            viewerControl1.ViewZoom = nViewZoom;
        }

        //----------------------------------------------
		//  出力ファイル形式を設定
		//----------------------------------------------
        public void StartCreate(int nVersion)
        {
            // The int is cast straight to ExcelVersion, so the caller passes the enum's own value,
            // unlike SaveAs, which takes year numbers such as 2007.
            cellReport1.Report._Create((ExcelVersion)nVersion);
        }

        //----------------------------------------------
		//  終了処理 
		//----------------------------------------------
        public void End()
        {
            // Any open page is ended first, then the report.
            PageEnd();
            // Both calls do nothing when nothing is open, so End may be called more than once.
            ReportEnd();
        }

        //----------------------------------------------
        //  帳票の開始処理
        //----------------------------------------------
        public void ReportStart(string strName)
        {
            // Closes any page left open from a previous report before that report is ended.
            PageEnd();
            // A second ReportStart without ReportEnd ends the earlier report first, so reports
            // never nest.
            if (m_bReportStart) ReportEnd();

            // Only the first report name is kept. A later ReportStart with another name does not
            // change which document the preview and the output methods load.
            if (string.IsNullOrEmpty(m_strDocument))
            {
                m_strDocument = strName;
            }

            // Clears the viewer before the engine starts a new report, so a stale document is not
            // displayed over the new one.
            viewerControl1.Clear();

            cellReport1.Report.Start(strName);
            // File() is called straight after Start on every report.
            cellReport1.Report.File();

            // Set only after the engine calls, so the flag is not set if Start or File throws.
            m_bReportStart = true;
        }

        //----------------------------------------------
        //  帳票の終了処理
        //----------------------------------------------
        public void ReportEnd()
        {
            // The guard makes the end call a no-op when no report is open.
            if (m_bReportStart)
            {
                cellReport1.Report.End();
                // Cleared so a later ReportEnd, End or output method does not end the same report
                // twice.
                m_bReportStart = false;
            }
        }

        //----------------------------------------------
        //  ページの開始処理
        //----------------------------------------------
        public void PageBegin(string strSheetName, string strPageInfo)
        {
            // Implicit start: if no report is open, one named "default" is opened. If no name was
            // recorded before, "default" becomes the document name that preview and output load.
            if (!m_bReportStart) ReportStart("default");

            // Any page still open is finished first, so only one page is ever open at a time.
            PageEnd();
            cellReport1.Page.Start(strSheetName, strPageInfo);
            // From here the cell-writing methods that check m_bPageStart take effect.
            m_bPageStart = true;
        }

        //----------------------------------------------
        //  ページの次処理
        //----------------------------------------------
        public void PageNext()
        {
            // Next() is sent only while a page is open; otherwise the call is dropped.
            if (m_bPageStart)
            {
                cellReport1.Page.Next();
            }
        }

        //----------------------------------------------
        //  ページの終了処理
        //----------------------------------------------
        public void PageEnd()
        {
            // Same guard pattern as ReportEnd: safe to call repeatedly, ending the page once.
            if (m_bPageStart)
            {
                cellReport1.Page.End();
                m_bPageStart = false;
            }
        }

        //----------------------------------------------
        //  ページセルリピート処理
        //----------------------------------------------
        public void PageRepeat(int nRow)
        {
            // Forwards straight to the engine without checking m_bPageStart.
            cellReport1.Page.Repeat(nRow);
        }

        //----------------------------------------------
        //  ページセルリピート処理
        //----------------------------------------------
        public void PageRepeat(int nRow, int nCount)
        {
            cellReport1.Page.Repeat(nRow, nCount);
        }

        //----------------------------------------------
        //  シート名設定
        //----------------------------------------------
        public void SetSheetName(string strSheetName)
        {
            // Renames the sheet of the current page; there is no page-open check here.
            cellReport1.Page.Name = strSheetName;
        }

        //----------------------------------------------
        //  用紙属性設定(向き、倍率、サイズ)
        //----------------------------------------------
        public void PageAttrSize(int nOrientation, int nZoom, int nPaperSize)
        {
            // Portrait is the fallback, so an orientation code of 1 or any unlisted code means
            // portrait.
            PageOrientation po = PageOrientation.Portrait;
            // Paper codes are translated before the switch; an unknown code becomes A4.
            PaperKind pk = GetPaperSizeToKind(nPaperSize);
            switch (nOrientation)
            {
                // Code 0 leaves the orientation to the template's default.
                case 0: po = PageOrientation.Default; break;
                case 2: po = PageOrientation.Landscape; break;
            }

            // Orientation, zoom and paper kind are sent in one call; nZoom goes through unchanged.
            cellReport1.Page.Attr.Size(po, nZoom, pk);
         }

        //----------------------------------------------
        //  ページ属性設定(マージン)
        //----------------------------------------------
        public void PageAttrMargin(int nLeft, int nRight, int nTop, int nBottom, int nHeader, int nFooter)
        {
            // All six margins are passed through unchanged in the order left, right, top, bottom,
            // header, footer.
            cellReport1.Page.Attr.Margin(nLeft, nRight, nTop, nBottom, nHeader, nFooter);
        }

        //----------------------------------------------
        //  ページ属性設定(ヘッダ)
        //----------------------------------------------
        public void PageAttrHeader(string strLeft, string strCenter, string strRight)
        {
            cellReport1.Page.Attr.Header(strLeft, strCenter, strRight);
        }

        //----------------------------------------------
        //  ページ属性設定(フッタ)
        //----------------------------------------------
        public void PageAttrFooter(string strLeft, string strCenter, string strRight)
        {
            cellReport1.Page.Attr.Footer(strLeft, strCenter, strRight);
        }

        //----------------------------------------------
        //  ページ属性設定(センタリング)
        //----------------------------------------------
        public void PageAttrCenter(bool bHorz, bool bVert)
        {
            // Flags start empty and are combined with OR. For example, bHorz true and bVert true
            // give Horz | Vert, and two false values give None.
            PageCenter pc = PageCenter.None;

            if (bHorz)
                pc |= PageCenter.Horz;
            if (bVert)
                pc |= PageCenter.Vert;

            cellReport1.Page.Attr.Center = pc;
        }

        //----------------------------------------------
        //  文字列をセルへ設定
        //----------------------------------------------
        public void SetCellValue(string strCell, int nXpos, int nYpos, string strValue)
        {
            // Writes are dropped when no page is open, so calling this before PageBegin has no
            // effect and raises no error.
            if (m_bPageStart)
            {
                cellReport1.Cell(strCell, nXpos, nYpos).Value = strValue;
            }
        }

        //----------------------------------------------
        //  行挿入
        //----------------------------------------------
        public void RowInsert(int sy)
        {
            // Row and column editing methods forward straight to the engine and do not check
            // m_bPageStart.
            cellReport1.RowInsert(sy);
        }

        //----------------------------------------------
        //  行挿入
        //----------------------------------------------
        public void RowInsert(int sy, int count)
        {
            cellReport1.RowInsert(sy, count);
        }

        //----------------------------------------------
        //  行削除
        //----------------------------------------------
        public void RowDelete(int sy)
        {
            cellReport1.RowDelete(sy);
        }

        //----------------------------------------------
        //  行削除
        //----------------------------------------------
        public void RowDelete(int sy, int count)
        {
            cellReport1.RowDelete(sy, count);
        }

        //----------------------------------------------
        //  行コピーバッファ
        //----------------------------------------------
        public void RowCopy(int sy)
        {
            // The single-argument copy fills the engine's copy buffer, which RowInsertCopied then
            // inserts.
            cellReport1.RowCopy(sy);
        }

        //----------------------------------------------
        //  行コピー
        //----------------------------------------------
        public void RowCopy(int sy, int dy)
        {
            // The two-argument form copies row sy directly to row dy.
            cellReport1.RowCopy(sy, dy);
        }

        //----------------------------------------------
        //  行挿入(コピーバッファ使用)
        //----------------------------------------------
        public void RowInsertCopied(int sy)
        {
            // Inserts the rows held in the buffer filled by RowCopy(int).
            cellReport1.RowInsertCopied(sy);
        }

        //----------------------------------------------
        //  行挿入(コピーバッファ使用)
        //----------------------------------------------
        public void RowInsertCopied(int sy, int count)
        {
            cellReport1.RowInsertCopied(sy, count);
        }

        //----------------------------------------------
        //  列挿入
        //----------------------------------------------
        public void ColumnInsert(int sx)
        {
            cellReport1.ColumnInsert(sx);
        }

        //----------------------------------------------
        //  列挿入
        //----------------------------------------------
        public void ColumnInsert(int sx, int count)
        {
            cellReport1.ColumnInsert(sx, count);
        }

        //----------------------------------------------
        //  列削除
        //----------------------------------------------
        public void ColumnDelete(int sx)
        {
            cellReport1.ColumnDelete(sx);
        }

        //----------------------------------------------
        //  列削除
        //----------------------------------------------
        public void ColumnDelete(int sx, int count)
        {
            cellReport1.ColumnDelete(sx, count);
        }

        //----------------------------------------------
        //  列コピーバッファ
        //----------------------------------------------
        public void ColumnCopy(int sx)
        {
            // Column counterpart of RowCopy(int): fills the buffer that ColumnInsertCopied uses.
            cellReport1.ColumnCopy(sx);
        }

        //----------------------------------------------
        //  列コピー
        //----------------------------------------------
        public void ColumnCopy(int sx, int dx)
        {
            cellReport1.ColumnCopy(sx, dx);
        }

        //----------------------------------------------
        //  列挿入(コピーバッファ使用)
        //----------------------------------------------
        public void ColumnInsertCopied(int sx)
        {
            cellReport1.ColumnInsertCopied(sx);
        }

        //----------------------------------------------
        //  列挿入(コピーバッファ使用)
        //----------------------------------------------
        public void ColumnInsertCopied(int sx, int count)
        {
            cellReport1.ColumnInsertCopied(sx, count);
        }

        //----------------------------------------------
        //  コピー
        //----------------------------------------------
        public void Copy(string strCell, int nXpos, int nYpos)
        {
            // Copy and Paste share the engine's clipboard; both are dropped when no page is open.
            if (m_bPageStart)
            {
                cellReport1.Cell(strCell, nXpos, nYpos).Copy();
            }
        }

        //----------------------------------------------
        //  貼付け
        //----------------------------------------------
        public void Paste(string strCell, int nXpos, int nYpos)
        {
            if (m_bPageStart)
            {
                cellReport1.Cell(strCell, nXpos, nYpos).Paste();
            }
        }

        //----------------------------------------------
        //  コピー&貼付け
        //----------------------------------------------
        public void CopyTo(string strSrcCell, int nXpos, int nYpos, string strDstCell)
        {
            if (m_bPageStart)
            {
                // Copies the source cell straight to strDstCell, without going through the
                // separate Copy then Paste calls.
                cellReport1.Cell(strSrcCell, nXpos, nYpos).Copy(strDstCell);
            }
        }

        //----------------------------------------------
        //  整数をセルへ設定
        //----------------------------------------------
        public void SetCellValue(string strCell, int nXpos, int nYpos, int nValue)
        {
            if (m_bPageStart)
            {
                cellReport1.Cell(strCell, nXpos, nYpos).Value = nValue;
            }
        }

        //----------------------------------------------
        //  浮動小数点をセルへ設定
        //----------------------------------------------
        public void SetCellValue(string strCell, int nXpos, int nYpos, double dbValue)
        {
            if (m_bPageStart)
            {
                cellReport1.Cell(strCell, nXpos, nYpos).Value = dbValue;
            }
        }

        //----------------------------------------------
        //  日付をセルに設定
        //----------------------------------------------
        public void SetCellValue(string strCell, int nXpos, int nYpos, DateTime dtValue)
        {
            if (m_bPageStart)
            {
                cellReport1.Cell(strCell, nXpos, nYpos).Value = dtValue;
            }
        }

        //----------------------------------------------
        //  数式(関数)設定
        //----------------------------------------------
        public void SetCellFunc(string strCell, int nXpos, int nYpos, string strFunc)
        {
            if (m_bPageStart)
            {
                // The formula text is passed with a null second argument.
                cellReport1.Cell(strCell, nXpos, nYpos).Func(strFunc, null);
            }
        }

        //----------------------------------------------
        //  表示形式(書式)設定
        //----------------------------------------------
        public void CellAttrFormat(string strCell, int nXpos, int nYpos, string strFormat)
        {
            if (m_bPageStart)
            {
                // The number format string is passed to the engine unchanged.
                cellReport1.Cell(strCell, nXpos, nYpos).Attr.Format = strFormat;
            }
        }

        //----------------------------------------------
        //  罫線(上)設定
        //----------------------------------------------
        public void CellAttrLineTop(string strCell, int nXpos, int nYpos, int nLineStyle, int nColor)
        {
            // Unlike the value setters, the border and attribute methods act without the
            // m_bPageStart check. The style code is mapped by GetLineStyle, where an unknown code
            // means no line.
            BorderStyle lineStyle = GetLineStyle(nLineStyle);
            // Colour codes 1 to 56 become palette entries; any other code gives the automatic
            // colour (see GetXlColor).
            xlColor lineColor = GetXlColor(nColor);
            cellReport1.Cell(strCell, nXpos, nYpos).Attr.LineTop(lineStyle, lineColor);
        }

        //----------------------------------------------
        //  罫線(下)設定
        //----------------------------------------------
        public void CellAttrLineBottom(string strCell, int nXpos, int nYpos, int nLineStyle, int nColor)
        {
            BorderStyle lineStyle = GetLineStyle(nLineStyle);
            xlColor lineColor = GetXlColor(nColor);
            cellReport1.Cell(strCell, nXpos, nYpos).Attr.LineBottom(lineStyle, lineColor);
        }

        //----------------------------------------------
        //  罫線(左)設定
        //----------------------------------------------
        public void CellAttrLineLeft(string strCell, int nXpos, int nYpos, int nLineStyle, int nColor)
        {
            BorderStyle lineStyle = GetLineStyle(nLineStyle);
            xlColor lineColor = GetXlColor(nColor);
            cellReport1.Cell(strCell, nXpos, nYpos).Attr.LineLeft(lineStyle, lineColor);
        }

        //----------------------------------------------
        //  罫線(左下)設定
        //----------------------------------------------
        public void CellAttrLineLeftUp(string strCell, int nXpos, int nYpos, int nLineStyle, int nColor)
        {
            BorderStyle lineStyle = GetLineStyle(nLineStyle);
            xlColor lineColor = GetXlColor(nColor);
            cellReport1.Cell(strCell, nXpos, nYpos).Attr.LineLeftUp(lineStyle, lineColor);
        }

        //----------------------------------------------
        //  罫線(右)設定
        //----------------------------------------------
        public void CellAttrLineRight(string strCell, int nXpos, int nYpos, int nLineStyle, int nColor)
        {
            BorderStyle lineStyle = GetLineStyle(nLineStyle);
            xlColor lineColor = GetXlColor(nColor);
            cellReport1.Cell(strCell, nXpos, nYpos).Attr.LineRight(lineStyle, lineColor);
        }

        //----------------------------------------------
        //  罫線(右下)設定
        //----------------------------------------------
        public void CellAttrLineRightUp(string strCell, int nXpos, int nYpos, int nLineStyle, int nColor)
        {
            BorderStyle lineStyle = GetLineStyle(nLineStyle);
            xlColor lineColor = GetXlColor(nColor);
            cellReport1.Cell(strCell, nXpos, nYpos).Attr.LineRightUp(lineStyle, lineColor);
        }

        //----------------------------------------------
        //  セル横位置設定
        //----------------------------------------------
        public void CellPosHorz(string strCell, int nXpos, int nYpos, int nHorz)
        {
            // Unknown codes fall back to General alignment through GetXlHorz.
            HorizontalAlignment horz = GetXlHorz(nHorz);
            cellReport1.Cell(strCell, nXpos, nYpos).Attr.HorizontalAlignment = horz;
        }

        //----------------------------------------------
        //  セル縦位置設定
        //----------------------------------------------
        public void CellPosVert(string strCell, int nXpos, int nYpos, int nVert)
        {
            // Unknown codes fall back to Top alignment through GetXlVert.
            VerticalAlignment vert = GetXlVert(nVert); ;
            cellReport1.Cell(strCell, nXpos, nYpos).Attr.VerticalAlignment = vert;
        }

        //----------------------------------------------
        //  縮小・拡大印刷設定
        //----------------------------------------------
        public void CellAttrFit(string strCell, int nXpos, int nYpos, bool bFit)
        {
            cellReport1.Cell(strCell, nXpos, nYpos).Attr.ShrinkToFit = bFit;
        }

        //----------------------------------------------
        //  フォント名設定
        //----------------------------------------------
        public void CellAttrFontName(string strCell, int nXpos, int nYpos, string strFontName)
        {
            cellReport1.Cell(strCell, nXpos, nYpos).Attr.FontName = strFontName;
        }

        //----------------------------------------------
        //  フォント点数設定
        //----------------------------------------------
        public void CellAttrFontPoint(string strCell, int nXpos, int nYpos, int nFontPoint)
        {
            // The int is widened to double, so only whole point sizes can be set through this
            // method.
            cellReport1.Cell(strCell, nXpos, nYpos).Attr.FontPoint = (double)nFontPoint;
        }

        //----------------------------------------------
        //  セル結合設定
        //----------------------------------------------
        public void CellAttrJoint(string strCell, int nXpos, int nYpos, bool bJoint)
        {
            cellReport1.Cell(strCell, nXpos, nYpos).Attr.MergeCells = bJoint;
        }

        //----------------------------------------------
        //  背景色設定
        //----------------------------------------------
        public void CellAttrBackColor(string strCell, int nXpos, int nYpos, int nColor)
        {
            xlColor backColor = GetXlColor(nColor);
            // Uses the same colour mapping as the border methods, so 0 or an out-of-range code
            // gives the automatic colour.
            cellReport1.Cell(strCell, nXpos, nYpos).Attr.BackColor2 = backColor;
        }

        //----------------------------------------------
        //  セル列幅設定
        //----------------------------------------------
        public void CellColWidth(string strCell, int nXpos, int nYpos, double dWidth)
        {
            // Width and height are set through a cell reference, so they apply to the column or
            // row that contains that cell.
            cellReport1.Cell(strCell, nXpos, nYpos).ColWidth = dWidth;
        }

        //----------------------------------------------
        //  セル行幅設定
        //----------------------------------------------
        public void CellRowHeight(string strCell, int nXpos, int nYpos, double dHeight)
        {
            cellReport1.Cell(strCell, nXpos, nYpos).RowHeight = (double)dHeight;
        }

        //----------------------------------------------
        //  改ページ設定
        //----------------------------------------------
        public void CellBreak(string strCell, int nXpos, int nYpos, bool isBreak)
        {
            // true sets a page break at the given cell and false clears it.
            cellReport1.Cell(strCell, nXpos, nYpos).Break = isBreak;
        }

        //----------------------------------------------
		//  用紙サイズ変換 
		//----------------------------------------------
        private PaperKind GetPaperSizeToKind(int nPaperSize)
        {
            // A4 is the answer for every code not listed, including 48, 49, negatives and anything
            // above 118.
            PaperKind pk = PaperKind.A4;
            switch (nPaperSize)
            {
                // Code 0 selects Custom, so the size then comes from elsewhere, not from this
                // table.
                case 0: pk = PaperKind.Custom; break;
                case 1: pk = PaperKind.Letter; break;
                case 2: pk = PaperKind.LetterSmall; break;
                case 3: pk = PaperKind.Tabloid; break;
                case 4: pk = PaperKind.Ledger; break;
                case 5: pk = PaperKind.Legal; break;
                case 6: pk = PaperKind.Statement; break;
                case 7: pk = PaperKind.Executive; break;
                case 8: pk = PaperKind.A3; break;
                case 9: pk = PaperKind.A4; break;
                case 10: pk = PaperKind.A4Small; break;
                case 11: pk = PaperKind.A5; break;
                case 12: pk = PaperKind.B4; break;
                case 13: pk = PaperKind.B5; break;
                case 14: pk = PaperKind.Folio; break;
                case 15: pk = PaperKind.Quarto; break;
                case 16: pk = PaperKind.Standard10x14; break;
                case 17: pk = PaperKind.Standard11x17; break;
                case 18: pk = PaperKind.Note; break;
                case 19: pk = PaperKind.Number9Envelope; break;
                case 20: pk = PaperKind.Number10Envelope; break;
                case 21: pk = PaperKind.Number11Envelope; break;
                case 22: pk = PaperKind.Number12Envelope; break;
                case 23: pk = PaperKind.Number14Envelope; break;
                case 24: pk = PaperKind.CSheet; break;
                case 25: pk = PaperKind.DSheet; break;
                case 26: pk = PaperKind.ESheet; break;
                case 27: pk = PaperKind.DLEnvelope; break;
                case 28: pk = PaperKind.C5Envelope; break;
                case 29: pk = PaperKind.C3Envelope; break;
                case 30: pk = PaperKind.C4Envelope; break;
                case 31: pk = PaperKind.C6Envelope; break;
                case 32: pk = PaperKind.C65Envelope; break;
                case 33: pk = PaperKind.B4Envelope; break;
                case 34: pk = PaperKind.B5Envelope; break;
                case 35: pk = PaperKind.B6Envelope; break;
                case 36: pk = PaperKind.ItalyEnvelope; break;
                case 37: pk = PaperKind.MonarchEnvelope; break;
                case 38: pk = PaperKind.PersonalEnvelope; break;
                case 39: pk = PaperKind.USStandardFanfold; break;
                case 40: pk = PaperKind.GermanStandardFanfold; break;
                case 41: pk = PaperKind.GermanLegalFanfold; break;
                case 42: pk = PaperKind.IsoB4; break;
                case 43: pk = PaperKind.JapanesePostcard; break;
                case 44: pk = PaperKind.Standard9x11; break;
                case 45: pk = PaperKind.Standard10x11; break;
                case 46: pk = PaperKind.Standard15x11; break;
                case 47: pk = PaperKind.InviteEnvelope; break;
                case 50: pk = PaperKind.LetterExtra; break;
                case 51: pk = PaperKind.LegalExtra; break;
                case 52: pk = PaperKind.TabloidExtra; break;
                case 53: pk = PaperKind.A4Extra; break;
                case 54: pk = PaperKind.LetterTransverse; break;
                case 55: pk = PaperKind.A4Transverse; break;
                case 56: pk = PaperKind.LetterExtraTransverse; break;
                case 57: pk = PaperKind.APlus; break;
                case 58: pk = PaperKind.BPlus; break;
                case 59: pk = PaperKind.LetterPlus; break;
                case 60: pk = PaperKind.A4Plus; break;
                case 61: pk = PaperKind.A5Transverse; break;
                case 62: pk = PaperKind.B5Transverse; break;
                case 63: pk = PaperKind.A3Extra; break;
                case 64: pk = PaperKind.A5Extra; break;
                case 65: pk = PaperKind.B5Extra; break;
                case 66: pk = PaperKind.A2; break;
                case 67: pk = PaperKind.A3Transverse; break;
                case 68: pk = PaperKind.A3ExtraTransverse; break;
                case 69: pk = PaperKind.JapaneseDoublePostcard; break;
                case 70: pk = PaperKind.A6; break;
                case 71: pk = PaperKind.JapaneseEnvelopeKakuNumber2; break;
                case 72: pk = PaperKind.JapaneseEnvelopeKakuNumber3; break;
                case 73: pk = PaperKind.JapaneseEnvelopeChouNumber3; break;
                case 74: pk = PaperKind.JapaneseEnvelopeChouNumber4; break;
                case 75: pk = PaperKind.LetterRotated; break;
                case 76: pk = PaperKind.A3Rotated; break;
                case 77: pk = PaperKind.A4Rotated; break;
                case 78: pk = PaperKind.A5Rotated; break;
                case 79: pk = PaperKind.B4JisRotated; break;
                case 80: pk = PaperKind.B5JisRotated; break;
                case 81: pk = PaperKind.JapanesePostcardRotated; break;
                case 82: pk = PaperKind.JapaneseDoublePostcardRotated; break;
                case 83: pk = PaperKind.A6Rotated; break;
                case 84: pk = PaperKind.JapaneseEnvelopeKakuNumber2Rotated; break;
                case 85: pk = PaperKind.JapaneseEnvelopeKakuNumber3Rotated; break;
                case 86: pk = PaperKind.JapaneseEnvelopeChouNumber3Rotated; break;
                case 87: pk = PaperKind.JapaneseEnvelopeChouNumber4Rotated; break;
                case 88: pk = PaperKind.B6Jis; break;
                case 89: pk = PaperKind.B6JisRotated; break;
                case 90: pk = PaperKind.Standard12x11; break;
                case 91: pk = PaperKind.JapaneseEnvelopeYouNumber4; break;
                case 92: pk = PaperKind.JapaneseEnvelopeYouNumber4Rotated; break;
                case 93: pk = PaperKind.Prc16K; break;
                case 94: pk = PaperKind.Prc32K; break;
                case 95: pk = PaperKind.Prc32KBig; break;
                case 96: pk = PaperKind.PrcEnvelopeNumber1; break;
                case 97: pk = PaperKind.PrcEnvelopeNumber2; break;
                case 98: pk = PaperKind.PrcEnvelopeNumber3; break;
                case 99: pk = PaperKind.PrcEnvelopeNumber4; break;
                case 100: pk = PaperKind.PrcEnvelopeNumber5; break;
                case 101: pk = PaperKind.PrcEnvelopeNumber6; break;
                case 102: pk = PaperKind.PrcEnvelopeNumber7; break;
                case 103: pk = PaperKind.PrcEnvelopeNumber8; break;
                case 104: pk = PaperKind.PrcEnvelopeNumber9; break;
                case 105: pk = PaperKind.PrcEnvelopeNumber10; break;
                case 106: pk = PaperKind.Prc16KRotated; break;
                case 107: pk = PaperKind.Prc32KRotated; break;
                case 108: pk = PaperKind.Prc32KBigRotated; break;
                case 109: pk = PaperKind.PrcEnvelopeNumber1Rotated; break;
                case 110: pk = PaperKind.PrcEnvelopeNumber2Rotated; break;
                case 111: pk = PaperKind.PrcEnvelopeNumber3Rotated; break;
                case 112: pk = PaperKind.PrcEnvelopeNumber4Rotated; break;
                case 113: pk = PaperKind.PrcEnvelopeNumber5Rotated; break;
                case 114: pk = PaperKind.PrcEnvelopeNumber6Rotated; break;
                case 115: pk = PaperKind.PrcEnvelopeNumber7Rotated; break;
                case 116: pk = PaperKind.PrcEnvelopeNumber8Rotated; break;
                case 117: pk = PaperKind.PrcEnvelopeNumber9Rotated; break;
                case 118: pk = PaperKind.PrcEnvelopeNumber10Rotated; break;
            }
            return pk;
        }

        //----------------------------------------------
		//  罫線スタイル変換 
		//----------------------------------------------
        private BorderStyle GetLineStyle(int nLineStyle)
        {
            // LineNone is the fallback, so an out-of-range style code removes the border instead
            // of failing.
            BorderStyle lineStyle = BorderStyle.LineNone;
            switch (nLineStyle)
            {
                case 0: lineStyle = BorderStyle.LineNone; break;
                case 1: lineStyle = BorderStyle.Thin; break;
                case 2: lineStyle = BorderStyle.Medium; break;
                case 3: lineStyle = BorderStyle.Dashed; break;
                case 4: lineStyle = BorderStyle.Dotted; break;
                case 5: lineStyle = BorderStyle.Thick; break;
                case 6: lineStyle = BorderStyle.Double; break;
                case 7: lineStyle = BorderStyle.Hair; break;
                case 8: lineStyle = BorderStyle.MediumDashed; break;
                case 9: lineStyle = BorderStyle.DashDot; break;
                case 10: lineStyle = BorderStyle.MediumDashDot; break;
                case 11: lineStyle = BorderStyle.DashDotDot; break;
                case 12: lineStyle = BorderStyle.MediumDashDotDot; break;
                case 13: lineStyle = BorderStyle.SlantedDashDot; break;
            }
            return lineStyle;
        }

        //----------------------------------------------
		//  色変換 
		//----------------------------------------------
        private xlColor GetXlColor(int nColor)
        {
            // Automatic is returned for 0, negatives and anything above 56.
            xlColor outColor = xlColor.xlColorIndexAutomatic;
            if (nColor >= 1 && nColor <= 56)
            {
                // Offsets from the automatic entry: for example, nColor 1 gives
                // xlColorIndexAutomatic + 8, and nColor 56 gives xlColorIndexAutomatic + 63.
                outColor = xlColor.xlColorIndexAutomatic + (nColor + 7);
            }
            return outColor;
        }

        /// <summary>
        /// Maps a small colour code to a System.Drawing colour; codes 0 and 1 are both black, and
        /// any code outside 0 to 8 is also black.
        /// </summary>
        private Color GetColor(int nColor)
        {
            Color outColor = Color.Black;
            switch (nColor)
            {
                case 0: outColor = Color.Black; break;
                case 1: outColor = Color.Black; break;
                case 2: outColor = Color.White; break;
                case 3: outColor = Color.Red; break;
                case 4: outColor = Color.Green; break;
                case 5: outColor = Color.Blue; break;
                case 6: outColor = Color.Yellow; break;
                case 7: outColor = Color.Pink; break;
                case 8: outColor = Color.Cyan; break;
            }
            return outColor;
        }


        //----------------------------------------------
        //  セル横位置変換 
        //----------------------------------------------
        private HorizontalAlignment GetXlHorz(int nHorz)
        {
            // General is both the mapping for 0 and the fallback for unknown codes.
            HorizontalAlignment horz = HorizontalAlignment.General;
            switch (nHorz)
            {
                case 0: horz = HorizontalAlignment.General; break;
                case 1: horz = HorizontalAlignment.Left; break;
                case 2: horz = HorizontalAlignment.Center; break;
                case 3: horz = HorizontalAlignment.Right; break;
                case 4: horz = HorizontalAlignment.Fill; break;
                case 5: horz = HorizontalAlignment.Justify; break;
                case 6: horz = HorizontalAlignment.CenterAcrossSelection; break;
                case 7: horz = HorizontalAlignment.Distributed; break;
            }

            return horz;
        }

        //----------------------------------------------
        //  セル縦位置変換 
        //----------------------------------------------
        private VerticalAlignment GetXlVert(int nVert)
        {
            // Top is both the mapping for 0 and the fallback for unknown codes.
            VerticalAlignment vert = VerticalAlignment.Top;
            switch (nVert)
            {
                case 0: vert = VerticalAlignment.Top; break;
                case 1: vert = VerticalAlignment.Center; break;
                case 2: vert = VerticalAlignment.Bottom; break;
                case 3: vert = VerticalAlignment.Justify; break;
                case 4: vert = VerticalAlignment.Distributed; break;
            }

            return vert;
        }

        //----------------------------------------------
        // セルに画像を設置する(GDI+型)
        //----------------------------------------------
        public void CellDraw(string strCell, int nXPos, int nYPos, Image img, double sx, double sy, double width, double height)
        {
            // The image is placed at the given offsets and size within the cell; the call is
            // dropped when no page is open.
            if (m_bPageStart)
            {
                cellReport1.Cell(strCell, nXPos, nYPos).Drawing.AddImage(img, sx, sy, width, height);
             }
        }

        //----------------------------------------------
        // セルに画像を設置する(ファイル型)
        //----------------------------------------------
        public void CellDraw(string strCell, int nXPos, int nYPos, string strFileName, double sx, double sy, double width, double height)
        {
            if (m_bPageStart)
            {
                // The file path is handed to the engine, which loads the image itself.
                cellReport1.Cell(strCell, nXPos, nYPos).Drawing.AddImage(strFileName, sx, sy, width, height);
            }
        }

        //----------------------------------------------
        // セルにメタファイルを設置する(GDI+型)
        //----------------------------------------------
        public void CellMetaDraw(string strCell, int nXPos, int nYPos, Image img, double sx, double sy, double width, double height)
        {
            if (m_bPageStart)
            {
                //-----------------------------------------
                //  EMFへ変換
                //-----------------------------------------
                Graphics g = this.CreateGraphics();
                // The screen DC only supplies the reference resolution for the new metafile; it is
                // released right after the metafile is created.
                IntPtr hdc = g.GetHdc();
                // EmfPlusDual records both GDI+ and plain GDI records, so the metafile stays
                // readable by consumers that only understand EMF.
                System.Drawing.Imaging.Metafile mf = new System.Drawing.Imaging.Metafile(hdc, System.Drawing.Imaging.EmfType.EmfPlusDual);
                // The DC must be released before g is disposed, as GetHdc and ReleaseHdc are
                // paired.
                g.ReleaseHdc();
                g.Dispose();
                
                // Drawing into the metafile records the raster image at its top-left; the caller
                // keeps ownership of img and must dispose it.
                Graphics graphics = System.Drawing.Graphics.FromImage(mf);
                graphics.DrawImage(img, 0, 0);
                // Disposing the Graphics ends the recording, so the metafile is complete before it
                // is passed to the engine.
                graphics.Dispose();

                //-----------------------------------------
                //  セルのメタファイル(ベクトル型)として設置
                //-----------------------------------------
                cellReport1.Cell(strCell, nXPos, nYPos).Drawing.AddImage(mf, sx, sy, width, height);
                // Disposed straight after AddImage returns, so the engine must have taken what it
                // needs from mf by then.
                mf.Dispose();
             }
        }

        //----------------------------------------------
        // セルにメタファイルを設置する(ファイル型)
        //----------------------------------------------
        public void CellMetaDraw(string strCell, int nXPos, int nYPos, string strFileName, double sx, double sy, double width, double height)
        {
            if (m_bPageStart)
            {
                //-----------------------------------------
                //  EMFへ変換
                //-----------------------------------------
                Graphics g = this.CreateGraphics();
                // The same EMF wrapping as the Image overload; the only difference is that the
                // source image comes from a file.
                IntPtr hdc = g.GetHdc();
                System.Drawing.Imaging.Metafile mf = new System.Drawing.Imaging.Metafile(hdc, System.Drawing.Imaging.EmfType.EmfPlusDual);
                g.ReleaseHdc();
                g.Dispose();

                Graphics graphics = System.Drawing.Graphics.FromImage(mf);
                // This method loads the image and disposes it once it has been recorded, so the
                // file is not held open afterwards.
                System.Drawing.Image img = System.Drawing.Image.FromFile(strFileName);
                graphics.DrawImage(img, 0, 0);
                graphics.Dispose();
                // Disposed after graphics, once the metafile recording has ended.
                img.Dispose();

                //-----------------------------------------
                //  セルのメタファイル(ベクトル型)として設置
                //-----------------------------------------
                cellReport1.Cell(strCell, nXPos, nYPos).Drawing.AddImage(mf, sx, sy, width, height);
                // Disposed after the engine call, as in the Image overload.
                mf.Dispose();
            }
        }


        //----------------------------------------------
        //  印刷範囲設定 
        //----------------------------------------------
        public void SetPrintArea(int sx, int sy, int ex, int ey)
        {
            // The print area is set only while a page is open, given as start and end column and
            // row.
            if (m_bPageStart)
            {
                // The four coordinates go to the engine unchanged.
                cellReport1.Page.Attr.PrintArea(sx, sy, ex, ey);
            }
        }

        private void toolStripButtonSave_Click(object sender, EventArgs e)
        {

        }

        private void toolStripSplitButtonPrint_ButtonClick(object sender, EventArgs e)
        {
            // The mode is set before PrintOut because PrintOut's behaviour follows
            // PrintButtonMode.
            viewerControl1.PrintButtonMode = PrintButtonMode.PrintOut;
            viewerControl1.PrintOut();
        }

        private void ToolStripMenuItemPrinterSetup_Click(object sender, EventArgs e)
        {
            // The same PrintOut call, but in PrinterSetup mode it is meant to open printer setup
            // rather than print.
            viewerControl1.PrintButtonMode = PrintButtonMode.PrinterSetup;
            viewerControl1.PrintOut();
 
        }

        private void ToolStripMenuItemPrint_Click(object sender, EventArgs e)
        {
            // Same as toolStripSplitButtonPrint_ButtonClick: switch back to print mode, then
            // print.
            viewerControl1.PrintButtonMode = PrintButtonMode.PrintOut;
            viewerControl1.PrintOut();
        }

        private void toolStripButtonTop_Click(object sender, EventArgs e)
        {
            // Pages are numbered from 1.
            viewerControl1.ViewPage = 1;
        }

        private void toolStripButtonBack_Click(object sender, EventArgs e)
        {
            // The guard keeps ViewPage from dropping below the first page.
            if (viewerControl1.ViewPage > 1)
            {
                viewerControl1.ViewPage--;
            }
        }

        private void toolStripButtonNext_Click(object sender, EventArgs e)
        {
            // The guard keeps ViewPage from moving past PageCount.
            if (viewerControl1.ViewPage < viewerControl1.PageCount)
            {
                viewerControl1.ViewPage++;
            }
        }

        private void toolStripButtonLast_Click(object sender, EventArgs e)
        {
            // Jumps to the last page by setting ViewPage to PageCount.
            viewerControl1.ViewPage = viewerControl1.PageCount;
        }

        private void toolStripButtonZoomup_Click(object sender, EventArgs e)
        {
            // Zoom changes in steps of 10; no upper bound is checked here.
            viewerControl1.ViewZoom += 10;
        }

        private void toolStripButtonZoomDown_Click(object sender, EventArgs e)
        {
            // No lower bound is checked here before the 10 is subtracted.
            viewerControl1.ViewZoom -= 10;
        }

        private void toolStripButtonZoomAll_Click(object sender, EventArgs e)
        {
            // Turns on fit mode, the same switch SetOptionOverFit controls.
            viewerControl1.OverFit = true;
        }

        private void buttonSave_Click(object sender, EventArgs e)
        {
            // Clicks do nothing unless custom save is on; buttonSave is visible only in that mode
            // anyway.
            if (m_bSaveCustom) {
                // Tries in-process delivery first and falls back to user32 only when SendInProcess
                // returns false, so the host gets exactly one message per click.
                if (!SendInProcess(m_hSendWnd, m_nSaveMessageID))
                    SendMessage(
                      m_hSendWnd,             // 送信先ウインドウハンドル
                      m_nSaveMessageID,        // メッセージ番号
                      0,               // WPARAM
                      0   // LPARAM
                    );
            }
        }

        private void ToolStripMenuItemSave_Click(object sender, EventArgs e)
        {
            // Same behaviour as buttonSave_Click, for the menu entry shown when SaveCustomToMenu
            // is true.
            if (m_bSaveCustom) {
                // Same single-delivery order as the button handler: in-process first, user32 only
                // as the fallback.
                if (!SendInProcess(m_hSendWnd, m_nSaveMessageID))
                    SendMessage(
                      m_hSendWnd,             // 送信先ウインドウハンドル
                      m_nSaveMessageID,        // メッセージ番号
                      0,               // WPARAM
                      0   // LPARAM
                    );
            }
        }

    }
}
