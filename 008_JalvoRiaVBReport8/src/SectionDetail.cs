namespace JalvoRia.VBReport8
{
	/// <summary>
	/// SectionDetailプロパティのクラスです
	/// </summary>
	public class SectionDetail
	{
		/// <summary>
		/// 親コンポーネントへの参照
		/// </summary>
		private CellReport parentComponent;

		/// <summary>
		/// コンストラクタ
		/// </summary>
		/// <param name="parent">親コンポーネント</param>
		public SectionDetail(CellReport parent)
		{
			// SectionDetail holds no state of its own; every member forwards to the parent's
			// detail methods.
			this.parentComponent = parent;
		}

		#region メソッド

		/// <summary>
		/// Startメソッド
		/// </summary>
		public void Start()
		{
			this.parentComponent.DetailStart();
		}

		/// <summary>
		/// Cellメソッド
		/// </summary>
		/// <param name="cell">出力するセル位置の絶対アドレス("A1"など)</param>
		public Cell Cell(string cell)
		{
			// Cell and Pos return the Cell object the parent gives for a detail position; later
			// property calls on it apply to that position.
			return this.parentComponent.DetailCell(cell);
		}

		/// <summary>
		/// Posメソッド
		/// </summary>
		/// <param name="sx">出力するセル位置の列位置</param>
		/// <param name="sy">出力するセル位置の行位置</param>
		public Cell Pos(int sx, int sy)
		{
			return this.parentComponent.DetailPos(sx, sy);
		}

		/// <summary>
		/// Nextメソッド
		/// </summary>
		public void Next()
		{
			// With no argument Next passes false, so no page break is made; Page.Next without an
			// argument passes true instead.
			this.parentComponent.DetailNext(false);
		}

		/// <summary>
		/// Nextメソッド
		/// </summary>
		/// <param name="breakPage">改ページ</param>
		public void Next(bool breakPage)
		{
			this.parentComponent.DetailNext(breakPage);
		}
		#endregion
	}
}
