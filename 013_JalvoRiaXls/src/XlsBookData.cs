/*
 * Holds one open workbook: the global records as XlsList fields, an XlsSheetData per sheet and the
 * settings used to write them back. CreateBook starts a new file, OpenBook loads a template for
 * editing with an optional separate output, and ReadBook loads read-only. CloseBook and
 * OpenClose(true) build the stream with BuildStream before the storage is closed, then write it;
 * CancelClose closes without writing and deletes the file at fileName, and ReadClose only closes
 * storage. CopyTo duplicates the whole book including its sheets, and Dispose releases the sheets
 * and every global list.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using JalvoRia.VBReport8;

namespace JalvoRia.Xls
{
    /// <summary>
    /// ブック (Workbook ストリームのグローバル部分と各シート)
    /// </summary>
    /// <remarks>
    /// The globals are kept as record lists in file order (init: BOF to BOOKBOOL, then font,
    /// fmt, xf, style, palette, ...); each sheet is an XlsSheetData. XlsBookData.Read.cs fills
    /// them from a file, XlsBookData.Write.cs writes them back as one BIFF8 Workbook stream.
    /// </remarks>
    internal partial class XlsBookData : XlsDisposable
    {
        internal const string DEFAULTFONTNAME = "ＭＳ Ｐゴシック";

        /// <summary>
        /// Storage the built stream is written to; every close method returns a negative NotOpened
        /// code while it is null.
        /// </summary>
        internal XlsStorage baseXlsStorage;
        /// <summary>
        /// Indexed by sheet number; BuildStream writes entries 0 to maxSheet - 1, so the list must
        /// hold at least maxSheet sheets.
        /// </summary>
        internal List<XlsSheetData> xlsSheetData = new List<XlsSheetData>();
        internal NameInfo nameInfo = new NameInfo();
        internal List<CELLATTR> cellAttrs = new List<CELLATTR>();
        /// <summary>FONT レコードを読み取った内容 (font と同じ順)</summary>
        internal List<FontInfo> fontInfos = new List<FontInfo>();

        /// <summary>
        /// Global record lists; GlobalLists returns every one of them in a fixed order that Dispose
        /// and CopyTo use.
        /// </summary>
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
        /// <summary>数式の組み立てやレコードの読込みに使う作業領域</summary>
        internal byte[] buffer = new byte[0x2040];
        internal byte[] externSheet = new byte[1538];

        internal bool isReadMode;
        internal bool isOverlay;
        internal bool isProtect;
        internal bool isNormalEnd;
        internal int isContinue;
        internal bool isOverWrite;
        /// <summary>
        /// Number of sheets BuildStream writes; CreateBook and CopyTo set it alongside
        /// xlsSheetData.
        /// </summary>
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
        /// <summary>アクティブシート (WINDOW1 の itabCur)</summary>
        internal ushort selectSheetNo;
        internal uint macro;
        internal int version;
        internal string fileName;
        /// <summary>追加したシートの名前の番号</summary>
        internal int sheetNameCounter;

        /// <summary>読込み時の、シートの行ブロック (DBCELL で区切られた範囲) ごとの位置</summary>
        private List<List<RowBlock>> rowBlocks = new List<List<RowBlock>>();
        /// <summary>書込み先 (OpenBook の出力先。null なら読込み元へ上書き)</summary>
        private string outputName;

        internal StreamMode StreamMode { get; set; }

        /// <summary>
        /// FONT レコードの内容
        /// </summary>
        internal class FontInfo
        {
            internal string name;
            internal double point;
            internal int color;
            internal int style;
            internal int uline;
        }

        /// <summary>
        /// 読み込んだシートの行ブロック
        /// </summary>
        private class RowBlock
        {
            internal int firstRow;
            internal int lastRow;
            internal int position;
        }

        /// <summary>
        /// 新しいブックを作成します
        /// </summary>
        /// <param name="fileName">作成するファイル</param>
        /// <param name="sheetMax">シート数</param>
        /// <param name="version">Excel のバージョン (xlsVersion の値。0 以下は既定)</param>
        internal int CreateBook(string fileName, int sheetMax, int version)
        {
            // A fresh storage object for each call; a positive version overrides its excelVersion,
            // otherwise its default stays.
            baseXlsStorage = new XlsStorage();
            if (version > 0) baseXlsStorage.excelVersion = version;
            if (!baseXlsStorage.CreateStorage(fileName))
            {
                // Errors come back as a negative ErrorNo, and the other fields are left as they
                // were.
                return -(int)ErrorNo.OpenFailed;
            }
            this.fileName = fileName;
            isReadMode = false;
            // Globals are created before the sheets, which are added in order with names from
            // NextSheetName; sheetMax 0 gives a book with no sheets.
            CreateGlobals();
            for (int i = 0; i < sheetMax; i++)
            {
                xlsSheetData.Add(NewSheet(NextSheetName()));
            }
            maxSheet = sheetMax;
            baseXlsStorage.sheetCount = sheetMax;
            // Binds nameInfo to the same name and nameXTI lists that BuildStream writes.
            nameInfo.Attach(name, nameXTI);
            return 0;
        }

        /// <summary>
        /// テンプレートを読み込んで編集できるようにします
        /// </summary>
        /// <param name="srcName">読み込むファイル</param>
        /// <param name="dstName">保存先 (null なら srcName に上書き)</param>
        /// <param name="password">読込みパスワード</param>
        /// <param name="temporaryPath">一時ファイルの場所</param>
        internal int OpenBook(string srcName, string dstName, string password, string temporaryPath)
        {
            // Load is called with false here, unlike ReadBook's true; on failure its error is
            // returned and nothing below runs.
            int result = Load(srcName, password, false);
            if (result != 0) return result;
            outputName = dstName;
            // A null or empty dstName means saving back to srcName, recorded in fileName,
            // overlayInfo and isOverWrite.
            fileName = string.IsNullOrEmpty(dstName) ? srcName : dstName;
            overlayInfo.templateFileName = srcName;
            overlayInfo.fileName = fileName;
            overlayInfo.isOverWrite = string.IsNullOrEmpty(dstName);
            isOverWrite = overlayInfo.isOverWrite;
            // The output starts as a copy of the template, which a saved report (SaveReportFile) reopens.
            if (!isOverWrite && string.Compare(Path.GetFullPath(srcName), Path.GetFullPath(dstName), StringComparison.OrdinalIgnoreCase) != 0)
            {
                File.Copy(srcName, dstName, true);
            }
            return 0;
        }

        /// <summary>
        /// ブックを読込み専用で開きます
        /// </summary>
        internal int ReadBook(string fileName)
        {
            // fileName is set only when loading succeeds.
            int result = Load(fileName, null, true);
            if (result != 0) return result;
            this.fileName = fileName;
            return 0;
        }

        /// <summary>
        /// 作成したブックを保存して閉じます
        /// </summary>
        internal int CloseBook()
        {
            if (baseXlsStorage == null) return -(int)ErrorNo.NotOpened;
            // The stream is built while the storage is open, since BuildStream writes the
            // storage's shared strings; isNormalEnd is set only after the write and close.
            byte[] stream = BuildStream();
            baseXlsStorage.WriteStream(stream, stream.Length);
            baseXlsStorage.CloseStorage();
            isNormalEnd = true;
            return 0;
        }

        /// <summary>
        /// 作成したブックを保存せずに閉じます (作成したファイルは削除します)
        /// </summary>
        internal int CancelClose()
        {
            if (baseXlsStorage == null) return -(int)ErrorNo.NotOpened;
            // Unlike the other closes, CloseStorage gets false here; the file at fileName is then
            // deleted if it exists, and nothing is deleted when fileName is empty.
            baseXlsStorage.CloseStream();
            baseXlsStorage.CloseStorage(false);
            if (!string.IsNullOrEmpty(fileName) && File.Exists(fileName))
            {
                File.Delete(fileName);
            }
            return 0;
        }

        /// <summary>
        /// 読込み専用のブックを閉じます
        /// </summary>
        internal int ReadClose()
        {
            if (baseXlsStorage == null) return -(int)ErrorNo.NotOpened;
            baseXlsStorage.CloseStorage();
            return 0;
        }

        /// <summary>
        /// 開いたブックを閉じます
        /// </summary>
        /// <param name="closeMode">true: 保存先に書き込みます。false: 書き込みません。</param>
        internal int OpenClose(bool closeMode)
        {
            if (baseXlsStorage == null) return -(int)ErrorNo.NotOpened;
            string srcName = overlayInfo.templateFileName;
            // Serialization must come before CloseStorage, since BuildStream reads the storage's
            // shared strings; with closeMode false the storage is closed and nothing is written.
            byte[] stream = closeMode ? BuildStream() : null;
            baseXlsStorage.CloseStorage();
            if (!closeMode) return 0;

            // With no output name, the template itself is the target.
            string dstName = string.IsNullOrEmpty(outputName) ? srcName : outputName;
            try
            {
                // A distinct target is refreshed from the template and its attributes reset to
                // Normal, so a read-only template's copy can be rewritten; any exception from
                // either step becomes WriteFailed. When both paths name the same file the copy is
                // skipped.
                if (string.Compare(Path.GetFullPath(srcName), Path.GetFullPath(dstName), StringComparison.OrdinalIgnoreCase) != 0)
                {
                    File.Copy(srcName, dstName, true);
                    File.SetAttributes(dstName, FileAttributes.Normal);
                }
            }
            catch (Exception)
            {
                return -(int)ErrorNo.WriteFailed;
            }
            // A second storage object opens the target with the book's Excel version and receives
            // the stream; a failed CopyStream returns WriteFailed without writing.
            XlsStorage output = new XlsStorage();
            if (!output.CopyStream(dstName, baseXlsStorage.excelVersion))
            {
                return -(int)ErrorNo.WriteFailed;
            }
            output.WriteStream(stream, stream.Length);
            output.CloseStorage();
            isNormalEnd = true;
            return 0;
        }

        protected override void Dispose(bool disposing)
        {
            // Runs once: sheets are disposed and removed, then each global list is disposed;
            // base.Dispose is called in every case.
            if (!disposed && disposing)
            {
                foreach (XlsSheetData sheetData in xlsSheetData)
                {
                    if (sheetData != null) sheetData.Dispose();
                }
                xlsSheetData.Clear();
                foreach (XlsList list in GlobalLists())
                {
                    list.Dispose();
                }
            }
            base.Dispose(disposing);
        }

        private XlsList[] GlobalLists()
        {
            // CopyTo pairs source and destination lists by their position in this array, so the
            // order here is what matches each list to its counterpart.
            return new XlsList[] { init, font, fmt, xf, xfu, style, palette, sheet, name, image97, sharedString, frts, end, extsst, useselfs, country, nameEx, nameXTI, nameWork };
        }

        /// <summary>
        /// ブック全体を複写します (シートも複写します)
        /// </summary>
        internal void CopyTo(ref XlsBookData destination)
        {
            // A null destination gets a new book; an existing one has its lists, sheets and the
            // fields below overwritten, while fields not assigned here keep its own values.
            if (destination == null) destination = new XlsBookData();
            XlsList[] src = GlobalLists();
            XlsList[] dst = destination.GlobalLists();
            for (int i = 0; i < src.Length; i++)
            {
                dst[i].Copy(src[i], false, false);
            }
            if (baseXlsStorage != null)
            {
                if (destination.baseXlsStorage == null) destination.baseXlsStorage = new XlsStorage();
                baseXlsStorage.CopyTo(ref destination.baseXlsStorage);
                // sheetList is then assigned directly from the source storage.
                destination.baseXlsStorage.sheetList = baseXlsStorage.sheetList;
            }
            destination.xlsSheetData.Clear();
            foreach (XlsSheetData sheetData in xlsSheetData)
            {
                // Each sheet is copied into a new XlsSheetData whose owner is set to the
                // destination before CopyTo runs; isTabSelected is copied separately.
                XlsSheetData copy = new XlsSheetData();
                copy.xlsBookData = destination;
                sheetData.CopyTo(ref copy);
                copy.isTabSelected = sheetData.isTabSelected;
                destination.xlsSheetData.Add(copy);
            }
            // cellAttrs and fontInfos are emptied rather than copied.
            destination.cellAttrs.Clear();
            destination.fontInfos.Clear();
            // Copied byte for byte; both arrays have the same fixed length.
            Array.Copy(externSheet, destination.externSheet, externSheet.Length);
            destination.isReadMode = isReadMode;
            destination.isOverlay = isOverlay;
            destination.isProtect = isProtect;
            destination.isNormalEnd = isNormalEnd;
            destination.isContinue = isContinue;
            destination.isOverWrite = isOverWrite;
            destination.maxSheet = maxSheet;
            destination.currentSheetNo = currentSheetNo;
            destination.baseFmtNo = baseFmtNo;
            destination.xtiCount = xtiCount;
            destination.defaultFontPoint = defaultFontPoint;
            destination.defaultFontName = defaultFontName;
            destination.defaultColWidth = defaultColWidth;
            destination.selectSheetNo = selectSheetNo;
            destination.macro = macro;
            destination.version = version;
            destination.fileName = fileName;
            destination.sheetNameCounter = sheetNameCounter;
            destination.outputName = outputName;
            destination.overlayInfo.fileName = overlayInfo.fileName;
            destination.overlayInfo.templateFileName = overlayInfo.templateFileName;
            destination.overlayInfo.isOverWrite = overlayInfo.isOverWrite;
            // A reference assignment, so both books share one list of row blocks.
            destination.rowBlocks = rowBlocks;
            destination.StreamMode = StreamMode;
            // Binds the destination's nameInfo to its own copied name and nameXTI lists.
            destination.nameInfo.Attach(destination.name, destination.nameXTI);
        }

        /// <summary>
        /// 変数名のキーワードを設定します
        /// </summary>
        internal void SetKeyword(string keyword)
        {
            // keyword is set through the type, so it applies to every book, not just this one.
            XlsVarName.keyword = keyword;
        }

        /// <summary>
        /// ファイルのバージョン (読み込んだ RECALCID の値、なければ作成時の Excel のバージョン)
        /// </summary>
        internal int GetVersion()
        {
            // When the storage holds at least 8 version bytes, the 32-bit value at offset 4 is
            // returned; otherwise the storage's excelVersion, or this book's version field when
            // there is no storage.
            if (baseXlsStorage != null && baseXlsStorage.version != null && baseXlsStorage.version.Length >= 8)
            {
                return XlsBitConverter.ToInt32(baseXlsStorage.version, 4);
            }
            return baseXlsStorage != null ? baseXlsStorage.excelVersion : version;
        }
    }
}
