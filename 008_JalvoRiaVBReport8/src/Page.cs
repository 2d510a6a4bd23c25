namespace JalvoRia.VBReport8
{
	/// <summary>
	/// Pageプロパティのクラスです
	/// </summary>
	public class Page
	{
		#region メンバ変数

		/// <summary>
		/// 親コンポーネントへの参照
		/// </summary>
		private CellReport parentComponent;

		/// <summary>
		/// Attrプロパティのクラスへの参照
		/// </summary>
		private PageAttr pageAttr;

		#endregion

		#region コンストラクタ
		/// <summary>
		/// コンストラクタ
		/// </summary>
		/// <param name="parent">親コンポーネント</param>
		public Page(CellReport parent)
		{
			// Attr is created once and shares this parent.
			this.parentComponent = parent;

			this.pageAttr = new PageAttr(this.parentComponent);
		}
		#endregion

		#region プロパティ
		/// <summary>
		/// TotalCountプロパティ
		/// </summary>
		public int TotalCount
		{
			get
			{
				// The total is asked of the parent on every read, so it follows pages added since
				// the last read.
				return this.parentComponent.GetTotalPage();
			}
		}

		/// <summary>
		/// Nameプロパティ
		/// </summary>
		public string Name
		{
			set
			{
				this.parentComponent.SetPageName(value);
			}
		}

		/// <summary>
		/// Attrプロパティ
		/// </summary>
		public PageAttr Attr
		{
			get
			{
				return this.pageAttr;
			}
		}

		/// <summary>
		/// VarNamesプロパティ
		/// </summary>
		public CellPositionCollection VarNames
		{
			get
			{
				return this.parentComponent.PageVarNames();
			}
		}
		#endregion

		#region メソッド

		/// <summary>
		/// Startメソッド
		/// </summary>
		public void Start()
		{
			this.parentComponent.PageStart();
		}

		/// <summary>
		/// Startメソッド
		/// </summary>
		/// <param name="sheetName">シート名</param>
		/// <param name="pageInfo">出力ファイルの識別番号（任意）</param>
		public void Start(string sheetName, string pageInfo)
		{
			this.parentComponent.PageStart(sheetName, pageInfo);
		}

		/// <summary>
		/// Repeatメソッド
		/// </summary>
		/// <param name="rowNo">行方向での繰り返し位置番号</param>
		public void Repeat(int rowNo)
		{
			// Passing -1 as the count means the number of repeats is not limited.
			this.parentComponent.PageRepeat(rowNo, -1);
		}

		/// <summary>
		/// Repeatメソッド
		/// </summary>
		/// <param name="rowNo">行方向での繰り返し位置番号</param>
		/// <param name="count">繰り返し回数（-1指定で繰り返し回数を制限しない）</param>
		public void Repeat(int rowNo, int count)
		{
			this.parentComponent.PageRepeat(rowNo, count);
		}

		/// <summary>
		/// _Repeatメソッド
		/// </summary>
		/// <param name="rowNo">行方向での繰り返し位置番号</param>
		public void _Repeat(int rowNo)
		{
			// _Repeat and _End are plain aliases of Repeat and End and behave exactly the same.
			this.Repeat(rowNo);
		}

		/// <summary>
		/// _Repeatメソッド
		/// </summary>
		/// <param name="rowNo">行方向での繰り返し位置番号</param>
		/// <param name="count">繰り返し回数（-1指定で繰り返し回数を制限しない）</param>
		public void _Repeat(int rowNo, int count)
		{
			this.Repeat(rowNo, count);
		}

		/// <summary>
		/// Nextメソッド
		/// </summary>
		public void Next()
		{
			// With no argument Next passes true, so a page break is made; SectionDetail.Next
			// without an argument passes false.
			this.parentComponent.PageNext(true);
		}

		/// <summary>
		/// Nextメソッド
		/// </summary>
		/// <param name="pageBreak">改ページ</param>
		public void Next(bool pageBreak)
		{
			this.parentComponent.PageNext(pageBreak);
		}

		/// <summary>
		/// Endメソッド
		/// </summary>
		public void End()
		{
			this.parentComponent.PageEnd();
		}

		/// <summary>
		/// Endメソッド
		/// </summary>
		public void _End()
		{
			this.End();
		}

		#endregion
	}
}
