using System;
using System.Collections.Generic;
using System.Drawing;
using JalvoRia.VBReport8;

namespace JalvoRia.Xls
{
    /// <summary>
    /// ブック (Workbook ストリームのグローバル部分と各シート)
    /// </summary>
    internal partial class XlsBookData : XlsDisposable
    {
        internal const string DEFAULTFONTNAME = "ＭＳ Ｐゴシック";

        internal XlsStorage baseXlsStorage;
        internal List<XlsSheetData> xlsSheetData = new List<XlsSheetData>();
        internal NameInfo nameInfo;
        internal List<CELLATTR> cellAttrs = new List<CELLATTR>();
        internal List<FontInfo> fontInfos = new List<FontInfo>();

        internal XlsList init = new XlsList();
        internal XlsList font = new XlsList();
        internal XlsList fmt = new XlsList();
        internal XlsList xf = new XlsList();
        internal XlsList xfu = new XlsList();
        internal XlsList style = new XlsList();
        internal XlsList palette = new XlsList();
        internal XlsList sheet = new XlsList();
        internal XlsList name = new XlsList();
        internal XlsList image97 = new XlsList();
        internal XlsList sharedString = new XlsList();
        internal XlsList frts = new XlsList();
        internal XlsList end = new XlsList();
        internal XlsList extsst = new XlsList();
        internal XlsList useselfs = new XlsList();
        internal XlsList country = new XlsList();
        internal XlsList nameEx = new XlsList();
        internal XlsList nameXTI = new XlsList();
        internal XlsList nameWork = new XlsList();

        internal SHAPEGROUP shapeGroup = new SHAPEGROUP();
        internal PATTERNINFO msoDrawingGroup = new PATTERNINFO();
        internal OverlayInfo overlayInfo = new OverlayInfo();
        internal byte[] buffer = new byte[0x2020];
        internal byte[] externSheet = new byte[1538];

        internal bool isReadMode;
        internal bool isOverlay;
        internal bool isProtect;
        internal bool isNormalEnd;
        internal int isContinue;
        internal bool isOverWrite;
        internal int maxSheet;
        internal int currentSheetNo;
        internal int baseFmtNo = 176;
        internal int xtiCount;
        internal double defaultFontPoint = 11.0;
        internal string defaultFontName = DEFAULTFONTNAME;
        internal int defaultColWidth = 2304;
        internal int colOffset;
        internal int colOffset2;
        internal short colSheetNo;
        internal short colSheetNo2;
        internal int rowOffset;
        internal short rowSheetNo;
        internal int[] rowPos;
        internal double rowHeight;
        internal int posCount = -1;
        internal int rowCount;
        internal int rowMax;
        internal short groupSheetNo;
        internal ushort selectSheetNo;
        internal uint macro;
        internal int version;
        internal string fileName;
        internal int sheetNameCounter;

        internal StreamMode StreamMode { get; set; }

        /// <summary>
        /// 読み込んだフォント (FONT レコード) の内容
        /// </summary>
        internal class FontInfo
        {
            internal string name;
            internal double point;
            internal int color;
            internal int style;
            internal int uline;
        }

        internal int CreateBook(string fileName, int sheetMax, int version) { throw new NotImplementedException(); }
        internal int OpenBook(string srcName, string dstName, string password, string temporaryPath) { throw new NotImplementedException(); }
        internal int ReadBook(string fileName) { throw new NotImplementedException(); }
        internal int CloseBook() { throw new NotImplementedException(); }
        internal int CancelClose() { throw new NotImplementedException(); }
        internal int ReadClose() { throw new NotImplementedException(); }
        internal int OpenClose(bool closeMode) { throw new NotImplementedException(); }
        internal void CopyTo(ref XlsBookData destination) { throw new NotImplementedException(); }

        internal XlsSheetData SelectSheet(int sheetNo) { throw new NotImplementedException(); }
        internal int AddSheet(int count, int position) { throw new NotImplementedException(); }
        internal int DeleteSheet(int sheetNo, int count) { throw new NotImplementedException(); }
        internal int CopySheet(int sheetNo, int position, string sheetName) { throw new NotImplementedException(); }
        internal int GetSheetCount() { throw new NotImplementedException(); }
        internal string GetSheetName(int sheetNo) { throw new NotImplementedException(); }
        internal string GetSheetNameFromIndex(int index) { throw new NotImplementedException(); }
        internal int GetActiveSheet() { throw new NotImplementedException(); }
        internal int SetActiveSheet(int sheetNo) { throw new NotImplementedException(); }

        internal CELLATTR GetXfPtr(int xfno) { throw new NotImplementedException(); }
        internal int GetXfor(ref CELLATTR baseAttr, ref CELLATTR cellAttr, bool isOr) { throw new NotImplementedException(); }
        internal int GetFontNo(string fontName, double fontPoint, int fontColor, int fontStyle, int fontULine) { throw new NotImplementedException(); }
        internal int GetFont(int fontNo, ref string fontName, ref double fontPoint, ref int fontColor, ref int fontStyle, ref int fontULine) { throw new NotImplementedException(); }
        internal int GetCellFont(int fontNo, ref string fontName, ref double fontPoint, ref int fontColor, ref int fontStyle, ref int fontULine) { throw new NotImplementedException(); }
        internal int GetCellFntNo(short xfno) { throw new NotImplementedException(); }
        internal void GetDefaultFont(ref string fontName, ref double fontPoint) { throw new NotImplementedException(); }
        internal void SetDefaultFont(string fontName, double fontPoint) { throw new NotImplementedException(); }
        internal string GetFmt(int fmtNo) { throw new NotImplementedException(); }
        internal int GetFmtNo(string format) { throw new NotImplementedException(); }
        internal int GetAttrDetails(int xfno, AttrType attrType, ref int detail) { throw new NotImplementedException(); }
        internal void GetAttrCount(ref int attr, ref int format, ref int font) { throw new NotImplementedException(); }
        internal Color[] GetPalette() { throw new NotImplementedException(); }

        internal int GetStartPos(int sheetNo) { throw new NotImplementedException(); }
        internal void StartSheet(int sheetNo) { throw new NotImplementedException(); }
        internal int GetRowOffset(int y) { throw new NotImplementedException(); }
        internal int RefTableAccess(int sheetNo) { throw new NotImplementedException(); }
        internal int GetPatternCount(ref int count) { throw new NotImplementedException(); }
        internal string GetName(int nameNo) { throw new NotImplementedException(); }
        internal void SetKeyword(string keyword) { throw new NotImplementedException(); }
        internal int GetVersion() { throw new NotImplementedException(); }

        /// <summary>
        /// 描画グループのデータ内の OfficeArtFDGG の位置を返します (なければ -1)
        /// </summary>
        internal static int GetFDGG(byte[] bytes, short length) { throw new NotImplementedException(); }
    }
}
