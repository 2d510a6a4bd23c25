/*
 * Wraps one chart object on a worksheet, fetched by index through the worksheet's ChartObjects
 * method, and reads its properties by late-bound reflection. Name, position and size come straight
 * from COM properties. TopLeftCell and BottomRightCell read the cell under each corner and turn
 * its 1-based column and row into a 0-based Point. The Chart property builds a Chart wrapper that
 * is kept so Release can free it, and through it its chart area, before the chart object's own COM
 * reference. After release every getter returns an empty string, zero or an empty Point.
 */
using System;
using System.Drawing;
using System.Runtime.InteropServices;
using System.Reflection;

namespace JalvoRia.VBReport8
{
    /// <summary>
    /// ChartObject クラス
    /// </summary>
    public class ChartObject : DisposableBase
    {
        private Type typeChartObject;
        private Object chartObject;
        private Chart chart;
        /// <summary>
        /// コンストラクタ
        /// </summary>
        /// <param name="typeWorksheet"></param>
        /// <param name="worksheet"></param>
        /// <param name="index"></param>
        public ChartObject(Type typeWorksheet, Object worksheet, int index)
        {
            // The index is passed unchanged to the COM ChartObjects call, so its base and range
            // are whatever that method accepts; an invalid index surfaces as the exception
            // InvokeMember raises.
            Object[] args = { index };
            // Get ChartObject on Worksheet
            chartObject = typeWorksheet.InvokeMember("ChartObjects", BindingFlags.InvokeMethod, null, worksheet, args);
            // Get its type to access its properties.
            typeChartObject = chartObject.GetType();
        }

        protected override void Dispose(bool disposing)
        {
            if (!this.disposed)
            {
                if (disposing)
                {
                    Release();
                }
                disposed = true;
            }
        }

        /// <summary>
        /// COMオブジェクトの破棄
        /// </summary>
        public void Release()
        {
            // Releases the Chart wrapper first, which in turn releases its chart area, so inner
            // COM objects are freed before their parent.
            if (chart != null)
            {
                chart.Release();
                chart = null;
            }
            if (chartObject != null)
            {
                // Remains 0 if ReleaseComObject throws, which clears the field; a positive count
                // keeps it for a further Release.
                Int32 refCount = 0;
                try { refCount = System.Runtime.InteropServices.Marshal.ReleaseComObject(chartObject); }
                catch { }
                if (refCount <= 0) { chartObject = null; }
            }
        }

        /// <summary>
        /// Chart
        /// </summary>
        public Chart Chart
        {
            get
            {
                if (typeChartObject == null || chartObject == null)
                {
                    return null;
                }
                // A new wrapper is made on every read and stored for Release.
                chart = new Chart(typeChartObject, chartObject);
                return chart;
            }
        }

        /// <summary>
        /// Name
        /// </summary>
        public String Name
        {
            get
            {
                if (typeChartObject == null || chartObject == null)
                {
                    return "";
                }
                return (String)typeChartObject.InvokeMember("Name", BindingFlags.GetProperty, null, chartObject, null);
            }
        }

        /// <summary>
        /// Top
        /// </summary>
        public double Top
        {
            get
            {
                if (typeChartObject == null || chartObject == null)
                {
                    return 0;
                }
                // The unboxing cast requires the COM property to return a double.
                return (double)typeChartObject.InvokeMember("Top", BindingFlags.GetProperty, null, chartObject, null);
            }
        }

        /// <summary>
        /// Left
        /// </summary>
        public double Left
        {
            get
            {
                if (typeChartObject == null || chartObject == null)
                {
                    return 0;
                }
                return (double)typeChartObject.InvokeMember("Left", BindingFlags.GetProperty, null, chartObject, null);
            }
        }

        /// <summary>
        /// Width
        /// </summary>
        public double Width
        {
            get
            {
                if (typeChartObject == null || chartObject == null)
                {
                    return 0;
                }
                // Like Top, returns 0 when released, which cannot be told apart from a real zero.
                return (double)typeChartObject.InvokeMember("Width", BindingFlags.GetProperty, null, chartObject, null);
            }
        }
        /// <summary>
        /// Height
        /// </summary>
        public double Height
        {
            get
            {
                if (typeChartObject == null || chartObject == null)
                {
                    return 0;
                }
                return (double)typeChartObject.InvokeMember("Height", BindingFlags.GetProperty, null, chartObject, null);
            }
        }

        /// <summary>
        /// Start Cell Location
        /// </summary>
        public Point TopLeftCell
        {
            get
            {
                if (typeChartObject == null || chartObject == null)
                {
                    // A released object yields (0, 0), the same Point as a chart whose corner sits
                    // in the first column and row.
                    return new Point();
                }
                object cell = typeChartObject.InvokeMember("TopLeftCell", BindingFlags.GetProperty, null, chartObject, null);
                Type cellType = cell.GetType();
                object column = cellType.InvokeMember("Column", BindingFlags.GetProperty, null, cell, null);
                object row = cellType.InvokeMember("Row", BindingFlags.GetProperty, null, cell, null);
                // Shifts from 1-based to 0-based: a corner in column 3, row 5 gives Point(2, 4),
                // with X as column and Y as row.
                int x = (int)column - 1;
                int y = (int)row - 1;
                return new Point(x, y);
            }
        }

        /// <summary>
        /// End Cell Location
        /// </summary>
        public Point BottomRightCell
        {
            get
            {
                if (typeChartObject == null || chartObject == null)
                {
                    return new Point();
                }
                object cell = typeChartObject.InvokeMember("BottomRightCell", BindingFlags.GetProperty, null, chartObject, null);
                Type cellType = cell.GetType();
                object column = cellType.InvokeMember("Column", BindingFlags.GetProperty, null, cell, null);
                object row = cellType.InvokeMember("Row", BindingFlags.GetProperty, null, cell, null);
                // Same conversion as TopLeftCell, applied to the cell under the bottom-right
                // corner; for example column 8, row 20 gives Point(7, 19).
                int x = (int)column - 1;
                int y = (int)row - 1;
                return new Point(x, y);
            }
        }
    }
}
