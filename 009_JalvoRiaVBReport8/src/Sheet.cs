/*
 * Wraps Excel workbook objects reached through late-bound COM, so every call goes through
 * Type.InvokeMember on the held object's runtime type and no interop assembly is needed at compile
 * time. Each wrapper holds one COM object plus the type it dispatches through. Sheets and Names
 * are built from a workbook. Sheets hands out Worksheet wrappers, and each Worksheet builds its
 * own Shapes and PageSetup and hands out Range, Shape and ChartObject wrappers. Collection
 * wrappers record the child wrappers they create, and their Release frees those children before
 * releasing their own COM object. Guard clauses return 0, an empty string, null or false once the
 * held object is null, and many bool-returning calls turn a thrown COM error into false.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using System.Linq;
using System.Reflection;
using System.Runtime.InteropServices;

namespace JalvoRia.VBReport8
{
    //*****************************************************************************
    public class Sheets : DisposableBase
    {
        //Microsoft.Office.Interop.Excel.Sheets
        Type typeSheets = null;
        /// <summary>
        /// The Excel Sheets collection read from the workbook. Release clears it to null once the
        /// wrapper count reaches zero, and from then on every member below takes its fallback
        /// branch.
        /// </summary>
        object sheets = null;
        /// <summary>
        /// Every Worksheet wrapper handed out by Add and both Item overloads is recorded here so
        /// Release can free it before the collection. Fetching the same sheet twice yields two
        /// entries, and each is released once.
        /// </summary>
        List<Worksheet> worksheetArray = null;

        //-----------------------------
        public Sheets(Type typeWorkbook, object workbook)
        {
            // Reads the workbook's Sheets property by name. The runtime type taken from the result
            // is what every later InvokeMember call on this wrapper dispatches through.
            sheets = typeWorkbook.InvokeMember("Sheets", BindingFlags.GetProperty, null, workbook, null);
            typeSheets = sheets.GetType();
            worksheetArray = new List<Worksheet>();

        }
        //=============================
        protected override void Dispose(bool disposing)
        {
            // disposed comes from DisposableBase and makes a second Dispose a no-op. Release runs
            // only when disposing is true; with false only the flag is set and no COM reference is
            // released here.
            if (!disposed)
            {
                if (disposing)
                {
                    Release();
                }
                disposed = true;
            }
        }
        //-----------------------------
        public int Count
        {
            get
            {
                // The count is asked of Excel on every read rather than cached, so sheets added or
                // deleted through other wrappers are reflected at once; 0 comes back after the
                // collection has been released.
                if (typeSheets == null || sheets == null)
                {
                    return 0;
                }
                return (int)typeSheets.InvokeMember("Count",
                 BindingFlags.GetProperty, null, sheets, null);
            }
        }
        //-----------------------------
        public void Release()
        {
            // Children go first: each Worksheet frees its shapes, page setup, ranges and charts
            // and then its own sheet, all before the collection's reference is dropped.
            if (worksheetArray != null)
            {
                foreach (Worksheet worksheet in worksheetArray)
                {
                    worksheet.Release();
                }
                // A null list marks the children as already released, so a repeated Release call
                // skips them instead of releasing them a second time.
                worksheetArray = null;
            }
            if (sheets != null)
            {
                int refCount = 0;
                try
                {
                    // ReleaseComObject returns the runtime callable wrapper's remaining reference
                    // count; the field is cleared only when that count reaches zero, so a wrapper
                    // still held elsewhere keeps its reference for a later Release call. An
                    // exception from an already detached object is swallowed and leaves refCount at 0,
                    // which also clears the field.
                    refCount = Marshal.ReleaseComObject(sheets);
                }
                catch 
                { 
                }
                if (refCount <= 0)
                {
                    sheets = null;
                }
            }
        }

        //-----------------------------
        // Sheets- Microsoft.Office.Interop.Excel.Add()
        public Worksheet Add()
        {
            // Add calls Excel's Sheets.Add with no arguments, leaving the new sheet's placement to
            // Excel. The sheet comes back as a COM object and is wrapped through the single-object
            // Worksheet constructor.
            if (typeSheets == null || sheets == null)
            {
                return null;
            }
            object obj = null;
            try
            {
                obj = typeSheets.InvokeMember("Add",
             BindingFlags.InvokeMethod, null, sheets, null);
            }
            catch
            {
                // Any COM failure during Add is reported as a null result, so callers must check
                // for null before using the returned wrapper.
                return null;
            }
            Worksheet worksheet = new Worksheet(obj);
            // Recording the new wrapper ties its lifetime to this collection: Sheets.Release frees
            // it even if the caller never releases it.
            worksheetArray.Add(worksheet);
            return worksheet;
        }

        //-----------------------------
        // Microsoft.Office.Interop.Excel.Sheets.Copy
        public bool Copy(Worksheet worksheet, bool before)
        {
            if (typeSheets == null || sheets == null)
            {
                return false;
            }
            // The position word "Before" or "After" is the name of the parameter the sheet binds
            // to, passed as a named argument in the same way as Worksheet.Copy.
            string strBefore = (before) ? "Before" : "After";
            string[] paramName = { strBefore };
            // Excel receives the target sheet's raw COM object, not the wrapper, and places the
            // copy of the collection relative to that sheet.
            object objWorksheet = worksheet.GetObject();
            object[] paramArray = { objWorksheet };
            object obj = null;
            try
            {
                // For example, Copy(ws, false) builds paramName { "After" } and paramArray { ws's
                // sheet object }, which Excel binds as Copy(After: ws).
                obj = typeSheets.InvokeMember("Copy",
                    BindingFlags.InvokeMethod, null, sheets, paramArray, null, null, paramName);
            }
            catch
            {
                return false;
            }
            // A non-null result that is not a bool makes this cast throw outside the try block, so
            // only the invoke itself is guarded.
            return obj == null || (bool)obj;

        }
        //sheets - Microsoft.Office.Interop.Excel.sheets.Delete()
        public bool Delete()
        {
            if (typeSheets == null || sheets == null)
            {
                return false;
            }
            object obj = null;
            try
            {
                // Delete applies to the whole Sheets collection this wrapper holds, not to a
                // single sheet; use Worksheet.Delete for one sheet.
                obj = typeSheets.InvokeMember("Delete",
              BindingFlags.InvokeMethod, null, sheets, null);
            }
            catch
            {
                return false;
            }
            // A void COM method comes back from InvokeMember as null, which is counted as success;
            // if Excel hands back a bool, that value is returned as is.
            return obj == null || (bool)obj;
        }

        //-----------------------------
        // sheets - Microsoft.Office.Interop.Excel.sheets.PrintOut()
        public bool PrintOut(int from, int to, int copies, bool preview, string printerName)
        {
            if (typeSheets == null || sheets == null)
            {
                return false;
            }
            // The five values are bound by position, so their order must match the COM method's
            // parameters: first page, last page, number of copies, preview flag, then printer
            // name. For example, PrintOut(1, 3, 2, false, name) asks for pages 1 to 3 in two
            // copies without preview.
            object[] paramArray = { from, to, copies, preview, printerName };
            object obj = null;
            try
            {
                obj = typeSheets.InvokeMember("PrintOut",
                 BindingFlags.InvokeMethod, null, sheets, paramArray);
            }
            catch
            {
                return false;
            }
            return obj == null || (bool)obj;

        }

        //-----------------------------
        // Microsoft.Office.Interop.Excel.Sheets- Item()
        public Worksheet Item(int index)
        {
            // Each call builds a fresh wrapper around the sheet at that position, and Excel
            // numbers sheets from 1, so Item(1) is the first sheet. The wrapper is recorded so
            // Release reaches it.
            if (typeSheets == null || sheets == null)
            {
                return null;
            }
            Worksheet worksheet = new Worksheet(typeSheets, sheets, index);
            worksheetArray.Add(worksheet);
            return worksheet;
        }
        public Worksheet Item(string sheetName)
        {
            // Looks the sheet up by its tab name through the same Item property. An unknown name
            // makes the lookup inside the Worksheet constructor throw, and nothing here catches
            // that exception.
            if (typeSheets == null || sheets == null)
            {
                return null;
            }
            Worksheet worksheet = new Worksheet(typeSheets, sheets, sheetName);
            worksheetArray.Add(worksheet);
            return worksheet;
        }
    }
    //*****************************************************************************
    public class Worksheet : DisposableBase
    {
        Type typeWorksheet = null;
        /// <summary>
        /// The Excel Worksheet COM object, taken from Sheets.Item by index or name or passed in
        /// ready-made. Every property and method below is invoked on it.
        /// </summary>
        object worksheet = null;
        /// <summary>
        /// Built once in the constructor and shared by all three Shapes overloads, so shapes
        /// fetched through Shapes(index) or Shapes(name) are recorded in this one collection
        /// wrapper.
        /// </summary>
        Shapes shapes = null;
        /// <summary>
        /// Built once in the constructor. The PageSetup property returns this same instance every
        /// time, and this worksheet's Release frees it.
        /// </summary>
        PageSetup pageSetup = null;
        /// <summary>
        /// Ranges from Cells are recorded here and released with the worksheet. Charts from
        /// ChartObjects(index) go into the list below, but the collection wrapper from
        /// ChartObjects() is not recorded in either list.
        /// </summary>
        List<Range> rangeArray = null;
        List<ChartObject> chartObjectArray = null;

        //-----------------------------
        public Worksheet(Type typeSheets, object sheets, int index)
        {
            object[] paramArray = { index };
            // Reads Sheets.Item as a property with the index as its single argument. The returned
            // sheet's runtime type becomes the dispatch type for this wrapper.
            worksheet = typeSheets.InvokeMember("Item",
             BindingFlags.GetProperty, null, sheets, paramArray);
            typeWorksheet = worksheet.GetType();
            if (typeWorksheet == null || worksheet == null)
            {
                return;
            }
            // Child wrappers are created eagerly, so constructing a Worksheet reads the sheet's
            // Shapes and PageSetup properties even if neither is used later.
            shapes = new Shapes(typeWorksheet, worksheet);
            pageSetup = new PageSetup(typeWorksheet, worksheet);
            rangeArray = new List<Range>();
            chartObjectArray = new List<ChartObject>();

        }

        //-----------------------------
        public Worksheet(Type typeSheets, object sheets, string sheetName)
        {
            object[] paramArray = { sheetName };
            // Same lookup as the index constructor, with the tab name as the Item argument; the
            // rest of the setup is identical.
            worksheet = typeSheets.InvokeMember("Item",
                BindingFlags.GetProperty, null, sheets, paramArray);
            typeWorksheet = worksheet.GetType();
            if (typeWorksheet == null || worksheet == null)
            {
                return;
            }
            shapes = new Shapes(typeWorksheet, worksheet);
            pageSetup = new PageSetup(typeWorksheet, worksheet);
            rangeArray = new List<Range>();
            chartObjectArray = new List<ChartObject>();

        }

        //-----------------------------
        public Worksheet(object activeSheet)
        {
            // Wraps a sheet object obtained elsewhere, such as the one Sheets.Add returns, without
            // another Item call. From here on this wrapper releases that reference in Release.
            worksheet = activeSheet;
            typeWorksheet = worksheet.GetType();
            if (typeWorksheet == null || worksheet == null)
            {
                return;
            }
            shapes = new Shapes(typeWorksheet, worksheet);
            pageSetup = new PageSetup(typeWorksheet, worksheet);
            rangeArray = new List<Range>();
            chartObjectArray = new List<ChartObject>();

        }

        //=============================
        protected override void Dispose(bool disposing)
        {
            // Same dispose pattern as Sheets: Release runs only when disposing is true, and the
            // inherited flag blocks a second pass.
            if (!disposed)
            {
                if (disposing)
                {
                    Release();
                }
                disposed = true;
            }
        }

        //-----------------------------
        // Excel.Worksheet - Name
        public string Name
        {
            get
            {
                if (typeWorksheet == null || worksheet == null)
                {
                    return "";
                }
                // The result is cast straight to string, so a null from Excel comes back as null.
                // The empty string is returned only when no sheet is bound.
                return (string)typeWorksheet.InvokeMember("Name",
             BindingFlags.GetProperty, null, worksheet, null);
            }
            set
            {
                if (typeWorksheet == null || worksheet == null)
                {
                    return;
                }
                object[] paramArray = { value };
                // PutDispProperty performs a COM property put, the late-bound form of assigning
                // worksheet.Name = value. No try block surrounds it, so a name Excel refuses
                // raises an exception to the caller.
                typeWorksheet.InvokeMember("Name",
            BindingFlags.PutDispProperty, null, worksheet, paramArray);
            }
        }

        //-----------------------------
        // Excel.Worksheet - Visible
        public int Visible
        {
            get
            {
                if (typeWorksheet == null || worksheet == null)
                {
                    return -1;
                }
                // Excel's visibility code for the sheet is unboxed as int; a boxed value of any
                // other type would throw InvalidCastException.
                return (int)typeWorksheet.InvokeMember("Visible",
                 BindingFlags.GetProperty, null, worksheet, null);
            }
            set
            {
                if (typeWorksheet == null || worksheet == null)
                {
                    return;
                }
                object[] paramArray = { value };
                // The code is written back as a property put with no range check on this side.
                typeWorksheet.InvokeMember("Visible",
                 BindingFlags.PutDispProperty, null, worksheet, paramArray);
            }
        }

        //-----------------------------
        // Excel.Worksheet - PageSetup 
        public PageSetup PageSetup
        {
            get
            {
                if (typeWorksheet == null || worksheet == null)
                {
                    return null;
                }
                // Returns the shared instance built in the constructor rather than a new wrapper,
                // so its lifetime follows this worksheet's Release.
                return pageSetup;
            }
        }

        //-----------------------------
        // Excel.Worksheet - Release
        public void Release()
        {
            // Shapes and PageSetup are released first, then the tracked ranges and charts, and the
            // sheet last, so every object obtained from the sheet is freed before the sheet's own
            // reference.
            shapes.Release();
            pageSetup.Release();
            if (rangeArray != null)
            {
                foreach (Range range in rangeArray)
                {
                    range.Release();
                }
                // As in Sheets.Release, the nulled lists are skipped on a repeated call, so no
                // child is released twice.
                rangeArray = null;
            }
            if (chartObjectArray != null)
            {
                foreach (ChartObject chartObject in chartObjectArray)
                {
                    chartObject.Release();
                }
                chartObjectArray = null;
            }
            if (worksheet != null)
            {
                int refCount = 0;
                try
                {
                    // The sheet reference is cleared only when the wrapper count reaches zero,
                    // under the same rule as Sheets.Release.
                    refCount = Marshal.ReleaseComObject(worksheet);
                }
                catch 
                { 
                }
                if (refCount <= 0)
                {
                    worksheet = null;
                }
            }
        }
        //-----------------------------
        // worksheet - Microsoft.Office.Interop.Excel.Worksheet - Delete()
        public bool Delete()
        {
            if (typeWorksheet == null || worksheet == null)
            {
                return false;
            }
            object obj = null;
            try
            {
                // Deletes this sheet from its workbook. The held reference is not cleared here, so
                // Release is still needed to free it.
                obj = typeWorksheet.InvokeMember("Delete",
              BindingFlags.InvokeMethod, null, worksheet, null);
            }
            catch
            {
                return false;
            }
            return obj == null || (bool)obj;
        }
        //-----------------------------
        // worksheet - Microsoft.Office.Interop.Excel.Worksheet - Copy()
        public bool Copy(Worksheet ws, bool before)
        {
            if (typeWorksheet == null || worksheet == null)
            {
                return false;
            }
            string strBefore = (before) ? "Before" : "After";
            string[] paramName = { strBefore };
            // ws is the placement target: Copy(other, true) puts the copy of this sheet in front
            // of other, and false puts it after other.
            object objWorksheet = ws.GetObject();
            object[] paramArray = { objWorksheet };
            object obj = null;
            try
            {
                obj = typeWorksheet.InvokeMember("Copy",
                BindingFlags.InvokeMethod, null, worksheet, paramArray, null, null, paramName);
            }
            catch
            {
                return false;
            }
            return obj == null || (bool)obj;
        }

        //-----------------------------
        // worksheet - Microsoft.Office.Interop.Excel.Worksheet - Paste()
        public bool Paste(Range range)
        {
            if (typeWorksheet == null || worksheet == null)
            {
                return false;
            }
            object obj;
            // With a range, Excel's Paste receives it as its first positional argument, the
            // destination. Without one, Excel pastes at the current selection. Neither invoke sits
            // in a try block, so a failed paste throws to the caller instead of returning false.
            if (range != null)
            {
                object[] paramArray = { range.GetObject() };
                obj = typeWorksheet.InvokeMember("Paste",
                    BindingFlags.InvokeMethod, null, worksheet, paramArray);
            }
            else
            {
                obj = typeWorksheet.InvokeMember("Paste",
                BindingFlags.InvokeMethod, null, worksheet, null);
            }
            return obj == null || (bool)obj;
        }

        //-----------------------------
        // worksheet - Select(replace)
        public bool Select(bool replace)
        {
            if (typeWorksheet == null || worksheet == null)
            {
                return false;
            }
            // replace is passed as Excel's Replace argument: true makes this the only selected
            // sheet, and false adds it to the sheets already selected.
            object[] paramArray = { replace };
            // The false starting value is overwritten by a successful call; a failure returns
            // false from the catch directly.
            object obj = false;
            try
            {
                obj = typeWorksheet.InvokeMember("Select",
            BindingFlags.InvokeMethod, null, worksheet, paramArray);
            }
            catch
            {
                return false;
            }
            return obj == null || (bool)obj;
        }
        //-----------------------------
        // worksheet - PrintOut()
        public bool PrintOut(int from, int to, int copies, bool preview, string printerName)
        {
            if (typeWorksheet == null || worksheet == null)
            {
                return false;
            }
            // Same positional layout as Sheets.PrintOut (first page, last page, copies, preview,
            // printer), applied to this sheet alone.
            object[] paramArray = { from, to, copies, preview, printerName };
            object obj = null;
            try
            {
                obj = typeWorksheet.InvokeMember("PrintOut",
             BindingFlags.InvokeMethod, null, worksheet, paramArray);
            }
            catch
            {
                return false;
            }
            return obj == null || (bool)obj;
        }

        //-----------------------------
        // worksheet - Microsoft.Office.Interop.Excel.Worksheet - Cells[y,x] 
        public Range Cells(int y, int x)
        {
            if (typeWorksheet == null || worksheet == null)
            {
                return null;
            }
            // y goes first as the row and x second as the column, matching Excel's Cells(row,
            // column), so Cells(2, 3) is cell C2. Each call adds another recorded Range, even for
            // a cell already fetched.
            Range range = new Range(typeWorksheet, worksheet, y, x);
            rangeArray.Add(range);
            return range;
        }

        //-----------------------------
        // worksheet - Microsoft.Office.Interop.Excel.Worksheet - Shapes 
        public  Shapes Shapes()
        {
            if (typeWorksheet == null || worksheet == null)
            {
                return null;
            }
            // Returns the shared collection wrapper built in the constructor. This worksheet's
            // Release frees it, so callers do not release it themselves.
            return shapes;
        }
        //-----------------------------
        // worksheet - Microsoft.Office.Interop.Excel.Worksheet - Shapes[index] 
        public Shape Shapes(int index)
        {
            if (typeWorksheet == null || worksheet == null)
            {
                return null;
            }
            // Delegates to the shared Shapes wrapper, so the new Shape is recorded there and
            // released along with the collection.
            return shapes.Item(index);
        }
        //-----------------------------
        // worksheet - Microsoft.Office.Interop.Excel.Worksheet - Shapes[name] 
        public Shape Shapes(string name)
        {
            if (typeWorksheet == null || worksheet == null)
            {
                return null;
            }
            return shapes.Item(name);
        }
        //-----------------------------
        // worksheet - Microsoft.Office.Interop.Excel.Worksheet - ChartObjects 
        public ChartObjects ChartObjects()
        {
            if (typeWorksheet == null || worksheet == null)
            {
                return null;
            }
            // A new collection wrapper is made on every call and recorded nowhere, so the caller
            // is responsible for its Release or Dispose.
            return new ChartObjects(typeWorksheet, worksheet);
        }
        // Worksheet - ChartObjects[index]
        public ChartObject ChartObjects(int index)
        {
            if (typeWorksheet == null || worksheet == null)
            {
                return null;
            }
            // Unlike the collection, a single chart is recorded in chartObjectArray and freed by
            // this worksheet's Release.
            ChartObject chartObject = new ChartObject(typeWorksheet, worksheet, index);
            chartObjectArray.Add(chartObject);
            return chartObject;
        }
        //-----------------------------
        public object GetObject()
        {
            // Exposes the raw COM object so other wrappers can pass it to Excel as an argument, as
            // both Copy methods do. The same reference is returned, and it stays owned by this
            // wrapper.
            return worksheet;
        }
        //-----------------------------

    }
    //*****************************************************************************
    public class Styles : DisposableBase
    {
        Type typeStyles = null;
        /// <summary>
        /// The workbook's Styles collection, read once in the constructor. No child wrappers are
        /// recorded here, so Release frees only this one object.
        /// </summary>
        object styles = null;
        //-----------------------------
        public Styles(Type typeWorkbook, object workbook)
        {
            styles = typeWorkbook.InvokeMember("Styles",
         BindingFlags.GetProperty, null, workbook, null);
            typeStyles = styles.GetType();
        }
        //=============================
        protected override void Dispose(bool disposing)
        {
            if (!disposed)
            {
                if (disposing)
                {
                    Release();
                }
                disposed = true;
            }
        }
        //-----------------------------
        public void Release()
        {
            if (styles != null)
            {
                int refCount = 0;
                try
                {
                    // Same zero-count rule as the other Release methods: a failed release leaves
                    // refCount at 0, which also clears the field.
                    refCount = Marshal.ReleaseComObject(styles);
                }
                catch 
                { 
                }
                if (refCount <= 0)
                {
                    styles = null;
                }
            }
        }

        //-----------------------------
        public bool Add(string newName)
        {
            if (typeStyles == null || styles == null)
            {
                return false;
            }
            object[] paramArray = { newName };
            // Add returns the new style object, so success is reported when one comes back. No
            // try block guards this call.
            object obj = typeStyles.InvokeMember("Add",
      BindingFlags.InvokeMethod, null, styles, paramArray);
            return obj != null;
        }

        //-----------------------------
        public bool Merge(Workbook workbook)
        {
            if (typeStyles == null || styles == null)
            {
                return false;
            }
            // The other workbook's raw COM object is passed, and Excel copies that workbook's
            // styles into this one.
            object objWorkbook = workbook.GetObject();
            object[] paramArray = { objWorkbook };
            // The result is unboxed as bool with no null check or try block, so a COM error or a
            // result that is not a bool surfaces as an exception.
            return (bool)typeStyles.InvokeMember("Merge",
      BindingFlags.InvokeMethod, null, styles, paramArray);
        }

    }
    //*****************************************************************************
    public class Shapes : DisposableBase
    {
        Type typeShapes = null;
        object shapes = null;
        /// <summary>
        /// Shape wrappers from both Item overloads are recorded here and released before the
        /// collection itself.
        /// </summary>
        List<Shape> shapeArray = null;

        //-----------------------------
        public Shapes(Type typeWorksheet, object worksheet)
        {
            // Read from the worksheet once. Worksheet creates exactly one of these per sheet and
            // shares it.
            shapes = typeWorksheet.InvokeMember("Shapes", 
                BindingFlags.GetProperty, null, worksheet, null);
            typeShapes = shapes.GetType();
            shapeArray = new List<Shape>();
        }
        //=============================
        protected override void Dispose(bool disposing)
        {
            if (!disposed)
            {
                if (disposing)
                {
                    Release();
                }
                disposed = true;
            }
        }
        //-----------------------------
        public int Count
        {
            get
            {
                if (typeShapes == null || shapes == null)
                {
                    return 0;
                }
                // The count is read from Excel on every access, so it reflects shapes added or
                // deleted since the wrapper was built.
                return (int)typeShapes.InvokeMember("Count",
                 BindingFlags.GetProperty, null, shapes, null);
            }
        }
        //-----------------------------
        public void Release()
        {
            // Each recorded Shape releases its own COM object first. The list is then nulled, so a
            // second call skips it.
            if (shapeArray != null)
            {
                foreach (Shape shape in shapeArray)
                {
                    shape.Release();
                }
                shapeArray = null;
            }
            if (shapes != null)
            {
                int refCount = 0;
                try
                {
                    refCount = Marshal.ReleaseComObject(shapes);
                }
                catch 
                { 
                }
                if (refCount <= 0)
                {
                    shapes = null;
                }
            }

        }
        //-----------------------------
        public Shape Item(int index)
        {
            if (typeShapes == null || shapes == null)
            {
                return null;
            }
            // Excel numbers shapes from 1. Each call wraps a new reference and records it, even
            // for an index already fetched.
            Shape shape = new Shape(typeShapes, shapes, index);
            shapeArray.Add(shape);
            return shape;
        }
        //-----------------------------
        public Shape Item(string name)
        {
            if (typeShapes == null || shapes == null)
            {
                return null;
            }
            // Looks the shape up by the name Excel shows for it. An unknown name makes the Item
            // call inside the Shape constructor throw to the caller.
            Shape shape = new Shape(typeShapes, shapes, name);
            shapeArray.Add(shape);
            return shape;
        }
        //-----------------------------
        Shape GetShape(int index)
        {
            if (typeShapes == null || shapes == null)
            {
                return null;
            }
            // Unlike Item, the Shape made here is not added to shapeArray, so this collection's
            // Release does not reach it.
            return new Shape(typeShapes, shapes, index);
        }
        //-----------------------------

    }
    //*****************************************************************************
    public class Shape : DisposableBase
    {
        Type typeShape = null;
        /// <summary>
        /// The single Excel Shape COM object. Every property and method below reaches it by name
        /// through typeShape.
        /// </summary>
        object shape = null;
        //-----------------------------
        public Shape(Type typeShapes, object shapes, int index)
        {
            object[] paramArray = { index };
            // Shapes.Item is invoked here as a method, while Sheets.Item is read as a property; in
            // both cases the index or name is the sole positional argument.
            shape = typeShapes.InvokeMember("Item",
              BindingFlags.InvokeMethod, null, shapes, paramArray);
            typeShape = shape.GetType();
        }
        //-----------------------------
        public Shape(Type typeShapes, object shapes, string name)
        {
            object[] paramArray = { name };
            shape = typeShapes.InvokeMember("Item",
              BindingFlags.InvokeMethod, null, shapes, paramArray);
            typeShape = shape.GetType();
        }
        //=============================
        protected override void Dispose(bool disposing)
        {
            if (!disposed)
            {
                if (disposing)
                {
                    Release();
                }
                disposed = true;
            }
        }
        //-----------------------------
        public bool LockAspectRatio
        {
            set
            {
                if (typeShape == null || shape == null)
                {
                    return;
                }
                object[] paramArray = { value };
                // Write-only. When set to true, Excel keeps the shape's width-to-height ratio, so
                // a later Height or Width write also rescales the other side.
                typeShape.InvokeMember("LockAspectRatio", BindingFlags.PutDispProperty,
                    null, shape, paramArray);
            }
        }
        //-----------------------------
        public float Height
        {
            get
            {
                if (typeShape == null || shape == null)
                {
                    return 0f;
                }
                // Size and position values are unboxed straight to float, so the boxed result must
                // be single precision. 0 is the fallback once the shape is released.
                return (float)typeShape.InvokeMember("Height", BindingFlags.GetProperty,
                    null, shape, null);
            }
            set
            {
                if (typeShape == null || shape == null)
                {
                    return;
                }
                // Height and Width setters pass the float unchanged as a property put, in points.
                object[] paramArray = { value };
                typeShape.InvokeMember("Height", BindingFlags.PutDispProperty,
                    null, shape, paramArray);
            }
        }
        //-----------------------------
        public float Width
        {
            get
            {
                if (typeShape == null || shape == null)
                {
                    return 0f;
                }
                return (float)typeShape.InvokeMember("Width", BindingFlags.GetProperty,
                    null, shape, null);
            }
            set
            {
                if (typeShape == null || shape == null)
                {
                    return;
                }
                object[] paramArray = { value };
                typeShape.InvokeMember("Width", BindingFlags.PutDispProperty,
                    null, shape, paramArray);
            }
        }
        //-----------------------------
        public float Left
        {
            get
            {
                if (typeShape == null || shape == null)
                {
                    return 0f;
                }
                // Left and Top are read-only here; a shape is moved through IncrementLeft and
                // IncrementTop instead.
                return (float)typeShape.InvokeMember("Left", BindingFlags.GetProperty,
                    null, shape, null);
            }
        }
        //-----------------------------
        public float Top
        {
            get
            {
                if (typeShape == null || shape == null)
                {
                    return 0f;
                }
                return (float)typeShape.InvokeMember("Top", BindingFlags.GetProperty,
                    null, shape, null);
            }
        }
        //-----------------------------
        public void Release()
        {
            if (shape != null)
            {
                int refCount = 0;
                try
                {
                    // Same release rule as the collections. A Shape holds no children, so only its
                    // own reference is dropped.
                    refCount = Marshal.ReleaseComObject(shape);
                }
                catch 
                { 
                }
                if (refCount <= 0)
                {
                    shape = null;
                }
            }
        }
        //-----------------------------
        public void IncrementLeft(float increment)
        {
            if (typeShape == null || shape == null)
            {
                return;
            }
            // Moves the shape by a relative amount, not to an absolute position. With Left at 100,
            // IncrementLeft(25) leaves it at 125, and a negative value moves it left.
            object[] paramArray = { increment };
            typeShape.InvokeMember("IncrementLeft" , BindingFlags.InvokeMethod, 
                null, shape, paramArray);
        }
        //-----------------------------
        public void IncrementTop(float increment)
        {
            if (typeShape == null || shape == null)
            {
                return;
            }
            // Vertical counterpart of IncrementLeft: positive values move the shape down the
            // sheet, negative ones up.
            object[] paramArray = { increment };
            typeShape.InvokeMember("IncrementTop", BindingFlags.InvokeMethod,
                null, shape, paramArray);
        }

        //-----------------------------
        public void Copy()
        {
            if (typeShape == null || shape == null)
            {
                return;
            }
            // Copies the shape to the clipboard, where Worksheet.Paste can pick it up. Exceptions
            // from the call are not caught.
            typeShape.InvokeMember("Copy", BindingFlags.InvokeMethod,
                null, shape,null);

        }

        //-----------------------------
        public void Delete()
        {
            if (typeShape == null || shape == null)
            {
                return;
            }
            // Removes the shape from the sheet. The wrapper keeps its reference until Release, and
            // exceptions from the call reach the caller.
            typeShape.InvokeMember("Delete", BindingFlags.InvokeMethod,
                null, shape, null);
        }
        //-----------------------------
    }    
    //*****************************************************************************
    public class Range : DisposableBase
    {
        Type typeRange = null;
        /// <summary>
        /// A single cell taken from Worksheet.Cells. The object is also handed out raw through
        /// GetObject so Paste can use it as a destination.
        /// </summary>
        object range = null;
        //-----------------------------
        // Microsoft.Office.Interop.Excel.Worksheet - Cells[y,x] 
        // types or Worksheet.Cells are in various location; therefore the work sheet object
        // is submitted as a argument
        public Range(Type typeWorksheet, object worksheet, int y, int x)
        {
            object[] paramArray = { y, x };
            // Cells is read as an indexed property with { y, x }, so y is the row and x the
            // column, both counted from 1.
            range = typeWorksheet.InvokeMember("Cells",
             BindingFlags.GetProperty, null, worksheet, paramArray);
            typeRange = range.GetType();
        }

        //=============================
        protected override void Dispose(bool disposing)
        {
            if (!disposed)
            {
                if (disposing)
                {
                    Release();
                }
                disposed = true;
            }
        }

        //-----------------------------
        public void Release()
        {
            if (range != null)
            {
                int refCount = 0;
                try
                {
                    // The cell reference is dropped under the same zero-count rule as every other
                    // wrapper.
                    refCount = Marshal.ReleaseComObject(range);
                }
                catch 
                { 
                }
                if (refCount <= 0)
                {
                    range = null;
                }
            }
        }

        //-----------------------------    
        // range - Microsoft.Office.Interop.Excel.Range - Select()
        public bool Select()
        {
            if (typeRange == null || range == null)
            {
                return false;
            }
            // The boxed result is unboxed as bool with no null check or try block, so a failed
            // Select surfaces as an exception.
            return (bool)typeRange.InvokeMember("Select",
         BindingFlags.InvokeMethod, null, range, null);
        }

        //-----------------------------    
        // range - Microsoft.Office.Interop.Excel.Range - Activate()
        public bool Activate()
        {
            if (typeRange == null || range == null)
            {
                return false;
            }
            // Makes this cell the active cell. The result is unboxed as bool directly, in the same
            // way as Select.
            return (bool)typeRange.InvokeMember("Activate",
         BindingFlags.InvokeMethod, null, range, null);
        }


        //-----------------------------
        public object GetObject()
        {
            // Returns the raw cell object so Worksheet.Paste can pass it as the destination;
            // ownership stays with this wrapper.
            return range;
        }
        //-----------------------------
    }
    //*****************************************************************************
    // page setup
    public class PageSetup : DisposableBase
    {
        Type typePageSetup = null;
        /// <summary>
        /// The sheet's PageSetup COM object, read once. The wrapper itself belongs to the Worksheet
        /// that built it.
        /// </summary>
        object pageSetup = null;
        //-----------------------------
        public PageSetup(Type typeWorksheet, object worksheet)
        {
            pageSetup = typeWorksheet.InvokeMember("PageSetup",
             BindingFlags.GetProperty, null, worksheet, null);
            typePageSetup = pageSetup.GetType();

        }
        //=============================
        protected override void Dispose(bool disposing)
        {
            if (!disposed)
            {
                if (disposing)
                {
                    Release();
                }
                disposed = true;
            }
        }
        //-----------------------------
        public int FirstPageNumber
        {
            set
            {
                if (typePageSetup == null || pageSetup == null)
                {
                    return;
                }
                object[] paramArray = { value };
                // Write-only. The number is passed unchanged as a property put and becomes the
                // number of the first printed page, so 5 makes the pages print as 5, 6, 7.
                typePageSetup.InvokeMember("FirstPageNumber",
                 BindingFlags.PutDispProperty, null, pageSetup, paramArray);
            }
        }

        //-----------------------------
        public string LeftHeader
        {
            get
            {
                if (typePageSetup == null || pageSetup == null)
                {
                    return "";
                }
                // Header text is read as an object and converted with ToString, so a null from
                // Excel becomes the empty string, the same value returned when no page setup is
                // bound.
                object obj = typePageSetup.InvokeMember("LeftHeader",
            BindingFlags.GetProperty, null, pageSetup, null);
                if (obj == null)
                {
                    return "";
                }
                else
                {
                    return obj.ToString();
                }
            }
            set
            {
                if (typePageSetup == null || pageSetup == null)
                {
                    return;
                }
                object[] paramArray = { value };
                // Header and footer texts are stored exactly as given, so Excel formatting codes
                // inside them, such as &P for the page number, are kept.
                typePageSetup.InvokeMember("LeftHeader",
                 BindingFlags.PutDispProperty, null, pageSetup, paramArray);
            }
        }
        //-----------------------------
        public string CenterHeader
        {
            get
            {
                if (typePageSetup == null || pageSetup == null)
                {
                    return "";
                }
                // Same read and null handling as LeftHeader, for the middle section of the header.
                object obj = typePageSetup.InvokeMember("CenterHeader",
            BindingFlags.GetProperty, null, pageSetup, null);
                if (obj == null)
                {
                    return "";
                }
                else
                {
                    return obj.ToString();
                }
            }
            set
            {
                if (typePageSetup == null || pageSetup == null)
                {
                    return;
                }
                object[] paramArray = { value };
                typePageSetup.InvokeMember("CenterHeader",
                 BindingFlags.PutDispProperty, null, pageSetup, paramArray);
            }
        }
        //-----------------------------
        public string RightHeader
        {
            get
            {
                if (typePageSetup == null || pageSetup == null)
                {
                    return "";
                }
                // Same read and null handling as LeftHeader, for the right section of the header.
                object obj = typePageSetup.InvokeMember("RightHeader",
            BindingFlags.GetProperty, null, pageSetup, null);
                if (obj == null)
                {
                    return "";
                }
                else
                {
                    return obj.ToString();
                }
            }
            set
            {
                if (typePageSetup == null || pageSetup == null)
                {
                    return;
                }
                object[] paramArray = { value };
                typePageSetup.InvokeMember("RightHeader",
                 BindingFlags.PutDispProperty, null, pageSetup, paramArray);
            }
        }
        //-----------------------------
        public string LeftFooter
        {
            get
            {
                if (typePageSetup == null || pageSetup == null)
                {
                    return "";
                }
                // Footers follow the header rules: they are read through ToString with null mapped
                // to the empty string and written back unchanged.
                object obj = typePageSetup.InvokeMember("LeftFooter",
            BindingFlags.GetProperty, null, pageSetup, null);
                if (obj == null)
                {
                    return "";
                }
                else
                {
                    return obj.ToString();
                }
            }
            set
            {
                if (typePageSetup == null || pageSetup == null)
                {
                    return;
                }
                object[] paramArray = { value };
                typePageSetup.InvokeMember("LeftFooter",
                 BindingFlags.PutDispProperty, null, pageSetup, paramArray);
            }
        }
        //-----------------------------
        public string CenterFooter
        {
            get
            {
                if (typePageSetup == null || pageSetup == null)
                {
                    return "";
                }
                // Middle footer section, read and written in the same way as the headers.
                object obj = typePageSetup.InvokeMember("CenterFooter",
            BindingFlags.GetProperty, null, pageSetup, null);
                if (obj == null)
                {
                    return "";
                }
                else
                {
                    return obj.ToString();
                }
            }
            set
            {
                if (typePageSetup == null || pageSetup == null)
                {
                    return;
                }
                object[] paramArray = { value };
                typePageSetup.InvokeMember("CenterFooter",
                 BindingFlags.PutDispProperty, null, pageSetup, paramArray);
            }
        }
        //-----------------------------
        public string RightFooter
        {
            get
            {
                if (typePageSetup == null || pageSetup == null)
                {
                    return "";
                }
                // Right footer section, read and written in the same way as the headers.
                object obj = typePageSetup.InvokeMember("RightFooter",
            BindingFlags.GetProperty, null, pageSetup, null);
                if (obj == null)
                {
                    return "";
                }
                else
                {
                    return obj.ToString();
                }
            }
            set
            {
                if (typePageSetup == null || pageSetup == null)
                {
                    return;
                }
                object[] paramArray = { value };
                typePageSetup.InvokeMember("RightFooter",
                 BindingFlags.PutDispProperty, null, pageSetup, paramArray);
            }
        }

        //-----------------------------
        public void Release()
        {
            if (pageSetup != null)
            {
                int refCount = 0;
                try
                {
                    // Frees the page setup under the zero-count rule. Worksheet.Release calls this
                    // before releasing the sheet.
                    refCount = Marshal.ReleaseComObject(pageSetup);
                }
                catch 
                { 
                }
                if (refCount <= 0)
                {
                    pageSetup = null;
                }
            }
        }
        //-----------------------------

    }
    //*****************************************************************************
    // name
    public class Names : DisposableBase
    {
        Type typeNames = null;
        /// <summary>
        /// The workbook's Names collection of defined names, read once in the constructor.
        /// </summary>
        object names = null;
        /// <summary>
        /// Name wrappers from Item are recorded here and freed by Release before the collection.
        /// </summary>
        List<Name> nameArray = null;

        //-----------------------------
        public Names(Type typeWorkbook, object workbook)
        {
            names = typeWorkbook.InvokeMember("Names",
                BindingFlags.GetProperty, null, workbook, null);
            typeNames = names.GetType();
            nameArray = new List<Name>();
        }
        //=============================
        protected override void Dispose(bool disposing)
        {
            if (!disposed)
            {
                if (disposing)
                {
                    Release();
                }
                disposed = true;
            }
        }
        //-----------------------------
        public int Count
        {
            get
            {
                if (typeNames == null || names == null)
                {
                    return 0;
                }
                // The live count of defined names is read from Excel on every access.
                return (int)typeNames.InvokeMember("Count",
                    BindingFlags.GetProperty, null, names, null);
            }
        }
        //-----------------------------
        public void Release()
        {
            // Recorded names are released first, then the list is nulled so a repeated call skips
            // them.
            if (nameArray != null)
            {
                foreach (Name name in nameArray)
                {
                    name.Release();
                }
                nameArray = null;
            }
            if (names != null)
            {
                int refCount = 0;
                try
                {
                    refCount = Marshal.ReleaseComObject(names);
                }
                catch 
                { 
                }
                if (refCount <= 0)
                {
                    names = null;
                }
            }

        }

        //-----------------------------
        // Names - Microsoft.Office.Interop.Excel.Names- Item
        public Name Item(int index)
        {
            if (typeNames == null || names == null)
            {
                return null;
            }
            // Excel numbers defined names from 1. Each call wraps a fresh reference and records
            // it, so fetching the same index twice yields two entries.
            Name name = new Name(typeNames, names, index);
            nameArray.Add(name);
            return name;
        }

        //-----------------------------
    }

    //*****************************************************************************
    public class Name : DisposableBase
    {
        Type typeName = null;
        object name = null;

        //-----------------------------
        public Name(Type typeNames, object names, int index)
        {
            object[] paramArray = { index };
            // Names.Item is invoked as a method with the index as its only positional argument.
            name = typeNames.InvokeMember("Item",
              BindingFlags.InvokeMethod, null, names, paramArray);
            typeName = name.GetType();
        }

        //=============================
        protected override void Dispose(bool disposing)
        {
            if (!disposed)
            {
                if (disposing)
                {
                    Release();
                }
                disposed = true;
            }
        }

        //-----------------------------
        // name - Value
        public string Value
        {
            get
            {
                if (typeName == null || name == null)
                {
                    return "";
                }
                // The defined name's formula text is cast to string, for example =Sheet1!$A$1 in
                // A1 notation.
                return (string)typeName.InvokeMember("Value",
                 BindingFlags.GetProperty, null, name, null);
            }
            set
            {
                if (typeName == null || name == null)
                {
                    return;
                }
                object[] paramArray = { value };
                typeName.InvokeMember("Value",
                 BindingFlags.PutDispProperty, null, name, paramArray);
            }
        }

        //-----------------------------
        // name - Name
        public string NameValue
        {
            get
            {
                if (typeName == null || name == null)
                {
                    return "";
                }
                // Reads Excel's Name property, the defined name itself. C# does not allow a member
                // to share its enclosing type's name, so here it is exposed as NameValue.
                return (string)typeName.InvokeMember("Name",
                 BindingFlags.GetProperty, null, name, null);
            }
            set
            {
                if (typeName == null || name == null)
                {
                    return;
                }
                object[] paramArray = { value };
                typeName.InvokeMember("Name",
                 BindingFlags.PutDispProperty, null, name, paramArray);
            }
        }

        //-----------------------------
        // name - RefersToR1C1
        public string RefersToR1C1
        {
            get
            {
                if (typeName == null || name == null)
                {
                    return "";
                }
                // The same reference in R1C1 notation, so a reference to cell B3 on Sheet1 reads
                // as =Sheet1!R3C2.
                return (string)typeName.InvokeMember("RefersToR1C1",
                 BindingFlags.GetProperty, null, name, null);
            }
            set
            {
                if (typeName == null || name == null)
                {
                    return;
                }
                object[] paramArray = { value };
                // Unlike the Value and NameValue setters, this one swallows any COM error, so a
                // rejected reference gives the caller no signal.
                try
                {
                    typeName.InvokeMember("RefersToR1C1",
                      BindingFlags.PutDispProperty, null, name, paramArray);
                }
                catch 
                { 
                }
            }
        }

        //-----------------------------
        public void Release()
        {
            if (name != null)
            {
                int refCount = 0;
                try
                {
                    // The name's reference is cleared once the wrapper count reaches zero, the
                    // same rule as every other Release.
                    refCount = Marshal.ReleaseComObject(name);
                }
                catch 
                { 
                }
                if (refCount <= 0)
                {
                    name = null;
                }
            }
        }

        //-----------------------------
        // Name - Microsoft.Office.Interop.Excel.Name - Delete()
        public void Delete()
        {
            if (typeName == null || name == null)
            {
                return;
            }
            // Removes the defined name from the workbook and swallows any error. The held
            // reference is still freed only by Release.
            try
            {
                typeName.InvokeMember("Delete",
                   BindingFlags.InvokeMethod, null, name, null);
            }
            catch 
            { 
            }
        }

        //-----------------------------
    }
    //*****************************************************************************
    // chartObjects
    public class ChartObjects : DisposableBase
    {
        Type typeChartObjects = null;
        object chartObjects = null;
        //-----------------------------
        public ChartObjects(Type typeWorksheet, object worksheet)
        {
            // ChartObjects is invoked as a method with no arguments, which returns the sheet's
            // whole chart collection.
            chartObjects = typeWorksheet.InvokeMember("ChartObjects",
             BindingFlags.InvokeMethod, null, worksheet, null);
            typeChartObjects = chartObjects.GetType();

        }
        //=============================
        protected override void Dispose(bool disposing)
        {
            if (!disposed)
            {
                if (disposing)
                {
                    Release();
                }
                disposed = true;
            }
        }
        //-----------------------------
        public void Release()
        {
            if (chartObjects != null)
            {
                int refCount = 0;
                try
                {
                    // The chart collection is released under the zero-count rule. Because no
                    // worksheet records this wrapper, this call or Dispose must come from whoever
                    // asked for it.
                    refCount = Marshal.ReleaseComObject(chartObjects);
                }
                catch 
                { 
                }
                if (refCount <= 0)
                {
                    chartObjects = null;
                }
            }
        }
        //-----------------------------

        public int Count
        {
            get
            {
                if (typeChartObjects == null || chartObjects == null)
                {
                    return 0;
                }
                // The live number of charts on the sheet is read from Excel on every access; 0
                // comes back after Release.
                return (int)typeChartObjects.InvokeMember("Count",
                    BindingFlags.GetProperty, null, chartObjects, null);
            }
        }
        //-----------------------------
    }
    //*****************************************************************************
}
