using System;

namespace JalvoRia.VBReport8
{
	/// <summary>
	/// SectionEndPageイベントの引数
	/// </summary>
	public partial class SectionEndPageEventArgs : EventArgs
	{
		/// <summary>
		/// ページ番号
		/// </summary>
		private readonly int pageNo;

		/// <summary>
		/// フッター
		/// </summary>
		private SectionFooter footer;

		/// <summary>
		/// シート名
		/// </summary>
		private readonly string sheetName = "";

		/// <summary>
		/// コンストラクタ
		/// </summary>
		/// <param name="sheetName">シート名</param>
		/// <param name="pageNo">ページ番号</param>
		/// <param name="footer">フッター</param>
		public SectionEndPageEventArgs(string sheetName, int pageNo, SectionFooter footer)
		{
			// Values are fixed at construction and exposed read-only, so handlers see the sheet,
			// page number and footer as they were when the event was raised.
			this.sheetName = sheetName;
			this.pageNo = pageNo;
			// The footer is kept as the same reference that was passed in, so handlers that change
			// it act on the caller's object.
			this.footer = footer;
		}

		/// <summary>
		/// シート名
		/// </summary>
		public string SheetName
		{
			get
			{
				return this.sheetName;
			}
		}

		/// <summary>
		/// ページ番号
		/// </summary>
		public int PageNo
		{
			get
			{
				return this.pageNo;
			}
		}

		/// <summary>
		/// フッター
		/// </summary>
		public SectionFooter Footer
		{
			get
			{
				return this.footer;
			}
		}
	}
}
