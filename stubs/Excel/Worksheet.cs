// Stand-in for Excel's sheets, cells, page setup and charts: see Application.cs.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Runtime.CompilerServices;
using NPOI.HSSF.UserModel;
using NPOI.SS.UserModel;
using NPOI.SS.Util;
using NPOI.XSSF.UserModel;

namespace Excel
{
    public class Sheets
    {
        private Workbook workbook;

        internal Sheets(Workbook workbook)
        {
            this.workbook = workbook;
        }

        public int Count { get { return this.workbook.Book.NumberOfSheets; } }

        /// <summary>A sheet by its number (from 1) or its name.</summary>
        public Worksheet this[object index]
        {
            get
            {
                ISheet sheet = index is string ? this.workbook.Book.GetSheet((string)index) : this.workbook.Book.GetSheetAt(Convert.ToInt32(index) - 1);
                if (sheet == null)
                {
                    throw new ArgumentException("No sheet " + index);
                }
                return new Worksheet(this.workbook, sheet);
            }
        }

        /// <summary>A new sheet before the active one, which it becomes.</summary>
        public Worksheet Add()
        {
            IWorkbook book = this.workbook.Book;
            int position = book.ActiveSheetIndex;
            string name = "Sheet1";
            for (int n = 2; book.GetSheet(name) != null; n++)
            {
                name = "Sheet" + n;
            }
            Worksheet worksheet = new Worksheet(this.workbook, book.CreateSheet(name));
            book.SetSheetOrder(name, position);
            worksheet.Select(true);
            return worksheet;
        }
    }

    public class Worksheet
    {
        internal Workbook Parent;
        internal ISheet Sheet;

        internal Worksheet(Workbook parent, ISheet sheet)
        {
            this.Parent = parent;
            this.Sheet = sheet;
        }

        private int Index { get { return this.Parent.Book.GetSheetIndex(this.Sheet); } }

        public string Name
        {
            get { return this.Sheet.SheetName; }
            set { this.Parent.Book.SetSheetName(this.Index, value); }
        }

        /// <summary>XlSheetVisibility: -1 visible, 0 hidden, 2 very hidden.</summary>
        public int Visible
        {
            get
            {
                IWorkbook book = this.Parent.Book;
                return book.IsSheetVeryHidden(this.Index) ? 2 : book.IsSheetHidden(this.Index) ? 0 : -1;
            }
            set
            {
                this.Parent.Book.SetSheetHidden(this.Index, value == 0 ? SheetState.Hidden : value == 2 ? SheetState.VeryHidden : SheetState.Visible);
            }
        }

        public PageSetup PageSetup { get { return new PageSetup(this.Sheet); } }
        public Shapes Shapes { get { return new Shapes(this.Sheet); } }

        [IndexerName("Cells")]
        public Range this[int row, int column] { get { return new Range(this, row - 1, column - 1); } }

        internal Range ActiveCell
        {
            get
            {
                CellAddress address = this.Sheet.ActiveCell;
                return address == null ? new Range(this, 0, 0) : new Range(this, address.Row, address.Column);
            }
        }

        public bool Delete()
        {
            IWorkbook book = this.Parent.Book;
            // Only a one-sheet book is refused here. Excel also refuses to delete the last visible
            // sheet when all the others are hidden, and with DisplayAlerts on it asks before
            // deleting; this stub never asks and ignores DisplayAlerts.
            if (book.NumberOfSheets == 1)
            {
                throw new InvalidOperationException("A workbook must contain at least one sheet.");
            }
            int index = this.Index;
            book.RemoveSheetAt(index);
            if (book.ActiveSheetIndex >= book.NumberOfSheets || book.ActiveSheetIndex == index)
            {
                int active = Math.Min(index, book.NumberOfSheets - 1);
                book.SetActiveSheet(active);
                book.SetSelectedTab(active);
            }
            return true;
        }

        /// <summary>Copies the sheet after the given one, in that sheet's book; the copy becomes its active sheet.</summary>
        public bool Copy(object After)
        {
            Worksheet after = (Worksheet)After;
            string name = after.Parent.FreeSheetName(this.Name);
            ISheet copy = Workbook.CopySheet(this.Sheet, after.Parent.Book, name);
            after.Parent.Book.SetSheetOrder(name, after.Index + 1);
            new Worksheet(after.Parent, copy).Select(true);
            return true;
        }

        public bool Select(bool replace)
        {
            if (replace)
            {
                this.Parent.Book.SetSelectedTab(this.Index);
            }
            this.Sheet.IsSelected = true;
            this.Parent.Book.SetActiveSheet(this.Index);
            return true;
        }

        /// <summary>
        /// Prints nothing: appends what was asked (book, sheet, pages with the number of the first, copies, printer,
        /// header and footer as left|center|right) as one line to "&lt;book&gt;.printout.txt" beside the book.
        /// </summary>
        public bool PrintOut(int From, int To, int Copies, bool Preview, string ActivePrinter)
        {
            // Preview is ignored here, so nothing is ever previewed, unlike Excel, which shows the
            // print preview when Preview is true.
            IPrintSetup setup = this.Sheet.PrintSetup;
            string line = string.Join("\t", new[]
            {
                "book=" + this.Parent.FullName,
                "sheet=" + this.Name,
                "pages=" + From + "-" + To,
                "first page number=" + (setup.UsePage ? setup.PageStart.ToString() : "auto"),
                "copies=" + Copies,
                "printer=" + ActivePrinter,
                "header=" + this.Sheet.Header.Left + "|" + this.Sheet.Header.Center + "|" + this.Sheet.Header.Right,
                "footer=" + this.Sheet.Footer.Left + "|" + this.Sheet.Footer.Center + "|" + this.Sheet.Footer.Right,
            });
            File.AppendAllText(this.Parent.FullName + ".printout.txt", line + Environment.NewLine);
            return true;
        }

        public ChartObjects ChartObjects()
        {
            return new ChartObjects(this.Charts());
        }

        public ChartObject ChartObjects(int index)
        {
            return this.Charts()[index - 1];
        }

        /// <summary>The charts of the sheet's drawing, in drawing order.</summary>
        private List<ChartObject> Charts()
        {
            List<ChartObject> charts = new List<ChartObject>();
            HSSFPatriarch patriarch = this.Sheet is HSSFSheet ? (HSSFPatriarch)((HSSFSheet)this.Sheet).DrawingPatriarch : null;
            XSSFDrawing drawing = this.Sheet is XSSFSheet ? ((XSSFSheet)this.Sheet).GetDrawingPatriarch() : null;
            if (patriarch != null)
            {
                foreach (HSSFShape shape in patriarch.Children)
                {
                    // a chart's drawing shape is a host control (shape type 201), as are form controls, which
                    // report templates don't hold
                    if (shape is HSSFSimpleShape && ((HSSFSimpleShape)shape).ShapeType == 201)
                    {
                        charts.Add(new ChartObject(this, (IClientAnchor)shape.Anchor, shape.ShapeName, charts.Count + 1));
                    }
                }
            }
            if (drawing != null)
            {
                foreach (XSSFShape shape in drawing.GetShapes())
                {
                    if (shape is XSSFGraphicFrame)
                    {
                        charts.Add(new ChartObject(this, ((XSSFGraphicFrame)shape).Anchor, shape.ShapeName, charts.Count + 1));
                    }
                }
            }
            return charts;
        }

        /// <summary>Distance in points from the sheet's left edge to a column, plus an anchor's offset in it.</summary>
        internal double X(int column, int offset)
        {
            double x = 0;
            for (int c = 0; c < column; c++)
            {
                x += this.Sheet.GetColumnWidthInPixels(c) * 72 / 96;
            }
            return x + (this.Sheet is HSSFSheet ? offset / 1024.0 * this.Sheet.GetColumnWidthInPixels(column) * 72 / 96 : offset / 12700.0);
        }

        /// <summary>Distance in points from the sheet's top edge to a row, plus an anchor's offset in it.</summary>
        internal double Y(int row, int offset)
        {
            double y = 0;
            for (int r = 0; r <= row; r++)
            {
                IRow sheetRow = this.Sheet.GetRow(r);
                double height = sheetRow == null ? this.Sheet.DefaultRowHeightInPoints : sheetRow.HeightInPoints;
                y += r < row ? height : (this.Sheet is HSSFSheet ? offset / 256.0 * height : offset / 12700.0);
            }
            return y;
        }
    }

    public class Range
    {
        private Worksheet worksheet;
        private int row;
        private int column;

        internal Range(Worksheet worksheet, int row, int column)
        {
            this.worksheet = worksheet;
            this.row = row;
            this.column = column;
        }

        public int Row { get { return this.row + 1; } }
        public int Column { get { return this.column + 1; } }

        public bool Select()
        {
            return this.Activate();
        }

        public bool Activate()
        {
            // The active cell is set even when this sheet is not the book's active sheet, unlike
            // Excel, where Select or Activate on a cell of an inactive sheet raises a run-time
            // error.
            this.worksheet.Sheet.ActiveCell = new CellAddress(this.row, this.column);
            return true;
        }
    }

    public class PageSetup
    {
        private ISheet sheet;

        internal PageSetup(ISheet sheet)
        {
            this.sheet = sheet;
        }

        public int FirstPageNumber
        {
            set
            {
                // Every value switches to a fixed first page number, xlAutomatic included, unlike
                // Excel, where setting xlAutomatic goes back to automatic page numbering.
                this.sheet.PrintSetup.UsePage = true;
                this.sheet.PrintSetup.PageStart = (short)value;
            }
        }

        public string LeftHeader { get { return this.sheet.Header.Left; } set { this.sheet.Header.Left = value; } }
        public string CenterHeader { get { return this.sheet.Header.Center; } set { this.sheet.Header.Center = value; } }
        public string RightHeader { get { return this.sheet.Header.Right; } set { this.sheet.Header.Right = value; } }
        public string LeftFooter { get { return this.sheet.Footer.Left; } set { this.sheet.Footer.Left = value; } }
        public string CenterFooter { get { return this.sheet.Footer.Center; } set { this.sheet.Footer.Center = value; } }
        public string RightFooter { get { return this.sheet.Footer.Right; } set { this.sheet.Footer.Right = value; } }
    }

    public class Shapes
    {
        private ISheet sheet;

        internal Shapes(ISheet sheet)
        {
            this.sheet = sheet;
        }

        public int Count
        {
            get
            {
                HSSFPatriarch patriarch = this.sheet is HSSFSheet ? (HSSFPatriarch)((HSSFSheet)this.sheet).DrawingPatriarch : null;
                XSSFDrawing drawing = this.sheet is XSSFSheet ? ((XSSFSheet)this.sheet).GetDrawingPatriarch() : null;
                return patriarch != null ? patriarch.Children.Count : drawing != null ? drawing.GetShapes().Count : 0;
            }
        }
    }

    public class ChartObjects
    {
        private List<ChartObject> charts;

        internal ChartObjects(List<ChartObject> charts)
        {
            this.charts = charts;
        }

        public int Count { get { return this.charts.Count; } }
    }

    public class ChartObject
    {
        private IClientAnchor anchor;

        internal ChartObject(Worksheet worksheet, IClientAnchor anchor, string name, int number)
        {
            this.anchor = anchor;
            this.Name = string.IsNullOrEmpty(name) ? "Chart " + number : name;
            this.Left = worksheet.X(anchor.Col1, anchor.Dx1);
            this.Top = worksheet.Y(anchor.Row1, anchor.Dy1);
            this.Width = worksheet.X(anchor.Col2, anchor.Dx2) - this.Left;
            this.Height = worksheet.Y(anchor.Row2, anchor.Dy2) - this.Top;
            this.TopLeftCell = new Range(worksheet, anchor.Row1, anchor.Col1);
            this.BottomRightCell = new Range(worksheet, anchor.Row2, anchor.Col2);
            this.Chart = new Chart(worksheet.Name + " " + this.Name, this.Width, this.Height);
        }

        public string Name { get; private set; }
        /// <summary>Position and size in points.</summary>
        public double Left { get; private set; }
        public double Top { get; private set; }
        public double Width { get; private set; }
        public double Height { get; private set; }
        public Range TopLeftCell { get; private set; }
        public Range BottomRightCell { get; private set; }
        public Chart Chart { get; private set; }
    }

    public class Chart
    {
        private double width;
        private double height;

        internal Chart(string name, double width, double height)
        {
            this.Name = name;
            this.width = width;
            this.height = height;
            this.ChartArea = new ChartArea(this);
        }

        public string Name { get; private set; }
        public ChartArea ChartArea { get; private set; }

        /// <summary>A blank (white) picture of the chart's size at 96 dpi: the chart itself is not drawn.</summary>
        internal Bitmap Picture()
        {
            Bitmap picture = new Bitmap(Math.Max(1, (int)(this.width * 96 / 72)), Math.Max(1, (int)(this.height * 96 / 72)));
            using (Graphics graphics = Graphics.FromImage(picture))
            {
                graphics.Clear(Color.White);
            }
            return picture;
        }

        /// <summary>Writes the picture in the format the filter names (PNG, JPG/JPEG, GIF, BMP).</summary>
        public bool Export(string Filename, string FilterName, bool Interactive)
        {
            // Interactive is ignored here, unlike Excel, which shows the graphic filter's options
            // dialog when Interactive is true.
            string filter = (FilterName ?? "PNG").ToUpperInvariant();
            ImageFormat format = filter.StartsWith("JP") ? ImageFormat.Jpeg : filter == "GIF" ? ImageFormat.Gif : filter == "BMP" ? ImageFormat.Bmp : ImageFormat.Png;
            using (Bitmap picture = this.Picture())
            {
                picture.Save(Filename, format);
            }
            return true;
        }
    }

    public class ChartArea
    {
        private Chart chart;

        internal ChartArea(Chart chart)
        {
            this.chart = chart;
        }

        /// <summary>Puts the chart's picture on the clipboard.</summary>
        public void Copy()
        {
            System.Windows.Forms.Clipboard.SetImage(this.chart.Picture());
        }
    }
}
