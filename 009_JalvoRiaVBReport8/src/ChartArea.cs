/*
 * Wraps the COM chart area read from a chart's ChartArea property and invokes its Copy method
 * through reflection, which places the area on the clipboard. Release decrements the COM
 * reference, after which Copy does nothing.
 */
using System;
using System.Runtime.InteropServices;
using System.Reflection;

namespace JalvoRia.VBReport8
{
    /// <summary>
    /// ChartArea クラス
    /// </summary>
    public class ChartArea : DisposableBase
    {
        private Type typeChartArea;
        private Object chartArea;
        /// <summary>
        /// コンストラクタ
        /// </summary>
        /// <param name="typeChart"></param>
        /// <param name="Chart"></param>
        public ChartArea(Type typeChart, Object Chart)
        {
            //Get ChartArea of Chart
            chartArea = typeChart.InvokeMember("ChartArea", BindingFlags.GetProperty, null, Chart, null);
            //Get its type to access its properties.
            typeChartArea = chartArea.GetType();
        }

        /// <summary>
        /// Frees the COM reference only when disposing explicitly, and at most once.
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
                // Left at 0 when the release throws, so the field is cleared; a positive count
                // keeps the reference for another Release.
                Int32 refCount = 0;
                try { refCount = System.Runtime.InteropServices.Marshal.ReleaseComObject(chartArea); }
                catch { }
                if (refCount <= 0) { chartArea = null; }
            }
        }

        /// <summary>
        /// 現在のチャートエリアをクリップボードにコピーする
        /// </summary>
        public void Copy()
        {
            if (typeChartArea == null || chartArea == null)
            {
                return;
            }
            // Any exception from the COM call propagates to the caller.
            typeChartArea.InvokeMember("Copy", BindingFlags.InvokeMethod, null, chartArea, null);
        }

    }
}
