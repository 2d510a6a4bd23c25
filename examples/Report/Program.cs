using System;
using System.Drawing;
using System.IO;
using System.Drawing.Printing;
using Form = System.Windows.Forms.Form;
using Application = System.Windows.Forms.Application;
using DockStyle = System.Windows.Forms.DockStyle;
using JalvoRia.VBReport8;

// The caller's part for the report API (CellReport): each command fills a template .xls or .xlsx (sheets
// Invoice, Label and List, as in tests/JalvoRia.VBReport8.Tests/Templates/report.xls) and saves the report.
//   template <template.xls> <out.xls>              two invoices: **names, values, formulas, attributes
//   stream|embed <template.xls> <out.xls>          the same, the template read by Report.File(Stream) or Report.Embed(bytes)
//   create <out.xls>                               a new book with two pages (an .xlsx name: a Ver2007 book)
//   drawing <template.xls> <image> <out.xls>       page setup, an image, a line, a shape and a text box
//   section <template.xls> <out.xls> <rows> [max]  a list with header, details (max per page) and footer
//   repeat <template.xls> <out.xls> <labels>       labels stacked three to a sheet
//   errors <template.xls>                          a missing template, a missing sheet, a bad cell, a bad PDF path
// An output ending in .pdf is saved as PDF (Report.SavePDF(file)), one PDF page a report page.
//   pdf <template.xls> <out.pdf> <user password> [stop]
//                                                  invoices as PDF through SavePDF(stream), with every PDF option;
//                                                  stop ends the save from the first page's event
//   preview <template.xls> <image> [Small|Medium|Large] [Excel|PDF|BMP] [save-name]
//                                                  the two invoices and the drawing page (one report) in a window
//                                                  with the ViewerControl; its save button saves in that kind
//   print <template.xls> <image> <printer> <pages> <copies> [viewer]
//                                                  print them with Report.PrintOut, or with the viewer's
//                                                  SetPrinter(false, printer) and PrintOut("example", pages)
//   excel merge <template.xls> <out.xls|out.xlsx>  the two invoices of `template` merged by Excel into one book
//   excel print <template.xls> <pages> <copies>    those pages printed by Excel; shows Excel's print record
//   excel save <book.xls|.xlsx>                    Excel recalculates the book and saves it
//   excel chart <template.xls> <sheet> [out.pdf]   pictures of the sheet's charts for the preview of its first page
//                                                  (and that page as PDF, the chart's picture where the chart sits)
//   excel view <template.xls>                      the invoices in the viewer, made in Excel mode: its print dialog
//                                                  prints through Excel; shows Excel's print record when it closes
// (Excel is the stand-in stubs/Excel, found in the program's folder; without it Excel counts as not installed.)
static class Program
{
    static CellReport report = new CellReport();

    static int Main(string[] a)
    {
        // Disposing the report deletes its work book in the temporary folder.
        using (report)
        {
            return Run(a);
        }
    }

    static int Run(string[] a)
    {
        if (a.Length > 0 && (a[0] == "preview" || a[0] == "print"))
        {
            return Output(a);
        }
        switch (a.Length > 0 ? a[0] : "")
        {
            case "template": Template(a[1]); break;
            case "stream": case "embed": openWith = a[0]; Template(a[1]); break;
            case "create": Create(Version(a[1])); break;
            case "drawing": Drawing(a[1], a[2]); break;
            case "section": Section(a[1], int.Parse(a[3]), a.Length > 4 ? int.Parse(a[4]) : 10); break;
            case "repeat": Repeat(a[1], int.Parse(a[3])); break;
            case "errors": Errors(a[1]); return 0;
            case "excel": return Excel(a);
            case "pdf": return Pdf(a[1], a[2], a[3], a.Length > 4 && a[4] == "stop");
            default:
                Console.Error.WriteLine("usage: template|stream|embed|create|drawing|section|repeat|errors|pdf|preview|print|excel ... (see Program.cs)");
                return 2;
        }
        report.Report.End();
        Check("Report.End");
        string output = a[a[0] == "create" ? 1 : a[0] == "drawing" ? 3 : 2];
        if (output.EndsWith(".pdf", StringComparison.OrdinalIgnoreCase))
        {
            report.PDFPageSaved += (s, e) => Console.WriteLine("PDFPageSaved: {0}/{1}", e.PageNumber, e.TotalPage);
            report.Report.SavePDF(output);
            Check("Report.SavePDF");
        }
        else
        {
            report.Report.SaveAs(output, Version(output));
            Check("Report.SaveAs");
        }
        Console.WriteLine("pages: " + report.Page.TotalCount);
        return report.ErrorNo == ErrorNo.OK ? 0 : 1;
    }

    // An .xlsx file name asks for an Excel 2007 book, any other for an Excel 2003 (.xls) book.
    static ExcelVersion Version(string file)
    {
        return file.EndsWith(".xlsx", StringComparison.OrdinalIgnoreCase) ? ExcelVersion.Ver2007 : ExcelVersion.Ver2003;
    }

    static int Output(string[] a)
    {
        Template(a[1]);
        DrawingPage(a[2]);
        report.Report.End();
        Check("Report.End");
        Document document = report.GetDocument("example");
        Console.WriteLine("pages: " + document.AllPage);
        if (a[0] == "print" && a.Length < 7)
        {
            report.Report.PrintOut(a[3], a[4], int.Parse(a[5]));
            Check("Report.PrintOut");
            return report.ErrorNo == ErrorNo.OK ? 0 : 1;
        }
        Form form = new Form { Text = "preview", Size = new Size(900, 760) };
        ViewerControl viewer = new ViewerControl { Dock = DockStyle.Fill };
        form.Controls.Add(viewer);
        viewer.Document = document;
        if (a[0] == "print")
        {
            viewer.Copies = short.Parse(a[5]);
            Console.WriteLine("SetPrinter: {0} {1} {2}", viewer.SetPrinter(false, a[3]), viewer.ErrorNo, viewer.ErrorMessage);
            viewer.PrintOut("example", a[4]);
            Console.WriteLine("PrintOut: {0} {1}", viewer.ErrorNo, viewer.ErrorMessage);
            form.Dispose();
            return viewer.ErrorNo == ExceptionErrorCode.Success ? 0 : 1;
        }
        if (a.Length > 3) { viewer.ToolBarIcon = (ToolBarIcon)Enum.Parse(typeof(ToolBarIcon), a[3]); }
        if (a.Length > 4) { viewer.SaveKind = (SaveKind)Enum.Parse(typeof(SaveKind), a[4]); }
        if (a.Length > 5) { viewer.SaveFileName = a[5]; }
        Application.Run(form);
        Console.WriteLine("viewer: {0} {1}", viewer.ErrorNo, viewer.ErrorMessage);
        return 0;
    }

    static void Check(string step)
    {
        Console.WriteLine("{0}: {1} ({2}) {3}", step, report.ErrorNo, (int)report.ErrorNo, report.ErrorMessage);
    }

    // How the template is opened: "file" (Report.File), "stream" (Report.File(Stream)) or "embed" (Report.Embed(bytes)).
    static string openWith = "file";

    static void Open(string template)
    {
        report.FileName = template;
        report.Report.Start("example");
        if (openWith == "file")
        {
            report.Report.File();
        }
        else if (openWith == "stream")
        {
            using (System.IO.Stream stream = System.IO.File.OpenRead(template)) { report.Report.File(stream); }
        }
        else
        {
            report.Report.Embed(System.IO.File.ReadAllBytes(template));
        }
        Check("Report.File (" + openWith + ", " + (report.ExcelFileType == ExcelFileType.Xlsx ? "xlsx" : "xls") + ")");
    }

    static void Template(string template)
    {
        Open(template);
        string[] customers = { "山田商店", "Smith & Co." };
        report.Page.Start("Invoice", "1");
        Check("Page.Start");
        for (int i = 0; i < customers.Length; i++)
        {
            if (i > 0) { report.Page.Next(); }
            report.Page.Name = customers[i];
            report.Cell("**customer").Value = customers[i];
            report.Cell("**date").Value = new DateTime(2024, 4, 1 + i);
            report.Cell("**date").Attr.Format = "yyyy/mm/dd";
            for (int row = 0; row < 3; row++)
            {
                report.Cell("A7", 0, row).Value = "品目" + (row + 1);
                report.Cell("B7", 0, row).Value = row + 1 + i;
                report.Cell("C7", 0, row).Value = 100.5 * (row + 1);
                report.Cell("D7", 0, row).Func("B" + (7 + row) + "*C" + (7 + row), null);
            }
            report.Cell("D10").Func("SUM(D7:D9)", null);
            report.Cell("D7:D10").Attr.Format = "#,##0.00";
            report.Cell("A1").Attr.FontColor2 = xlColor.xlColorIndexAutomatic + 10;
            report.Cell("A1").Attr.FontPoint = 20;
            report.Cell("D10").Attr.Box(BoxType.Ltc, BorderStyle.Double, xlColor.xlColorIndexAutomatic + 12);
            Check("page " + (i + 1));
        }
        report.Page.End();
    }

    static void Create(ExcelVersion version)
    {
        report.Report.Start("new");
        report.Report.Create(version);
        Check("Report.Create");
        report.Page.Start("売上", "1");
        report.Cell("A1").Value = "月";
        report.Cell("B1").Value = "売上";
        for (int month = 1; month <= 3; month++)
        {
            report.Pos(0, month).Value = month + "月";
            report.Pos(1, month).Value = month * 1000;
        }
        report.Cell("B5").Func("SUM(B2:B4)", null);
        report.Cell("A1:B1").Attr.FontStyle = FontStyle.Bold;
        report.Cell("A1").ColWidth = 12;
        report.Page.Next();
        report.Page.Name = "Notes";
        report.Cell("A1").Value = "2 ページ目";
        Check("pages");
        report.Page.End();
    }

    static void Drawing(string template, string image)
    {
        Open(template);
        DrawingPage(image);
    }

    static void DrawingPage(string image)
    {
        report.Page.Start("Invoice", "1");
        report.Page.Attr.Size(PageOrientation.Landscape, 90, PaperKind.A4);
        report.Page.Attr.Margin(15, 15, 20, 20, 8, 8);
        report.Page.Attr.Header("", "&A", "");
        report.Page.Attr.Footer("", "&P / &N", "作成: 例");
        report.Page.Attr.Center = PageCenter.Horz;
        Check("Page.Attr");
        report.Cell("**customer").Value = "図形のテスト";
        report.ScaleMode = ScaleMode.Millimeter;
        report.Cell("A12").Drawing.AddImage(image, 30, 20);
        Check("AddImage");
        Drawing drawing = report.Cell("C12").Drawing;
        drawing.LineColor2 = xlColor.xlColorIndexAutomatic + 10;
        drawing.LineWeight = 2;
        drawing.ArrowTypeE = ArrowType.Triangle;
        drawing.AddLine(ShapeType.Line, 40, 20);
        Check("AddLine");
        drawing.Init();
        drawing.FillColor2 = xlColor.xlColorIndexAutomatic + 13;
        report.Cell("A20").Drawing.AddShape(ShapeType.Ellipse, 30, 15);
        Check("AddShape");
        drawing.Init();
        drawing.FontName = "IPAGothic";
        drawing.FontPoint = 14;
        drawing.TextAnchor = TextAnchor.MiddleAndCenter;
        report.Cell("C20").Drawing.AddTextBox(ShapeType.TextBox, "テキストボックス", 50, 15);
        Check("AddTextBox");
        report.Page.End();
    }

    static void Section(string template, int rows, int max)
    {
        Open(template);
        report.SectionNewPage += (s, e) =>
        {
            Console.WriteLine("SectionNewPage: {0} page {1}", e.SheetName, e.PageNo);
            e.Header.Cell("B2").Value = e.PageNo;
        };
        double subtotal = 0;
        report.SectionEndPage += (s, e) =>
        {
            Console.WriteLine("SectionEndPage: {0} page {1}", e.SheetName, e.PageNo);
            e.Footer.Cell("C5").Value = subtotal;
            subtotal = 0;
        };
        report.Section.Start("List", true);
        report.Section.MaxDetailCount = max;
        report.Section.Header("A1:C3");
        report.Section.Footer("A5:C5");
        report.Cell("B2").Value = 1;
        for (int i = 1; i <= rows; i++)
        {
            SectionDetail detail = report.Section.Detail("A4:C4");
            detail.Start();
            detail.Cell("A4").Value = i;
            detail.Cell("B4").Value = "品目 " + i;
            detail.Cell("C4").Value = i * 10.0;
            subtotal += i * 10.0;
            detail.Next();
        }
        report.Section.End();
        Check("Section.End");
    }

    static void Repeat(string template, int labels)
    {
        Open(template);
        report.Page.Start("Label", "1");
        foreach (CellPosition position in report.Page.VarNames)
        {
            Console.WriteLine("VarName {0} at column {1} row {2}", position.VarName, position.sx, position.sy);
        }
        report.Page.Repeat(4, 3);
        for (int i = 1; i <= labels; i++)
        {
            if (i > 1) { report.Page.Next(false); }
            report.Cell("**name").Value = "宛名 " + i;
            report.Cell("**address").Value = "東京都千代田区 " + i;
            report.Cell("**zip").Value = string.Format("100-{0:D4}", i);
        }
        Check("labels");
        report.Page.End();
    }

    static int Pdf(string template, string output, string userPassword, bool stop)
    {
        Template(template);
        report.PDF.Title = "請求書";
        report.PDF.Author = "Report example";
        report.PDF.Subject = "Invoices";
        report.PDF.Application = "Report.Example";
        report.PDF.Producer = "JalvoRia.VBReport8";
        report.PDF.ImageType = ImageType.PNG;
        report.PDF.Quality = 90;
        report.PDF.EmbedFonts = new[] { "Arial" };
        report.PDF.EncryptionType = PDFEncryptionType.AES;
        report.PDF.UserPassword = userPassword;
        report.PDF.OwnerPassword = "owner-" + userPassword;
        report.PDF.Permit = PDFPermit.Print | PDFPermit.Copy;
        report.PDFPageSaved += (s, e) =>
        {
            Console.WriteLine("PDFPageSaved: {0}/{1}", e.PageNumber, e.TotalPage);
            e.Stop = stop;
        };
        using (System.IO.FileStream stream = System.IO.File.Create(output))
        {
            report.Report.SavePDF(stream);
        }
        Check("Report.SavePDF(stream)");
        return report.ErrorNo == ErrorNo.OK ? 0 : 1;
    }

    static void Errors(string template)
    {
        Open(template + ".missing");
        Open(template);
        report.Page.Start("NoSuchSheet", "1");
        Check("Page.Start(NoSuchSheet)");
        report.Page.Start("Invoice", "1");
        report.Cell("ZZZ0").Value = 1;
        Check("Cell(ZZZ0)");
        report.Report.End();
        report.Report.SavePDF("/no/such/folder/report.pdf");
        Check("SavePDF(/no/such/folder)");
    }

    static int Excel(string[] a)
    {
        Console.WriteLine("Excel installed: " + ExcelAutomation.IsInstalled);
        if (a[1] == "save")
        {
            using (ExcelAutomation automation = new ExcelAutomation())
            {
                automation.Save(a[2]);
            }
            return 0;
        }
        // Excel mode: the viewer's print dialog offers printing through Excel
        report.ExcelMode = a[1] == "view";
        if (a[1] == "chart")
        {
            Open(a[2]);
            report.Page.Start(a[3], "1");
            Check("Page.Start");
            if (report.ErrorNo != ErrorNo.OK) { return 1; }
            report.Page.End();
        }
        else
        {
            Template(a[2]);
        }
        report.Report.End();
        Check("Report.End");
        Document document = report.GetDocument("example");
        // the book Excel saves opens at the last invoice's total (sheets counted from 1, as ExcelAutomation counts them)
        document.DefaultSheet = document.ReportInfo.Count;
        document.DefaultCell = "D10";
        if (a[1] == "merge" && a[3].EndsWith(".xlsx"))
        {
            document.ExcelFileType = ExcelFileType.Excel2007;
        }
        ErrorNo errorNo = ErrorNo.OK;
        using (ExcelAutomation automation = new ExcelAutomation(document))
        {
            automation.AutomationProgress += (s, e) =>
            {
                Console.WriteLine("{0} {1}/{2}", e.Type, e.Count, e.Total);
                return false;
            };
            switch (a[1])
            {
                case "merge":
                    errorNo = automation.SaveAs(a[3], a[3].EndsWith(".xlsx") ? 2007 : 2003);
                    break;
                case "view":
                case "print":
                    if (a[1] == "view")
                    {
                        Form form = new Form { Text = "preview", Size = new Size(900, 760) };
                        ViewerControl viewer = new ViewerControl { Dock = DockStyle.Fill, Document = document };
                        form.Controls.Add(viewer);
                        Application.Run(form);
                        Console.WriteLine("viewer: {0} {1}", viewer.ErrorNo, viewer.ErrorMessage);
                    }
                    else
                    {
                        errorNo = automation.PrintOut(a[3], int.Parse(a[4]));
                    }
                    foreach (ReportInfo info in document.ReportInfo)
                    {
                        if (File.Exists(info.fileName + ".printout.txt"))
                        {
                            Console.Write(File.ReadAllText(info.fileName + ".printout.txt"));
                            File.Delete(info.fileName + ".printout.txt");
                        }
                    }
                    break;
                case "chart":
                    ViewData page = document.Pages[0];
                    document.Save(0);
                    automation.Save(document.ReportInfo[0].fileName, page);
                    Console.WriteLine("saved " + document.ReportInfo[0].fileName);
                    foreach (ShapeInfo shape in page.shapeInfo)
                    {
                        Console.WriteLine("shape drawType {0} cells {1} area {2} picture {3} bytes", shape.drawType, shape.rect, shape.graphArea, shape.graphImage == null ? 0 : shape.graphImage.Length);
                    }
                    if (a.Length > 4)
                    {
                        report.Report.SavePDF(a[4]);
                        Check("Report.SavePDF");
                    }
                    break;
            }
        }
        Console.WriteLine("Excel {0}: {1} ({2})", a[1], errorNo, (int)errorNo);
        return errorNo == ErrorNo.OK ? 0 : 1;
    }
}
