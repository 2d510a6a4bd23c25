/*
 * Declares how a book is opened, how a cell is addressed, and a field-only record of one open
 * book: its mode, current sheet, file names, default font and widths, output stream, and book and
 * sheet data.
 */
using System.IO;

namespace JalvoRia.Xls
{
    /// <summary>
    /// ブックの開き方
    /// </summary>
    internal enum OpenMode
    {
        /// <summary>
        /// NotOpen is 0, so a new openMode field starts as NotOpen.
        /// </summary>
        NotOpen = 0,
        Read,
        ReadWrite,
        Create,
        Overlay,
    }

    /// <summary>
    /// セル位置の指定方法 (Cell: 番地, Pos: 座標)
    /// </summary>
    internal enum CellMode
    {
        Cell = 0,
        Pos,
    }

    /// <summary>
    /// XlsCore が開いているブックの情報
    /// </summary>
    internal class XlsBookInfo
    {
        internal OpenMode openMode;
        internal int sheetNo;
        internal string fileName;
        /// <summary>埋込みテンプレートを書き出した一時ファイル名</summary>
        internal string embedName;
        internal string defaultFontName;
        internal double defaultFontPoint;
        /// <summary>閉じるときに結果を書き出すストリーム</summary>
        internal Stream outStream;
        internal XlsBookData xlsBookData;
        internal XlsSheetData xlsSheetData;
        internal int defaultColWidth;
        internal int defaultCharWidth;
    }
}
