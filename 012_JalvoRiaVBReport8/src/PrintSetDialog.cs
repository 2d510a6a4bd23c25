/*
 * Modal print-settings form: the caller sets ExcelMode, PrintType, Copies and ShowUseExcelPrint
 * before showing it, and Load copies them into the controls. On Print the form parses the copy
 * count, turns the chosen page option into a page string and closes with OK; the caller then reads
 * PrintPage, Copies and ExcelMode. The printer button writes the copy count into the ViewerControl
 * and lets it choose the printer, then shows the name and copies it reports back.
 */
using System;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;

namespace JalvoRia.VBReport8 {
  internal class PrintSetDialog : System.Windows.Forms.Form {
    private bool excelMode;
    private PrintType printType;
    private bool showUseExcelPrint;
    /// <summary>
    /// Page string handed back: "1-999999" for all pages, empty for the current view, otherwise the
    /// text the user typed.
    /// </summary>
    private string printPage = "1";
    private short copies = 1;
    private ViewerControl viewer;
    private System.Windows.Forms.GroupBox groupBox2;
    private System.Windows.Forms.Button buttonSetPrinter;
    private System.Windows.Forms.Label labelPrinterName;
    private System.Windows.Forms.GroupBox groupPage;
    private System.Windows.Forms.Label labelPage;
    private System.Windows.Forms.TextBox textPage;
    private System.Windows.Forms.RadioButton radioSetPage;
    private System.Windows.Forms.RadioButton radioViewPage;
    private System.Windows.Forms.RadioButton radioAllPage;
    private System.Windows.Forms.Button buttonPrint;
    private System.Windows.Forms.CheckBox checkExcelMode;
    private System.Windows.Forms.TextBox textCopies;
    private System.Windows.Forms.GroupBox groupBox1;
    private System.Windows.Forms.Label labelCopies;
    private System.Windows.Forms.Button buttonCancel;
    private System.ComponentModel.IContainer components;

    //構築および破棄
    public PrintSetDialog(ViewerControl parent) {
      //Windows フォーム デザイナ サポートに必要です。
      InitializeComponent();
      viewer = parent;
    }

    internal string PrintPage {
      get { return this.printPage; }
    }

    internal short Copies {
      get {
        return copies;
      }
      set {
        copies = value;
      }
    }

    internal bool ExcelMode {
      get {
        return excelMode;
      }
      set {
        excelMode = value;
      }
    }

    internal PrintType PrintType {
      get {
        return printType;
      }
      set {
        printType = value;
      }
    }

    internal bool ShowUseExcelPrint {
      set {
        showUseExcelPrint = value;
      }
    }

    private void PrintSetDialog_Load(object sender, System.EventArgs e) {
      labelPrinterName.Text = viewer.PrinterName; 
      checkExcelMode.Checked = excelMode;
      textCopies.Text = copies.ToString();
      switch (printType) {
        case PrintType.All:
          radioAllPage.Checked = true;
          break;
        case PrintType.View:
          radioViewPage.Checked = true;
          break;
        case PrintType.Set:
          radioSetPage.Checked = true;
          // The page text box is enabled here only when the set-pages option is preselected.
          textPage.Enabled = true;
          break;
        default:
          break;
      }
      // The Excel option stays visible only when Excel is installed and the caller enabled it.
      if (ExcelAutomation.IsInstalled == false || showUseExcelPrint == false) {
        checkExcelMode.Hide();
      }
    }

    private void buttonSetPrinter_Click(object sender, System.EventArgs e) {
      copies = 1;
      try {
        // Convert.ToInt16 throws on empty, non-numeric or out-of-range text (above 32767); the
        // handler then returns without opening printer setup, leaving copies at 1.
        copies = System.Convert.ToInt16(textCopies.Text);
      }
      catch {
        return;
      }
      viewer.Copies = copies;

      if (viewer.SetPrinter(true, viewer.PrinterName) == true) {
        textCopies.Text = viewer.Copies.ToString();
        labelPrinterName.Text = viewer.PrinterName;
      }
    }

    private void buttonPrint_Click(object sender, System.EventArgs e) {
      // copies is reset to 1 first, so a failed parse leaves it at 1.
      copies = 1;
      try {
        copies = System.Convert.ToInt16(textCopies.Text);
      }
      catch {
        // Setting None overrides the button's OK DialogResult so the form stays open when the
        // copies text cannot be parsed.
        this.DialogResult = DialogResult.None;
        return;
      }

      if (radioAllPage.Checked == true) {
        printPage = "1-999999";
      } else if (radioViewPage.Checked == true) {
        printPage = "";
      } else {
        printPage = this.textPage.Text;
      }

      this.excelMode = checkExcelMode.Checked;

      this.DialogResult = DialogResult.OK;
    }

    private void buttonCancel_Click(object sender, System.EventArgs e) {
      DialogResult = DialogResult.Cancel;
    }

    private void PrintSetDialog_FormClosing(object sender, System.Windows.Forms.FormClosingEventArgs e) {
    }

    private void textPage_KeyPress(object sender, System.Windows.Forms.KeyPressEventArgs e) {
      // Full-width digits U+FF10 to U+FF19 are shifted onto ASCII '0' to '9', e.g. U+FF13 becomes
      // '3', so they pass the filter below.
      if (e.KeyChar >= 0xFF10 && e.KeyChar <= 0xFF19) {
        e.KeyChar =(char) (e.KeyChar - 0xFF10 + 0x30);
      }
      // Only digits, backspace, tab, '-', space and ',' pass; any of these except tab also selects
      // the set-pages option, and every other key is swallowed.
      if ((e.KeyChar >= '0' && e.KeyChar <='9') || 
          (e.KeyChar == (char) 8) || 
          (e.KeyChar == '\t') || 
          (e.KeyChar == '-') || 
          (e.KeyChar == ' ')||
          (e.KeyChar == ',')) {
        if (e.KeyChar != '\t') 
          this.radioSetPage.Checked = true;
        return;
      }
      e.Handled = true;
    }

    private void textCopies_KeyPress(object sender, System.Windows.Forms.KeyPressEventArgs e) {
      if (e.KeyChar >= 0xFF10 && e.KeyChar <= 0xFF19) {
        e.KeyChar =(char) (e.KeyChar - 0xFF10 + 0x30);
      }
      // The copies box accepts only digits, backspace and tab, after the same full-width digit
      // mapping.
      if ((e.KeyChar >= '0' && e.KeyChar <='9') || 
          (e.KeyChar == (char) 8) || (e.KeyChar == '\t')) {
        return;
      }
      e.Handled = true;
    }

    //アンマネージリソースを解放し、オプションでマネージリソースを解放します。
    protected override void Dispose(bool disposing) {
      if(disposing) {
        if(components != null) {
          components.Dispose();
        }
      }
      base.Dispose (disposing);
    }

    #region Windows フォーム デザイナで生成されたコード 
    //デザイナ サポートに必要なメソッドです。コード エディタで変更しないでください。
    private void InitializeComponent() {
      System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(PrintSetDialog));
      this.groupBox2 = new System.Windows.Forms.GroupBox();
      this.buttonSetPrinter = new System.Windows.Forms.Button();
      this.labelPrinterName = new System.Windows.Forms.Label();
      this.groupPage = new System.Windows.Forms.GroupBox();
      this.labelPage = new System.Windows.Forms.Label();
      this.textPage = new System.Windows.Forms.TextBox();
      this.radioSetPage = new System.Windows.Forms.RadioButton();
      this.radioViewPage = new System.Windows.Forms.RadioButton();
      this.radioAllPage = new System.Windows.Forms.RadioButton();
      this.buttonPrint = new System.Windows.Forms.Button();
      this.checkExcelMode = new System.Windows.Forms.CheckBox();
      this.textCopies = new System.Windows.Forms.TextBox();
      this.groupBox1 = new System.Windows.Forms.GroupBox();
      this.labelCopies = new System.Windows.Forms.Label();
      this.buttonCancel = new System.Windows.Forms.Button();
      this.groupBox2.SuspendLayout();
      this.groupPage.SuspendLayout();
      this.groupBox1.SuspendLayout();
      this.SuspendLayout();
      // 
      // groupBox2
      // 
      resources.ApplyResources(this.groupBox2, "groupBox2");
      this.groupBox2.Controls.Add(this.buttonSetPrinter);
      this.groupBox2.Controls.Add(this.labelPrinterName);
      this.groupBox2.Name = "groupBox2";
      this.groupBox2.TabStop = false;
      // 
      // buttonSetPrinter
      // 
      resources.ApplyResources(this.buttonSetPrinter, "buttonSetPrinter");
      this.buttonSetPrinter.Name = "buttonSetPrinter";
      this.buttonSetPrinter.Click += new System.EventHandler(this.buttonSetPrinter_Click);
      // 
      // labelPrinterName
      // 
      resources.ApplyResources(this.labelPrinterName, "labelPrinterName");
      this.labelPrinterName.Name = "labelPrinterName";
      // 
      // groupPage
      // 
      resources.ApplyResources(this.groupPage, "groupPage");
      this.groupPage.Controls.Add(this.labelPage);
      this.groupPage.Controls.Add(this.textPage);
      this.groupPage.Controls.Add(this.radioSetPage);
      this.groupPage.Controls.Add(this.radioViewPage);
      this.groupPage.Controls.Add(this.radioAllPage);
      this.groupPage.Name = "groupPage";
      this.groupPage.TabStop = false;
      // 
      // labelPage
      // 
      resources.ApplyResources(this.labelPage, "labelPage");
      this.labelPage.Name = "labelPage";
      // 
      // textPage
      // 
      resources.ApplyResources(this.textPage, "textPage");
      this.textPage.Name = "textPage";
      this.textPage.KeyPress += new System.Windows.Forms.KeyPressEventHandler(this.textPage_KeyPress);
      // 
      // radioSetPage
      // 
      resources.ApplyResources(this.radioSetPage, "radioSetPage");
      this.radioSetPage.Name = "radioSetPage";
      // 
      // radioViewPage
      // 
      resources.ApplyResources(this.radioViewPage, "radioViewPage");
      this.radioViewPage.Name = "radioViewPage";
      // 
      // radioAllPage
      // 
      resources.ApplyResources(this.radioAllPage, "radioAllPage");
      this.radioAllPage.Name = "radioAllPage";
      // 
      // buttonPrint
      // 
      resources.ApplyResources(this.buttonPrint, "buttonPrint");
      this.buttonPrint.DialogResult = System.Windows.Forms.DialogResult.OK;
      this.buttonPrint.Name = "buttonPrint";
      this.buttonPrint.Click += new System.EventHandler(this.buttonPrint_Click);
      // 
      // checkExcelMode
      // 
      resources.ApplyResources(this.checkExcelMode, "checkExcelMode");
      this.checkExcelMode.Name = "checkExcelMode";
      // 
      // textCopies
      // 
      resources.ApplyResources(this.textCopies, "textCopies");
      this.textCopies.Name = "textCopies";
      this.textCopies.KeyPress += new System.Windows.Forms.KeyPressEventHandler(this.textCopies_KeyPress);
      // 
      // groupBox1
      // 
      resources.ApplyResources(this.groupBox1, "groupBox1");
      this.groupBox1.Controls.Add(this.textCopies);
      this.groupBox1.Controls.Add(this.labelCopies);
      this.groupBox1.Name = "groupBox1";
      this.groupBox1.TabStop = false;
      // 
      // labelCopies
      // 
      resources.ApplyResources(this.labelCopies, "labelCopies");
      this.labelCopies.Name = "labelCopies";
      // 
      // buttonCancel
      // 
      resources.ApplyResources(this.buttonCancel, "buttonCancel");
      this.buttonCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
      this.buttonCancel.Name = "buttonCancel";
      this.buttonCancel.Click += new System.EventHandler(this.buttonCancel_Click);
      // 
      // PrintSetDialog
      // 
      resources.ApplyResources(this, "$this");
      this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
      this.Controls.Add(this.groupBox2);
      this.Controls.Add(this.groupPage);
      this.Controls.Add(this.buttonPrint);
      this.Controls.Add(this.checkExcelMode);
      this.Controls.Add(this.groupBox1);
      this.Controls.Add(this.buttonCancel);
      this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
      this.MaximizeBox = false;
      this.MinimizeBox = false;
      this.Name = "PrintSetDialog";
      this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.PrintSetDialog_FormClosing);
      this.Load += new System.EventHandler(this.PrintSetDialog_Load);
      this.groupBox2.ResumeLayout(false);
      this.groupPage.ResumeLayout(false);
      this.groupPage.PerformLayout();
      this.groupBox1.ResumeLayout(false);
      this.groupBox1.PerformLayout();
      this.ResumeLayout(false);

    }
    #endregion
  }
}
