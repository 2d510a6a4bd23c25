/*
 * Sets cell formatting on the parent CellReport by forwarding each property or line method to its
 * CoreComponent and then passing CoreComponent.ErrorNo to SetError. Formatting is write-only apart
 * from Locked, which can be read back. Members that take a System.Drawing.Color check the core's
 * ExcelFileType first: for Xls they pass RangeOver to SetError and return without touching the
 * core. The matching xlColor member is forwarded for every file type. For an Xls target, callers
 * therefore reach the core only through the xlColor forms for font, back and fore colors, borders
 * and boxes.
 */
using System.Drawing;

namespace JalvoRia.VBReport8
{
	/// <summary>
	/// CellAttrプロパティのクラスです
	/// </summary>
	public class CellAttr
	{
		#region メンバ変数
		/// <summary>
		/// 親コンポーネントへの参照
		/// </summary>
		private CellReport parentComponent;
		#endregion

		#region コンストラクタ
		/// <summary>
		/// コンストラクタ
		/// </summary>
		/// <param name="parent">親コンポーネント</param>
		public CellAttr(CellReport parent)
		{
			// Only the parent is kept; CellAttr holds no formatting of its own, so every value
			// goes straight to the core and nothing is cached here.
			this.parentComponent = parent;
		}
		#endregion

		#region プロパティ

		/// <summary>
		/// Formatプロパティ
		/// </summary>
		public string Format
		{
			set
			{
				// Format is write-only; the core value is set and its ErrorNo reported at once,
				// the same pattern the plain setters below follow.
				this.parentComponent.CoreComponent.Format = value;

				this.parentComponent.SetError(this.parentComponent.CoreComponent.ErrorNo);
			}
		}

		/// <summary>
		/// FontNameプロパティ
		/// </summary>
		public string FontName
		{
			set
			{
				this.parentComponent.CoreComponent.FontName = value;

				this.parentComponent.SetError(this.parentComponent.CoreComponent.ErrorNo);
			}
		}

		/// <summary>
		/// FontPointプロパティ
		/// </summary>
		public double FontPoint
		{
			set
			{
				this.parentComponent.CoreComponent.FontPoint = value;

				this.parentComponent.SetError(this.parentComponent.CoreComponent.ErrorNo);
			}
		}

		/// <summary>
		/// FontColorプロパティ
		/// </summary>
		public Color FontColor
		{
			set
			{
				// An Xls target refuses a Color value: RangeOver is passed to SetError, and the
				// early return skips both the core write and the ErrorNo report.
				if (this.parentComponent.CoreComponent.ExcelFileType == ExcelFileType.Xls)
				{
					this.parentComponent.SetError(ErrorNo.RangeOver);

					return;
				}

				this.parentComponent.CoreComponent.FontColor = value;

				this.parentComponent.SetError(this.parentComponent.CoreComponent.ErrorNo);
			}
		}

		/// <summary>
		/// FontColor2プロパティ
		/// </summary>
		public xlColor FontColor2
		{
			set
			{
				// The xlColor form has no file-type check, so it is the form that reaches the core
				// when the target is Xls.
				this.parentComponent.CoreComponent.FontColor2 = value;

				this.parentComponent.SetError(this.parentComponent.CoreComponent.ErrorNo);
			}
		}

		/// <summary>
		/// FontStyleプロパティ
		/// </summary>
		public FontStyle FontStyle
		{
			set
			{
				this.parentComponent.CoreComponent.FontStyle = value;

				this.parentComponent.SetError(this.parentComponent.CoreComponent.ErrorNo);
			}
		}

		/// <summary>
		/// FontULineプロパティ
		/// </summary>
		public FontULine FontULine
		{
			set
			{
				this.parentComponent.CoreComponent.FontULine = value;

				this.parentComponent.SetError(this.parentComponent.CoreComponent.ErrorNo);
			}
		}
		
		/// <summary>
		/// Patternプロパティ
		/// </summary>
		public Pattern Pattern
		{
			set
			{
				this.parentComponent.CoreComponent.Pattern = value;

				this.parentComponent.SetError(this.parentComponent.CoreComponent.ErrorNo);
			}
		}

		/// <summary>
		/// BackColorプロパティ
		/// </summary>
		public Color BackColor
		{
			set
			{
				// Same Xls rule as FontColor: a Color back color is refused with RangeOver, and
				// BackColor2 is the form that reaches the core for Xls.
				if (this.parentComponent.CoreComponent.ExcelFileType == ExcelFileType.Xls)
				{
					this.parentComponent.SetError(ErrorNo.RangeOver);

					return;
				}

				this.parentComponent.CoreComponent.BackColor = value;

				this.parentComponent.SetError(this.parentComponent.CoreComponent.ErrorNo);
			}
		}

		/// <summary>
		/// BackColor2プロパティ
		/// </summary>
		public xlColor BackColor2
		{
			set
			{
				// Unchecked counterpart of BackColor, forwarded for any file type.
				this.parentComponent.CoreComponent.BackColor2 = value;

				this.parentComponent.SetError(this.parentComponent.CoreComponent.ErrorNo);
			}
		}

		/// <summary>
		/// ForeColorプロパティ
		/// </summary>
		public Color ForeColor
		{
			set
			{
				// ForeColor follows the same rule, so for Xls this call does not write the core's
				// fore color and only the error state changes.
				if (this.parentComponent.CoreComponent.ExcelFileType == ExcelFileType.Xls)
				{
					this.parentComponent.SetError(ErrorNo.RangeOver);

					return;
				}

				this.parentComponent.CoreComponent.ForeColor = value;

				this.parentComponent.SetError(this.parentComponent.CoreComponent.ErrorNo);
			}
		}

		/// <summary>
		/// ForeColor2プロパティ
		/// </summary>
		public xlColor ForeColor2
		{
			set
			{
				// Unchecked counterpart of ForeColor, forwarded for any file type.
				this.parentComponent.CoreComponent.ForeColor2 = value;

				this.parentComponent.SetError(this.parentComponent.CoreComponent.ErrorNo);
			}
		}

		/// <summary>
		/// HorizontalAlignmentプロパティ
		/// </summary>
		public HorizontalAlignment HorizontalAlignment
		{
			set
			{
				this.parentComponent.CoreComponent.HorizontalAlignment = value;

				this.parentComponent.SetError(this.parentComponent.CoreComponent.ErrorNo);
			}
		}

		/// <summary>
		/// VerticalAlignmentプロパティ
		/// </summary>
		public VerticalAlignment VerticalAlignment
		{
			set
			{
				this.parentComponent.CoreComponent.VerticalAlignment = value;

				this.parentComponent.SetError(this.parentComponent.CoreComponent.ErrorNo);
			}
		}

		/// <summary>
		/// Orientationプロパティ
		/// </summary>
		public Orientation Orientation
		{
			set
			{
				this.parentComponent.CoreComponent.Orientation = value;

				this.parentComponent.SetError(this.parentComponent.CoreComponent.ErrorNo);
			}
		}

		/// <summary>
		/// WrapTextプロパティ
		/// </summary>
		public bool WrapText
		{
			set
			{
				this.parentComponent.CoreComponent.WrapText = value;

				this.parentComponent.SetError(this.parentComponent.CoreComponent.ErrorNo);
			}
		}

		/// <summary>
		/// ShrinkToFitプロパティ
		/// </summary>
		public bool ShrinkToFit
		{
			set
			{
				this.parentComponent.CoreComponent.ShrinkToFit = value;

				this.parentComponent.SetError(this.parentComponent.CoreComponent.ErrorNo);
			}
		}

		/// <summary>
		/// MergeCellsプロパティ
		/// </summary>
		public bool MergeCells
		{
			set
			{
				// MergeCells is a plain bool forward; no check is made here, so any refusal comes
				// back only through the core's ErrorNo.
				this.parentComponent.CoreComponent.MergeCells = value;

				this.parentComponent.SetError(this.parentComponent.CoreComponent.ErrorNo);
			}
		}

		/// <summary>
		/// Lockedプロパティ
		/// </summary>
		public bool Locked
		{
			set
			{
				this.parentComponent.CoreComponent.Locked = value;

				this.parentComponent.SetError(this.parentComponent.CoreComponent.ErrorNo);
			}
			// Locked is the only property here with a getter; the read goes to the core and does
			// not call SetError.
			get
			{
				return this.parentComponent.CoreComponent.Locked;
			}	
		}
		
		#endregion
		#region メソッド

		/// <summary>
		/// LineTopメソッド
		/// </summary>
		/// <param name="borderStyle">線の太さ</param>
		/// <param name="borderColor">線の色</param>
		public void LineTop(BorderStyle borderStyle, xlColor borderColor)
		{
			// Each line method has two overloads: this xlColor one goes to the core for any file
			// type, while the Color one below is refused for Xls.
			this.parentComponent.CoreComponent.LineTop(borderStyle, borderColor);

			this.parentComponent.SetError(this.parentComponent.CoreComponent.ErrorNo);
		}

		/// <summary>
		/// LineTopメソッド
		/// </summary>
		/// <param name="borderStyle">線の太さ</param>
		/// <param name="borderColor">線の色</param>
		public void LineTop(BorderStyle borderStyle, Color borderColor)
		{
			// The check runs before the core is called, so for Xls the top border is not drawn and
			// the caller learns of it only through RangeOver.
			if (this.parentComponent.CoreComponent.ExcelFileType == ExcelFileType.Xls)
			{
				this.parentComponent.SetError(ErrorNo.RangeOver);

				return;
			}

			this.parentComponent.CoreComponent.LineTop(borderStyle, borderColor);

			this.parentComponent.SetError(this.parentComponent.CoreComponent.ErrorNo);
		}
		
		/// <summary>
		/// LineBottomメソッド
		/// </summary>
		/// <param name="borderStyle">線の太さ</param>
		/// <param name="borderColor">線の色</param>
		public void LineBottom(BorderStyle borderStyle, xlColor borderColor)
		{
			// The bottom, left and right borders repeat the top-border pair: one unchecked xlColor
			// overload and one Xls-guarded Color overload.
			this.parentComponent.CoreComponent.LineBottom(borderStyle, borderColor);

			this.parentComponent.SetError(this.parentComponent.CoreComponent.ErrorNo);
		}

		/// <summary>
		/// LineBottomメソッド
		/// </summary>
		/// <param name="borderStyle">線の太さ</param>
		/// <param name="borderColor">線の色</param>
		public void LineBottom(BorderStyle borderStyle, Color borderColor)
		{
			// Here RangeOver comes from the file type alone; borderStyle is not examined before
			// the guard.
			if (this.parentComponent.CoreComponent.ExcelFileType == ExcelFileType.Xls)
			{
				this.parentComponent.SetError(ErrorNo.RangeOver);

				return;
			}

			this.parentComponent.CoreComponent.LineBottom(borderStyle, borderColor);

			this.parentComponent.SetError(this.parentComponent.CoreComponent.ErrorNo);
		}

		/// <summary>
		/// LineLeftメソッド
		/// </summary>
		/// <param name="borderStyle">線の太さ</param>
		/// <param name="borderColor">線の色</param>
		public void LineLeft(BorderStyle borderStyle, xlColor borderColor)
		{
			this.parentComponent.CoreComponent.LineLeft(borderStyle, borderColor);

			this.parentComponent.SetError(this.parentComponent.CoreComponent.ErrorNo);
		}

		/// <summary>
		/// LineLeftメソッド
		/// </summary>
		/// <param name="borderStyle">線の太さ</param>
		/// <param name="borderColor">線の色</param>
		public void LineLeft(BorderStyle borderStyle, Color borderColor)
		{
			// Same Xls guard for the left border.
			if (this.parentComponent.CoreComponent.ExcelFileType == ExcelFileType.Xls)
			{
				this.parentComponent.SetError(ErrorNo.RangeOver);

				return;
			}

			this.parentComponent.CoreComponent.LineLeft(borderStyle, borderColor);

			this.parentComponent.SetError(this.parentComponent.CoreComponent.ErrorNo);
		}

		/// <summary>
		/// LineRightメソッド
		/// </summary>
		/// <param name="borderStyle">線の太さ</param>
		/// <param name="borderColor">線の色</param>
		public void LineRight(BorderStyle borderStyle, xlColor borderColor)
		{
			this.parentComponent.CoreComponent.LineRight(borderStyle, borderColor);

			this.parentComponent.SetError(this.parentComponent.CoreComponent.ErrorNo);
		}

		/// <summary>
		/// LineRightメソッド
		/// </summary>
		/// <param name="borderStyle">線の太さ</param>
		/// <param name="borderColor">線の色</param>
		public void LineRight(BorderStyle borderStyle, Color borderColor)
		{
			// Same Xls guard for the right border; ExcelFileType is read on each call, so the
			// check follows the core if the file type changes between calls.
			if (this.parentComponent.CoreComponent.ExcelFileType == ExcelFileType.Xls)
			{
				this.parentComponent.SetError(ErrorNo.RangeOver);

				return;
			}

			this.parentComponent.CoreComponent.LineRight(borderStyle, borderColor);

			this.parentComponent.SetError(this.parentComponent.CoreComponent.ErrorNo);
		}

		/// <summary>
		/// LineLeftUpメソッド
		/// </summary>
		/// <param name="borderStyle">線の太さ</param>
		/// <param name="borderColor">線の色</param>
		public void LineLeftUp(BorderStyle borderStyle, xlColor borderColor)
		{
			// The diagonal forms LineLeftUp and LineRightUp use the same two-overload scheme as
			// the edge lines.
			this.parentComponent.CoreComponent.LineLeftUp(borderStyle, borderColor);

			this.parentComponent.SetError(this.parentComponent.CoreComponent.ErrorNo);
		}

		/// <summary>
		/// LineLeftUpメソッド
		/// </summary>
		/// <param name="borderStyle">線の太さ</param>
		/// <param name="borderColor">線の色</param>
		public void LineLeftUp(BorderStyle borderStyle, Color borderColor)
		{
			// For Xls the diagonal is refused with RangeOver before any core call.
			if (this.parentComponent.CoreComponent.ExcelFileType == ExcelFileType.Xls)
			{
				this.parentComponent.SetError(ErrorNo.RangeOver);

				return;
			}

			this.parentComponent.CoreComponent.LineLeftUp(borderStyle, borderColor);

			this.parentComponent.SetError(this.parentComponent.CoreComponent.ErrorNo);
		}

		/// <summary>
		/// LineRightUpメソッド
		/// </summary>
		/// <param name="borderStyle">線の太さ</param>
		/// <param name="borderColor">線の色</param>
		public void LineRightUp(BorderStyle borderStyle, xlColor borderColor)
		{
			this.parentComponent.CoreComponent.LineRightUp(borderStyle, borderColor);

			this.parentComponent.SetError(this.parentComponent.CoreComponent.ErrorNo);
		}

		/// <summary>
		/// LineRightUpメソッド
		/// </summary>
		/// <param name="borderStyle">線の太さ</param>
		/// <param name="borderColor">線の色</param>
		public void LineRightUp(BorderStyle borderStyle, Color borderColor)
		{
			// Same refusal for the other diagonal when the target is Xls.
			if (this.parentComponent.CoreComponent.ExcelFileType == ExcelFileType.Xls)
			{
				this.parentComponent.SetError(ErrorNo.RangeOver);

				return;
			}

			this.parentComponent.CoreComponent.LineRightUp(borderStyle, borderColor);

			this.parentComponent.SetError(this.parentComponent.CoreComponent.ErrorNo);
		}

		/// <summary>
		/// Boxメソッド
		/// </summary>
		/// <param name="boxType">線を引く位置</param>
		/// <param name="borderStyle">線の太さ</param>
		/// <param name="borderColor">線の色</param>
		public void Box(BoxType boxType, BorderStyle borderStyle, xlColor borderColor)
		{
			// Box takes a BoxType along with the style and color and forwards all three unchanged,
			// so which edges get drawn is left to the core.
			this.parentComponent.CoreComponent.Box(boxType, borderStyle, borderColor);

			this.parentComponent.SetError(this.parentComponent.CoreComponent.ErrorNo);
		}

		/// <summary>
		/// Boxメソッド
		/// </summary>
		/// <param name="boxType">線を引く位置</param>
		/// <param name="borderStyle">線の太さ</param>
		/// <param name="borderColor">線の色</param>
		public void Box(BoxType boxType, BorderStyle borderStyle, Color borderColor)
		{
			// The Color form of Box is refused for Xls like the single-line methods, so no edge of
			// the box reaches the core.
			if (this.parentComponent.CoreComponent.ExcelFileType == ExcelFileType.Xls)
			{
				this.parentComponent.SetError(ErrorNo.RangeOver);

				return;
			}

			this.parentComponent.CoreComponent.Box(boxType, borderStyle, borderColor);

			this.parentComponent.SetError(this.parentComponent.CoreComponent.ErrorNo);
		}

		#endregion
	}
}
