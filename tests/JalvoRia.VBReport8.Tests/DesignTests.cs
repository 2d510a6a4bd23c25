/*
 * Builds report designs as trees of CellInfo nodes over a generated DataSet and runs them through
 * a shared CellReport onto the Invoice and List sheets of the template book. Each result is saved
 * as an Excel 2003 book in a per-test temporary folder, then read back with XlsCore so its cell
 * values can be checked. Node and Book assemble the tree: a book node, one sheet node and the
 * given cells, with the DataSet attached to the book node. Run and Values do the run, the save and
 * the read. The last test saves a design with Cells and loads it back from a file and from a
 * stream onto a different DataSet.
 */
using System;
using System.ComponentModel;
using System.Data;
using System.IO;
using System.Linq;
using JalvoRia.VBReport8.Design;
using JalvoRia.VBReport8.Xls;
using Xunit;

namespace JalvoRia.VBReport8.Tests
{
    /// <summary>
    /// Designs (CellInfo trees) run on a DataSet through CellReport.Run into Templates/report.xls
    /// (sheets Invoice and List), and designs saved and read back through Cells.
    /// </summary>
    public class DesignTests : IDisposable
    {
        /// <summary>
        /// A unique folder for each test instance; the constructor creates it and Dispose deletes
        /// it with everything in it.
        /// </summary>
        private readonly string dir = Path.Combine(Path.GetTempPath(), "design-" + Guid.NewGuid().ToString("N"));
        /// <summary>
        /// The template book is looked up under the test assembly's base directory, and every run
        /// here starts from it.
        /// </summary>
        private static readonly string Template = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Templates", "report.xls");
        /// <summary>
        /// xUnit creates a new instance of the class for each test, so each test gets its own
        /// report and no report state crosses tests.
        /// </summary>
        private readonly CellReport report = new CellReport();

        public DesignTests()
        {
            Directory.CreateDirectory(dir);
        }

        public void Dispose()
        {
            // The report is disposed before the folder holding the saved books is removed.
            report.Dispose();
            Directory.Delete(dir, true);
        }

        /// <summary>
        /// Builds one table of the given number of rows, and the customer value changes every three
        /// rows: rows 0-2 get 得意先1, rows 3-5 get 得意先2 and row 6 gets 得意先3. No runs from 1 and the
        /// price is No × 1.5, so row 2 has No 3 and price 4.5.
        /// </summary>
        private static DataSet Data(int rows)
        {
            DataSet dataSet = new DataSet("売上");
            DataTable table = dataSet.Tables.Add("明細");
            table.Columns.Add("得意先");
            table.Columns.Add("No", typeof(int));
            table.Columns.Add("商品名");
            table.Columns.Add("単価", typeof(double));
            for (int i = 0; i < rows; i++)
            {
                table.Rows.Add("得意先" + (i / 3 + 1), i + 1, "品目" + (i + 1), (i + 1) * 1.5);
            }
            return dataSet;
        }

        /// <summary>
        /// Makes one design node; the position text, such as "A1" or "A7:C7", is parsed by
        /// CellPositionConverter, and the field stays empty for group nodes and fixed nodes.
        /// </summary>
        private static CellInfo Node(int kind, string id, string position = "A1", string field = "", DataType dataType = DataType.String)
        {
            CellInfo cellInfo = new CellInfo();
            cellInfo.InfoKind = kind;
            cellInfo.ID = id;
            cellInfo.CellPosition = (Design.CellPosition)new CellPositionConverter().ConvertFrom(position);
            cellInfo.CellValue.DisplayMember = field;
            cellInfo.CellValue.DataType = dataType;
            return cellInfo;
        }

        /// <summary>
        /// Nests the cells under one sheet node (kind RootCell, id "sheet") under a book node of
        /// the given kind. Only the book node gets the DataSource, so the data reaches the run
        /// through it.
        /// </summary>
        private static CellInfo Book(int kind, DataSet dataSet, params CellInfo[] cells)
        {
            CellInfo book = Node(kind, "report");
            CellInfo sheet = Node(InfoKind.RootCell, "sheet");
            sheet.CellInfoes.AddRange(cells);
            book.CellInfoes.Add(sheet);
            book.CellValue.DataSource = dataSet;
            return book;
        }

        /// <summary>Invoice: **customer per page, rows 7 to 9 repeated from the records (3 a page)</summary>
        private static CellInfo GridDesign(DataSet dataSet)
        {
            // The CellType.ID node takes the customer field; the test below expects its value on
            // B3 even though the node's position is A1.
            CellInfo customer = Node(InfoKind.Cell, "**customer", "A1", "明細.得意先");
            customer.CellType = CellType.ID;
            // A MultiCell group over A7:C7 repeated three times, so rows 7, 8 and 9 each take one
            // record. Its children name the field for each column, some with the table prefix and
            // some without.
            CellInfo rows = Node(InfoKind.Cell, "A7:C7", "A7:C7", "", DataType.MultiCell);
            rows.RepeatInfo.RepeatType = RepeatType.Horizontaly;
            rows.RepeatInfo.RepeatTimes = 3;
            rows.CellInfoes.Add(Node(InfoKind.Cell, "A7", "A7", "明細.商品名"));
            rows.CellInfoes.Add(Node(InfoKind.Cell, "B7", "B7", "No", DataType.Int));
            rows.CellInfoes.Add(Node(InfoKind.Cell, "C7", "C7", "単価", DataType.Double));
            return Book(InfoKind.ReportInfo, dataSet, customer, rows);
        }

        /// <summary>List: header A1:C3 (customer in B2), details A4:C4, footer A5:C5 (A5 fixed)</summary>
        private static CellInfo SectionDesign(DataSet dataSet)
        {
            // The header spans rows 1-3, the detail is row 4 and the footer is row 5. The footer
            // holds a FixedValue cell whose text comes from Comment.
            CellInfo header = Node(InfoKind.SectionHeaderCell, "レポートヘッダ", "A1:C3");
            header.CellInfoes.Add(Node(InfoKind.Cell, "B2", "B2", "得意先"));
            CellInfo detail = Node(InfoKind.Cell, "明細", "A4:C4", "", DataType.MultiCell);
            detail.CellInfoes.Add(Node(InfoKind.Cell, "A4", "A4", "No", DataType.Int));
            detail.CellInfoes.Add(Node(InfoKind.Cell, "B4", "B4", "商品名"));
            detail.CellInfoes.Add(Node(InfoKind.Cell, "C4", "C4", "単価", DataType.Double));
            CellInfo footer = Node(InfoKind.SectionFooterCell, "レポートフッタ", "A5:C5");
            CellInfo end = Node(InfoKind.Cell, "A5", "A5", "", DataType.FixedValue);
            end.CellValue.Comment = "以上";
            footer.CellInfoes.Add(end);
            return Book(InfoKind.Page, dataSet, header, detail, footer);
        }

        private XlsCore Run(CellInfo design, string sheet, string name)
        {
            // The run uses the given template sheet, version 2003 and "1"; any result other than
            // OK fails the test before anything is saved.
            Assert.Equal(ErrorNo.OK, report.Run(design, Template, sheet, ExcelVersion.Ver2003, "1"));
            string file = Path.Combine(dir, name);
            // SaveAs returns nothing that is checked here; its outcome is read from ErrorNo on the
            // next line.
            report.Report.SaveAs(file, ExcelVersion.Ver2003);
            Assert.Equal(ErrorNo.OK, report.ErrorNo);
            // A separate reader reopens the saved file, so the assertions see what was written to
            // disk; the test treats 0 from ReadBook as success.
            XlsCore book = new XlsCore(800912677);
            Assert.Equal(0, book.ReadBook(file));
            return book;
        }

        private static object[] Values(XlsCore book, int sheet, params string[] cells)
        {
            // Selects the sheet first (0 is the first page) and returns the values in the order
            // the cells are named.
            book.SheetNo = sheet;
            return cells.Select(cell => book.Cell(cell).Value).ToArray();
        }

        [Fact]
        public void SimpleGridRunsAPagePerRecordGroupWithRepeatedRows()
        {
            // Counts RunPageStart events so the number of pages started can be compared with the
            // number of sheets saved.
            int pages = 0;
            report.RunPageStart += (s, e) => pages++;
            XlsCore book = Run(GridDesign(Data(7)), "Invoice", "grid.xls");

            // Data(7) falls into customer groups of 3, 3 and 1 records, which gives three sheets.
            // Page 1 shows records 1 to 3 on rows 7 to 9, and page 2 shows records 4 to 6.
            Assert.Equal(3, book.SheetCount);
            Assert.Equal(3, pages);
            Assert.Equal(new object[] { "得意先1", "品目1", 1, 1.5, "品目3", 3, 4.5 },
                Values(book, 0, "B3", "A7", "B7", "C7", "A9", "B9", "C9"));
            Assert.Equal(new object[] { "得意先2", "品目4", "品目6" }, Values(book, 1, "B3", "A7", "A9"));
            // The last page has one record; the rows past the data keep the template's blanks.
            Assert.Equal(new object[] { "得意先3", "品目7", 7, null }, Values(book, 2, "B3", "A7", "B7", "A8"));
        }

        [Fact]
        public void SectionReportBreaksDetailsIntoPagesWithHeaderAndFooter()
        {
            // Ten details a page means 25 records split into 10, 10 and 5. The footer therefore
            // sits on row 14 of the first two sheets (details on rows 4-13) and on row 9 of the
            // last sheet (details on rows 4-8).
            report.Section.MaxDetailCount = 10;
            XlsCore book = Run(SectionDesign(Data(25)), "List", "section.xls");

            Assert.Equal(3, book.SheetCount);
            // The design sets nothing in A1 or B14, so those texts come from the template. B2
            // takes the customer of the page's first record: record 11 has i = 10 and 10 / 3 + 1 =
            // 4, and record 21 gives 7.
            Assert.Equal(new object[] { "明細一覧", "得意先1", 1, "品目1", 1.5, 10, "品目10", "以上", "小計" },
                Values(book, 0, "A1", "B2", "A4", "B4", "C4", "A13", "B13", "A14", "B14"));
            Assert.Equal(new object[] { "得意先4", 11, 20, "以上" }, Values(book, 1, "B2", "A4", "A13", "A14"));
            Assert.Equal(new object[] { "得意先7", 21, 25, "以上", "小計" }, Values(book, 2, "B2", "A4", "A8", "A9", "B9"));
        }

        [Fact]
        public void NumbersWithSeparatorsAndAStyleWithoutAFontAreWritten()
        {
            // The column is added after the row already exists, then filled with text that holds a
            // thousands separator.
            DataSet dataSet = Data(1);
            dataSet.Tables[0].Columns.Add("数量");
            dataSet.Tables[0].Rows[0]["数量"] = "1,200";
            CellInfo fixedNumber = Node(InfoKind.Cell, "A8", "A8", "", DataType.FixedValue);
            fixedNumber.CellValue.Comment = "1,000";
            CellInfo fixedNegative = Node(InfoKind.Cell, "C8", "C8", "", DataType.FixedValue);
            fixedNegative.CellValue.Comment = "(1.5)";
            XlsCore book = Run(Book(InfoKind.ReportInfo, dataSet, fixedNumber, fixedNegative, Node(InfoKind.Cell, "B8", "B8", "数量", DataType.Int)), "Invoice", "numbers.xls");
            // The FixedValue "1,000" reads back as 1000.0, the bracketed "(1.5)" as -1.5, and the
            // text "1,200" in an Int field as 1200.
            Assert.Equal(new object[] { 1000.0, -1.5, 1200 }, Values(book, 0, "A8", "C8", "B8"));
            book.CloseBook(false);

            // A font style set without a font keeps the cell's font: the page and the section report run to the end.
            CellInfo bold = Node(InfoKind.Cell, "A4", "A4", "No", DataType.Int);
            bold.FontInfo.FontStyle = Design.FontStyle.Bold;
            book = Run(Book(InfoKind.ReportInfo, Data(3), bold), "Invoice", "bold.xls");
            // Data(3) has only one customer and the design has no ID node, yet the test expects a
            // third sheet whose A4 holds record 3's No.
            Assert.Equal(new object[] { 3 }, Values(book, 2, "A4"));
            book.CloseBook(false);
            CellInfo detail = Node(InfoKind.Cell, "明細", "A4:C4", "", DataType.MultiCell);
            detail.CellInfoes.Add(bold);
            // The same bold child sits inside a MultiCell detail on the List sheet, run with a
            // Page book node; only the result code is checked.
            Assert.Equal(ErrorNo.OK, report.Run(Book(InfoKind.Page, Data(3), detail), Template, "List", ExcelVersion.Ver2003, "1"));
        }

        [Fact]
        public void DesignWithoutDataSourceGivesNullReferenceError()
        {
            // With no DataSource on the book node, the run returns NullReferenceException and sets
            // ErrorMessage; a null design returns the same code.
            Assert.Equal(ErrorNo.NullReferenceException, report.Run(GridDesign(null), Template, "Invoice", ExcelVersion.Ver2003, "1"));
            Assert.Equal("データがありません。", report.ErrorMessage);
            Assert.Equal(ErrorNo.NullReferenceException, report.Run(null, Template, "Invoice", ExcelVersion.Ver2003, "1"));
        }

        [Fact]
        public void SavedDesignLoadsFromFileAndStreamOntoTheCurrentDataSet()
        {
            Cells cells = new Cells();
            // The saved design carries its report type, its data set name and the section tree
            // built over a one-row data set.
            cells.ReportType = ReportType.SectionReport;
            cells.DataSetName = "売上";
            cells.BookInfo = SectionDesign(Data(1));
            string file = Path.Combine(dir, "design.bin");
            cells.SaveFile(file);

            DataSet dataSet = Data(25);
            Cells loaded = new Cells();
            // DataSource is set before LoadFile, and the loaded nodes are expected to point at
            // this 25-row set rather than the set the design was built with.
            loaded.DataSource = dataSet;
            loaded.LoadFile(file);
            Assert.Equal(ReportType.SectionReport, loaded.ReportType);
            Assert.Equal("売上", loaded.DataSetName);
            // The path goes from the book node to the sheet and then to its third child, the
            // footer built by SectionDesign.
            CellInfo footer = loaded.BookInfo.CellInfoes[0].CellInfoes[2];
            Assert.Equal(new object[] { "A5:C5", "以上", DataType.FixedValue, dataSet },
                new object[] { footer.CellPosition.ToString(), footer.CellInfoes[0].CellValue.Comment, footer.CellInfoes[0].CellValue.DataType, footer.CellInfoes[0].CellValue.DataSource });

            CellDesigner designer = new CellDesigner();
            // The designer also loads onto the DataSource set before GetCellInfo; the path reaches
            // the first child of the detail node, A4.
            designer.DataSource = dataSet;
            Assert.Same(dataSet, designer.GetCellInfo(file).CellInfoes[0].CellInfoes[1].CellInfoes[0].CellValue.DataSource);
            using (FileStream stream = File.OpenRead(file))
            {
                // The stream overload reads the same file, and its second sheet child is the
                // detail range A4:C4.
                Assert.Equal("A4:C4", designer.GetCellInfo(stream).CellInfoes[0].CellInfoes[1].CellPosition.ToString());
            }
            // After loading, the designer's own Cells carries the saved data set name.
            Assert.Equal("売上", designer.Cells.DataSetName);
        }
    }
}
