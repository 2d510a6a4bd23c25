/*
 * Wraps a late-bound COM chart read from a chart object's Chart property and reaches its members
 * through reflection. Name and Export call into the COM object. ChartArea builds a ChartArea
 * wrapper that this class keeps so Release can free it before releasing the chart itself. Once the
 * chart reference is cleared, every member returns an empty name, false or null instead of calling
 * COM.
 */
using System;
using System.Runtime.InteropServices;
using System.Reflection;

namespace JalvoRia.VBReport8
{
    /// <summary>
    /// Chart クラス
    /// </summary>
    public class Chart : DisposableBase
    {
        private Type typeChart;
        private Object chart;
        private ChartArea chartArea;

        /// <summary>
        /// コンストラクタ
        /// </summary>
        /// <param name="typeChartObjects"></param>
        /// <param name="chartObjects"></param>
        public Chart(Type typeChartObjects, Object chartObjects)
        {
            // Get Chart of ChartObject
            chart = typeChartObjects.InvokeMember("Chart", BindingFlags.GetProperty, null, chartObjects, null);
            // Get its type to access its properties.
            typeChart = chart.GetType();
        }

        /// <summary>
        /// Releases the COM objects only on an explicit dispose, and the disposed flag makes later
        /// calls do nothing.
        /// </summary>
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
            if (chartArea != null)
            {
                chartArea.Release();
                chartArea = null;
            }
            if (chart != null)
            {
                // Stays 0 if ReleaseComObject throws, so a failed release still clears the field;
                // a positive count keeps the reference so a later Release can decrement it again.
                Int32 refCount = 0;
                try { refCount = System.Runtime.InteropServices.Marshal.ReleaseComObject(chart); }
                catch { }
                if (refCount <= 0) { chart = null; }
            }
        }

        /// <summary>
        /// Name
        /// </summary>
        public String Name
        {
            get
            {
                if (typeChart == null || chart == null)
                {
                    return "";
                }
                return (String)typeChart.InvokeMember("Name", BindingFlags.GetProperty, null, chart, null);
            }
        }

        /// <summary>
        /// チャートを出力
        /// </summary>
        /// <param name="fileName">出力ファイル名</param>
        /// <param name="fileType">出力形式</param>
        /// <param name="isDisplay">Export() から戻った直後にチャートを表示するかどうか</param>
        /// <returns>出力に成功したかどうか</returns>
        public bool Export(string fileName, string fileType, bool isDisplay)
        {
            if (typeChart == null || chart == null)
            {
                return false;
            }
            Object[] args = { fileName, fileType, isDisplay };
            Object ret;
            try { ret = typeChart.InvokeMember("Export", BindingFlags.InvokeMethod, null, chart, args); }
            catch { return false; }
            // Unboxes the COM return value as bool; a failed invocation has already returned false
            // above.
            return (bool)ret;

        }

        /// <summary>
        /// ChartArea
        /// </summary>
        public ChartArea ChartArea
        {
            get
            {
                if (typeChart == null || chart == null)
                {
                    return null;
                }
                // Each read creates a new wrapper and stores it in the field that Release frees
                // first.
                chartArea = new ChartArea(typeChart, chart);
                return chartArea;
            }
        }


    }
}
