using System;

namespace JalvoRia.VBReport8
{
	/// <summary>
	/// Excel ファイルの形式 (各部品が使う綴りをすべて持ちます)
	/// </summary>
	public enum ExcelFileType
	{
		xls = 0,
		Xls = 0,
		XLS = 0,
		Excel2003 = 0,
		xlsx = 1,
		Xlsx = 1,
		XLSX = 1,
		Excel2007 = 1,
	}

	/// <summary>
	/// 作成・保存する Excel のバージョン (年ではなく、この列挙の値)
	/// </summary>
	public enum ExcelVersion
	{
		Ver2000 = 0,
		Excel2000 = 0,
		Ver2002 = 1,
		Ver2003 = 2,
		Excel2003 = 2,
		Ver2007 = 3,
		Ver2010 = 4,
	}

	/// <summary>
	/// 単位 (Drawing の位置の単位と、プレビューの表示倍率の指定)
	/// </summary>
	public enum ScaleMode
	{
		Twip = 1,
		Point = 2,
		Pixel = 3,
		Inch = 5,
		Millimeter = 6,
		Centimeter = 7,
		unit_PERCENT = 1,
		unit_PAGE = 2,
		unit_ORGSIZE = 3,
		unit_MMORSIZE = 5,
		unit_CMORSIZE = 6,
		unit_INCHORSIZE = 7,
	}

	/// <summary>
	/// 用紙の向き (Default はテンプレートのまま)
	/// </summary>
	public enum PageOrientation
	{
		Default = -2,
		Landscape = 0,
		Portrait = 2,
	}

	/// <summary>
	/// 印刷時の中央配置
	/// </summary>
	[Flags]
	public enum PageCenter
	{
		None = 0,
		Horz = 1,
		Vert = 2,
	}

	/// <summary>
	/// ページの順序
	/// </summary>
	public enum PageOrder
	{
		DownThenOver = 0,
		OverThenDown = 1,
	}

	/// <summary>
	/// PDF に埋め込む画像の形式
	/// </summary>
	public enum ImageType
	{
		JPEG,
		GIF,
		PNG,
		TIFF,
	}

	/// <summary>
	/// PDF の暗号化の種類
	/// </summary>
	public enum PDFEncryptionType
	{
		None = 0,
		RC4_40 = 1,
		RC4_128 = 2,
		AES = 3,
	}

	/// <summary>
	/// PDF の操作の許可
	/// </summary>
	[Flags]
	public enum PDFPermit
	{
		None = 0,
		Print = 1,
		Modify = 2,
		Copy = 4,
		Annotate = 8,
		FillForms = 16,
		Assemble = 32,
		HighQualityPrint = 64,
	}

	/// <summary>
	/// 図形の線の種類 (図形の線の破線の番号、None は線なし)
	/// </summary>
	public enum LineStyle
	{
		Solid = 0,
		SquareDot = 2,
		RoundDot = 3,
		Dash = 6,
		LongDash = 7,
		DashDot = 8,
		LongDashDot = 9,
		LongDashDotDot = 10,
		None = 255,
	}

	/// <summary>
	/// 矢印の種類
	/// </summary>
	public enum ArrowType
	{
		None = 0,
		Triangle = 1,
		Stealth = 2,
		Diamond = 3,
		Oval = 4,
		Open = 5,
	}

	/// <summary>
	/// テキストボックスの文字のスタイル
	/// </summary>
	[Flags]
	public enum TextBoxFontStyle
	{
		Regular = 0,
		Bold = 1,
		Italic = 2,
		Strikeout = 8,
	}

	/// <summary>
	/// テキストボックスの文字の縦位置 (xlsx の中央揃えの位置は 0x10 を加えた値)
	/// </summary>
	public enum TextAnchor
	{
		Top = 1,
		Middle = 2,
		Bottom = 3,
		Justify = 4,
		Distributed = 7,
		TopCenter = 0x11,
		MiddleCenter = 0x12,
		BottomCenter = 0x13,
		/// <summary>上下中央かつ左右中央 (xls のみ)</summary>
		MiddleAndCenter = 0x22,
	}

	/// <summary>
	/// テキストボックスの文字の方向
	/// </summary>
	public enum TextVertical
	{
		Horizontal = 0,
		Vertical = 1,
		Rotate90 = 2,
		Rotate270 = 3,
	}

	/// <summary>
	/// テキストボックスの文字の横位置
	/// </summary>
	public enum TextAlign
	{
		Left = 1,
		Center = 2,
		Right = 3,
		Justify = 4,
		Distributed = 7,
	}

	/// <summary>
	/// 図形の種類 (Office の図形の番号)
	/// </summary>
	public enum ShapeType
	{
		Rectangle = 1,
		RoundRectangle = 2,
		Ellipse = 3,
		Diamond = 4,
		Triangle = 5,
		RightTriangle = 6,
		Parallelogram = 7,
		Trapezoid = 8,
		Hexagon = 9,
		Octagon = 10,
		Plus = 11,
		Star = 12,
		Arrow = 13,
		Line = 20,
		TextBox = 202,
	}
}
