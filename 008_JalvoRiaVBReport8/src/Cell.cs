/*
 * Exposes one cell of a CellReport as properties and methods that each forward to the parent's
 * CoreComponent and then pass CoreComponent.ErrorNo to the parent's SetError, so the parent's
 * error state follows the latest core call. Value and size reads go straight to the core, and only
 * the AttrNo getter also records an error. Copy and Paste first check the parent's IsSectionStart;
 * while it is set, they record SectionCopyError and skip the core. The Attr and Drawing objects
 * are built once here on the same parent, so all three share its core state.
 */
using System;

namespace JalvoRia.VBReport8
{
	/// <summary>
	/// Cellプロパティのクラスです
	/// </summary>
	public class Cell
	{
		#region メンバ変数

		/// <summary>
		/// 親コンポーネントへの参照
		/// </summary>
		private CellReport parentComponent;

		/// <summary>
		/// Attrプロパティのクラスへの参照
		/// </summary>
		private CellAttr cellAttr;

		/// <summary>
		/// Drawingプロパティのクラスへの参照
		/// </summary>
		private Drawing drawing;
		#endregion

		#region コンストラクタ
		/// <summary>
		/// コンストラクタ
		/// </summary>
		/// <param name="parent">親コンポーネント</param>
		public Cell(CellReport parent)
		{
			// The parent is stored before the helpers are built because CellAttr and Drawing
			// receive this same reference, and every later call goes through its CoreComponent.
			this.parentComponent = parent;
			this.cellAttr = new CellAttr(this.parentComponent);
			this.drawing = new Drawing(this.parentComponent);
		}
		#endregion

		#region プロパティ
		/// <summary>
		/// Attrプロパティ
		/// </summary>
		public CellAttr Attr
		{
			get
			{
				return this.cellAttr;
			}
		}

		/// <summary>
		/// Drawingプロパティ
		/// </summary>
		public Drawing Drawing
		{
			get
			{
				return this.drawing;
			}
		}

		/// <summary>
		/// ColWidthプロパティ
		/// </summary>
		public double ColWidth
		{
			set
			{
				this.parentComponent.CoreComponent.ColWidth = value;

				// ErrorNo is read straight after the write, so the parent records the result of
				// this assignment; every setter in this class ends with the same write-then-report
				// pair.
				this.parentComponent.SetError(this.parentComponent.CoreComponent.ErrorNo);
			}
			get
			{
				// Getters like this one return the core value without calling SetError, so the
				// parent's error state stays as the last write or method left it.
				return this.parentComponent.CoreComponent.ColWidth;
			}
		}

		/// <summary>
		/// RowHeightプロパティ
		/// </summary>
		public double RowHeight
		{
			set
			{
				this.parentComponent.CoreComponent.RowHeight = value;

				this.parentComponent.SetError(this.parentComponent.CoreComponent.ErrorNo);
			}
			get
			{
				return this.parentComponent.CoreComponent.RowHeight;
			}
		}

		/// <summary>
		/// Valueプロパティ
		/// </summary>
		public object Value
		{
			set
			{
				this.parentComponent.CoreComponent.Value = value;

				this.parentComponent.SetError(this.parentComponent.CoreComponent.ErrorNo);
			}
			get
			{
				return this.parentComponent.CoreComponent.Value;
			}
		}

		/// <summary>
		/// Breakプロパティ
		/// </summary>
		public bool Break
		{
			set
			{
				// Break has only a setter, so its state can be written through Cell but not read
				// back.
				this.parentComponent.CoreComponent.Break = value;

				this.parentComponent.SetError(this.parentComponent.CoreComponent.ErrorNo);
			}
		}

		/// <summary>
		/// AttrNoプロパティ
		/// </summary>
		public int AttrNo
		{
			set
			{
				this.parentComponent.CoreComponent.AttrNo = value;

				this.parentComponent.SetError(this.parentComponent.CoreComponent.ErrorNo);
			}
			get
			{
				// The value is held in a local so that SetError can run between the core read and
				// the return, which lets a failed AttrNo read show up in the parent's error state.
				int ret = this.parentComponent.CoreComponent.AttrNo;

				this.parentComponent.SetError(this.parentComponent.CoreComponent.ErrorNo);

				return ret;
			}
		}

		/// <summary>
		/// Strプロパティ
		/// </summary>
		public string Str
		{
			set
			{
				this.parentComponent.CoreComponent.Str = value;

				this.parentComponent.SetError(this.parentComponent.CoreComponent.ErrorNo);
			}
			get
			{
				return this.parentComponent.CoreComponent.Str;
			}
		}
		#endregion

		#region メソッド

		/// <summary>
		/// Funcメソッド
		/// </summary>
		/// <param name="function">関数式</param>
		/// <param name="answer">関数式による計算結果</param>
		public void Func(string function, object answer)
		{
			this.parentComponent.CoreComponent.Func2(function, answer);

			this.parentComponent.SetError(this.parentComponent.CoreComponent.ErrorNo);
		}

		/// <summary>
		/// Clearメソッド
		/// </summary>
		public void Clear()
		{
			this.parentComponent.CoreComponent.Clear();

			this.parentComponent.SetError(this.parentComponent.CoreComponent.ErrorNo);
		}

		/// <summary>
		/// Clearメソッド
		/// </summary>
		/// <param name="cellClearMode">セルのクリア方法</param>
		public void Clear(CellClearMode cellClearMode)
		{
			this.parentComponent.CoreComponent.Clear(cellClearMode);

			this.parentComponent.SetError(this.parentComponent.CoreComponent.ErrorNo);
		}

		/// <summary>
		/// Copyメソッド
		/// </summary>
		public void Copy()
		{
			// While the parent reports IsSectionStart, the copy is refused with SectionCopyError
			// and the core is not called at all.
			if (this.parentComponent.IsSectionStart)
			{
				this.parentComponent.SetError(ErrorNo.SectionCopyError);

				return;
			}

			this.parentComponent.CoreComponent.Copy("");

			this.parentComponent.SetError(this.parentComponent.CoreComponent.ErrorNo);
		}

		/// <summary>
		/// Copyメソッド
		/// </summary>
		/// <param name="cell">Copyするセル位置("A1"や"A1:B1"などの絶対アドレス)</param>
		public void Copy(string cell)
		{
			if (this.parentComponent.IsSectionStart)
			{
				this.parentComponent.SetError(ErrorNo.SectionCopyError);

				return;
			}

			this.parentComponent.CoreComponent.Copy(cell);

			this.parentComponent.SetError(this.parentComponent.CoreComponent.ErrorNo);
		}

		/// <summary>
		/// Pasteメソッド
		/// </summary>
		public void Paste()
		{
			if (this.parentComponent.IsSectionStart)
			{
				this.parentComponent.SetError(ErrorNo.SectionCopyError);

				return;
			}


			// Paste is refused under the same IsSectionStart condition and reports the same
			// SectionCopyError code as Copy.
			this.parentComponent.CoreComponent.Paste();

			this.parentComponent.SetError(this.parentComponent.CoreComponent.ErrorNo);
		}

		/// <summary>
		/// Value2メソッド
		/// </summary>
		/// <param name="value">出力データ</param>
		/// <param name="attrNo">出力するセルの書式番号</param>
		public void Value2(object value, int attrNo)
		{
			this.parentComponent.CoreComponent.Value2(value, attrNo);

			this.parentComponent.SetError(this.parentComponent.CoreComponent.ErrorNo);
		}
		#endregion
	}
}
