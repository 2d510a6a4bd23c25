using System;
using System.Drawing;
using System.IO;

namespace JalvoRia.VBReport8
{
    /// <summary>
    /// 共通の補助関数
    /// </summary>
    public static class Tools
    {
        /// <summary>
        /// フォルダ内の使われていないファイル名を作ります
        /// </summary>
        public static void GetRandomFileName(string path, string prefix, string extension, out string fileName)
        {
            do
            {
                fileName = Path.Combine(path, prefix + Path.GetFileNameWithoutExtension(Path.GetRandomFileName()) + "." + extension);
            }
            while (File.Exists(fileName));
        }

        /// <summary>
        /// 表示形式からデータ型を求めます
        /// </summary>
        /// <remarks>A date format gives 4 (also with a time), a time format 5; any other keeps dataType.</remarks>
        public static int GetDataType(string format, int dataType)
        {
            if (string.IsNullOrEmpty(format)) { return dataType; }
            int kind = Format.GetDateKind(format);
            return (kind != 0) ? kind : dataType;
        }

        /// <summary>
        /// フォントの標準の行の高さ (ポイント) を求めます
        /// </summary>
        /// <remarks>
        /// As Excel does at 96 dpi: the font's cell height (ascent + descent) in whole pixels, 2 pixels
        /// of padding, and back to points. The Japanese MS fonts, when missing, are measured as
        /// IPAGothic, their metric-compatible substitute; any other missing font as GDI+'s default family.
        /// </remarks>
        public static double GetDefaultRowHeight(string fontName, double fontPoint)
        {
            if (fontPoint <= 0) { return 0; }
            using (Font font = new Font(fontName ?? "", (float)fontPoint))
            {
                Font measured = font;
                if (font.Name != fontName && fontName != null && (fontName.StartsWith("MS") || fontName.StartsWith("ＭＳ")))
                {
                    measured = new Font("IPAGothic", (float)fontPoint);
                }
                FontFamily family = measured.FontFamily;
                double cell = family.GetCellAscent(measured.Style) + family.GetCellDescent(measured.Style);
                double pixels = Math.Ceiling(fontPoint * 96.0 / 72.0 * cell / family.GetEmHeight(measured.Style)) + 2;
                if (measured != font) { measured.Dispose(); }
                return pixels * 72.0 / 96.0;
            }
        }
    }
}
