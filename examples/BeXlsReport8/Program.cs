using System;
using System.Drawing;
using System.Windows.Forms;
using BeXlsReport8;

// The caller's part for XlsReportForm (003): a small window that hands the form its handle and a message ID,
// drives an invoice report through the form's public methods and shows the form or outputs the report.
//   BeXlsReport8.Example.exe <template.xls> <image> <action> <date> <customer;item:count:price;...>...
// The template has the sheets Invoice (**date, **customer, a header row, **item, 合計) and Label (**name,
// **address), as tests/BeXlsReport8.Tests/Templates/invoice.xls. Each customer argument is one invoice page
// and one label. Actions:
//   show[=zoom]     the form with the viewer's print and save buttons (it opens on the whole page; a zoom in % is
//                   set once it is shown)
//   custom | menu   the form with the custom save button, or the custom save menu: the form sends the save
//                   message to this window, which prints it
//   print[=pages]   Output() or Output(pages), e.g. print=1,3
//   setup           PrintSetup() (the printer dialog), then Output()
//   xls=file,year   SaveAs(file, year), year 2000, 2002 or 2003
//   pdf=file        WritePDF(file, PNG, 90)
//   errors          a missing sheet and a bad cell, with GetErrorNo and GetErrorMessage
static class Program
{
    [STAThread]
    static int Main(string[] a)
    {
        if (a.Length < 4)
        {
            Console.Error.WriteLine("usage: BeXlsReport8.Example.exe <template.xls> <image> <action> <date> <customer;item:count:price;...>...");
            return 2;
        }
        Application.Run(new CallerForm(a));
        return 0;
    }
}

class CallerForm : Form
{
    // The custom save message: WM_APP + 1.
    const int SaveMessage = 0x8001;
    readonly string[] args;
    readonly Label status = new Label { Dock = DockStyle.Fill, TextAlign = ContentAlignment.MiddleCenter };
    XlsReportForm report;

    public CallerForm(string[] args)
    {
        this.args = args;
        Text = "BeXlsReport8 caller";
        ClientSize = new Size(300, 80);
        StartPosition = FormStartPosition.Manual;
        Location = new Point(960, 10);
        Controls.Add(status);
        Shown += delegate { Run(); };
    }

    protected override void WndProc(ref Message m)
    {
        if (m.Msg == SaveMessage)
        {
            string text = string.Format("custom save message 0x{0:X} arrived (wParam {1}, lParam {2})", m.Msg, m.WParam, m.LParam);
            Console.WriteLine(text);
            status.Text = text;
        }
        base.WndProc(ref m);
    }

    void Check(string step)
    {
        Console.WriteLine("{0}: {1} {2}", step, report.GetErrorNo(), report.GetErrorMessage());
    }

    void Run()
    {
        string action = args[2];
        report = new XlsReportForm();
        report.SendWnd = Handle;
        report.SaveMessageID = SaveMessage;
        report.SetExcelPath(args[0]);
        if (action == "errors")
        {
            report.ReportStart("invoice");
            report.PageBegin("NoSuchSheet", "1");
            Check("PageBegin(NoSuchSheet)");
            report.PageBegin("Invoice", "1");
            report.SetCellValue("ZZZ0", 0, 0, 1);
            Check("SetCellValue(ZZZ0)");
            report.End();
            report.Dispose();
            Close();
            return;
        }
        Build(args[1], DateTime.Parse(args[3]));
        if (action.StartsWith("show") || action == "custom" || action == "menu")
        {
            report.PrintStatus = 0;
            report.OutputStatus = 0;
            report.SaveKind = 0;
            report.ToolSize = 1;
            report.SaveCustom = !action.StartsWith("show");
            report.SaveCustomToMenu = action == "menu";
            report.SaveMenuSize = 1;
            report.SetOptionViewCaption("請求書 " + args[3]);
            report.SetOptionSaveName("invoice");
            report.SetOptionOverFit(true);
            report.SetShowProgressDialog(false);
            report.FormClosed += delegate { Close(); };
            report.Show(this);
            if (action.StartsWith("show=")) { report.SetOptionViewZoom(int.Parse(action.Substring(5))); }
            Console.WriteLine("ScaleMode: " + report.GetScaleMode());
            Check("Show");
            status.Text = "waiting for the custom save message";
            return;
        }
        if (action.StartsWith("print"))
        {
            if (action.StartsWith("print=")) { report.Output(action.Substring(6)); } else { report.Output(); }
        }
        else if (action == "setup")
        {
            Console.WriteLine("PrintSetup: " + report.PrintSetup());
            report.Output();
        }
        else if (action.StartsWith("xls="))
        {
            string[] file = action.Substring(4).Split(',');
            report.SaveAs(file[0], int.Parse(file[1]));
        }
        else if (action.StartsWith("pdf="))
        {
            Console.WriteLine("WritePDF: " + report.WritePDF(action.Substring(4), 2, 90));
        }
        Check(action);
        report.Dispose();
        Close();
    }

    // Each customer argument "name;item:count:price;..." is one invoice page and one label.
    void Build(string image, DateTime date)
    {
        report.SetScaleMode(6);
        report.ReportStart("invoice");
        report.PageBegin("Invoice", "1");
        Check("PageBegin(Invoice)");
        for (int i = 4; i < args.Length; i++)
        {
            if (i > 4) { report.PageNext(); }
            string[] parts = args[i].Split(';');
            report.SetSheetName(parts[0]);
            report.PageAttrSize(1, 100, 9);
            report.PageAttrMargin(20, 20, 25, 25, 10, 10);
            report.PageAttrHeader("", "&A", "");
            report.PageAttrFooter("", "&P / &N", "BeXlsReport8");
            report.PageAttrCenter(true, false);
            int itemCount = parts.Length - 1;
            // A blank row after the title, two blank rows out, the memo column out, a tax column copied
            // from the amount column, and one item row copied for each further item.
            report.RowInsert(1);
            report.RowDelete(4, 2);
            report.ColumnDelete(4);
            report.ColumnCopy(3);
            report.ColumnInsertCopied(4);
            report.RowCopy(5);
            report.RowInsertCopied(6, itemCount - 1);
            report.SetCellValue("**customer", 0, 0, parts[0] + " 様");
            report.SetCellValue("**date", 0, 0, date);
            report.CellAttrFormat("**date", 0, 0, "yyyy/mm/dd");
            report.SetCellValue("E5", 0, 0, "税込");
            for (int j = 0; j < itemCount; j++)
            {
                string[] item = parts[j + 1].Split(':');
                int row = 6 + j;
                report.SetCellValue("A6", 0, j, item[0]);
                report.SetCellValue("B6", 0, j, int.Parse(item[1]));
                report.SetCellValue("C6", 0, j, double.Parse(item[2], System.Globalization.CultureInfo.InvariantCulture));
                report.SetCellFunc("D6", 0, j, "B" + row + "*C" + row);
                report.SetCellFunc("E6", 0, j, "ROUND(D" + row + "*1.1,0)");
            }
            string total = (6 + itemCount).ToString();
            report.SetCellFunc("D" + total, 0, 0, "SUM(D6:D" + (5 + itemCount) + ")");
            report.SetCellFunc("E" + total, 0, 0, "SUM(E6:E" + (5 + itemCount) + ")");
            report.CellAttrFormat("C6:E" + total, 0, 0, "#,##0");
            report.CellAttrLineTop("A5:E" + total, 0, 0, 1, 1);
            report.CellAttrLineLeft("A5:E" + total, 0, 0, 1, 1);
            report.CellAttrLineRight("A5:E" + total, 0, 0, 1, 1);
            report.CellAttrLineBottom("A" + total + ":E" + total, 0, 0, 6, 1);
            report.CellAttrLineRightUp("A4", 0, 0, 0, 1);
            report.CellAttrLineLeftUp("A4", 0, 0, 0, 1);
            report.CellPosHorz("A5:E5", 0, 0, 2);
            report.CellPosVert("A5:E5", 0, 0, 1);
            report.CellAttrFit("A6:A" + (5 + itemCount), 0, 0, true);
            report.CellAttrFontName("A1", 0, 0, "IPAGothic");
            report.CellAttrFontPoint("A1", 0, 0, 20);
            report.CellAttrJoint("A1:C1", 0, 0, true);
            report.CellPosHorz("A1", 0, 0, 2);
            report.CellAttrBackColor("D" + total + ":E" + total, 0, 0, 6);
            report.CellColWidth("A1", 0, 0, 24);
            report.CellRowHeight("A1", 0, 0, 30);
            report.CellBreak("A" + (7 + itemCount), 0, 0, false);
            report.CellDraw("D1", 0, 0, image, 0, 0, 40, 20);
            Check("invoice " + parts[0]);
        }
        report.PageBegin("Label", "1");
        report.PageRepeat(3);
        for (int i = 4; i < args.Length; i++)
        {
            if (i > 4) { report.PageNext(); }
            report.SetCellValue("**name", 0, 0, args[i].Split(';')[0] + " 御中");
            report.SetCellValue("**address", 0, 0, "請求書在中");
        }
        Check("labels");
    }
}
