/*
 * Holds the report data model: a list of Document objects that can be looked up by name, plus
 * plain classes for paper, cells, shapes, sheet views and print pages, and a helper that builds
 * numbered output file names. ViewData owns the per-sheet lists of cells, attributes, fonts and
 * ShapeInfo objects. Disposing a ViewData disposes its shapes, and disposing a ShapeInfo frees any
 * GDI enhanced-metafile handle it holds. FormatFileName keeps its options in fields set through
 * properties, and GetFileName combines them with a path, a counter and the current time on each
 * call.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Text;

namespace JalvoRia.VBReport8
{
    /// <summary>
    /// Documents クラスのコレクションのインスタンス化。List&lt;Document>を継承する。
    /// </summary>
    public class Documents : List<Document>
    {
        public Documents()
        {

        }

        /// <summary>
        /// レポートID で検索する。
        /// </summary>
        /// <param name="name">レポートID名</param>
        /// <returns>レポート文書情報</returns>
        public Document this[string name]
        {
            get
            {
                // Searches the list in order and returns the first document whose DocumentName
                // equals name exactly (ordinal, case-sensitive), so a duplicate name hides every
                // later entry with that name.
                foreach (Document document in this)
                {
                    if (name == document.DocumentName)
                    {
                        return document;
                    }
                }
                // No match returns null rather than throwing, so callers must check the result.
                return null;
            }
        }

        /// <summary>
        /// Document インスタンスをクリアする。
        /// </summary>
        public void AllClear()
        {
            // Disposes each Document but leaves it in the list, so Count is unchanged and the
            // indexer can still return a disposed document.
            foreach (Document document in this)
            {
                document.Dispose();
            }
        }

        /// <summary>
        /// Document インスタンスをクリアする。
        /// </summary>
        public void AllOnlyClear()
        {
            foreach (Document document in this)
            {
                // Calls Clear on each Document without disposing it, and every entry stays in the
                // list.
                document.Clear();
            }
        }
    }

    /// <summary>
    /// 用紙情報のクラス。
    /// </summary>
    public class PaperInfo
    {
        /// <summary>
        /// 用紙サイズID。
        /// </summary>
        public int Kind;
        /// <summary>
        /// 用紙サイズ名。
        /// </summary>
        public string PaperName;
        /// <summary>
        /// 用紙の幅を指定。
        /// </summary>
        public int Width;
        /// <summary>
        /// 用紙の高さを指定。
        /// </summary>
        public int Height;
    }

    /// <summary>
    /// Shape線情報。
    /// </summary>
    public class ShapeLine
    {
        /// <summary>
        /// Holds values only: nothing here checks widths, styles or arrow bytes.
        /// </summary>
        public int width;
        /// <summary>
        /// ShapeInfo's constructor sets this to 0 for every new shape.
        /// </summary>
        public uint style;
        public Color foreColor;
        public Color backColor;
        public byte arrowStyleS;
        public byte arrowSizeS;
        public byte arrowStyleE;
        public byte arrowSizeE;
    }

    /// <summary>
    /// Shape塗り潰し情報。
    /// </summary>
    public class ShapeFill
    {
        /// <summary>
        /// ShapeInfo's constructor sets this to 0 as well, in the same chained assignment as the
        /// line style.
        /// </summary>
        public uint style;
        public Color foreColor;
        public Color backColor;
    }

    /// <summary>
    /// Shape文字情報。
    /// </summary>
    public class ShapeText
    {
        /// <summary>
        /// 文字の水平位置。0x00：左詰め 0x10：センタリング 0x20：右詰め
        /// </summary>
        public byte alcH;

        /// <summary>
        /// 文字の垂直位置。0x00：上詰め 0x10：センタリング 0x20：下詰め
        /// </summary>
        public byte alcV;

        /// <summary>
        /// 配置(Excel97以降で有効)。b0：横書き b1：縦書き b29-31：文字方向 0:n/a 1:0 2:90 3:180 4:270
        /// </summary>
        public byte alcO97;

        /// <summary>
        /// 余白指定フラグ
        /// </summary>
        public byte space;

        /// <summary>
        /// 文字情報の格納場所
        /// </summary>
        public long pos;

        /// <summary>
        /// 上左下右余白
        /// </summary>
        public Rectangle margin;
    }

    /// <summary>
    /// OLE、Arrow、他objectの情報。
    /// </summary>
    public class ShapeObject
    {
        /// <summary>
        /// OLEイメージの格納場所
        /// </summary>
        public int pos;

        /// <summary>
        /// hEnhMetaFileのハンドル
        /// </summary>
        public int handle;

        /// <summary>
        /// 他ファイルからのOLEイメージ
        /// </summary>
        public byte[] oleImage;
    }
    
    /// <summary>
    /// 印刷
    /// </summary>
    public class PageData
    {
        /// <summary>
		/// シート番号(1～99)
		/// </summary>
		public int sheetNo;
        /// <summary>
        /// ページ番号
        /// </summary>
        public int pageNo;
    }

    /// <summary>
    /// セル情報。
    /// </summary>
    public class CellData
    {
        /// <summary>
        /// A cell record with no behaviour of its own; sign, isNamedCell and isValidFormula stay 0
        /// and false until something sets them.
        /// </summary>
        public int type;
        public Rectangle start;
        public Rectangle end;
        public long pos;
        public string fmt;
        /// <summary>
        /// 名前定義がある場合はこのフラグはセットされる。
        /// </summary>
        public bool isNamedCell;
        /// <summary>
        /// check formula
        /// </summary>
        public string formula;
        /// <summary>
        /// 有効な式、数値の場合はfalseがセットされる。
        /// </summary>
        public bool isValidFormula;
        /// <summary>
        /// 正負区分。0:正 1:負
        /// </summary>
        public Int16 sign;
    }

    /// <summary>
    /// セル文字列情報。
    /// </summary>
    public class SerializeText : IDisposable
    {
        /// <summary>
        /// Created here so Add works at once. Dispose clears the list and then sets it to null, and
        /// any later use of textInfoList throws NullReferenceException.
        /// </summary>
        public List<TextInfo> textInfoList = new List<TextInfo>();
        public int xfno;

        public void Dispose()
        {
            // The list is cleared before the field is dropped, so it releases its TextInfo
            // references even if another object still points at the same list.
            textInfoList.Clear();
            textInfoList = null;
        }
    }

    /// <summary>
    /// Shape情報のクラス。
    /// </summary>
    public class ShapeInfo : IDisposable
    {
        /// <summary>
        /// Set by Dispose(bool) so the metafile handle is deleted at most once, however many times
        /// Dispose is called.
        /// </summary>
        protected bool disposed;
        public int shapeType;
        /// <summary>
        /// The four part objects are created with the ShapeInfo, so they are not null after
        /// construction unless a caller replaces them.
        /// </summary>
        public ShapeLine shapeLine = new ShapeLine();
        public ShapeFill shapeFill = new ShapeFill();
        public ShapeText shapeText = new ShapeText();
        public ShapeObject shapeObject = new ShapeObject();
        public int angle;
        public int yellowPoint1;
        public int yellowPoint2;
        /// <summary>
        /// rect and rectRelative start as Rectangle.Empty; flipH and flipV start false.
        /// </summary>
        public Rectangle rect;
        public Rectangle rectRelative;
        /// <summary>
        /// Starts as an empty string rather than null, so readers can use name without a null
        /// check.
        /// </summary>
        public string name = "";
        /// <summary>
        /// shape image
        /// </summary>
        public byte[] image;
        /// <summary>
        /// shape image type
        /// </summary>
        public Type imageType;
        /// <summary>
        /// gragh image by xlsx
        /// </summary>
        public byte[] graphImage;
        /// <summary>
        /// gragh image area by xlsx
        /// </summary>
        public Rectangle graphArea;
        public bool flipH;
        public bool flipV;
        /// <summary>
        /// 描画タイプ 0:shape 1:bitmap 2:EnhMetafile(xlsx graph) 3:EnhMetafile(graph)
        /// </summary>
        public int drawType;

        /// <summary>
        /// DeleteEnhMetaFile
        /// </summary>
        /// <param name="hEnhMetaFile"></param>
        /// <returns></returns>
        [System.Runtime.InteropServices.DllImport("gdi32.dll", EntryPoint = "DeleteEnhMetaFile")]
        static extern bool DeleteEnhMetaFile(IntPtr hEnhMetaFile);

        public ShapeInfo()
        {
            // A pos of -1 marks that no text or OLE image position is stored. A handle of 0 means
            // there is no metafile, which keeps Dispose from calling DeleteEnhMetaFile.
            shapeText.pos = -1;
            shapeObject.pos = -1;
            shapeObject.handle = 0;
            shapeLine.style = shapeFill.style = 0;
        }

        /// <summary>
        /// 開放処理を行う。
        /// </summary>
        public void Dispose()
        {
            // ShapeInfo declares no finalizer, so the metafile handle is deleted only when Dispose
            // is called explicitly.
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// リソースの開放を行う。
        /// </summary>
        /// <param name="disposing"></param>
        protected virtual void Dispose(bool disposing)
        {
            if (!this.disposed)
            {
                if (disposing)
                {
                    // The int handle is widened to IntPtr for the gdi32 call. The bool result is
                    // not checked, and disposed is set either way.
                    if (shapeObject.handle != 0)
                    {
                        DeleteEnhMetaFile((IntPtr)shapeObject.handle);
                    }
                }
                disposed = true;
            }
        }
    }

    /// <summary>
    /// View情報のクラス。
    /// </summary>
    public class ViewData : IDisposable
    {
        protected bool disposed;
        /// <summary>
        /// Stays -1 until a sheet number is assigned.
        /// </summary>
        public int sheetNo = -1;
        public int scale;
        public int paperKind;
        public PaperInfo paperInfo;
        public int orientation;
        public int resolution;
        public int attrCount;
        public int fontCount;
        public int headerMargin;
        public int footerMargin;
        public int paperWidth;
        public int paperHeight;
        public int pageRectCount;
        public int dataCount;
        public string defFontName = "MS UI Gothic";
        public double defFontPoint = 11;
        public Rectangle marginArea;
        public string sheetName;
        public int[] cellWidth;
        public int[] cellHeight;
        public string[] formatArray;
        public string headerString;
        public string footerString;
        public string area;
        public string paperName = "";
        public int defFontColor;
        public int defFontStyle;
        public int defFontULine;
        public Rectangle marginOrg;
        public int headerOrg;
        public int footerOrg;
        public int paperWidthOrg;
        public int paperHeightOrg;
        public int[] widthOrg;
        public int[] heightOrg;
        public bool userPaper;
        /// <summary>
        /// Every list field starts empty, and Dispose sets them to null. Clear, or an Add on any of
        /// these lists, throws after Dispose.
        /// </summary>
        public List<Rectangle> pageRect = new List<Rectangle>();
        public List<int> breakV = new List<int>();
        public List<int> breakH = new List<int>();
        public List<CellData> cellData = new List<CellData>();
        public List<CellAttrInfo> attrInfo = new List<CellAttrInfo>();
        public List<FontInfo> fontInfo = new List<FontInfo>();
        public int shapeCount;
        public List<ShapeInfo> shapeInfo = new List<ShapeInfo>();
        public Point offset = new Point(0, 0);
        public int order;
        public int center;
        public bool setPage;
        /// <summary>
        /// The number &amp;P shows on this page when its sheet sets a first page number (0: its place in the document).
        /// </summary>
        public int pageNo;
        public bool isComplete;
        public Rectangle[] mergeRectArray;
        internal bool isDspZeros;
        /// <summary>
        /// Views start visible; isDspZeros starts false.
        /// </summary>
        public bool isVisible = true;
        public DataValidation[] dataValidations;
        public Rectangle[] printAreas;
        public ConditionalFormatting[] conditionalFormattings;
        public Hyperlink[] hyperlinks;
        /// <summary>
        /// The book's palette: colour numbers of attrInfo and fontInfo index it.
        /// </summary>
        public Color[] palette;
        /// <summary>
        /// nameArray and the two SerializeText lists start null. Neither Clear nor Dispose touches
        /// them, so ViewData never disposes the SerializeText objects they hold.
        /// </summary>
        public List<string> nameArray;
        public List<SerializeText> cellTextInfoList;
        public List<SerializeText> shapeTextInfoList;

        /// <summary>
        /// 開放処理を行う。
        /// </summary>
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// リソースの開放を行う。
        /// </summary>
        /// <param name="disposing"></param>
        protected virtual void Dispose(bool disposing)
        {
            if (!this.disposed)
            {
                if (disposing)
                {
                    // Each ShapeInfo is disposed first so its metafile handle is deleted; emptying
                    // the list alone would drop the objects without freeing their handles.
                    int count = shapeInfo.Count;
                    for (int i = 0; i < count; i++)
                    {
                        shapeInfo[i].Dispose();
                    }
                    // Clear runs before the fields are nulled, because Clear dereferences every
                    // list.
                    this.Clear();
                    pageRect = null;
                    cellData = null;
                    attrInfo = null;
                    fontInfo = null;
                    breakV = null;
                    breakH = null;
                    shapeInfo = null;
                }
                disposed = true;
            }
        }

        /// <summary>
        /// Empties the seven lists without disposing any ShapeInfo, so a shape's metafile handle is
        /// deleted only if something else disposes that shape.
        /// </summary>
        public void Clear()
        {
            pageRect.Clear();
            cellData.Clear();
            attrInfo.Clear();
            fontInfo.Clear();
            breakV.Clear();
            breakH.Clear();
            shapeInfo.Clear();
        }
    }

    /// <summary>
    /// ファイル名を元に連番で採番する推奨ファイル名を取得する。
    /// </summary>
    public class FormatFileName
    {
        /// <summary>
        /// Defaults: the original file name is kept, additions go after it, a five-digit counter is
        /// on, and the date and the extra string are off.
        /// </summary>
        private bool useFileName = true;
        private AddPosition addPosition = AddPosition.After;
        private int counter = 0;
        private string stringValue = "";
        /// <summary>
        /// GetFileName appends the counter only while number is non-negative.
        /// </summary>
        private int number = 1;
        private uint digit = 5;
        private string dateFormat = "";
        private string paramSeparator = "";
        private bool useOption = false;
        private bool addDate = false;
        private bool addString = false;
        private bool addNumber = true;
        private int formatFileNameMode;

        /// <summary>
        /// ユーザがオプション指定
        /// </summary>
        public bool UseOption
        {
            get { return useOption; }
            set { useOption = value; }
        }

        /// <summary>
        /// オリジナルファイル名をファイル名に結合するか。
        /// </summary>
        public bool UseFileName
        {
            get { return useFileName; }
            set { useFileName = value; }
        }

        /// <summary>
        /// 追加位置
        /// </summary>
        public AddPosition AddPosition
        {
            get { return addPosition; }
            set { addPosition = value; }
        }

        /// <summary>
        /// The getter maps null or empty to an empty string. GetFileName only ever inserts the
        /// first character, so a separator of "-_" behaves like "-".
        /// </summary>
        public string Separator
        {
            get
            {
                if (paramSeparator == null || paramSeparator.Length == 0)
                {
                    return "";
                }
                return paramSeparator;
            }
            set
            {
                // Because ToString is called on value, assigning null throws
                // NullReferenceException. That keeps paramSeparator non-null for GetFileName's
                // Length checks.
                paramSeparator = value.ToString();
            }
        }

        /// <summary>
        /// ファイル名に記述する文字列
        /// </summary>
        public string StringValue
        {
            get { return stringValue; }
            set { stringValue = value; }
        }

        /// 記述する数値の初期値
        public int Number
        {
            get { return number; }
            // Setting Number also resets counter to the same value.
            set { number = value; counter = value; }
        }

        /// 記述する数値の桁数
        public uint Digit
        {
            get { return digit; }
            set { digit = value; }
        }

        /// <summary>
        /// 日付を記述するか
        /// </summary>
        public bool AddDate
        {
            get { return addDate; }
            set { addDate = value; }
        }

        /// <summary>
        /// 日付書式
        /// </summary>
        public string DateFormat
        {
            get { return dateFormat; }
            set { dateFormat = value; }
        }

        /// <summary>
        /// 指定文字列を記述するか
        /// </summary>
        public bool AddString
        {
            get { return addString; }
            set { addString = value; }
        }
        /// <summary>
        /// 連番を記述するか
        /// </summary>
        public bool AddNumber
        {
            get { return addNumber; }
            set { addNumber = value; }
        }

        public int FormatFileNameMode
        {
            get { return formatFileNameMode; }
            set { formatFileNameMode = value; }
        }

        /// <summary>
        /// ファイル名を元に連番で採番する推奨ファイル名を取得する。
        /// </summary>
        /// <param name="baseFileName">ファイル名</param>
        /// <param name="sourceFileName">フォルダ名のみのファイル名</param>
        /// <param name="count">連番</param>
        /// <param name="defaultExt">デフォルト拡張子</param>
        /// <returns>新ファイル名</returns>
        public string GetFileName(string baseFileName, string sourceFileName, int count, string defaultExt)
        {
            // addName collects the extra string, the date and the counter, always in that order,
            // joined by the first character of the separator.
            string addName = "";
            // GetDirectoryName returns null for a root path, and the fallback keeps such a path as
            // the directory when it exists. A bare name such as "out.pdf" gives an empty string
            // instead, which later produces a result with no folder.
            string dirName = System.IO.Path.GetDirectoryName(baseFileName);
            if (dirName == null)
            {
                if (System.IO.Directory.Exists(baseFileName))
                {
                    dirName = baseFileName;
                }
            }
            // The extension comes from baseFileName when it has one, with its leading dot (for
            // example ".pdf"); otherwise defaultExt is appended exactly as passed.
            string extName = System.IO.Path.GetExtension(baseFileName).Length != 0
                    ? System.IO.Path.GetExtension(baseFileName) : defaultExt;
            // Only the stem of sourceFileName is used; its folder and extension are dropped.
            string fileName = System.IO.Path.GetFileNameWithoutExtension(sourceFileName);
            if (!useFileName) fileName = "";
            // The string is added only when enabled and non-empty. Because it comes first, no
            // separator is ever put before it.
            if (addString && stringValue.Length != 0)
            {
                addName += stringValue;
            }
            if (addDate)
            {
                string dateTime = GetDateTimeString(dateFormat);
                // A separator goes between parts only when something comes before it and a
                // separator is set.
                if (addName.Length != 0 && paramSeparator.Length != 0)
                {
                    addName += paramSeparator[0].ToString();
                }
                addName += dateTime;
            }
            // The value printed is the count argument; number only has to be non-negative for the
            // counter to appear. With digit 5 the format becomes "{0:D5}", so count 12 gives
            // "00012", while 123456 stays "123456" because D pads but never truncates.
            if (addNumber && number >= 0)
            {
                string format = string.Format("D{0:D}", digit);
                format = "{0:" + format + "}";
                if (addName.Length != 0 && paramSeparator.Length != 0)
                {
                    addName += paramSeparator[0].ToString();
                }
                addName += string.Format(format, count);
            }
            // Before gives addName, then the separator, then the stem; After gives the stem, then
            // the separator, then addName. The separator is skipped when either side is empty, so
            // turning off the stem leaves no stray separator. Example: base "C:\out\x.pdf", source
            // "report.xls", count 3, separator "_", counter only, After gives
            // "C:\out\report_00003.pdf".
            if (addPosition == AddPosition.Before)
            {
                if (addName.Length != 0 && paramSeparator.Length != 0 && fileName.Length != 0)
                {
                    addName += paramSeparator[0].ToString();
                }
                fileName = addName + fileName;
            }
            else
            {
                if (addName.Length != 0 && paramSeparator.Length != 0 && fileName.Length != 0)
                {
                    fileName += paramSeparator[0].ToString();
                }
                fileName += addName;
            }
            fileName += extName;
            // An empty directory means baseFileName had no folder part, so the bare name is
            // returned; otherwise a backslash joins the directory and the name.
            if (dirName != null && dirName.Length == 0)
            {
                return fileName;
            }
            return dirName + "\\" + fileName;
        }

        /// <summary>
        /// Tokens are replaced in a fixed, case-sensitive order. YYYY comes before YY so a
        /// four-digit year is not split, and MM (month) stays distinct from mm (minutes).
        /// </summary>
        private string GetDateTimeString(string format)
        {
            // The clock is read once, so every token comes from the same instant.
            DateTime dt = DateTime.Now;
            String Year = String.Format("{0:D4}", dt.Year);
            String Month = String.Format("{0:D2}", dt.Month);
            String Day = String.Format("{0:D2}", dt.Day);
            // dt.Hour runs from 0 to 23, so hh is a 24-hour value.
            String Hour = String.Format("{0:D2}", dt.Hour);
            String Minute = String.Format("{0:D2}", dt.Minute);
            String Second = String.Format("{0:D2}", dt.Second);
            StringBuilder sb;
            if (format == null || format.Length == 0)
            {
                // A null or empty format falls back to YYYYMMDD-hhmmss: eight date digits, a
                // hyphen and six time digits.
                sb = new StringBuilder("YYYYMMDD-hhmmss");
            }
            else
            {
                sb = new StringBuilder(format);
            }
            sb = sb.Replace("YYYY", Year);
            // YY takes the last two digits of the four-digit year.
            sb = sb.Replace("YY", Year.Substring(2));
            sb = sb.Replace("MM", Month);
            sb = sb.Replace("DD", Day);
            sb = sb.Replace("hh", Hour);
            sb = sb.Replace("mm", Minute);
            sb = sb.Replace("ss", Second);
            return sb.ToString();
        }
    }
}
