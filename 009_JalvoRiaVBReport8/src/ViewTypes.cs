using System.Drawing;

namespace JalvoRia.VBReport8
{
	/// <summary>進捗の種類</summary>
	public enum ProgressType
	{
		Save = 3,
		Print = 4,
		PrintCurrent = 5,
	}

	/// <summary>ファイル名に付け加える位置</summary>
	public enum AddPosition
	{
		Before = 0,
		After = 1,
	}

	/// <summary>
	/// フォント (ViewData.fontInfo の要素。XlsCore.GetFontInfo の値)
	/// </summary>
	public class FontInfo
	{
		public string fontName = "";
		public double fontPoint;
		/// <summary>パレットの色番号</summary>
		public int fontColor;
		/// <summary>XlsCore のスタイル (太字・斜体などのビット)</summary>
		public int fontStyle;
		public int fontULine;
	}

	/// <summary>
	/// 表示する文字列の一区切り (SerializeText.textInfoList の要素)
	/// </summary>
	public class TextInfo
	{
		/// <summary>表示形式で整形した文字列</summary>
		public string text = "";
		/// <summary>ViewData.fontInfo の番号</summary>
		public int fontNo;
		/// <summary>表示形式の色 (Color.Empty はフォントの色)</summary>
		public Color color = Color.Empty;
	}
}
