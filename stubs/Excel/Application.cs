// Stand-in for Microsoft Excel's automation server ("Excel.Application"), a host program that can't be had here.
// The report library's 009 wrappers (ExcelApplication, Sheet.cs, Chart*) drive it by late binding (InvokeMember), so
// it holds only the members they invoke, in the forms they use them: Item and Cells as indexers, ChartObjects and
// Names.Item as methods, Copy's named argument After, and a boxed true from each method whose result they cast to bool.
// The program finds it by its ProgId in its own folder, as Visual Basic's CreateObject does where there is no COM.
// The books are real: opening, copying sheets between books, recalculating and saving (.xls and .xlsx) hand on to
// NPOI. Excel itself is not rebuilt: nothing is printed (PrintOut writes what it was asked for to a record file beside
// the book, see Worksheet.PrintOut) and charts are not drawn (Chart.Export writes a blank picture of the chart's size).
using System;
using System.Collections.Generic;
using System.IO;
using System.Runtime.InteropServices;
using System.Text.RegularExpressions;
using NPOI.HSSF.UserModel;
using NPOI.SS.UserModel;
using NPOI.SS.Util;
using NPOI.XSSF.UserModel;

namespace Excel
{
    [ProgId("Excel.Application")]
    public class Application
    {
        public Application()
        {
            this.Workbooks = new Workbooks(this);
            this.DisplayAlerts = true;
            this.EnableEvents = true;
            this.DefaultSaveFormat = Workbook.xlOpenXMLWorkbook;
        }

        public string Version { get { return "16.0"; } }
        public bool DisplayAlerts { get; set; }
        public bool EnableEvents { get; set; }
        /// <summary>XlFileFormat of a new book and of SaveAs without a format.</summary>
        public int DefaultSaveFormat { get; set; }
        public Workbooks Workbooks { get; private set; }

        public Window ActiveWindow
        {
            get { return this.Workbooks.Active == null ? null : this.Workbooks.Active.Window; }
        }

        public Range ActiveCell
        {
            get { return this.Workbooks.Active == null ? null : this.Workbooks.Active.ActiveSheet.ActiveCell; }
        }

        /// <summary>Evaluates every formula of every open book and keeps the results in the cells.</summary>
        public void CalculateFull()
        {
            foreach (Workbook book in this.Workbooks.Books)
            {
                book.Calculate();
            }
        }

        public void Quit()
        {
            this.Workbooks.Close();
        }
    }

    public class Window
    {
        public Window()
        {
            this.Zoom = 100;
        }

        public double Zoom { get; set; }
    }

    public class Workbooks
    {
        private Application application;
        internal List<Workbook> Books = new List<Workbook>();

        internal Workbooks(Application application)
        {
            this.application = application;
        }

        /// <summary>The book opened, added or activated last.</summary>
        internal Workbook Active
        {
            get { return this.Books.Count == 0 ? null : this.Books[this.Books.Count - 1]; }
        }

        public int Count { get { return this.Books.Count; } }

        public Workbook this[int index] { get { return this.Books[index - 1]; } }

        public Workbook Open(string fileName)
        {
            fileName = Path.GetFullPath(fileName);
            IWorkbook book = WorkbookFactory.Create(new MemoryStream(File.ReadAllBytes(fileName)));
            return this.Track(new Workbook(this.application, book, fileName));
        }

        public Workbook Add()
        {
            IWorkbook book = this.application.DefaultSaveFormat == Workbook.xlExcel8 ? (IWorkbook)new HSSFWorkbook() : new XSSFWorkbook();
            book.CreateSheet("Sheet1");
            string name = "Book" + (this.Books.Count + 1) + (book is XSSFWorkbook ? ".xlsx" : ".xls");
            return this.Track(new Workbook(this.application, book, Path.GetFullPath(name)));
        }

        public bool Close()
        {
            this.Books.Clear();
            return true;
        }

        private Workbook Track(Workbook workbook)
        {
            this.Books.Add(workbook);
            return workbook;
        }
    }

    public class Workbook
    {
        internal const int xlOpenXMLWorkbook = 51;
        internal const int xlExcel8 = 56;
        internal const int xlWorkbookNormal = -4143;
        internal Application Application;
        internal IWorkbook Book;
        /// <summary>The file the book was opened from or last saved to.</summary>
        internal string FullName;
        internal Window Window = new Window();

        internal Workbook(Application application, IWorkbook book, string fullName)
        {
            this.Application = application;
            this.Book = book;
            this.FullName = fullName;
        }

        public Sheets Sheets { get { return new Sheets(this); } }
        public Styles Styles { get { return new Styles(this); } }
        public Names Names { get { return new Names(this); } }

        public Worksheet ActiveSheet
        {
            get { return new Worksheet(this, this.Book.GetSheetAt(this.Book.ActiveSheetIndex)); }
        }

        public bool Save()
        {
            this.Write(this.FullName, this.Book is XSSFWorkbook);
            return true;
        }

        public bool SaveAs(string fileName)
        {
            return this.SaveAs(fileName, this.Application.DefaultSaveFormat);
        }

        public bool SaveAs(string fileName, int fileFormat)
        {
            this.Write(Path.GetFullPath(fileName), fileFormat != xlExcel8 && fileFormat != xlWorkbookNormal);
            this.FullName = Path.GetFullPath(fileName);
            return true;
        }

        public bool Close(bool saveChanges)
        {
            if (saveChanges)
            {
                this.Save();
            }
            this.Application.Workbooks.Books.Remove(this);
            return true;
        }

        internal void Calculate()
        {
            IFormulaEvaluator evaluator = this.Book.GetCreationHelper().CreateFormulaEvaluator();
            for (int i = 0; i < this.Book.NumberOfSheets; i++)
            {
                foreach (IRow row in this.Book.GetSheetAt(i))
                {
                    foreach (ICell cell in row)
                    {
                        if (cell.CellType != CellType.Formula)
                        {
                            continue;
                        }
                        try
                        {
                            evaluator.EvaluateFormulaCell(cell);
                        }
                        catch (Exception)
                        {
                            // a function NPOI can't compute keeps the result it had
                        }
                    }
                }
            }
        }

        /// <summary>The name Excel gives a copied sheet: its own, or with " (2)", " (3)"... when the book has it.</summary>
        internal string FreeSheetName(string name)
        {
            string free = name;
            for (int n = 2; this.Book.GetSheet(free) != null; n++)
            {
                string suffix = " (" + n + ")";
                free = (name.Length + suffix.Length > 31 ? name.Substring(0, 31 - suffix.Length) : name) + suffix;
            }
            return free;
        }

        private void Write(string fileName, bool xlsx)
        {
            IWorkbook output = this.Book;
            if (xlsx != this.Book is XSSFWorkbook)
            {
                output = xlsx ? (IWorkbook)new XSSFWorkbook() : new HSSFWorkbook();
                for (int i = 0; i < this.Book.NumberOfSheets; i++)
                {
                    CopySheet(this.Book.GetSheetAt(i), output, this.Book.GetSheetName(i));
                    output.SetSheetHidden(i, this.Book.IsSheetVeryHidden(i) ? SheetState.VeryHidden : this.Book.IsSheetHidden(i) ? SheetState.Hidden : SheetState.Visible);
                }
                output.SetActiveSheet(this.Book.ActiveSheetIndex);
                output.SetSelectedTab(this.Book.ActiveSheetIndex);
            }
            using (FileStream stream = File.Create(fileName))
            {
                output.Write(stream, false);
            }
        }

        /// <summary>
        /// Copies a sheet to the end of a book under the given name. Within one format NPOI copies it whole; between
        /// .xls and .xlsx the cells (values, formulas, styles), columns, rows, merged cells and page setup are copied.
        /// </summary>
        internal static ISheet CopySheet(ISheet source, IWorkbook target, string name)
        {
            if (source.Workbook.GetType() == target.GetType())
            {
                source.CopyTo(target, name, true, true);
                return target.GetSheet(name);
            }
            ISheet sheet = target.CreateSheet(name);
            Dictionary<short, ICellStyle> styles = new Dictionary<short, ICellStyle>();
            int lastColumn = 0;
            foreach (IRow row in source)
            {
                IRow copy = sheet.CreateRow(row.RowNum);
                copy.Height = row.Height;
                foreach (ICell cell in row)
                {
                    ICell to = copy.CreateCell(cell.ColumnIndex);
                    lastColumn = Math.Max(lastColumn, cell.ColumnIndex);
                    if (!styles.ContainsKey(cell.CellStyle.Index))
                    {
                        styles[cell.CellStyle.Index] = CopyStyle(cell.CellStyle, source.Workbook, target);
                    }
                    to.CellStyle = styles[cell.CellStyle.Index];
                    CopyValue(cell, to);
                }
            }
            for (int column = 0; column <= lastColumn; column++)
            {
                sheet.SetColumnWidth(column, source.GetColumnWidth(column));
                sheet.SetColumnHidden(column, source.IsColumnHidden(column));
            }
            for (int i = 0; i < source.NumMergedRegions; i++)
            {
                sheet.AddMergedRegion(source.GetMergedRegion(i));
            }
            sheet.Header.Left = source.Header.Left;
            sheet.Header.Center = source.Header.Center;
            sheet.Header.Right = source.Header.Right;
            sheet.Footer.Left = source.Footer.Left;
            sheet.Footer.Center = source.Footer.Center;
            sheet.Footer.Right = source.Footer.Right;
            foreach (MarginType margin in new[] { MarginType.LeftMargin, MarginType.RightMargin, MarginType.TopMargin, MarginType.BottomMargin, MarginType.HeaderMargin, MarginType.FooterMargin })
            {
                sheet.SetMargin(margin, source.GetMargin(margin));
            }
            sheet.PrintSetup.Landscape = source.PrintSetup.Landscape;
            sheet.PrintSetup.PaperSize = source.PrintSetup.PaperSize;
            sheet.PrintSetup.Scale = source.PrintSetup.Scale;
            sheet.PrintSetup.UsePage = source.PrintSetup.UsePage;
            sheet.PrintSetup.PageStart = source.PrintSetup.PageStart;
            sheet.HorizontallyCenter = source.HorizontallyCenter;
            sheet.VerticallyCenter = source.VerticallyCenter;
            sheet.DisplayGridlines = source.DisplayGridlines;
            sheet.ActiveCell = source.ActiveCell;
            return sheet;
        }

        private static void CopyValue(ICell cell, ICell to)
        {
            switch (cell.CellType)
            {
                case CellType.Numeric: to.SetCellValue(cell.NumericCellValue); break;
                case CellType.String: to.SetCellValue(cell.StringCellValue); break;
                case CellType.Boolean: to.SetCellValue(cell.BooleanCellValue); break;
                case CellType.Error: to.SetCellErrorValue(cell.ErrorCellValue); break;
                case CellType.Formula: to.SetCellFormula(cell.CellFormula); break;
            }
        }

        private static ICellStyle CopyStyle(ICellStyle from, IWorkbook source, IWorkbook target)
        {
            ICellStyle style = target.CreateCellStyle();
            style.Alignment = from.Alignment;
            style.VerticalAlignment = from.VerticalAlignment;
            style.WrapText = from.WrapText;
            style.ShrinkToFit = from.ShrinkToFit;
            style.Indention = from.Indention;
            style.Rotation = from.Rotation;
            style.BorderLeft = from.BorderLeft;
            style.BorderRight = from.BorderRight;
            style.BorderTop = from.BorderTop;
            style.BorderBottom = from.BorderBottom;
            style.LeftBorderColor = from.LeftBorderColor;
            style.RightBorderColor = from.RightBorderColor;
            style.TopBorderColor = from.TopBorderColor;
            style.BottomBorderColor = from.BottomBorderColor;
            style.FillPattern = from.FillPattern;
            style.FillForegroundColor = from.FillForegroundColor;
            style.FillBackgroundColor = from.FillBackgroundColor;
            style.DataFormat = target.CreateDataFormat().GetFormat(from.GetDataFormatString());
            IFont font = from.GetFont(source);
            IFont copy = target.CreateFont();
            copy.FontName = font.FontName;
            copy.FontHeight = font.FontHeight;
            copy.IsBold = font.IsBold;
            copy.IsItalic = font.IsItalic;
            copy.IsStrikeout = font.IsStrikeout;
            copy.Underline = font.Underline;
            copy.TypeOffset = font.TypeOffset;
            copy.Color = font.Color;
            style.SetFont(copy);
            return style;
        }
    }

    public class Styles
    {
        private Workbook workbook;

        internal Styles(Workbook workbook)
        {
            this.workbook = workbook;
        }

        /// <summary>
        /// Brings the named styles of another book into this one (those of .xls books: NPOI keeps no named styles of
        /// .xlsx). The cell formats themselves come along with each copied sheet.
        /// </summary>
        public bool Merge(object workbook)
        {
            IWorkbook source = ((Workbook)workbook).Book;
            IWorkbook target = this.workbook.Book;
            if (!(source is HSSFWorkbook) || !(target is HSSFWorkbook))
            {
                return true;
            }
            HashSet<string> names = new HashSet<string>();
            for (int i = 0; i < target.NumCellStyles; i++)
            {
                names.Add(((HSSFCellStyle)target.GetCellStyleAt(i)).UserStyleName ?? "");
            }
            for (int i = 0; i < source.NumCellStyles; i++)
            {
                HSSFCellStyle style = (HSSFCellStyle)source.GetCellStyleAt(i);
                string name = style.UserStyleName;
                if (!string.IsNullOrEmpty(name) && names.Add(name))
                {
                    HSSFCellStyle copy = (HSSFCellStyle)target.CreateCellStyle();
                    copy.CloneStyleFrom(style);
                    copy.UserStyleName = name;
                }
            }
            return true;
        }
    }

    public class Names
    {
        private Workbook workbook;

        internal Names(Workbook workbook)
        {
            this.workbook = workbook;
        }

        public int Count { get { return this.workbook.Book.NumberOfNames; } }

        public DefinedName Item(int index)
        {
            return new DefinedName(this.workbook, this.workbook.Book.GetNameAt(index - 1));
        }
    }

    /// <summary>Excel's Name object (a defined name); C# allows no member Name in a class of that name.</summary>
    public class DefinedName
    {
        private Workbook workbook;
        private IName name;

        internal DefinedName(Workbook workbook, IName name)
        {
            this.workbook = workbook;
            this.name = name;
        }

        public string Name
        {
            get { return this.name.NameName; }
            set { this.name.NameName = value; }
        }

        public string Value
        {
            get { return "=" + this.name.RefersToFormula; }
            set { this.name.RefersToFormula = value.TrimStart('='); }
        }

        /// <summary>Takes the R1C1 forms "=R<row>" (a whole row) and "=R<row>C<column>" (a cell) on the name's sheet.</summary>
        public string RefersToR1C1
        {
            set
            {
                Match match = Regex.Match(value, @"^=R(\d+)(?:C(\d+))?$");
                if (!match.Success)
                {
                    throw new ArgumentException("Not a row or cell reference in R1C1 form: " + value);
                }
                int sheetIndex = this.name.SheetIndex >= 0 ? this.name.SheetIndex : 0;
                string sheet = "'" + this.workbook.Book.GetSheetName(sheetIndex).Replace("'", "''") + "'!";
                string row = match.Groups[1].Value;
                this.name.RefersToFormula = sheet + (match.Groups[2].Success
                    ? new CellReference(int.Parse(row) - 1, int.Parse(match.Groups[2].Value) - 1, true, true).FormatAsString()
                    : "$" + row + ":$" + row);
            }
        }

        public void Delete()
        {
            this.workbook.Book.RemoveName(this.name);
        }
    }
}
