/*
 * Adapts the xls engine it derives from to the forms the report facades call. The colour, border
 * and box members first check IsXlsx. For xlsx they pass the value unchanged to an Xlsx method,
 * sending the given Color or xlColor and null in the other slot. For xls they turn a Color into a
 * palette number with ToXlColor, fold a border colour into the style with WithColor, and set or
 * call the base member. Shape settings collect in the shared drawValue, which the xls Add methods
 * pass to the engine until InitXlsDrawValue resets it.
 */
using System.Drawing;
using JalvoRia.VBReport8.Xls;

namespace JalvoRia.VBReport8
{
	/// <summary>
	/// CellReport のコア (Excel エンジンへの受け渡し)
	/// </summary>
	/// <remarks>
	/// The facades (Cell, CellAttr, Drawing, PageAttr) call the engine through this class. It is
	/// the xls engine itself, opened with the engine's component key, plus the forms the facades
	/// use that the engine has in another shape: colours given as Color, border methods with a
	/// colour, the attribute number setter and the drawing values of shapes.
	/// </remarks>
	internal partial class CoreComponent : XlsCore
	{
		/// <summary>エンジンのコンポーネント識別キー</summary>
		private const int componentKey = 800912677;

		/// <summary>図形の描画属性</summary>
		private DrawValue drawValue;

		/// <summary>
		/// The key goes to the base engine constructor, and the drawing values are reset so every
		/// shape setter starts from the defaults.
		/// </summary>
		public CoreComponent() : base(componentKey)
		{
			this.InitXlsDrawValue();
		}

		/// <summary>Excel ファイルの形式</summary>
		public ExcelFileType ExcelFileType { get; set; }

		#region セル属性

		public new Color FontColor
		{
			set
			{
				// For xlsx the Color goes on as is; for xls it becomes the nearest palette number,
				// so colours not in the book's palette change.
				if (this.IsXlsx) { this.XlsxFontColor(null, value); }
				else { base.FontColor = this.ToXlColor(value); }
			}
		}

		public xlColor FontColor2
		{
			set
			{
				// The xlColor form skips the palette search and gives the number to the engine
				// directly.
				if (this.IsXlsx) { this.XlsxFontColor(value, null); }
				else { base.FontColor = value; }
			}
		}

		public new Color BackColor
		{
			set
			{
				// The first argument picks which fill colour the xlsx side sets; ForeColor below
				// passes "fore".
				if (this.IsXlsx) { this.XlsxColor("back", null, value); }
				else { base.BackColor = this.ToXlColor(value); }
			}
		}

		public xlColor BackColor2
		{
			set
			{
				if (this.IsXlsx) { this.XlsxColor("back", value, null); }
				else { base.BackColor = value; }
			}
		}

		public new Color ForeColor
		{
			set
			{
				if (this.IsXlsx) { this.XlsxColor("fore", null, value); }
				else { base.ForeColor = this.ToXlColor(value); }
			}
		}

		public xlColor ForeColor2
		{
			set
			{
				if (this.IsXlsx) { this.XlsxColor("fore", value, null); }
				else { base.ForeColor = value; }
			}
		}

		public new void LineTop(BorderStyle borderStyle, xlColor borderColor)
		{
			// On xls the border is not set by its own call: the colour is packed into the style
			// value given to the base LineTop property.
			if (this.IsXlsx) { this.XlsxBorder("top", borderStyle, borderColor, null); }
			else { base.LineTop = WithColor(borderStyle, borderColor); }
		}

		public new void LineTop(BorderStyle borderStyle, Color borderColor)
		{
			// On xls the Color is mapped to a palette number and the xlColor overload does the
			// work, so both overloads share one xls path.
			if (this.IsXlsx) { this.XlsxBorder("top", borderStyle, null, borderColor); }
			else { this.LineTop(borderStyle, this.ToXlColor(borderColor)); }
		}

		public new void LineBottom(BorderStyle borderStyle, xlColor borderColor)
		{
			if (this.IsXlsx) { this.XlsxBorder("bottom", borderStyle, borderColor, null); }
			else { base.LineBottom = WithColor(borderStyle, borderColor); }
		}

		public new void LineBottom(BorderStyle borderStyle, Color borderColor)
		{
			if (this.IsXlsx) { this.XlsxBorder("bottom", borderStyle, null, borderColor); }
			else { this.LineBottom(borderStyle, this.ToXlColor(borderColor)); }
		}

		public new void LineLeft(BorderStyle borderStyle, xlColor borderColor)
		{
			if (this.IsXlsx) { this.XlsxBorder("left", borderStyle, borderColor, null); }
			else { base.LineLeft = WithColor(borderStyle, borderColor); }
		}

		public new void LineLeft(BorderStyle borderStyle, Color borderColor)
		{
			if (this.IsXlsx) { this.XlsxBorder("left", borderStyle, null, borderColor); }
			else { this.LineLeft(borderStyle, this.ToXlColor(borderColor)); }
		}

		public new void LineRight(BorderStyle borderStyle, xlColor borderColor)
		{
			if (this.IsXlsx) { this.XlsxBorder("right", borderStyle, borderColor, null); }
			else { base.LineRight = WithColor(borderStyle, borderColor); }
		}

		public new void LineRight(BorderStyle borderStyle, Color borderColor)
		{
			if (this.IsXlsx) { this.XlsxBorder("right", borderStyle, null, borderColor); }
			else { this.LineRight(borderStyle, this.ToXlColor(borderColor)); }
		}

		public new void LineLeftUp(BorderStyle borderStyle, xlColor borderColor)
		{
			// LineLeftUp sends "down" to the xlsx side and LineRightUp sends "up".
			if (this.IsXlsx) { this.XlsxBorder("down", borderStyle, borderColor, null); }
			else { base.LineLeftUp = WithColor(borderStyle, borderColor); }
		}

		public new void LineLeftUp(BorderStyle borderStyle, Color borderColor)
		{
			if (this.IsXlsx) { this.XlsxBorder("down", borderStyle, null, borderColor); }
			else { this.LineLeftUp(borderStyle, this.ToXlColor(borderColor)); }
		}

		public new void LineRightUp(BorderStyle borderStyle, xlColor borderColor)
		{
			if (this.IsXlsx) { this.XlsxBorder("up", borderStyle, borderColor, null); }
			else { base.LineRightUp = WithColor(borderStyle, borderColor); }
		}

		public new void LineRightUp(BorderStyle borderStyle, Color borderColor)
		{
			if (this.IsXlsx) { this.XlsxBorder("up", borderStyle, null, borderColor); }
			else { this.LineRightUp(borderStyle, this.ToXlColor(borderColor)); }
		}

		public void Box(BoxType boxType, BorderStyle borderStyle, xlColor borderColor)
		{
			// On xls the base Box takes the combined style first and the box type second, the
			// reverse of this method's order.
			if (this.IsXlsx) { this.XlsxBox(boxType, borderStyle, borderColor, null); }
			else { this.Box(WithColor(borderStyle, borderColor), boxType); }
		}

		public void Box(BoxType boxType, BorderStyle borderStyle, Color borderColor)
		{
			if (this.IsXlsx) { this.XlsxBox(boxType, borderStyle, null, borderColor); }
			else { this.Box(boxType, borderStyle, this.ToXlColor(borderColor)); }
		}

		/// <summary>
		/// 罫線の種類に色を加えます (エンジンは下位 24 ビットを色のパレット番号とします)
		/// </summary>
		private static BorderStyle WithColor(BorderStyle borderStyle, xlColor borderColor)
		{
			// Only the low 24 bits of the colour are ORed in, so any high bits of the xlColor are
			// dropped; style bits that overlap those 24 bits are merged with the colour, not
			// replaced.
			return (BorderStyle)((int)borderStyle | ((int)borderColor & 0x00FFFFFF));
		}

		/// <summary>
		/// 色をブックのパレットで一番近い色の番号にします (8 から 63)
		/// </summary>
		private xlColor ToXlColor(Color color)
		{
			// The palette is read on each call, so the match follows the book's current colours.
			Color[] palette = this.GetPalette();
			int found = 8;
			int nearest = int.MaxValue;
			// Entries below 8 are never candidates. With a null palette the loop does not run and
			// the result is built from index 8.
			for (int i = 8; palette != null && i < palette.Length; i++)
			{
				int r = palette[i].R - color.R;
				int g = palette[i].G - color.G;
				int b = palette[i].B - color.B;
				int distance = r * r + g * g + b * b;
				// Squared RGB distance, ignoring alpha; strict less-than keeps the lower index on
				// a tie. For example, a colour that exactly equals palette[10] scores 0 there and
				// returns index 10 added to xlColorIndexAutomatic.
				if (distance < nearest)
				{
					nearest = distance;
					found = i;
				}
			}
			// The result is the found palette index added to xlColorIndexAutomatic, not the bare
			// index.
			return xlColor.xlColorIndexAutomatic + found;
		}

		#endregion

		#region 図形

		/// <summary>線の色 (xls では 0x08 で始まる値はパレット番号、それ以外は BGR)</summary>
		public int LineColor
		{
			// Only the xls Add methods below pass drawValue to the engine; the xlsx branches are
			// called without it.
			set { this.drawValue.lineColor = ToDrawingColor(value); }
		}

		/// <summary>塗りつぶしの色</summary>
		public int FillColor
		{
			set { this.drawValue.fillColor = ToDrawingColor(value); }
		}

		/// <summary>線の太さ (EMU)</summary>
		public int LineWeight
		{
			// The value is stored as given, with no conversion.
			set { this.drawValue.lineWeight = (uint)value; }
		}

		/// <summary>線の種類 (LineStyle の値。None は線なし)</summary>
		public int LineStyle
		{
			set { this.drawValue.lineDash = (ushort)value; }
		}

		public int ArrowTypeS
		{
			set { this.drawValue.arrowStyleS = (ushort)value; }
		}

		public int ArrowTypeE
		{
			set { this.drawValue.arrowStyleE = (ushort)value; }
		}

		public bool ShapeNoFill
		{
			set { this.drawValue.isNoFill = value; }
		}

		public string TextBoxFontName
		{
			set { this.drawValue.fontName = value; }
		}

		/// <summary>テキストボックスの文字の大きさ (1/100 ポイント)</summary>
		public int TextBoxFontPoint
		{
			set { this.drawValue.fontPoint = value; }
		}

		/// <summary>テキストボックスの文字の色 (0x08 で始まる値はパレット番号、それ以外は ARGB)</summary>
		public int TextBoxFontColor
		{
			set
			{
				// A top byte of 0x08 keeps the low 24 bits as the palette number. Any other value
				// is read as ARGB and replaced by the nearest palette colour, ignoring alpha.
				this.drawValue.fontColor = ((value >> 24) == 0x08)
					? value & 0x00FFFFFF
					: (int)this.ToXlColor(Color.FromArgb(value));
			}
		}

		public int TextBoxFontStyle
		{
			set { this.drawValue.fontStyle = value; }
		}

		public int TextBoxFontULine
		{
			set { this.drawValue.fontULine = value; }
		}

		public TextAnchor TextAnchor
		{
			set
			{
				// The xlsx centred anchors keep the vertical position in the low bits; the xls
				// MiddleAndCenter also centres the text across.
				this.drawValue.textAnchor = (ushort)((int)value & 0x0F);
				// The mask maps TopCenter 0x11 to 1 and MiddleAndCenter 0x22 to 2. Only
				// MiddleAndCenter also sets the horizontal alignment, and a later TextAlign set
				// overrides it.
				if (value == TextAnchor.MiddleAndCenter)
				{
					this.drawValue.textAlign = (ushort)TextAlign.Center;
				}
			}
		}

		public TextVertical TextVertical
		{
			set { this.drawValue.textVertical = (ushort)value; }
		}

		public TextAlign TextAlign
		{
			set { this.drawValue.textAlign = (ushort)value; }
		}

		/// <summary>
		/// 図形の描画属性を既定値に戻します
		/// </summary>
		public void InitXlsDrawValue()
		{
			// A fresh DrawValue drops everything set for earlier shapes. Without this call,
			// colours and styles carry over to the next shape.
			this.drawValue = new DrawValue();
			// Zero and -1 leave the line colour, fill, font and size to the engine's defaults;
			// 0xFFFF marks the arrows and the text alignment as not set.
			this.drawValue.lineWeight = 9525;
			this.drawValue.arrowStyleS = 0xFFFF;
			this.drawValue.arrowStyleE = 0xFFFF;
			this.drawValue.arrowSizeS = 0xFFFF;
			this.drawValue.arrowSizeE = 0xFFFF;
			this.drawValue.fontColor = -1;
			this.drawValue.textAlign = 0xFFFF;
			this.drawValue.textAnchor = (ushort)TextAnchor.Top;
		}

		/// <summary>
		/// 図形の描画属性を既定値に戻します (xlsx の図形も同じ描画属性を使います)
		/// </summary>
		public void InitXlsxDrawValue()
		{
			// Resets the same shared values as InitXlsDrawValue.
			this.InitXlsDrawValue();
		}

		public void AddImage(string fileName, int sxoff, int syoff, int exoff, int eyoff, int width, int height, int rowOffset, int sheetNo)
		{
			// The xlsx branch returns early, so drawValue is only used for xls books.
			if (this.IsXlsx)
			{
				this.XlsxAddImage(fileName, sxoff, syoff, exoff, eyoff, width, height, rowOffset, sheetNo);
				return;
			}
			this.AddImage(fileName, sxoff, syoff, exoff, eyoff, width, height, this.drawValue, rowOffset, sheetNo);
		}

		public void AddLine(int shapeType, int sxoff, int syoff, int exoff, int eyoff, int width, int height, int rowOffset, int sheetNo)
		{
			if (this.IsXlsx)
			{
				this.XlsxAddLine(shapeType, sxoff, syoff, exoff, eyoff, width, height, rowOffset, sheetNo);
				return;
			}
			this.AddLine(shapeType, sxoff, syoff, exoff, eyoff, width, height, this.drawValue, rowOffset, sheetNo);
		}

		public void AddShape(int shapeType, int sxoff, int syoff, int exoff, int eyoff, int width, int height, int rowOffset, int sheetNo)
		{
			if (this.IsXlsx)
			{
				this.XlsxAddShape(shapeType, sxoff, syoff, exoff, eyoff, width, height, rowOffset, sheetNo);
				return;
			}
			this.AddShape(shapeType, sxoff, syoff, exoff, eyoff, width, height, this.drawValue, rowOffset, sheetNo);
		}

		public void AddTextBox(int shapeType, string text, int sxoff, int syoff, int exoff, int eyoff, int width, int height, int rowOffset, int sheetNo)
		{
			if (this.IsXlsx)
			{
				this.XlsxAddTextBox(shapeType, text, sxoff, syoff, exoff, eyoff, width, height, rowOffset, sheetNo);
				return;
			}
			this.AddTextBox(shapeType, text, sxoff, syoff, exoff, eyoff, width, height, this.drawValue, rowOffset, sheetNo);
		}

		/// <summary>
		/// 図形の色にします (パレット番号はそのまま、BGR は透明度を除きます)
		/// </summary>
		private static uint ToDrawingColor(int value)
		{
			// A top byte of 0x08 keeps the whole value, for example 0x08000010. Otherwise the top
			// byte is cleared, so a negative value such as 0xFF336699 becomes 0x00336699.
			return ((value >> 24) == 0x08) ? (uint)value : (uint)(value & 0x00FFFFFF);
		}

		#endregion
	}
}
