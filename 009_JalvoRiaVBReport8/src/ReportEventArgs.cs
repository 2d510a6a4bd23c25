/*
 * Defines the argument objects for the report's error and progress events. Error arguments carry
 * only an ErrorNo that is fixed at construction. Progress arguments carry the stage, the page
 * being printed, the total page count and a Stop flag.
 */
using System;

namespace JalvoRia.VBReport8
{
	/// <summary>
	/// イベントクラスの定義。
	/// </summary>
    public class ReportErrorEventArgs : EventArgs
    {
        private readonly ErrorNo errorNo;

		/// <summary>
        /// ErrorEvent用イベント引数。
		/// </summary>
        /// <param name="errorNo">エラー番号</param>
        public ReportErrorEventArgs(ErrorNo errorNo)
        {
            this.errorNo = errorNo;
        }

		/// <summary>
        /// エラー番号
		/// </summary>
        public ErrorNo ErrorNo
        {
            get { return errorNo; }
        }
    }

	/// <summary>
    /// ProgressEvent用イベント引数。
	/// </summary>
    public class ReportProgressEventArgs : EventArgs
    {
        private readonly ProgressType progressType;
        private readonly int count;
        private readonly int total;
        /// <summary>
        /// stop is the only writable field: a handler can set Stop, and the code that raised the
        /// event can read it back from the same object afterwards.
        /// </summary>
        private bool stop;

		/// <summary>
        /// ProgressEvent用イベント引数。
		/// </summary>
        /// <param name="progressType">PublishningProgress.Start,PublishningProgress.Progress,PublishningProgress.End のいずれかが返る。</param>
		/// <param name="count">印刷中のページ数</param>
		/// <param name="total">総印刷ページ数</param>
        /// <param name="stop">中断の場合はtrue</param>
        public ReportProgressEventArgs(ProgressType progressType, int count, int total, bool stop)
		{
            this.progressType = progressType;
			this.count = count; 
			this.total = total;
            this.stop = stop;
		}

		/// <summary>
        /// 現在印刷の状態を返す。値はPublishningProgress.Start,PublishningProgress.Progress,PublishningProgress.Endの3つ。
		/// </summary>
        public ProgressType Type
        {
            get { return progressType; }
        }

        public ProgressType _Type
        {
            // _Type returns the same value as Type.
            get { return progressType; }
        }

        public int Count
        {
			get { return count; }
		}

		/// <summary>
        /// 印刷総ページ数
		/// </summary>
        public int Total
        {
			get { return total; }
        }

        /// <summary>
        /// 中断
        /// </summary>
        public bool Stop
        {
            get { return stop; }
            set { stop = value; }
        }
    }
}
