namespace JalvoRia.VBReport8
{
	/// <summary>
	/// 帳票の 1 シートの出力情報 (Document.ReportInfo の要素)
	/// </summary>
	public class ReportInfo
	{
		/// <summary>シートを持つブック (空の時は Document.Save で作ります)</summary>
		public string fileName = "";
		/// <summary>ブックの中のシート名</summary>
		public string sheetName = "";
		/// <summary>このシートから出力するページ数</summary>
		public int realPageCount;
		/// <summary>出力するシートのページの範囲 ("1,3,5,15-" の形)</summary>
		public string pageInfo = "1-";
	}
}
