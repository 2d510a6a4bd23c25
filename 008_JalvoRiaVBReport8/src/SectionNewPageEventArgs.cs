using System;

namespace JalvoRia.VBReport8
{
	/// <summary>
	/// SectionNewPageイベントの引数
	/// </summary>
	public partial class SectionNewPageEventArgs : EventArgs
	{
		/// <summary>
		/// ページ番号
		/// </summary>
		private readonly int pageNo;

		/// <summary>
		/// ヘッダー
		/// </summary>
		private SectionHeader header;

		/// <summary>
		/// シート名
		/// </summary>
		private readonly string sheetName = "";

		/// <summary>
		/// コンストラクタ
		/// </summary>
		/// <param name="sheetName">シート名</param>
		/// <param name="pageNo">ページ番号</param>
		/// <param name="header">ヘッダー</param>
		public SectionNewPageEventArgs(string sheetName, int pageNo, SectionHeader header)
		{
			// Values are fixed at construction and exposed read-only, so handlers see the sheet,
			// page number and header as they were when the event was raised.
			this.sheetName = sheetName;
			this.pageNo = pageNo;
			// The header is kept as the same reference that was passed in, so handlers that change
			// it act on the caller's object.
			this.header = header;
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
		/// ヘッダー
		/// </summary>
		public SectionHeader Header
		{
			get
			{
				return this.header;
			}
		}
	}
}
