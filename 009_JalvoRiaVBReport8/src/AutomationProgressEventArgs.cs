/*
 * Carries progress data for a sheet-by-sheet operation: the kind of progress, the current sheet
 * count and the total, all fixed at construction, plus a Stop flag that handlers can overwrite.
 */
namespace JalvoRia.VBReport8
{
    using System;
    /// <summary>
    /// OLEServerがWorkbook中のシートを処理しているとき発生するイベント。
    /// </summary>
	public class AutomationProgressEventArgs : EventArgs
	{
        /// <summary>
        /// Type
        /// </summary>
        private readonly ProgressType progressType;
        /// <summary>
        /// Current sheet number and total sheet count, stored as given with no check that count
        /// lies between zero and total.
        /// </summary>
        private readonly int count;
        private readonly int total;
        /// <summary>
        /// 処理を中止するかどうか
        /// </summary>
        private bool stop;

        /// <summary>
        /// constructor.
        /// </summary>
        /// <param name="progressType">進捗状況の内容</param>
        /// <param name="count">現在のシート数</param>
        /// <param name="total">シート総数</param>
        /// <param name="stop">処理を中止するかどうかを指定します。</param>
        public AutomationProgressEventArgs(ProgressType progressType, int count, int total, bool stop)
        {
            this.progressType = progressType;
            this.count = count;
            this.total = total;
            this.stop = stop;
        }

        public ProgressType Type
        {
            get { return this.progressType; }
        }

        /// <summary>
        /// Returns the same field as Type.
        /// </summary>
        public ProgressType _Type
        {
            get { return this.progressType; }
        }

        public int Count
        {
            get { return this.count; }
        }

        public int Total
        {
            get { return this.total; }
        }

        /// <summary>
        /// Only member with a setter, so a handler can change the stop request it was handed.
        /// </summary>
        public bool Stop
        {
            get { return this.stop; }
            set { this.stop = value; }
        }
    }
}
