/*
 * Drives Microsoft Excel by late binding: each wrapper holds a COM object and calls its members by
 * name through Type.InvokeMember. ExcelApplication finds the Excel type by ProgID, starts one or
 * two instances and creates a single Workbooks wrapper. Workbooks hands out Workbook wrappers and
 * records each one. Each Workbook owns Sheets, Styles and Names wrappers and at most one
 * active-sheet Worksheet. Release runs top-down on Dispose: the application releases Workbooks,
 * Workbooks releases its recorded books before its collection, and each book releases its children
 * before itself. ActiveWindow and ActiveCell are fetched and released within one property access.
 */
using System;
using System.Runtime.InteropServices;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using System.Drawing;

namespace JalvoRia.VBReport8
{
    /// <summary>
    /// ExcelApplication クラスのインスタンス化。DisposableBase を継承する。
    /// </summary>
    public class ExcelApplication : DisposableBase
    {
        /// <summary>
        /// excelApplication is the COM type found by ProgID and excelInstance is the running Excel
        /// object. Most members return early, or return a default, when either is null.
        /// </summary>
        private Type excelApplication;
        private Object excelInstance;
        //use two excel task
        private Object secondExcelInstance;
        private bool useTwoExcelTasks;
        private Workbooks workBooks;
        /// <summary>
        /// Stays 0 when Excel is missing or the Version text holds no digits.
        /// </summary>
        private double version;
        private bool isValid;

        /// <summary>
        /// ExcelApplicationの初期化メソッド
        /// </summary>
        public ExcelApplication()
        {
            this.useTwoExcelTasks = false;
            this.InitExcelApplication();
        }

        /// <summary>
        /// ExcelApplicationの初期化メソッド
        /// </summary>
        /// <param name="useTwoExcelTasks">2タスク起動の場合はtrue</param>
        public ExcelApplication(bool useTwoExcelTasks)
        {
            this.useTwoExcelTasks = useTwoExcelTasks;
            this.InitExcelApplication();
        }

        private void InitExcelApplication()
        {
            try
            {
                // The unversioned ProgID is tried first; GetTypeFromProgID returns null, not an
                // exception, when that ProgID is not registered.
                this.excelApplication = Type.GetTypeFromProgID("Excel.Application");
            }
            catch (NotImplementedException)
            {
                // No COM here (Mono): the class with this ProgId in the program's folder.
                this.excelApplication = TypeFromProgIdAttribute("Excel.Application");
            }
            catch
            {
            }
            if (this.excelApplication == null)
            {
                // Falls back to version-specific ProgIDs from Excel.Application.16 down to
                // Excel.Application.8, so the highest registered one wins. Errors at any step are
                // ignored.
                for (int i = 16; i >= 8; i--)
                {
                    try
                    {
                        this.excelApplication = Type.GetTypeFromProgID(
                            "Excel.Application." + i.ToString());
                    }
                    catch
                    {
                    }
                    if (this.excelApplication != null)
                    {
                        break;
                    }
                }
            }
            // With no type, nothing is created and the wrapper stays empty; every guarded member
            // then returns its default.
            if (this.excelApplication == null)
            {
                return;
            }
            // The second instance is created before the main one and is released only in Dispose.
            if (this.useTwoExcelTasks)
            {
                //create instance for delete temporary
                this.secondExcelInstance = Activator.CreateInstance(this.excelApplication);
            }
            // Exceptions from CreateInstance are not caught here and leave the constructor.
            this.excelInstance = Activator.CreateInstance(this.excelApplication);
            if (this.excelInstance == null)
            {
                return;
            }
            // Events are turned off before any workbook is opened, so books opened through this
            // wrapper do not run Excel event code.
            this.EnableEvents = false;
            this.workBooks = new Workbooks(this.excelApplication, this.excelInstance);
            if (this.excelApplication != null && this.excelInstance != null)
            {
                Object versionValue;
                //get Excel version
                versionValue = this.excelApplication.InvokeMember("Version",
                    BindingFlags.GetProperty, null, this.excelInstance, null);
                string versionDigits = "";
                string versionText = versionValue.ToString();
                // Keeps only digits and dots, so "16.0" becomes 16.0. The invariant culture makes
                // '.' the decimal point whatever the system locale.
                for (int index = 0; index < versionText.Length; index++)
                {
                    Char versionChar = versionText[index];
                    if (Char.IsDigit(versionChar) || versionChar == '.')
                    {
                        versionDigits += versionChar.ToString();
                    }
                }
                if (versionDigits.Length > 0)
                {
                    this.version = Convert.ToDouble(versionDigits, System.Globalization.CultureInfo.InvariantCulture);
                }
            }
            this.isValid = true;
        }

        /// <summary>
        /// Where there is no COM (Mono: Type.GetTypeFromProgID throws NotImplementedException), the
        /// class whose ProgId fits is looked for in the program's folder, as Visual Basic's
        /// CreateObject does there. None found gives null, as an unregistered ProgID does.
        /// </summary>
        internal static Type TypeFromProgIdAttribute(string progId)
        {
            // Files come in the order Directory.GetFiles returns them. The first exported type
            // whose own ProgId attribute (inherit false) equals progId exactly is returned.
            foreach (string file in System.IO.Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory, "*.dll"))
            {
                try
                {
                    // A DLL that cannot be loaded or reflected is skipped, and the search moves on
                    // to the next file.
                    foreach (Type type in Assembly.LoadFrom(file).GetExportedTypes())
                    {
                        ProgIdAttribute progIdAttribute = (ProgIdAttribute)Attribute.GetCustomAttribute(type, typeof(ProgIdAttribute), false);
                        if (progIdAttribute != null && progIdAttribute.Value == progId)
                        {
                            return type;
                        }
                    }
                }
                catch
                {
                }
            }
            return null;
        }

        /// <summary>
        /// Probes Excel on every read by fetching Version. Any exception, including the
        /// NullReferenceException thrown when no Excel type was found, gives false.
        /// </summary>
        public bool IsValid
        {
            get
            {
                try
                {
                    this.excelApplication.InvokeMember("Version",
                        BindingFlags.GetProperty, null, this.excelInstance, null);
                }
                catch
                {
                    return false;
                }
                return true;
            }
        }

        /// <summary>
        /// Write-only, and ignored when there is no instance; exceptions from Excel are not caught.
        /// </summary>
        public bool DisplayAlerts
        {
            set
            {
                if (this.excelApplication == null || this.excelInstance == null)
                {
                    return;
                }
                object[] paramObj = {value};
                this.excelApplication.InvokeMember("DisplayAlerts",
                    BindingFlags.PutDispProperty, null, this.excelInstance,
                    paramObj);
            }
        }

        public double Version
        {
            get { return this.version; }
        }

        /// <summary>
        /// Has no null guard, so both the getter and the setter throw when Excel was not found.
        /// </summary>
        public FileFormat DefaultSaveFormat
        {
            get
            {
                return (FileFormat)this.excelApplication.InvokeMember("DefaultSaveFormat",
                     BindingFlags.GetProperty,
                     null, this.excelInstance, null);
            }
            set
            {
                object[] paramObj = {value};
                this.excelApplication.InvokeMember("DefaultSaveFormat",
                    BindingFlags.SetProperty,
                    null, this.excelInstance, paramObj);
            }
        }

        public bool EnableEvents
        {
            set
            {
                if (this.excelApplication == null || this.excelInstance == null)
                {
                    return;
                }
                object[] paramObj = { value };
                this.excelApplication.InvokeMember("EnableEvents",
                    BindingFlags.PutDispProperty, null, this.excelInstance,
                    paramObj);
            }
        }

        /// <summary>
        /// Returns the one Workbooks wrapper made at start-up, so every caller shares it and its
        /// record of opened books.
        /// </summary>
        public Workbooks Workbooks()
        {
            if (this.excelApplication == null || this.excelInstance == null)
            {
                return null;
            }
            return this.workBooks;
        }

        /// <summary>
        /// Each call goes through Workbooks.Item, which makes and records a new Workbook wrapper.
        /// </summary>
        public Workbook Workbooks(int nIndex)
        {
            if (this.excelApplication == null || this.excelInstance == null)
            {
                return null;
            }
            return this.workBooks.Item(nIndex);
        }

        public double ActiveWindowZoom
        {
            get
            {
                // -1.0 means no value. It is returned without Excel, when ActiveWindow cannot be
                // read, or when Zoom is not a double.
                double zoom = -1.0;
                if (this.excelApplication == null || this.excelInstance == null)
                {
                    return zoom;
                }
                try
                {
                    ActiveWindow window = new ActiveWindow(this.excelApplication, this.excelInstance);
                    if (window != null)
                    {
                        zoom = window.Zoom;
                        // The window's COM reference is released straight after use, so no
                        // ActiveWindow reference outlives this call.
                        window.Release();
                        window = null;
                    }
                }
                catch
                {
                }
                return zoom;
            }
            set
            {
                // Negative values are ignored, including the -1.0 the getter reports on failure,
                // so a read-then-write round trip never sends -1 to Excel.
                if (value < 0.0)
                {
                    return;
                }
                if (this.excelApplication == null || this.excelInstance == null)
                {
                    return;
                }
                try
                {
                    ActiveWindow window = new ActiveWindow(this.excelApplication, this.excelInstance);
                    if (window != null)
                    {
                        window.Zoom = value;
                        window.Release();
                        window = null;
                    }
                }
                catch
                {
                }
            }
        }

        /// <summary>
        /// ActiveCell情報
        /// </summary>
        public Point ActiveCellAddress
        {
            get
            {
                // Returns (1,1), with X as the column and Y as the row, which is A1 in Excel's
                // 1-based numbering, when there is no Excel or ActiveCell cannot be fetched. If
                // the cell is fetched but Column or Row fails, that coordinate reads as 0.
                Point address = new Point(1, 1);
                if (this.excelApplication == null || this.excelInstance == null)
                {
                    return address;
                }
                try
                {
                    ActiveCell cell = new ActiveCell(this.excelApplication, this.excelInstance);
                    if (cell != null)
                    {
                        address.X = cell.Column;
                        address.Y = cell.Row;
                        cell.Release();
                        cell = null;
                    }
                }
                catch
                {
                }
                return address;
            }
        }

        /// <summary>
        /// Quit excel.
        /// </summary>
        public void Quit()
        {
            if (this.excelApplication == null || this.excelInstance == null)
            {
                return;
            }
            try
            {
                // Sent to the main instance only; any failure is swallowed.
                this.excelApplication.InvokeMember("Quit",
                    BindingFlags.InvokeMethod, null, this.excelInstance, null);
            }
            catch
            {
            }
        }

        /// <summary>
        /// 計算式を全て評価する。
        /// </summary>
        public void CalculateFull()
        {
            if (this.excelApplication == null || this.excelInstance == null)
            {
                return;
            }
            try
            {
                // Asks Excel to recalculate every formula in all open workbooks; any failure is
                // swallowed.
                this.excelApplication.InvokeMember("CalculateFull",
                    BindingFlags.InvokeMethod, null, this.excelInstance, null);
            }
            catch
            {
            }
        }

        /// <summary>
        /// 開放処理を行う。
        /// </summary>
        /// <param name="disposing"></param>
        protected override void Dispose(bool disposing)
        {
            if (!this.disposed)
            {
                if (disposing)
                {
                    // Without Excel this returns before disposed is set, so a later call checks
                    // again.
                    if (this.excelApplication == null || this.excelInstance == null)
                    {
                        return;
                    }
                    // Workbooks and their child wrappers are released before the application
                    // object.
                    this.workBooks.Release();
                    if (this.excelInstance != null)
                    {
                        int releaseExcel = 0;
                        // Quit is sent to the main instance only when two tasks were started.
                        if (this.useTwoExcelTasks)
                        {
                            //quit X2
                            this.Quit();
                        }
                        try
                        {
                            // ReleaseComObject returns the remaining reference count, and the
                            // field is cleared only when that count reaches 0. If the call throws,
                            // releaseExcel stays 0 and the field is cleared anyway.
                            releaseExcel = Marshal.ReleaseComObject(this.excelInstance);
                        }
                        catch
                        {
                        }
                        if (releaseExcel == 0)
                        {
                            this.excelInstance = null;
                        }
                        if (this.useTwoExcelTasks)
                        {
                            //release excel X2
                            try
                            {
                                // releaseExcel is reused here, so the second instance's field
                                // depends only on its own release result.
                                releaseExcel = Marshal.ReleaseComObject(this.secondExcelInstance);
                            }
                            catch
                            {
                            }
                            if (releaseExcel == 0)
                            {
                                this.secondExcelInstance = null;
                            }
                        }
                        // A forced collection lets any COM wrappers that are already unreferenced
                        // be finalized, which releases their references.
                        GC.Collect();
                    }
                }
                this.disposed = true;
            }
        }
    }

    /// <summary>
    /// ActiveWindow クラスのインスタンス化。DisposableBase を継承する。
    /// </summary>
    public class ActiveWindow : DisposableBase
    {
        private Type typeActiveWindow;
        private Object activeWindow;

        /// <summary>
        /// ActiveWindowの初期化メソッド
        /// </summary>
        /// <param name="excelApplication">ExcelApplication</param>
        /// <param name="excelInstance">Excel</param>
        public ActiveWindow(Type excelApplication, Object excelInstance)
        {
            // Reads ActiveWindow afresh for each wrapper. If Excel returns null, GetType throws
            // NullReferenceException, which ActiveWindowZoom catches.
            this.activeWindow = excelApplication.InvokeMember("ActiveWindow",
                BindingFlags.GetProperty, null, excelInstance, null);
            this.typeActiveWindow = this.activeWindow.GetType();
        }
        protected override void Dispose(bool disposing)
        {
            if (!this.disposed)
            {
                if (disposing)
                {
                    this.Release();
                }
                this.disposed = true;
            }
        }
        public double Zoom
        {
            get
            {
                double zoom = -1.0;
                try
                {
                    if (this.typeActiveWindow == null || this.activeWindow == null)
                    {
                        return zoom;
                    }
                    Object zoomValue = this.typeActiveWindow.InvokeMember("Zoom",
                        BindingFlags.GetProperty, null, this.activeWindow, null);
                    if (zoomValue == null)
                    {
                        return zoom;
                    }
                    // The boxed value is unboxed to double. Any other type throws
                    // InvalidCastException, which is caught below and leaves -1.0.
                    zoom = (double)zoomValue;
                }
                catch
                {
                }
                return zoom;
            }
            set
            {
                if (this.typeActiveWindow == null || this.activeWindow == null)
                {
                    return;
                }
                object[] paramObj = {value};
                // Exceptions are not caught here; ActiveWindowZoom's setter catches them.
                this.typeActiveWindow.InvokeMember("Zoom",
                    BindingFlags.SetProperty, null, this.activeWindow,
                    paramObj);
            }
        }
        public void Release()
        {
            if (this.activeWindow != null)
            {
                int release = 0;
                try
                {
                    release = Marshal.ReleaseComObject(this.activeWindow);
                }
                catch
                {
                }
                // A count above 0 keeps the reference so another Release can lower it further. A
                // failed release leaves 0 and clears the field.
                if (release <= 0)
                {
                    this.activeWindow = null;
                }
            }
        }
    }

    /// <summary>
    /// ActiveCell クラスのインスタンス化。DisposableBase を継承する。
    /// </summary>
    public class ActiveCell : DisposableBase
    {
        private Type typeActiveCell;
        private Object activeCell;
        public ActiveCell(Type excelApplication, Object excelInstance)
        {
            // Reads ActiveCell afresh for each wrapper; a null result makes GetType throw, which
            // ActiveCellAddress catches.
            this.activeCell = excelApplication.InvokeMember("ActiveCell",
                BindingFlags.GetProperty, null, excelInstance, null);
            this.typeActiveCell = this.activeCell.GetType();
        }
        protected override void Dispose(bool disposing)
        {
            if (!this.disposed)
            {
                if (disposing)
                {
                    this.Release();
                }
                this.disposed = true;
            }
        }
        public int Column
        {
            get
            {
                int column = 0;
                try
                {
                    if (this.typeActiveCell == null || this.activeCell == null)
                    {
                        return column;
                    }
                    Object columnValue = this.typeActiveCell.InvokeMember("Column",
						BindingFlags.GetProperty, null, this.activeCell, null);
                    if (columnValue == null)
                    {
                        return column;
                    }
                    // Unboxed to int. Excel numbers columns and rows from 1, so 0 means the value
                    // was not read.
                    column = (int)columnValue;
                }
                catch
                {
                }
                return column;
            }
        }
        public int Row
        {
            get
            {
                int row = 0;
                try
                {
                    if (this.typeActiveCell == null || this.activeCell == null)
                    {
                        return row;
                    }
                    Object rowValue = this.typeActiveCell.InvokeMember("Row",
						BindingFlags.GetProperty, null, this.activeCell, null);
                    if (rowValue == null)
                    {
                        return row;
                    }
                    row = (int)rowValue;
                }
                catch
                {
                }
                return row;
            }
        }
        public void Release()
        {
            if (this.activeCell != null)
            {
                int release = 0;
                try
                {
                    release = Marshal.ReleaseComObject(this.activeCell);
                }
                catch
                {
                }
                if (release <= 0)
                {
                    this.activeCell = null;
                }
            }
        }
    }

    /// <summary>
    /// Workbooks クラスのインスタンス化。DisposableBase を継承する。
    /// </summary>
    public class Workbooks : DisposableBase
    {
        private Type typeWorkbooks;
        private Object workbooks;
        private System.Collections.Generic.List<Workbook> workBookArray;

        /// <summary>
        /// Workbooks初期化メソッド
        /// </summary>
        /// <param name="excelApplication">ExcelApplication インスタンス</param>
        /// <param name="excelInstance">Excel インスタンス</param>
        public Workbooks(Type excelApplication, Object excelInstance)
        {
            // If Excel returns no Workbooks collection, the type and the record list stay null,
            // and each member falls back to 0, null or false through its guard.
            this.workbooks = excelApplication.InvokeMember("Workbooks",
                BindingFlags.GetProperty, null, excelInstance, null);
            if (this.workbooks == null)
            {
                return;
            }
            this.typeWorkbooks = this.workbooks.GetType();
            this.workBookArray = new System.Collections.Generic.List<Workbook>();
        }
        protected override void Dispose(bool disposing)
        {
            if (!this.disposed)
            {
                if (disposing)
                {
                    this.Release();
                }
                this.disposed = true;
            }
        }
        public int Count
        {
            get
            {
                if (this.typeWorkbooks == null || this.workbooks == null)
                {
                    return 0;
                }
                // The boxed count is unboxed to int; exceptions from Excel are not caught.
                return (int)this.typeWorkbooks.InvokeMember("Count",
                    BindingFlags.GetProperty, null, this.workbooks, null);
            }
        }
        public void Release()
        {
            if (this.workBookArray != null)
            {
                // Recorded books are released before the collection itself, so no book reference
                // outlives its collection's.
                foreach (Workbook workbook in this.workBookArray)
                {
                    workbook.Release();
                }
                this.workBookArray = null;
            }
            if (this.workbooks != null)
            {
                int release = 0;
                try
                {
                    release = Marshal.ReleaseComObject(this.workbooks);
                }
                catch
                {
                }
                if (release <= 0)
                {
                    this.workbooks = null;
                }
            }
        }
        public Workbook Open(string fileName)
        {
            if (this.typeWorkbooks == null || this.workbooks == null)
            {
                return null;
            }
            object[] paramObj = {fileName};
            Object obj = null;
            try
            {
                // Only the file name is passed, so Excel's other Open arguments take their
                // defaults. Any failure returns null.
                obj = this.typeWorkbooks.InvokeMember("Open",
                    BindingFlags.InvokeMethod, null, this.workbooks, paramObj);
            }
            catch
            {
                return null;
            }
            if (obj == null)
            {
                return null;
            }
            Workbook workBook = new Workbook(obj);
            // Recorded so that Release can free this book later.
            this.workBookArray.Add(workBook);
            return workBook;
        }

        public bool Close()
        {
            if (this.typeWorkbooks == null || this.workbooks == null)
            {
                return false;
            }
            // Closes every open workbook. A null result counts as success, and exceptions pass to
            // the caller.
            Object obj = this.typeWorkbooks.InvokeMember("Close",
                BindingFlags.InvokeMethod, null, this.workbooks, null);
            return obj == null || (bool)obj;
        }

        public Workbook Add()
        {
            if (this.typeWorkbooks == null || this.workbooks == null)
            {
                return null;
            }
            // Not wrapped in try, so errors from Excel reach the caller.
            Object obj = this.typeWorkbooks.InvokeMember("Add",
                BindingFlags.InvokeMethod, null, this.workbooks, null);
            Workbook workBook = new Workbook(obj);
            this.workBookArray.Add(workBook);
            return workBook;
        }

        public bool Remove(Workbook wb)
        {
            if (this.typeWorkbooks == null || this.workbooks == null)
            {
                return false;
            }
            // Matches by Equals, which for Workbook is reference equality. It removes only the
            // first match and does not call Release on it. The result is true whether or not a
            // match was found.
            for (int i = 0; i < this.workBookArray.Count; i++)
            {
                if (wb.Equals(this.workBookArray[i]))
                {
                    this.workBookArray.RemoveAt(i);
                    // A forced collection and a 1 ms sleep give finalizers a chance to release
                    // references that are no longer held.
                    GC.Collect();
                    Thread.Sleep(1);
                    break;
                }
            }
            return true;
        }
        
        public Workbook Item(int index)
        {
            if (this.typeWorkbooks == null || this.workbooks == null)
            {
                return null;
            }
            // A new wrapper is made and recorded on every call, so asking for the same index twice
            // gives two wrappers over one book, and Release frees both. Excel's Item index starts
            // at 1.
            Workbook workBook = new Workbook(this.typeWorkbooks, this.workbooks, index);
            this.workBookArray.Add(workBook);
            return workBook;
        }
    }

    /// <summary>
    /// Workbook クラスのインスタンス化。DisposableBase を継承する。
    /// </summary>
    public class Workbook : DisposableBase
    {
        private Type typeWorkbook;
        private Object workbook;
        private Sheets sheets;
        private Styles styles;
        private Names names;
        private Worksheet activeSheet;

        /// <summary>
        /// Workbook初期化メソッド
        /// </summary>
        /// <param name="typeWorkbooks">WorkBooks の型</param>
        /// <param name="workbooks">WorkBooks インスタンス</param>
        /// <param name="index">ブック指定インデックス</param>
        public Workbook(Type typeWorkbooks, Object workbooks, int index)
        {
            object[] paramObj = {index};
            this.workbook = typeWorkbooks.InvokeMember("Item",
                BindingFlags.GetProperty, null, workbooks, paramObj);
            this.typeWorkbook = this.workbook.GetType();
            if (this.typeWorkbook == null || this.workbook == null)
            {
                return;
            }
            // The Sheets, Styles and Names wrappers are built once and kept for this wrapper's
            // lifetime.
            this.sheets = new Sheets(this.typeWorkbook, this.workbook);
            this.styles = new Styles(this.typeWorkbook, this.workbook);
            this.names = new Names(this.typeWorkbook, this.workbook);
            this.activeSheet = null;
        }

        /// <summary>
        /// Workbook初期化メソッド
        /// </summary>
        /// <param name="objWorkbook">Workbook インスタンス</param>
        public Workbook(Object objWorkbook)
        {
            // Wraps a COM workbook that was already obtained, as Open and Add do, and builds the
            // same child wrappers.
            this.workbook = objWorkbook;
            this.typeWorkbook = this.workbook.GetType();
            if (this.typeWorkbook == null || this.workbook == null)
            {
                return;
            }
            this.sheets = new Sheets(this.typeWorkbook, this.workbook);
            this.styles = new Styles(this.typeWorkbook, this.workbook);
            this.names = new Names(this.typeWorkbook, this.workbook);
            this.activeSheet = null;
        }

        protected override void Dispose(bool disposing)
        {
            if (!this.disposed)
            {
                if (disposing)
                {
                    this.Release();
                }
                this.disposed = true;
            }
        }

        public Styles Styles
        {
            get
            {
                if (this.typeWorkbook == null || this.workbook == null)
                {
                    return null;
                }
                return this.styles;
            }
        }
        public Names Names
        {
            get
            {
                if (this.typeWorkbook == null || this.workbook == null)
                {
                    return null;
                }
                return this.names;
            }
        }
        public void Release()
        {
            // Children are released before the book, so no sheet, style or name reference holds on
            // to it.
            this.sheets.Release();
            this.styles.Release();
            this.names.Release();
            if (this.activeSheet != null)
            {
                this.activeSheet.Release();
                this.activeSheet = null;
            }
            if (this.workbook != null)
            {
                int release = 0;
                try
                {
                    release = Marshal.ReleaseComObject(this.workbook);
                }
                catch
                {
                }
                if (release <= 0)
                {
                    this.workbook = null;
                }
            }
        }
        public bool SaveAs(string fileName)
        {
            if (this.typeWorkbook == null || this.workbook == null)
            {
                return false;
            }
            object[] paramObj = {fileName};
            Object obj;
            try
            {
                // Passes only the file name; any exception from Excel returns false.
                obj = this.typeWorkbook.InvokeMember("SaveAs",
                    BindingFlags.InvokeMethod, null, this.workbook, paramObj);
            }
            catch
            {
                return false;
            }
            // A non-null method result that is not a bool makes this cast throw outside the try block.
            return obj == null || (bool)obj;
        }
        public bool SaveAs(string fileName, int version)
        {
            if (this.typeWorkbook == null || this.workbook == null)
            {
                return false;
            }
            // version goes in as SaveAs's second positional argument, which Excel reads as the
            // file format.
            object[] paramObj = {fileName, version};
            Object obj;
            try
            {
                obj = this.typeWorkbook.InvokeMember("SaveAs",
                    BindingFlags.InvokeMethod, null, this.workbook, paramObj);
            }
            catch
            {
                return false;
            }
            return obj == null || (bool)obj;
        }
        public bool Save()
        {
            if (this.typeWorkbook == null || this.workbook == null)
            {
                return false;
            }
            Object obj;
            try
            {
                obj = this.typeWorkbook.InvokeMember("Save",
                    BindingFlags.InvokeMethod, null, this.workbook, null);
            }
            catch
            {
                return false;
            }
            return obj == null || (bool)obj;
        }
        public bool PrintOut(int from, int to, int copies, bool preview, string printerName)
        {
            if (this.typeWorkbook == null || this.workbook == null)
            {
                return false;
            }
            // The arguments are positional for Excel's PrintOut: From, To, Copies, Preview,
            // ActivePrinter. printerName therefore picks the printer by name.
            object[] paramObj = {from, to, copies, preview, printerName};
            Object obj;
            try
            {
                obj = this.typeWorkbook.InvokeMember("PrintOut",
                    BindingFlags.InvokeMethod, null, this.workbook, paramObj);
            }
            catch
            {
                return false;
            }
            return obj == null || (bool)obj;
        }
        public bool Close(bool saveChanges)
        {
            if (this.typeWorkbook == null || this.workbook == null)
            {
                return false;
            }
            object[] paramObj = {saveChanges};
            // saveChanges false discards edits. The call is not wrapped in try, so errors from
            // Excel reach the caller.
            Object obj = this.typeWorkbook.InvokeMember("Close",
                BindingFlags.InvokeMethod, null, this.workbook, paramObj);
            return obj == null || (bool)obj;
        }

        /// <summary>
        /// ActiveSheet情報
        /// </summary>
        public Worksheet ActiveSheet()
        {
            if (this.typeWorkbook == null || this.workbook == null)
            {
                return null;
            }
            // The Worksheet returned last time is released before a new one is fetched, so an
            // earlier result must not be used after calling this again.
            if (this.activeSheet != null)
            {
                this.activeSheet.Release();
                this.activeSheet = null;
            }
            Object obj = this.typeWorkbook.InvokeMember("ActiveSheet",
                BindingFlags.GetProperty, null, this.workbook, null);
            this.activeSheet = new Worksheet(obj);
            return this.activeSheet;
        }

        public Sheets Sheets()
        {
            if (this.typeWorkbook == null || this.workbook == null)
            {
                return null;
            }
            return this.sheets;
        }

        public Worksheet Sheets(int index)
        {
            // Sheets(index) and Sheets(name) only forward to Worksheets, which goes through the
            // shared Sheets wrapper.
            return this.Worksheets(index);
        }

        public Worksheet Sheets(string sheetName)
        {
            return this.Worksheets(sheetName);
        }

        public Worksheet Worksheets(int index)
        {
            if (this.typeWorkbook == null || this.workbook == null)
            {
                return null;
            }
            return this.sheets.Item(index);
        }

        public Worksheet Worksheets(string sheetName)
        {
            if (this.typeWorkbook == null || this.workbook == null)
            {
                return null;
            }
            return this.sheets.Item(sheetName);
        }

        public Object GetObject()
        {
            // Returns the raw COM object, which this wrapper still owns and releases.
            return this.workbook;
        }
    }
}
