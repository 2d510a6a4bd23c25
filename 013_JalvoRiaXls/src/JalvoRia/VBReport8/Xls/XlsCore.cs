/*
 * Wraps an in-memory workbook (XlsBookData and its XlsSheetData sheets) behind a cursor-style API.
 * Cell or Pos selects a target, and properties such as Str, Value, Format or LineTop then read or
 * write it. CellToPosition parses address strings into zero-based rectangles whose Width and
 * Height hold end coordinates; each setter walks comma lists and variable names in a do-while
 * loop. Create, Read and Open calls fill an XlsBookInfo under a per-process named mutex, and
 * CloseBook saves or cancels, copies temporary files to output streams and disposes the book.
 * Failures are not thrown: SetError records them and ErrorNo reads them back.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Diagnostics;
using System.Drawing;
using System.IO;
using System.Security.AccessControl;
using System.Security.Principal;
using System.Text;
using System.Threading;
using JalvoRia.VBReport8;
using JalvoRia.Xls;

/// <summary>
/// 名前空間
/// </summary>
namespace JalvoRia.VBReport8.Xls
{
	/// <summary>
	/// エクスポート用クラス
	/// </summary>
	public class XlsCore : IDisposable
	{
		/// <summary>
		/// Address text that most cell members use when cellMode is Cell. It may hold a single
		/// cell, a range, a defined name, a variable name or a comma-separated list of these, and
		/// may end with an offset suffix of the form _[x:y] added by SetCell.
		/// </summary>
		private string cellString;										///< セルの文字列
		/// <summary>
		/// Chooses where the target comes from. Cell mode parses cellString; Pos mode makes
		/// CellToPosition return cellRectangle unchanged.
		/// </summary>
		private CellMode cellMode;										///< セル編集モード
		/// <summary>
		/// The book that every public member acts on. It is the same object as workBookInfo unless
		/// an Ex method or SelectBook switched it to a separately created book.
		/// </summary>
		private XlsBookInfo xlsBookInfo;								///< 処理対象のブック情報
		/// <summary>
		/// The book owned by this instance. The non-Ex Create, Read and Open methods use it, and
		/// Dispose closes and releases it.
		/// </summary>
		private XlsBookInfo workBookInfo;								///< 既定のブック情報
		/// <summary>
		/// Always holds a non-negative value, because SetError stores the absolute value of any
		/// code it is given.
		/// </summary>
		private ErrorNo errorNo;										///< 処理のエラー値

		/// <summary>
		/// Shared by all instances in the process. It stays null if the static constructor caught
		/// an access or application exception; MutexSet then reports failure and book creation ends
		/// with Timeout.
		/// </summary>
		private static Mutex mutex;										///< Mutex クラスのインスタンス
		/// <summary>
		/// Target set by Pos. X and Y are the start column and row, Width and Height the end column
		/// and row, and -1 in an end means the end equals the start.
		/// </summary>
		private Rectangle cellRectangle = new Rectangle(-1, -1, -1, -1);
		private string cellPosition = "";
		private string keyword = "**";									///< キーワード
		/// <summary>
		/// When empty, GetTemporaryFileName uses the system temporary file name instead.
		/// </summary>
		private string temporaryPath = "";								///< 一時ファイル格納場所
		/// <summary>
		/// Passed to MutexSet as the wait limit. Any value of int.MaxValue or more makes both
		/// MutexSet and MutexReset skip locking entirely.
		/// </summary>
		private uint waitTimeout = 5000;								///< WaitOneメソッドのタイムアウト時間（ミリ秒単位）

		private int componentKey;										///< コンポーネントキー
		/// <summary>
		/// sourceXls holds the backed-up template book used for repeated report generation.
		/// actualXls holds the filled book that SaveReport writes to serializeStream.
		/// </summary>
		private XlsSerializer sourceXls = new XlsSerializer();			///< ソースシリアライズクラス
		private XlsSerializer actualXls = new XlsSerializer();			///< 実テーブルシリアライズクラス
		/// <summary>
		/// Last values computed by SetDefaultWidth. GetDefaultColWidth and GetDefCharWidth fall
		/// back to them when the selected book has none.
		/// </summary>
		private int defaultColWidth;									///< 規定の列幅
		private int defaultCharWidth;									///< 規定の列幅の0埋め文字数
		private Color[] colorPalettes;									///< カラーパレット情報
		/// <summary>
		/// Copied into every XlsBookData that CreateBook, ReadBook and OpenBook create, so it must
		/// be set before a book is created to take effect.
		/// </summary>
		private StreamMode streamMode;									///< ストリーモードによる動作
		/// <summary>
		/// Opened by OpenStream and shared by LoadSourceReport, SaveReport and SaveReportFile. It
		/// is null until OpenStream succeeds and again after CloseStream.
		/// </summary>
		private FileStream serializeStream;								///< シリアライズストリーム

		const int _MAX_PATH = 260;										///< 最大パス長
		const int _MAX_FNAME = 256;										///< 最大ファイル名長
		const int _SHEET_MAX = 3;										///< 作成時の初期シート数
		const int _ERROR_OPEN = (-1);									///< エラー値

		const int _MAX_KEYWORD = 64;									///< キーワードの最大キー長
		const int _MUTEX_WAIT_MSEC = 5000;								///< WaitHandle.WaitOne 一回のタイムアウトまでの時間（単位：ミリ秒）

		const int _MAX_CELL_POSITION = 256;								///< アドレス（アルファベット）の最大位置
		/// <summary>
		/// Used as an inclusive bound on zero-based rows in the range checks, so a row index of
		/// 65536 passes them.
		/// </summary>
		const int _MAX_ROW = 65536;										///< RowSizeを変更した際には変更の事(1行="0"～65536)
		const int _MAX_COLUMN = 256;									///< ColumnSizeを変更した際には変更の事(1列="A"～IV)
		const int _MAX_FORMAT = 255;									///< 書式の最大長
		const int _COMPONENT_KEY = 800912677;							///< コンポーネント識別キー②
		const int _MAX_PALETTE = 64;									///< パレットの最大数
		const int _MAX_BUILTINFMT = 58;									///< ユーザー定義の最小書式ID
		const int _MAX_FORMULALENGTH = 8192;							///< 数式結果の文字列の最大長

		/// <summary>
		/// XlsCore オブジェクトクラスの静的コンストラクタ
		/// </summary>
		/// <remarks>
		/// XlsCore オブジェクトクラスで一つだけ静的インスタンスを
		/// WaitHandle.WaitOne で使用
		/// </remarks>
		static XlsCore(){
			bool prev;
			// The mutex name includes the current process id, so each process gets its own mutex
			// and the lock serializes book creation and opening only among instances in that
			// process.
			string pipeName = string.Format("XlsCore7R{0}", Process.GetCurrentProcess().Id);

			try{
				// An access rule granting Synchronize and Modify to the world SID is attached.
				// Where access control is not supported, the NotSupportedException branch creates
				// the same named mutex without security settings.
				MutexSecurity security = new MutexSecurity();
				MutexAccessRule rule = new MutexAccessRule(new SecurityIdentifier(WellKnownSidType.WorldSid, null), MutexRights.Synchronize | MutexRights.Modify, AccessControlType.Allow);
				security.AddAccessRule(rule);
				mutex = new Mutex(false, pipeName, out prev, security);
			}
			catch(System.NotSupportedException){
				mutex = new Mutex(false, pipeName);
			}
			catch(System.UnauthorizedAccessException){
			}
			catch(System.ApplicationException){
			}
		}

		protected bool disposed = false;								///< TRUE:解放済/FALSE:未解放

		/// <summary>
		/// コンストラクタ
		/// </summary>
		/// <param name="setKey">コンポーネントキー</param>
		public XlsCore(int setKey) {
			// Any other key leaves workBookInfo and xlsBookInfo null. IsValid then fails, so
			// book-dependent members only record NotOpened.
			if (setKey != _COMPONENT_KEY) { return; }
			this.componentKey = setKey;
			this.workBookInfo = new XlsBookInfo();
			this.InitBookInfo(this.workBookInfo);
			this.xlsBookInfo = this.workBookInfo;
		}

		/// <summary>リソースの解放</summary>
		public void Dispose() {
			this.Dispose(true);
			GC.SuppressFinalize(this);
		}

		/// <summary>リソースの解放</summary>
		protected virtual void Dispose(bool disposing) {
			// Calls after the first do nothing, so Dispose may be repeated.
			if (this.disposed) { return; }
			// If the owned book is still open it is closed with closeMode false, and its book data
			// is then disposed. Books created by the Ex methods are separate objects and are not
			// touched here.
			if (disposing && this.workBookInfo != null) {
				if (this.workBookInfo.openMode != OpenMode.NotOpen) {
					this.CloseBook(false, this.workBookInfo);
				}
				this.TermBookInfo(this.workBookInfo);
				this.workBookInfo = null;
			}
			this.disposed = true;
		}

		/// <summary>排他待ちのタイムアウト時間</summary>
		public uint WaitTimeout {
			set { waitTimeout = value; }
		}

		/// <summary>ストリームモード</summary>
		public StreamMode StreamMode {
			set { streamMode = value; }
		}

		/// <summary>エラー値</summary>
		public ErrorNo ErrorNo {
			get { return errorNo; }
		}

		/// <summary>オープン中のファイル名</summary>
		public string OpenFileName {
			get {
				// Returns the path stored in the book info. For stream output this is the
				// temporary file, not a path the caller supplied.
				if (!IsValid()) { return ""; }
				if (xlsBookInfo.xlsSheetData == null) {
					SetError(ErrorNo.SheetNotFound);
					return "";
				}
				return xlsBookInfo.fileName;
			}
		}

		/// <summary>ストリーム出力かどうか</summary>
		public bool IsStream {
			// True when the selected book was created or opened with an output Stream; CloseBook
			// later copies the temporary file into that stream.
			get { return xlsBookInfo.outStream != null; }
		}

		/// <summary>変数名のキーワード</summary>
		public string Keyword {
			set {
				// The field is assigned before any check, so the value is kept even when no book
				// is open. OpenBook re-applies it to each book it opens.
				keyword = value;
				if (!IsValid()) { return; }
				if (string.IsNullOrEmpty(value)) { return; }
				if (value.Length > _MAX_KEYWORD) {
					SetError(ErrorNo.InvalidParameter);
					return;
				}
				xlsBookInfo.xlsBookData.SetKeyword(keyword);
			}
		}

		/// <summary>変数名への挿入モード</summary>
		public VarInsertMode VarInsertMode {
			// The mode lives in a static field of XlsVarName, so setting it here affects every
			// instance in the process.
			get { return (VarInsertMode)XlsVarName.insertMode; }
			set { XlsVarName.insertMode = (int)value; }
		}

		/// <summary>シートが表示状態かどうか</summary>
		public bool IsVisibleSheet {
			get {
				if (!IsValid()) { return true; }
				if (xlsBookInfo.xlsSheetData == null) {
					SetError(ErrorNo.SheetNotFound);
					return true;
				}
				// A sheet state of zero is reported as visible; any other state counts as hidden.
				return xlsBookInfo.xlsSheetData.GetSheetState() == 0;
			}
		}

		/// <summary>一時ファイル格納場所</summary>
		public string TemporaryPath {
			set {
				if (string.IsNullOrEmpty(value)) { return; }
				if (value.Length > _MAX_PATH) {
					SetError(ErrorNo.InvalidParameter);
					return;
				}
				temporaryPath = value;
			}
		}

		/// <summary>対象シート番号</summary>
		public int SheetNo {
			set {
				if (!IsValid()) { return; }
				// The check lets a value equal to SheetCount through. SelectSheet returning null
				// for such an index then records SheetNotFound.
				if (value < 0 || value > SheetCount) {
					SetError(ErrorNo.InvalidParameter);
					return;
				}
				// sheetNo and the cached sheet object are updated together, and only after a
				// successful selection, so they always stay in step.
				XlsSheetData sheetData = xlsBookInfo.xlsBookData.SelectSheet(value);
				if (sheetData == null) {
					SetError(ErrorNo.SheetNotFound);
					return;
				}
				SetError(ErrorNo.NoError);
				xlsBookInfo.sheetNo = value;
				xlsBookInfo.xlsSheetData = sheetData;
			}
		}

		/// <summary>参照シート</summary>
		public string RefSheet {
			set {
				if (!IsValid()) { return; }
				if (string.IsNullOrEmpty(value)) { return; }
				if (xlsBookInfo.xlsSheetData == null) {
					SetError(ErrorNo.SheetNotFound);
					return;
				}
				// The sheet's return code becomes the error value directly, so a zero result
				// clears any earlier error.
				int result = xlsBookInfo.xlsSheetData.SetRefSheet(value);
				SetError((ErrorNo)result);
			}
		}

		/// <summary>シート名</summary>
		public string SheetName {
			get {
				if (!IsValid()) { return ""; }
				if (xlsBookInfo.xlsSheetData == null) {
					SetError(ErrorNo.SheetNotFound);
					return "";
				}
				return xlsBookInfo.xlsSheetData.GetSheetName();
			}
			set {
				if (!IsValid()) { return; }
				if (string.IsNullOrEmpty(value)) { return; }
				// Names longer than 31 characters are rejected before the sheet is touched.
				if (value.Length > 31) {
					SetError(ErrorNo.InvalidParameter);
					return;
				}
				if (xlsBookInfo.xlsSheetData == null) {
					SetError(ErrorNo.SheetNotFound);
					return;
				}
				xlsBookInfo.xlsSheetData.SetSheetName(value);
				SetError(ErrorNo.NoError);
			}
		}

		/// <summary>シート数</summary>
		public int SheetCount {
			get {
				if (!IsValid()) { return -1; }
				return xlsBookInfo.xlsBookData.GetSheetCount();
			}
		}

		/// <summary>アクティブシート</summary>
		public int ActiveSheet {
			get {
				if (!IsValid()) { return -1; }
				return xlsBookInfo.xlsBookData.GetActiveSheet();
			}
			set {
				if (!IsValid()) { return; }
				int result = xlsBookInfo.xlsBookData.SetActiveSheet(value);
				SetError((ErrorNo)result);
			}
		}

		/// <summary>シートタブの選択状態</summary>
		public bool TabSelected {
			get {
				if (!IsValid()) { return false; }
				if (xlsBookInfo.xlsSheetData == null) {
					SetError(ErrorNo.SheetNotFound);
					return false;
				}
				return xlsBookInfo.xlsSheetData.GetTabSelected();
			}
			set {
				if (!IsValid()) { return; }
				if (xlsBookInfo.xlsSheetData == null) {
					SetError(ErrorNo.SheetNotFound);
					return;
				}
				int result = xlsBookInfo.xlsSheetData.SetTabSelected(value);
				SetError((ErrorNo)result);
			}
		}

		/// <summary>規定フォント名</summary>
		public string DefaultFontName {
			get {
				if (!IsValid()) { return ""; }
				string fontName = null;
				double fontPoint = 0;
				xlsBookInfo.xlsBookData.GetDefaultFont(ref fontName, ref fontPoint);
				return fontName;
			}
			set {
				if (!IsValid()) { return; }
				if (string.IsNullOrEmpty(value)) { return; }
				if (value.Length > 32) {
					SetError(ErrorNo.InvalidParameter);
					return;
				}
				// Passing 0 as the size changes only the name. The cached default column and
				// character widths are zeroed so that GetDefaultColWidth and GetDefCharWidth
				// recompute them. Every sheet's default row height is then rebuilt from its fonts.
				xlsBookInfo.xlsBookData.SetDefaultFont(value, 0);
				xlsBookInfo.defaultFontName = value;
				xlsBookInfo.defaultColWidth = 0;
				xlsBookInfo.defaultCharWidth = 0;
				SetDefaultRowHeight();
			}
		}

		/// <summary>規定フォントサイズ</summary>
		public double DefaultFontPoint {
			get {
				if (!IsValid()) { return -1; }
				string fontName = null;
				double fontPoint = 0;
				xlsBookInfo.xlsBookData.GetDefaultFont(ref fontName, ref fontPoint);
				return fontPoint;
			}
			set {
				if (!IsValid()) { return; }
				if (value < 1 || value > 409) {
					SetError(ErrorNo.InvalidParameter);
					return;
				}
				// A null name changes only the size. Valid sizes are 1 to 409 points inclusive,
				// and the same cache reset and row-height rebuild follow as for the name.
				xlsBookInfo.xlsBookData.SetDefaultFont(null, value);
				xlsBookInfo.defaultFontPoint = value;
				xlsBookInfo.defaultColWidth = 0;
				xlsBookInfo.defaultCharWidth = 0;
				SetDefaultRowHeight();
			}
		}

		/// <summary>枠線の表示</summary>
		public bool ModeGrid {
			set {
				if (!IsValid()) { return; }
				if (xlsBookInfo.xlsSheetData == null) {
					SetError(ErrorNo.SheetNotFound);
					return;
				}
				ErrorNo error = ErrorNo.NoError;
				// The grid flag is passed as 1 or 0. Any nonzero reply from the sheet is recorded
				// as InvalidParameter rather than as the sheet's own code.
				if (xlsBookInfo.xlsSheetData.SetGridMode(value ? 1 : 0) != 0) {
					error = ErrorNo.InvalidParameter;
				}
				SetError(error);
			}
		}

		/// <summary>表示倍率</summary>
		public int Zoom {
			set {
				if (!IsValid()) { return; }
				if (xlsBookInfo.xlsSheetData == null) {
					SetError(ErrorNo.SheetNotFound);
					return;
				}
				ErrorNo error = ErrorNo.NoError;
				if (xlsBookInfo.xlsSheetData.SetZoom(value) != 0) {
					error = ErrorNo.InvalidParameter;
				}
				SetError(error);
			}
		}

		/// <summary>ゼロ値を表示するかどうか</summary>
		public bool IsDspZeros {
			get {
				if (!IsValid()) { return true; }
				if (xlsBookInfo.xlsSheetData == null) {
					SetError(ErrorNo.SheetNotFound);
					return true;
				}
				return xlsBookInfo.xlsSheetData.GetDspZeros() != 0;
			}
		}

		/// <summary>列幅</summary>
		public double ColWidth {
			get {
				if (!IsValid()) { return 0; }
				if (xlsBookInfo.xlsSheetData == null) {
					SetError(ErrorNo.SheetNotFound);
					return 0;
				}
				string nextCell = null;
				string varCell = null;
				// Only the start column of the parsed address is used; range ends and later
				// comma-separated parts are ignored. Because varCell is null, a variable-name
				// address is not resolved and ends in InvalidCell.
				Rectangle rc = CellToPosition(xlsBookInfo.xlsBookData, cellString, ref nextCell, ref varCell);
				if (rc.X == -1 && rc.Y == -1) {
					SetError(ErrorNo.InvalidCell);
					return 0;
				}
				// The sheet data's column width is returned as it is.
				return xlsBookInfo.xlsSheetData.GetColWidth(rc.X);
			}
			set {
				if (!IsValid()) { return; }
				if (xlsBookInfo.xlsSheetData == null) {
					SetError(ErrorNo.SheetNotFound);
					return;
				}
				if (value < 0) {
					SetError(ErrorNo.InvalidParameter);
					return;
				}
				// Each comma-separated part is handled in turn: CellToPosition returns the rest of
				// the list in nextCell. The loop stops at the end of the list or at the first
				// write failure.
				string cell = cellString;
				string nextCell = null;
				string varCell = "";
				ErrorNo error = ErrorNo.NoError;
				do {
					if (!string.IsNullOrEmpty(nextCell)) { cell = nextCell; }
					Rectangle rc = CellToPosition(xlsBookInfo.xlsBookData, cell, ref nextCell, ref varCell);
					// For a variable name, rc holds only the _[x:y] offset. The offset is added to
					// the variable's position, and the result is treated as a single cell.
					if (!string.IsNullOrEmpty(varCell)) {
						Point varPos = xlsBookInfo.xlsSheetData.GetVarNamePos(varCell);
						if (varPos.X == -1 && varPos.Y == -1) {
							SetError(ErrorNo.VarNameNotFound);
							return;
						}
						rc.X += varPos.X;
						rc.Y += varPos.Y;
						rc.Width = rc.Height = -1;
						varCell = "";
					}
					if (rc.X == -1 && rc.Y == -1) {
						SetError(ErrorNo.InvalidCell);
						return;
					}
					// Width holds the end column. A value of -1 means a single column, so the end
					// is set equal to the start.
					if (rc.Width == -1) { rc.Width = rc.X; }
					// SetColWidth receives the width in hundredths: 8.5 becomes 850, and fractions
					// below 0.01 are truncated away.
					int width = (int)(value * 100);
					if (xlsBookInfo.xlsSheetData.SetColWidth(rc.X, rc.Width, width) != 0) {
						error = ErrorNo.WriteFailed;
						break;
					}
				} while (!string.IsNullOrEmpty(nextCell) && error == ErrorNo.NoError);
				SetError(error);
			}
		}

		/// <summary>行の高さ</summary>
		public double RowHeight {
			get {
				if (!IsValid()) { return 0; }
				if (xlsBookInfo.xlsSheetData == null) {
					SetError(ErrorNo.SheetNotFound);
					return 0;
				}
				string nextCell = null;
				string varCell = null;
				Rectangle rc = CellToPosition(xlsBookInfo.xlsBookData, cellString, ref nextCell, ref varCell);
				if (rc.X == -1 && rc.Y == -1) {
					SetError(ErrorNo.InvalidCell);
					return 0;
				}
				// Only the start row of the address is used.
				return xlsBookInfo.xlsSheetData.GetRowHeight(rc.Y);
			}
			set {
				if (!IsValid()) { return; }
				if (value < 0) {
					SetError(ErrorNo.InvalidParameter);
					return;
				}
				if (xlsBookInfo.xlsSheetData == null) {
					SetError(ErrorNo.SheetNotFound);
					return;
				}
				string cell = cellString;
				string nextCell = null;
				string varCell = "";
				ErrorNo error = ErrorNo.NoError;
				do {
					if (!string.IsNullOrEmpty(nextCell)) { cell = nextCell; }
					Rectangle rc = CellToPosition(xlsBookInfo.xlsBookData, cell, ref nextCell, ref varCell);
					if (!string.IsNullOrEmpty(varCell)) {
						Point varPos = xlsBookInfo.xlsSheetData.GetVarNamePos(varCell);
						if (varPos.X == -1 && varPos.Y == -1) {
							SetError(ErrorNo.VarNameNotFound);
							return;
						}
						rc.X += varPos.X;
						rc.Y += varPos.Y;
						rc.Width = rc.Height = -1;
						varCell = "";
					}
					if (rc.X == -1 && rc.Y == -1) {
						SetError(ErrorNo.InvalidCell);
						return;
					}
					// Each row from the start row to the end row inclusive is set separately, so
					// rows 2..4 mean three SetRowHeight calls. A failure stops the loop.
					if (rc.Height == -1) { rc.Height = rc.Y; }
					for (int row = rc.Y; row <= rc.Height; row++) {
						if (xlsBookInfo.xlsSheetData.SetRowHeight(row, value) != 0) {
							error = ErrorNo.WriteFailed;
							break;
						}
					}
				} while (!string.IsNullOrEmpty(nextCell) && error == ErrorNo.NoError);
				SetError(error);
			}
		}

		/// <summary>セルの文字列</summary>
		public string Str {
			get {
				if (!IsValid()) { return ""; }
				string text = "";
				if (xlsBookInfo.xlsSheetData == null) {
					SetError(ErrorNo.SheetNotFound);
					return text;
				}
				string nextCell = null;
				string varCell = null;
				// varCell is null here, so a variable-name address is not resolved and reaches
				// GetCellData as position (-1, -1).
				Rectangle rc = CellToPosition(xlsBookInfo.xlsBookData, cellString, ref nextCell, ref varCell);
				double dbl = 0;
				int num = 0;
				short xfno = 0;
				string formula = null;
				// The switch below reads num for type 1 and dbl for types 2 and 3. Any other type
				// code returns text exactly as GetCellData left it.
				int type = xlsBookInfo.xlsSheetData.GetCellData(rc.X, rc.Y, ref num, ref dbl, ref text, ref xfno, ref formula);
				try {
					switch (type) {
					case 1:
						text = Convert.ToString(num);
						break;
					case 2:
						text = Convert.ToString(dbl);
						break;
					case 3:
						// Type 3 carries a code in dbl: -1 and 0 become TRUE and FALSE, 1 through
						// 7 become the standard error literals, and any other code gives an empty
						// string.
						switch ((int)dbl) {
						case -1: text = "TRUE"; break;
						case 0: text = "FALSE"; break;
						case 1: text = "#NULL!"; break;
						case 2: text = "#DIV/0!"; break;
						case 3: text = "#VALUE!"; break;
						case 4: text = "#REF!"; break;
						case 5: text = "#NAME?"; break;
						case 6: text = "#NUM!"; break;
						case 7: text = "#N/A"; break;
						default: text = ""; break;
						}
						break;
					}
				}
				catch {
					SetError(ErrorNo.InvalidData);
				}
				return text;
			}
			set {
				// When the book was opened with ReadBook, writes return without touching the cell
				// and without setting an error.
				if (IsReadMode) { return; }
				if (!IsValid()) { return; }
				if (xlsBookInfo.xlsSheetData == null) {
					SetError(ErrorNo.SheetNotFound);
					return;
				}
				string cell = cellString;
				string nextCell = null;
				string varCell = "";
				ErrorNo error = ErrorNo.NoError;
				do {
					if (!string.IsNullOrEmpty(nextCell)) { cell = nextCell; }
					Rectangle rc = CellToPosition(xlsBookInfo.xlsBookData, cell, ref nextCell, ref varCell);
					// For a variable name, WriteString receives the name together with the _[x:y]
					// offset. Unless XlsVarName.IsKeyword reports the new value itself as a
					// keyword, VarNameToString is also called, and its success clears any error
					// from WriteString.
					if (!string.IsNullOrEmpty(varCell)) {
						int result = xlsBookInfo.xlsSheetData.WriteString(varCell, rc.X, rc.Y, value);
						if (result != 0) { error = (ErrorNo)result; }
						if (!IsKeyword(value)) {
							result = xlsBookInfo.xlsSheetData.VarNameToString(varCell, value);
							if (result == 0) { error = ErrorNo.NoError; }
						}
						varCell = "";
					}
					else {
						if (rc.X == -1 && rc.Y == -1) {
							SetError(ErrorNo.InvalidCell);
							return;
						}
						// Every cell of the rectangle is written row by row, with -1 ends
						// collapsing to the start. A1:B2 therefore means four writes and a single
						// cell one write.
						for (int y = rc.Y; y <= (rc.Height == -1 ? rc.Y : rc.Height); y++) {
							for (int x = rc.X; x <= (rc.Width == -1 ? rc.X : rc.Width); x++) {
								if (xlsBookInfo.xlsSheetData.WriteString(x, y, value) != 0) {
									error = ErrorNo.WriteFailed;
									break;
								}
							}
							if (error != ErrorNo.NoError) { break; }
						}
					}
				} while (!string.IsNullOrEmpty(nextCell) && error == ErrorNo.NoError);
				SetError(error);
			}
		}

		/// <summary>セルの整数値</summary>
		public int Long {
			get {
				int num = 0;
				if (!IsValid()) { return num; }
				if (xlsBookInfo.xlsSheetData == null) {
					SetError(ErrorNo.SheetNotFound);
					return num;
				}
				string nextCell = null;
				string varCell = null;
				Rectangle rc = CellToPosition(xlsBookInfo.xlsBookData, cellString, ref nextCell, ref varCell);
				double dbl = 0;
				short xfno = 0;
				string text = null;
				string formula = null;
				// Types 2 and 3 are truncated toward zero, so 3.9 gives 3 and TRUE gives -1. Type
				// 4 text is parsed; if parsing fails, InvalidData is recorded and the value
				// already in num is returned.
				int type = xlsBookInfo.xlsSheetData.GetCellData(rc.X, rc.Y, ref num, ref dbl, ref text, ref xfno, ref formula);
				try {
					switch (type) {
					case 2:
					case 3:
						num = (int)dbl;
						break;
					case 4:
						num = Convert.ToInt32(text);
						break;
					}
				}
				catch {
					SetError(ErrorNo.InvalidData);
				}
				return num;
			}
			set {
				if (IsReadMode) { return; }
				if (!IsValid()) { return; }
				if (xlsBookInfo.xlsSheetData == null) {
					SetError(ErrorNo.SheetNotFound);
					return;
				}
				string cell = cellString;
				string nextCell = null;
				string varCell = "";
				ErrorNo error = ErrorNo.NoError;
				do {
					if (!string.IsNullOrEmpty(nextCell)) { cell = nextCell; }
					Rectangle rc = CellToPosition(xlsBookInfo.xlsBookData, cell, ref nextCell, ref varCell);
					if (!string.IsNullOrEmpty(varCell)) {
						// Variable-name writes pass the name and offset to the sheet. A failure is
						// recorded as the sheet's own code rather than WriteFailed.
						int result = xlsBookInfo.xlsSheetData.WriteNumber(varCell, rc.X, rc.Y, value);
						if (result != 0) { error = (ErrorNo)result; }
						varCell = "";
					}
					else {
						if (rc.X == -1 && rc.Y == -1) {
							SetError(ErrorNo.InvalidCell);
							return;
						}
						for (int y = rc.Y; y <= (rc.Height == -1 ? rc.Y : rc.Height); y++) {
							for (int x = rc.X; x <= (rc.Width == -1 ? rc.X : rc.Width); x++) {
								if (xlsBookInfo.xlsSheetData.WriteNumber(x, y, value) != 0) {
									error = ErrorNo.WriteFailed;
									break;
								}
							}
							if (error != ErrorNo.NoError) { break; }
						}
					}
				} while (!string.IsNullOrEmpty(nextCell) && error == ErrorNo.NoError);
				SetError(error);
			}
		}

		/// <summary>セルの実数値</summary>
		public double Double {
			get {
				double dbl = 0;
				if (!IsValid()) { return dbl; }
				if (xlsBookInfo.xlsSheetData == null) {
					SetError(ErrorNo.SheetNotFound);
					return dbl;
				}
				string nextCell = null;
				string varCell = null;
				Rectangle rc = CellToPosition(xlsBookInfo.xlsBookData, cellString, ref nextCell, ref varCell);
				short xfno = 0;
				int num = 0;
				string text = null;
				string formula = null;
				// Type 1 is widened from num and type 4 is parsed from text. Types 2 and 3 return
				// dbl as GetCellData filled it.
				int type = xlsBookInfo.xlsSheetData.GetCellData(rc.X, rc.Y, ref num, ref dbl, ref text, ref xfno, ref formula);
				try {
					switch (type) {
					case 1:
						dbl = Convert.ToDouble(num);
						break;
					case 4:
						dbl = Convert.ToDouble(text);
						break;
					}
				}
				catch {
					SetError(ErrorNo.InvalidData);
				}
				return dbl;
			}
			set {
				if (IsReadMode) { return; }
				if (!IsValid()) { return; }
				if (xlsBookInfo.xlsSheetData == null) {
					SetError(ErrorNo.SheetNotFound);
					return;
				}
				// NaN and infinities are rejected before any cell is written.
				if (double.IsNaN(value) || double.IsInfinity(value)) {
					SetError(ErrorNo.InvalidData);
					return;
				}
				string cell = cellString;
				string nextCell = null;
				string varCell = "";
				ErrorNo error = ErrorNo.NoError;
				do {
					if (!string.IsNullOrEmpty(nextCell)) { cell = nextCell; }
					Rectangle rc = CellToPosition(xlsBookInfo.xlsBookData, cell, ref nextCell, ref varCell);
					if (!string.IsNullOrEmpty(varCell)) {
						int result = xlsBookInfo.xlsSheetData.WriteDouble(varCell, rc.X, rc.Y, value);
						if (result != 0) { error = (ErrorNo)result; }
						varCell = "";
					}
					else {
						if (rc.X == -1 && rc.Y == -1) {
							SetError(ErrorNo.InvalidCell);
							return;
						}
						for (int y = rc.Y; y <= (rc.Height == -1 ? rc.Y : rc.Height); y++) {
							for (int x = rc.X; x <= (rc.Width == -1 ? rc.X : rc.Width); x++) {
								if (xlsBookInfo.xlsSheetData.WriteDouble(x, y, value) != 0) {
									error = ErrorNo.WriteFailed;
									break;
								}
							}
							if (error != ErrorNo.NoError) { break; }
						}
					}
				} while (!string.IsNullOrEmpty(nextCell) && error == ErrorNo.NoError);
				SetError(error);
			}
		}

		/// <summary>セルの値</summary>
		public object Value {
			get {
				object data = null;
				if (!IsValid()) { return data; }
				if (xlsBookInfo.xlsSheetData == null) {
					SetError(ErrorNo.SheetNotFound);
					return data;
				}
				string nextCell = null;
				string varCell = null;
				Rectangle rc = CellToPosition(xlsBookInfo.xlsBookData, cellString, ref nextCell, ref varCell);
				short xfno = 0;
				int num = 0;
				double dbl = 0;
				string text = null;
				string formula = null;
				// Unlike Str, numbers keep their type: type 1 gives a boxed int, type 2 a boxed
				// double and type 4 the text. An unmatched type returns null.
				int type = xlsBookInfo.xlsSheetData.GetCellData(rc.X, rc.Y, ref num, ref dbl, ref text, ref xfno, ref formula);
				try {
					switch (type) {
					case 1:
						data = num;
						break;
					case 2:
						data = dbl;
						break;
					case 3:
						switch ((int)dbl) {
						case -1: data = "TRUE"; break;
						case 0: data = "FALSE"; break;
						case 1: data = "#NULL!"; break;
						case 2: data = "#DIV/0!"; break;
						case 3: data = "#VALUE!"; break;
						case 4: data = "#REF!"; break;
						case 5: data = "#NAME?"; break;
						case 6: data = "#NUM!"; break;
						case 7: data = "#N/A"; break;
						default: data = ""; break;
						}
						break;
					case 4:
						data = text;
						break;
					}
				}
				catch {
					SetError(ErrorNo.InvalidData);
				}
				return data;
			}
			set {
				if (IsReadMode) { return; }
				if (!IsValid()) { return; }
				if (value == null) { return; }
				double number = 0;
				try {
					// Dispatches on the runtime type. Integer types up to UInt32 go through Long;
					// for UInt32 values above int.MaxValue, Convert.ToInt32 throws
					// OverflowException and the catch records InvalidData. Int64 and UInt64 go
					// through Double and lose precision beyond 2^53.
					switch (Type.GetTypeCode(value.GetType())) {
					case TypeCode.SByte:
					case TypeCode.Byte:
					case TypeCode.Int16:
					case TypeCode.UInt16:
					case TypeCode.Int32:
					case TypeCode.UInt32:
						Long = Convert.ToInt32(value);
						break;
					case TypeCode.Double:
					case TypeCode.Single:
					case TypeCode.Decimal:
						number = Convert.ToDouble(value);
						if (double.IsNaN(number) || double.IsInfinity(number)) {
							SetError(ErrorNo.InvalidData);
							return;
						}
						Double = number;
						break;
					// Dates are stored as OLE Automation serial numbers, so noon adds 0.5 to the
					// serial of its day.
					case TypeCode.DateTime:
						number = Convert.ToDateTime(value).ToOADate();
						if (double.IsNaN(number) || double.IsInfinity(number)) {
							SetError(ErrorNo.InvalidData);
							return;
						}
						Double = number;
						break;
					case TypeCode.Int64:
					case TypeCode.UInt64:
						Double = Convert.ToDouble(value);
						break;
					default:
						// Any other type is written as text. A string that starts with '=' and is
						// longer than one character is written as a formula, so "=" alone stays
						// plain text.
						string text = value.ToString();
						if (text.Length > 1 && text[0] == '=') {
							Func = text;
						}
						else {
							Str = text;
						}
						break;
					}
				}
				catch {
					SetError(ErrorNo.InvalidData);
				}
			}
		}

		/// <summary>
		/// データセットの先頭テーブルを現在位置から書き込む
		/// </summary>
		/// <param name="dataSource">DataSet</param>
		public void SetDataSource(object dataSource) {
			if (!IsValid()) { return; }
			if (dataSource == null) { return; }
			int startX = -1;
			int startY = -1;
			try {
				// The current cell gives the top-left corner. If it cannot be resolved, or
				// resolves to a negative position, writing starts at A1.
				GetCurrentPos(ref startX, ref startY);
			}
			catch {
				startX = startY = 0;
			}
			if (startX < 0 || startY < 0) { startX = startY = 0; }
			// Only the first table of the DataSet is written.
			DataSet dataSet = (DataSet)dataSource;
			// Rows beyond 65536 and columns beyond 256 are dropped.
			int rowCount = Math.Min(dataSet.Tables[0].Rows.Count, _MAX_ROW);
			int colCount = Math.Min(dataSet.Tables[0].Columns.Count, _MAX_COLUMN);
			// Each value is written to the sheet cell offset from the start position by its table
			// row and column.
			for (int y = 0; y < rowCount; y++) {
				for (int x = 0; x < colCount; x++) {
					object data = dataSet.Tables[0].Rows[y][x];
					if (data == null) { continue; }
					// DBNull values are not null, so they reach the default branch below and are
					// written as DBNull's empty string form.
					TypeCode typeCode = Type.GetTypeCode(data.GetType());
					switch (typeCode) {
					case TypeCode.SByte:
					case TypeCode.Byte:
					case TypeCode.Int16:
					case TypeCode.UInt16:
					case TypeCode.Int32:
						// Small integer types are written as integers. UInt32, the 64-bit
						// integers, the floating types and dates are written as doubles, with
						// dates converted through ToOADate.
						xlsBookInfo.xlsSheetData.WriteNumber(startX + x, startY + y, Convert.ToInt32(data));
						break;
					case TypeCode.UInt32:
					case TypeCode.Int64:
					case TypeCode.UInt64:
					case TypeCode.Single:
					case TypeCode.Double:
					case TypeCode.Decimal:
					case TypeCode.DateTime:
						double number = (typeCode == TypeCode.DateTime) ? Convert.ToDateTime(data).ToOADate() : Convert.ToDouble(data);
						// A NaN or infinite value stops the whole import with InvalidData; cells
						// written before it stay written.
						if (double.IsNaN(number) || double.IsInfinity(number)) {
							SetError(ErrorNo.InvalidData);
							return;
						}
						xlsBookInfo.xlsSheetData.WriteDouble(startX + x, startY + y, number);
						break;
					default:
						xlsBookInfo.xlsSheetData.WriteString(startX + x, startY + y, data.ToString());
						break;
					}
				}
			}
		}

		/// <summary>セルのデータ型</summary>
		public int DataType {
			get {
				if (!IsValid()) { return 0; }
				if (xlsBookInfo.xlsSheetData == null) {
					SetError(ErrorNo.SheetNotFound);
					return 0;
				}
				string nextCell = null;
				string varCell = null;
				Rectangle rc = CellToPosition(xlsBookInfo.xlsBookData, cellString, ref nextCell, ref varCell);
				// Reports the formatted data kind of the start cell through GetDataType.
				return GetDataType(rc.X, rc.Y);
			}
		}

		/// <summary>数式</summary>
		public string Func {
			set {
				if (IsReadMode) { return; }
				// Func and the Formula setter both write the formula with no cached result.
				Func2(value, null);
			}
		}

		/// <summary>数式</summary>
		public string Formula {
			get {
				if (!IsValid()) { return ""; }
				string text = null;
				if (xlsBookInfo.xlsSheetData == null) {
					SetError(ErrorNo.SheetNotFound);
					return text;
				}
				string nextCell = null;
				string varCell = null;
				Rectangle rc = CellToPosition(xlsBookInfo.xlsBookData, cellString, ref nextCell, ref varCell);
				double dbl = 0;
				int num = 0;
				short xfno = 0;
				string formula = "";
				// Only the formula out parameter is returned. It starts as an empty string, so for
				// a cell without a formula it is whatever GetCellData leaves there.
				xlsBookInfo.xlsSheetData.GetCellData(rc.X, rc.Y, ref num, ref dbl, ref text, ref xfno, ref formula);
				return formula;
			}
			set {
				if (IsReadMode) { return; }
				Func2(value, null);
			}
		}

		/// <summary>表示形式</summary>
		public string Format {
			get {
				if (!IsValid()) { return ""; }
				if (xlsBookInfo.xlsSheetData == null) {
					SetError(ErrorNo.SheetNotFound);
					return "";
				}
				// Reads the format number from the cell's attribute and converts it to its format
				// string. A -1 from GetAttrDetails is passed on to GetFmt unchanged.
				return GetFormat(GetAttrDetails(AttrType.Format));
			}
			set {
				if (!IsValid()) { return; }
				if (string.IsNullOrEmpty(value)) { return; }
				if (value.Length > _MAX_FORMAT) {
					SetError(ErrorNo.InvalidParameter);
					return;
				}
				// Japanese format keywords (the general keyword and the colour names) are mapped
				// to their English forms before the format number is looked up. Strings longer
				// than 255 characters are rejected first.
				StringBuilder format = new StringBuilder(value);
				format = format.Replace("G/標準", "General");
				format = format.Replace("g/標準", "General");
				format = format.Replace("赤", "Red");
				format = format.Replace("色", "Color");
				format = format.Replace("青", "Blue");
				format = format.Replace("緑", "Green");
				format = format.Replace("黄", "Yellow");
				format = format.Replace("白", "White");
				format = format.Replace("黒", "Black");
				format = format.Replace("水", "Cyan");
				format = format.Replace("紫", "Magenta");
				SetCellStyles(CellStyles.Format, format.ToString(), 0, 0);
			}
		}

		/// <summary>フォント名</summary>
		public string FontName {
			set {
				if (!IsValid()) { return; }
				if (string.IsNullOrEmpty(value)) { return; }
				if (value.Length > 32) {
					SetError(ErrorNo.InvalidParameter);
					return;
				}
				// Font names longer than 32 characters are rejected. SetFontInfo merges the change
				// with each target cell's existing font.
				SetCellStyles(CellStyles.FontName, value, 0, 0);
			}
		}

		/// <summary>フォントサイズ</summary>
		public double FontPoint {
			set {
				if (!IsValid()) { return; }
				if (value < 1 || value > 409) {
					SetError(ErrorNo.InvalidParameter);
					return;
				}
				SetCellStyles(CellStyles.FontPoint, "", value, 0);
			}
		}

		/// <summary>フォントの色</summary>
		public xlColor FontColor {
			set {
				if (!IsValid()) { return; }
				// The enum value is passed as the integer argument; SetCellAttr or SetFontInfo
				// decides which attribute field receives it.
				SetCellStyles(CellStyles.FontColor, "", 0, (int)value);
			}
		}

		/// <summary>フォントスタイル</summary>
		public FontStyle FontStyle {
			set {
				if (!IsValid()) { return; }
				SetCellStyles(CellStyles.FontStyle, "", 0, (int)value);
			}
		}

		/// <summary>下線</summary>
		public FontULine FontULine {
			set {
				if (!IsValid()) { return; }
				SetCellStyles(CellStyles.FontULine, "", 0, (int)value);
			}
		}

		/// <summary>塗りつぶしパターン</summary>
		public Pattern Pattern {
			set {
				if (!IsValid()) { return; }
				SetCellStyles(CellStyles.Pattern, "", 0, (int)value);
			}
		}

		/// <summary>前景色</summary>
		public xlColor ForeColor {
			set {
				if (!IsValid()) { return; }
				SetCellStyles(CellStyles.ForeColor, "", 0, (int)value);
			}
		}

		/// <summary>背景色</summary>
		public xlColor BackColor {
			set {
				if (!IsValid()) { return; }
				SetCellStyles(CellStyles.BackColor, "", 0, (int)value);
			}
		}

		/// <summary>横位置</summary>
		public HorizontalAlignment HorizontalAlignment {
			set {
				if (!IsValid()) { return; }
				SetCellStyles(CellStyles.HorizontalAlignment, "", 0, (int)value);
			}
		}

		/// <summary>縦位置</summary>
		public VerticalAlignment VerticalAlignment {
			set {
				if (!IsValid()) { return; }
				SetCellStyles(CellStyles.VerticalAlignment, "", 0, (int)value);
			}
		}

		/// <summary>文字の方向</summary>
		public Orientation Orientation {
			set {
				if (!IsValid()) { return; }
				SetCellStyles(CellStyles.Orientation, "", 0, (int)value);
			}
		}

		/// <summary>折り返して全体を表示</summary>
		public bool WrapText {
			set {
				if (!IsValid()) { return; }
				SetCellStyles(CellStyles.WrapText, "", 0, value ? 1 : 0);
			}
		}

		/// <summary>縮小して全体を表示</summary>
		public bool ShrinkToFit {
			set {
				if (!IsValid()) { return; }
				SetCellStyles(CellStyles.ShrinkToFit, "", 0, value ? 1 : 0);
			}
		}

		/// <summary>セルを結合</summary>
		public bool MergeCells {
			set {
				if (!IsValid()) { return; }
				SetCellStyles(CellStyles.MergeCells, "", 0, value ? 1 : 0);
			}
		}

		/// <summary>セルのロック</summary>
		public bool Locked {
			get {
				// Reads the start cell's attribute number, which is 15 when it cannot be resolved,
				// and reports whether that attribute's lock flag is nonzero.
				int attrNo = AttrNo;
				return xlsBookInfo.xlsSheetData.GetAttr(attrNo).fLocked != 0;
			}
			set {
				if (!IsValid()) { return; }
				SetCellStyles(CellStyles.Locked, "", 0, value ? 1 : 0);
			}
		}

		/// <summary>改ページ</summary>
		public bool Break {
			set {
				if (!IsValid()) { return; }
				if (xlsBookInfo.xlsSheetData == null) {
					SetError(ErrorNo.SheetNotFound);
					return;
				}
				int x = -1;
				int y = -1;
				// The page break is placed at the current cell position. The first argument, 2, is
				// passed to the sheet unchanged.
				GetCurrentPos(xlsBookInfo.xlsBookData, ref x, ref y);
				if (xlsBookInfo.xlsSheetData.Break(2, x, y, value) != 0) {
					SetError(ErrorNo.BreakFailed);
				}
			}
		}

		/// <summary>セルの属性番号</summary>
		public int AttrNo {
			get {
				// 15 is returned when no book, sheet or valid cell is available.
				int attrNo = 15;
				if (!IsValid()) { return attrNo; }
				if (xlsBookInfo.xlsSheetData == null) {
					SetError(ErrorNo.SheetNotFound);
					return attrNo;
				}
				string nextCell = null;
				string varCell = null;
				Rectangle rc = CellToPosition(xlsBookInfo.xlsBookData, cellString, ref nextCell, ref varCell);
				// Unlike the reading properties, either coordinate being -1 counts as invalid
				// here.
				if (rc.X == -1 || rc.Y == -1) {
					SetError(ErrorNo.InvalidCell);
					return attrNo;
				}
				attrNo = xlsBookInfo.xlsSheetData.GetCellAttrNo(rc.X, rc.Y);
				return attrNo;
			}
		}

		/// <summary>シートが保護されているかどうか</summary>
		public bool IsProtectedSheet {
			get {
				if (!IsValid()) { return false; }
				// Only a return code of -304 from CheckProtectedSheet counts as protected.
				return xlsBookInfo.xlsSheetData.CheckProtectedSheet() == -304;
			}
		}

		/// <summary>現在のセル位置を取得</summary>
		public void GetCurrentPos(ref int x, ref int y) {
			if (!IsValid()) { return; }
			int posX = 0;
			int posY = 0;
			// When the address cannot be resolved, both coordinates become -1.
			if (!GetCurrentPos(xlsBookInfo.xlsBookData, ref posX, ref posY)) {
				x = y = -1;
				return;
			}
			x = posX;
			y = posY;
		}

		/// <summary>ブックの新規作成</summary>
		public int CreateBook(string fileName, int sheetMax, xlsVersion fileVersion) {
			// Only the default book is checked for being open, and only when both its book and
			// sheet objects exist.
			if (workBookInfo.xlsBookData != null && workBookInfo.xlsSheetData != null) {
				SetError(ErrorNo.AlreadyOpened);
				return -1;
			}
			// The default book info is reset before reuse so that fields from a previous book do
			// not carry over.
			InitBookInfo(workBookInfo);
			int result = CreateBook(fileName, sheetMax, fileVersion, ref workBookInfo);
			xlsBookInfo = workBookInfo;
			return result;
		}

		/// <summary>ブックの新規作成（ストリーム出力）</summary>
		public int CreateBook(Stream outStream, int sheetMax, xlsVersion fileVersion) {
			if (workBookInfo.xlsBookData != null && workBookInfo.xlsSheetData != null) {
				SetError(ErrorNo.AlreadyOpened);
				return -1;
			}
			// Stream output goes through a temporary file. The book is written to that file, and
			// CloseBook copies its bytes to outStream and deletes it.
			string tempFile = GetTemporaryFileName();
			InitBookInfo(workBookInfo);
			int result = CreateBook(tempFile, sheetMax, fileVersion, ref workBookInfo);
			xlsBookInfo = workBookInfo;
			xlsBookInfo.outStream = outStream;
			return result;
		}

		/// <summary>ブックの新規作成（ブック情報を返す）</summary>
		public int CreateBookEx(string fileName, int sheetMax, xlsVersion fileVersion, out object bookInfo) {
			// Ex variants build a fresh XlsBookInfo, make it the selected book and hand it back as
			// an object for later SelectBook or CloseBookEx calls. They make no already-open
			// check.
			XlsBookInfo newBookInfo = new XlsBookInfo();
			InitBookInfo(newBookInfo);
			int result = CreateBook(fileName, sheetMax, fileVersion, ref newBookInfo);
			xlsBookInfo = newBookInfo;
			bookInfo = newBookInfo;
			return result;
		}

		/// <summary>ブックの新規作成（ストリーム出力、ブック情報を返す）</summary>
		public int CreateBookEx(Stream outStream, int sheetMax, xlsVersion fileVersion, out object bookInfo) {
			string tempFile = GetTemporaryFileName();
			XlsBookInfo newBookInfo = new XlsBookInfo();
			InitBookInfo(newBookInfo);
			int result = CreateBook(tempFile, sheetMax, fileVersion, ref newBookInfo);
			newBookInfo.outStream = outStream;
			xlsBookInfo = newBookInfo;
			bookInfo = newBookInfo;
			return result;
		}

		/// <summary>ブックの読み込み</summary>
		public int ReadBook(string fileName) {
			if (workBookInfo.xlsBookData != null && workBookInfo.xlsSheetData != null) {
				SetError(ErrorNo.AlreadyOpened);
				return -1;
			}
			InitBookInfo(workBookInfo);
			// A book opened this way is in Read mode, so every value setter returns without
			// writing.
			int result = ReadBook(fileName, ref workBookInfo);
			xlsBookInfo = workBookInfo;
			return result;
		}

		/// <summary>ブックの読み込み（ブック情報を返す）</summary>
		public int ReadBookEx(string fileName, out object bookInfo) {
			XlsBookInfo newBookInfo = new XlsBookInfo();
			InitBookInfo(newBookInfo);
			int result = ReadBook(fileName, ref newBookInfo);
			xlsBookInfo = newBookInfo;
			bookInfo = newBookInfo;
			return result;
		}

		/// <summary>ブックのオープン</summary>
		public int OpenBook(string fileName, string templateName) {
			return OpenBook(fileName, templateName, (string)null);
		}

		/// <summary>ブックのオープン（パスワード付き）</summary>
		public int OpenBook(string fileName, string templateName, string password) {
			if (workBookInfo.xlsBookData != null && workBookInfo.xlsSheetData != null) {
				SetError(ErrorNo.AlreadyOpened);
				return -1;
			}
			InitBookInfo(workBookInfo);
			int result = OpenBook(fileName, templateName, password, ref workBookInfo);
			xlsBookInfo = workBookInfo;
			return result;
		}

		/// <summary>ブックのオープン（ストリーム出力）</summary>
		public int OpenBook(Stream outStream, string templateName) {
			return OpenBook(outStream, templateName, (string)null);
		}

		/// <summary>ブックのオープン（ストリーム出力、パスワード付き）</summary>
		public int OpenBook(Stream outStream, string templateName, string password) {
			if (workBookInfo.xlsBookData != null && workBookInfo.xlsSheetData != null) {
				SetError(ErrorNo.AlreadyOpened);
				return -1;
			}
			string tempFile = GetTemporaryFileName();
			InitBookInfo(workBookInfo);
			int result = OpenBook(tempFile, templateName, password, ref workBookInfo);
			xlsBookInfo = workBookInfo;
			xlsBookInfo.outStream = outStream;
			return result;
		}

		/// <summary>ブックのオープン（ブック情報を返す）</summary>
		public int OpenBookEx(string fileName, string templateName, out object bookInfo) {
			return OpenBookEx(fileName, templateName, (string)null, out bookInfo);
		}

		/// <summary>ブックのオープン（パスワード付き、ブック情報を返す）</summary>
		public int OpenBookEx(string fileName, string templateName, string password, out object bookInfo) {
			// xlsBookInfo itself is passed by reference, so OpenBook fills the selected book
			// directly.
			xlsBookInfo = new XlsBookInfo();
			InitBookInfo(xlsBookInfo);
			int result = OpenBook(fileName, templateName, password, ref xlsBookInfo);
			bookInfo = xlsBookInfo;
			return result;
		}

		/// <summary>ブックのオープン（ストリーム出力、ブック情報を返す）</summary>
		public int OpenBookEx(Stream outStream, string templateName, out object bookInfo) {
			return OpenBookEx(outStream, templateName, (string)null, out bookInfo);
		}

		/// <summary>ブックのオープン（ストリーム出力、パスワード付き、ブック情報を返す）</summary>
		public int OpenBookEx(Stream outStream, string templateName, string password, out object bookInfo) {
			string tempFile = GetTemporaryFileName();
			xlsBookInfo = new XlsBookInfo();
			InitBookInfo(xlsBookInfo);
			int result = OpenBook(tempFile, templateName, password, ref xlsBookInfo);
			xlsBookInfo.outStream = outStream;
			bookInfo = xlsBookInfo;
			return result;
		}

		/// <summary>埋め込みテンプレートでブックをオープン</summary>
		public int OpenBookEmbed(string fileName, byte[] bytes) {
			if (workBookInfo.xlsBookData != null && workBookInfo.xlsSheetData != null) {
				SetError(ErrorNo.AlreadyOpened);
				return -1;
			}
			if (bytes == null) {
				SetError(ErrorNo.TemplateNotFound);
				return -1;
			}
			// The embedded template bytes are written to a temporary file. Its path is stored in
			// embedName, the file is used as the template, and CloseBook deletes it.
			string embedFile = GetTemporaryFileName();
			try {
				using (FileStream fs = new FileStream(embedFile, FileMode.Create)) {
					fs.Write(bytes, 0, bytes.Length);
				}
			}
			catch (Exception) {
				SetError(ErrorNo.TemporaryFile);
				return -1;
			}
			InitBookInfo(workBookInfo);
			workBookInfo.embedName = embedFile;
			int result = OpenBook(fileName, workBookInfo.embedName, (string)null, ref workBookInfo);
			xlsBookInfo = workBookInfo;
			return result;
		}

		/// <summary>埋め込みテンプレートでブックをオープン</summary>
		public int OpenBookEmbed(string fileName, Stream templateStream) {
			if (workBookInfo.xlsBookData != null && workBookInfo.xlsSheetData != null) {
				SetError(ErrorNo.AlreadyOpened);
				return -1;
			}
			if (templateStream == null) {
				SetError(ErrorNo.TemplateNotFound);
				return -1;
			}
			string embedFile = GetTemporaryFileName();
			// The template is read from the stream's current position into a buffer sized to the
			// stream's full length. The position is then restored, so the caller's stream is left
			// where it was.
			long position = templateStream.Position;
			byte[] buffer = new byte[(int)templateStream.Length];
			templateStream.Read(buffer, 0, (int)templateStream.Length);
			templateStream.Seek(position, SeekOrigin.Begin);
			try {
				using (FileStream fs = new FileStream(embedFile, FileMode.Create)) {
					fs.Write(buffer, 0, buffer.Length);
				}
			}
			catch (Exception) {
				SetError(ErrorNo.TemporaryFile);
				return -1;
			}
			InitBookInfo(workBookInfo);
			workBookInfo.embedName = embedFile;
			int result = OpenBook(fileName, workBookInfo.embedName, (string)null, ref workBookInfo);
			xlsBookInfo = workBookInfo;
			return result;
		}

		/// <summary>埋め込みテンプレートでブックをオープン（ストリーム出力）</summary>
		public int OpenBookEmbed(Stream outStream, byte[] bytes) {
			if (workBookInfo.xlsBookData != null && workBookInfo.xlsSheetData != null) {
				SetError(ErrorNo.AlreadyOpened);
				return -1;
			}
			if (bytes == null) {
				SetError(ErrorNo.TemplateNotFound);
				return -1;
			}
			string embedFile = GetTemporaryFileName();
			try {
				using (FileStream fs = new FileStream(embedFile, FileMode.Create)) {
					fs.Write(bytes, 0, bytes.Length);
				}
			}
			catch (Exception) {
				SetError(ErrorNo.TemporaryFile);
				return -1;
			}
			string tempFile = GetTemporaryFileName();
			InitBookInfo(workBookInfo);
			workBookInfo.embedName = embedFile;
			int result = OpenBook(tempFile, workBookInfo.embedName, (string)null, ref workBookInfo);
			xlsBookInfo = workBookInfo;
			xlsBookInfo.outStream = outStream;
			return result;
		}

		/// <summary>埋め込みテンプレートでブックをオープン（ストリーム出力）</summary>
		public int OpenBookEmbed(Stream outStream, Stream templateStream) {
			if (workBookInfo.xlsBookData != null && workBookInfo.xlsSheetData != null) {
				SetError(ErrorNo.AlreadyOpened);
				return -1;
			}
			if (templateStream == null) {
				SetError(ErrorNo.TemplateNotFound);
				return -1;
			}
			string embedFile = GetTemporaryFileName();
			long position = templateStream.Position;
			byte[] buffer = new byte[(int)templateStream.Length];
			templateStream.Read(buffer, 0, (int)templateStream.Length);
			templateStream.Seek(position, SeekOrigin.Begin);
			try {
				using (FileStream fs = new FileStream(embedFile, FileMode.Create)) {
					fs.Write(buffer, 0, buffer.Length);
				}
			}
			catch (Exception) {
				SetError(ErrorNo.TemporaryFile);
				return -1;
			}
			string tempFile = GetTemporaryFileName();
			InitBookInfo(workBookInfo);
			workBookInfo.embedName = embedFile;
			int result = OpenBook(tempFile, workBookInfo.embedName, (string)null, ref workBookInfo);
			xlsBookInfo = workBookInfo;
			xlsBookInfo.outStream = outStream;
			return result;
		}

		/// <summary>埋め込みテンプレートでブックをオープン（ブック情報を返す）</summary>
		public int OpenBookEmbedEx(string fileName, byte[] bytes, out object bookInfo) {
			bookInfo = null;
			if (bytes == null) {
				SetError(ErrorNo.TemplateNotFound);
				return -1;
			}
			string embedFile = GetTemporaryFileName();
			try {
				using (FileStream fs = new FileStream(embedFile, FileMode.Create)) {
					fs.Write(bytes, 0, bytes.Length);
				}
			}
			catch (Exception) {
				SetError(ErrorNo.TemporaryFile);
				return -1;
			}
			xlsBookInfo = new XlsBookInfo();
			InitBookInfo(xlsBookInfo);
			xlsBookInfo.embedName = embedFile;
			int result = OpenBook(fileName, xlsBookInfo.embedName, (string)null, ref xlsBookInfo);
			bookInfo = xlsBookInfo;
			return result;
		}

		/// <summary>埋め込みテンプレートでブックをオープン（ブック情報を返す）</summary>
		public int OpenBookEmbedEx(string fileName, Stream templateStream, out object bookInfo) {
			bookInfo = null;
			if (templateStream == null) {
				SetError(ErrorNo.TemplateNotFound);
				return -1;
			}
			string embedFile = GetTemporaryFileName();
			long position = templateStream.Position;
			byte[] buffer = new byte[(int)templateStream.Length];
			templateStream.Read(buffer, 0, (int)templateStream.Length);
			templateStream.Seek(position, SeekOrigin.Begin);
			try {
				using (FileStream fs = new FileStream(embedFile, FileMode.Create)) {
					fs.Write(buffer, 0, buffer.Length);
				}
			}
			catch (Exception) {
				SetError(ErrorNo.TemporaryFile);
				return -1;
			}
			xlsBookInfo = new XlsBookInfo();
			InitBookInfo(xlsBookInfo);
			xlsBookInfo.embedName = embedFile;
			int result = OpenBook(fileName, xlsBookInfo.embedName, (string)null, ref xlsBookInfo);
			bookInfo = xlsBookInfo;
			return result;
		}

		/// <summary>埋め込みテンプレートでブックをオープン（ストリーム出力、ブック情報を返す）</summary>
		public int OpenBookEmbedEx(Stream outStream, byte[] bytes, out object bookInfo) {
			bookInfo = null;
			if (bytes == null) {
				SetError(ErrorNo.TemplateNotFound);
				return -1;
			}
			string embedFile = GetTemporaryFileName();
			try {
				using (FileStream fs = new FileStream(embedFile, FileMode.Create)) {
					fs.Write(bytes, 0, bytes.Length);
				}
			}
			catch (Exception) {
				SetError(ErrorNo.TemporaryFile);
				return -1;
			}
			string tempFile = GetTemporaryFileName();
			xlsBookInfo = new XlsBookInfo();
			InitBookInfo(xlsBookInfo);
			xlsBookInfo.embedName = embedFile;
			int result = OpenBook(tempFile, xlsBookInfo.embedName, (string)null, ref xlsBookInfo);
			xlsBookInfo.outStream = outStream;
			bookInfo = xlsBookInfo;
			return result;
		}

		/// <summary>埋め込みテンプレートでブックをオープン（ストリーム出力、ブック情報を返す）</summary>
		public int OpenBookEmbedEx(Stream outStream, Stream templateStream, out object bookInfo) {
			bookInfo = null;
			if (templateStream == null) {
				SetError(ErrorNo.TemplateNotFound);
				return -1;
			}
			string embedFile = GetTemporaryFileName();
			long position = templateStream.Position;
			byte[] buffer = new byte[(int)templateStream.Length];
			templateStream.Read(buffer, 0, (int)templateStream.Length);
			templateStream.Seek(position, SeekOrigin.Begin);
			try {
				using (FileStream fs = new FileStream(embedFile, FileMode.Create)) {
					fs.Write(buffer, 0, buffer.Length);
				}
			}
			catch (Exception) {
				SetError(ErrorNo.TemporaryFile);
				return -1;
			}
			string tempFile = GetTemporaryFileName();
			xlsBookInfo = new XlsBookInfo();
			InitBookInfo(xlsBookInfo);
			xlsBookInfo.embedName = embedFile;
			int result = OpenBook(tempFile, xlsBookInfo.embedName, (string)null, ref xlsBookInfo);
			xlsBookInfo.outStream = outStream;
			bookInfo = xlsBookInfo;
			return result;
		}

		/// <summary>ブックのクローズ</summary>
		public void CloseBook(bool closeMode) {
			CloseBook(closeMode, workBookInfo);
		}

		/// <summary>指定ブックのクローズ</summary>
		public void CloseBookEx(bool closeMode, object bookInfo) {
			// Casts the handle returned by an Ex method back to XlsBookInfo. If the handle is
			// null, CloseBook records NotOpened.
			CloseBook(closeMode, (XlsBookInfo)bookInfo);
		}

		/// <summary>処理対象ブックの選択</summary>
		public void SelectBook(object bookInfo) {
			// Passing null reselects the instance's own default book.
			if (bookInfo == null) {
				if (workBookInfo == null) {
					SetError(ErrorNo.BookNotSelected);
					return;
				}
				xlsBookInfo = workBookInfo;
				return;
			}
			xlsBookInfo = (XlsBookInfo)bookInfo;
		}

		/// <summary>ページ設定</summary>
		public void PageMode(int pageMode, int scale, int orientation, int headerMargin, int footerMargin) {
			if (!IsValid()) { return; }
			// Negative arguments fall back to defaults: page mode 9, scale 100, and header and
			// footer margins of 13. Orientation is passed through as given.
			if (pageMode < 0) { pageMode = 9; }
			if (scale < 0) { scale = 100; }
			if (headerMargin < 0) { headerMargin = 13; }
			if (footerMargin < 0) { footerMargin = 13; }
			if (xlsBookInfo.xlsSheetData == null) {
				SetError(ErrorNo.SheetNotFound);
				return;
			}
			xlsBookInfo.xlsSheetData.SetPageMode(pageMode, scale, orientation, (double)headerMargin, (double)footerMargin);
		}

		/// <summary>シートの追加</summary>
		public void AddSheet(int sheetCount) {
			AddSheet(sheetCount, -1);
		}

		/// <summary>シートの追加（挿入位置指定）</summary>
		public void AddSheet(int sheetCount, int insertPosition) {
			if (!IsValid()) { return; }
			if (sheetCount <= 0) {
				SetError(ErrorNo.InvalidParameter);
				return;
			}
			int result = xlsBookInfo.xlsBookData.AddSheet(sheetCount, insertPosition);
			SetError((ErrorNo)result);
		}

		/// <summary>シートの削除</summary>
		public void DeleteSheet(int sheetNo, int deleteCount) {
			if (!IsValid()) { return; }
			int sheetCount = xlsBookInfo.xlsBookData.GetSheetCount();
			if (sheetNo < 0 || sheetNo >= sheetCount) {
				SetError(ErrorNo.SheetNotFound);
				return;
			}
			if (sheetNo < 0 || deleteCount <= 0) {
				SetError(ErrorNo.InvalidParameter);
				return;
			}
			int result = xlsBookInfo.xlsBookData.DeleteSheet(sheetNo, deleteCount);
			// The current sheet index is kept if it still exists; otherwise it moves to the last
			// remaining sheet, falling back to 0. With 5 sheets, current index 4 and 2 deleted, 4
			// >= 3, so index 2 is selected. The sheet object is reselected in either case, because
			// deleting earlier sheets shifts which sheet sits at an index.
			if (xlsBookInfo.sheetNo >= sheetCount - deleteCount) {
				xlsBookInfo.sheetNo = sheetCount - deleteCount - 1;
				XlsSheetData sheetData = xlsBookInfo.xlsBookData.SelectSheet(xlsBookInfo.sheetNo);
				if (sheetData == null) {
					xlsBookInfo.sheetNo = 0;
					sheetData = xlsBookInfo.xlsBookData.SelectSheet(xlsBookInfo.sheetNo);
				}
				xlsBookInfo.xlsSheetData = sheetData;
			}
			else {
				xlsBookInfo.xlsSheetData = xlsBookInfo.xlsBookData.SelectSheet(xlsBookInfo.sheetNo);
			}
			SetError((ErrorNo)result);
		}

		/// <summary>シートのコピー</summary>
		public void CopySheet(int sheetNo, int insertPosition, string sheetName) {
			if (!IsValid()) { return; }
			if (sheetNo < 0 || insertPosition < 0 || insertPosition > SheetCount) {
				SetError(ErrorNo.InvalidParameter);
				return;
			}
			int result;
			ErrorNo error = ErrorNo.NoError;
			if (string.IsNullOrEmpty(sheetName)) {
				result = xlsBookInfo.xlsBookData.CopySheet(sheetNo, insertPosition, null);
				// Only -1 and -10 from CopySheet count as failures; every other code leaves
				// NoError.
				if (result == -1 || result == -10) { error = ErrorNo.CopyFailed; }
				SetError(error);
				return;
			}
			if (sheetName.Length > 31) {
				SetError(ErrorNo.InvalidParameter);
				return;
			}
			result = xlsBookInfo.xlsBookData.CopySheet(sheetNo, insertPosition, sheetName);
			if (result == -1 || result == -10) { error = ErrorNo.CopyFailed; }
			SetError(error);
		}

		/// <summary>シート番号からシート名を取得</summary>
		public string SheetName2(int sheetNo) {
			if (!IsValid()) { return ""; }
			// Unlike the SheetNo setter, a sheetNo equal to SheetCount is rejected here.
			if (sheetNo < 0 || sheetNo >= SheetCount) {
				SetError(ErrorNo.InvalidParameter);
				return "";
			}
			return xlsBookInfo.xlsBookData.GetSheetName(sheetNo);
		}

		/// <summary>シート名からシート番号を取得</summary>
		public int SheetNo2(string sheetName) {
			if (!IsValid()) { return -1; }
			if (string.IsNullOrEmpty(sheetName)) { return -1; }
			if (sheetName.Length > 31) {
				SetError(ErrorNo.InvalidParameter);
				return -1;
			}
			int sheetCount = xlsBookInfo.xlsBookData.GetSheetCount();
			for (int sheetNo = 0; sheetNo < sheetCount; sheetNo++) {
				// Names are compared case-insensitively and the first match wins. If nothing
				// matches, InvalidParameter is recorded and -1 returned.
				if (string.Compare(xlsBookInfo.xlsBookData.GetSheetName(sheetNo), sheetName, true) == 0) {
					return sheetNo;
				}
			}
			SetError(ErrorNo.InvalidParameter);
			return -1;
		}

		/// <summary>データの最終位置</summary>
		public Point MaxData(MaxEndPoint maxEndPoint) {
			if (!IsValid()) { return new Point(-1, -1); }
			if (xlsBookInfo.xlsSheetData == null) {
				SetError(ErrorNo.SheetNotFound);
				return new Point(-1, -1);
			}
			int x = 0;
			int y = 0;
			int dummy = 0;
			// The first GetLastPos call fills both coordinates. For MaxEndPoint.Max, a second call
			// with the last flag set replaces only the column; its row goes into a discarded
			// variable.
			xlsBookInfo.xlsSheetData.GetLastPos(ref x, ref y, true, false);
			if (maxEndPoint == MaxEndPoint.Max) {
				xlsBookInfo.xlsSheetData.GetLastPos(ref x, ref dummy, true, true);
			}
			return new Point(x, y);
		}

		/// <summary>使用範囲の最終位置</summary>
		public Point MaxArea(MaxEndPoint maxEndPoint) {
			if (!IsValid()) { return new Point(-1, -1); }
			if (xlsBookInfo.xlsSheetData == null) {
				SetError(ErrorNo.SheetNotFound);
				return new Point(-1, -1);
			}
			int x = 0;
			int y = 0;
			int dummy = 0;
			// Same as MaxData except that false is passed as the third argument to GetLastPos.
			xlsBookInfo.xlsSheetData.GetLastPos(ref x, ref y, false, false);
			if (maxEndPoint == MaxEndPoint.Max) {
				xlsBookInfo.xlsSheetData.GetLastPos(ref x, ref dummy, false, true);
			}
			return new Point(x, y);
		}

		/// <summary>変数名の位置</summary>
		public Point VarNamePos(string varName, int index) {
			Point pos = new Point(-1, -1);
			if (!IsValid()) { return pos; }
			if (xlsBookInfo.xlsSheetData == null) {
				SetError(ErrorNo.SheetNotFound);
				return pos;
			}
			int result = 0;
			int sx = -1;
			int sy = -1;
			int ex = -1;
			int ey = -1;
			// GetVarNameInfo is called index + 1 times and the coordinates from the last call are
			// taken, so index picks the result of the Nth successive call. A nonzero result ends
			// the search and is recorded.
			for (int count = 0; count <= index; count++) {
				result = xlsBookInfo.xlsSheetData.GetVarNameInfo(varName, ref sx, ref sy, ref ex, ref ey);
				if (result != 0) { break; }
				if (count == index) {
					pos.X = sx;
					pos.Y = sy;
					break;
				}
			}
			SetError((ErrorNo)result);
			return pos;
		}

		/// <summary>名前付きセルの位置</summary>
		public Point NamePos(string cellName) {
			Point pos = new Point(-1, -1);
			if (!IsValid()) { return pos; }
			if (string.IsNullOrEmpty(cellName)) { return pos; }
			if (xlsBookInfo.xlsSheetData == null) {
				SetError(ErrorNo.SheetNotFound);
				return pos;
			}
			Rectangle area = new Rectangle(-1, -1, -1, -1);
			// Only the top-left corner of the named area is returned; the argument true is passed
			// through unchanged.
			int result = xlsBookInfo.xlsSheetData.GetNameArea(cellName, true, ref area);
			if (result == 0) {
				pos.X = area.X;
				pos.Y = area.Y;
			}
			SetError((ErrorNo)result);
			return pos;
		}

		/// <summary>変数名が存在するかどうか</summary>
		public bool VarCheck(string varName) {
			if (!IsValid() || string.IsNullOrEmpty(varName)) { return false; }
			if (xlsBookInfo.xlsSheetData == null) {
				SetError(ErrorNo.SheetNotFound);
				return false;
			}
			// A variable found in a cell returns true without touching the error. Otherwise text
			// boxes are searched, and their result code is recorded.
			Point pos = xlsBookInfo.xlsSheetData.GetVarNamePos(varName);
			if (pos.X != -1 || pos.Y != -1) { return true; }
			int result = xlsBookInfo.xlsSheetData.SearchVarNameTextBox(varName);
			SetError((ErrorNo)result);
			return result == 0;
		}

		/// <summary>現在のシートの変数名一覧</summary>
		public CellPosition[] GetVarNames() {
			return GetVarNames(xlsBookInfo.sheetNo);
		}

		/// <summary>指定シートの変数名一覧</summary>
		public CellPosition[] GetVarNames(int sheetNo) {
			if (!IsValid()) { return null; }
			XlsSheetData sheetData = xlsBookInfo.xlsBookData.SelectSheet(sheetNo);
			if (sheetData == null) {
				SetError(ErrorNo.SheetNotFound);
				return null;
			}
			int count = sheetData.GetVarNameCount();
			// Returns null rather than an empty array when the sheet has no variables.
			if (count == 0) { return null; }
			string[] names = new string[count];
			int[] xs = new int[count];
			int[] ys = new int[count];
			sheetData.GetAllVarNames(ref names, ref xs, ref ys);
			List<CellPosition> positions = new List<CellPosition>();
			for (int i = 0; i < count; i++) {
				CellPosition position = new CellPosition(xs[i], ys[i]);
				position.VarName = names[i];
				positions.Add(position);
			}
			return positions.ToArray();
		}

		/// <summary>名前の一覧</summary>
		public string[] RangeNames() {
			if (!IsValid()) { return null; }
			if (xlsBookInfo.xlsSheetData == null) {
				SetError(ErrorNo.SheetNotFound);
				return null;
			}
			// Returns null when the sheet has no defined names.
			if (xlsBookInfo.xlsSheetData.GetNameCount() == 0) { return null; }
			return xlsBookInfo.xlsSheetData.GetAllNames();
		}

		/// <summary>名前の範囲</summary>
		public Rectangle[] NameRangePos(string cellName) {
			if (!IsValid()) { return null; }
			if (xlsBookInfo.xlsSheetData == null) {
				SetError(ErrorNo.SheetNotFound);
				return null;
			}
			return xlsBookInfo.xlsSheetData.GetAreaAddress(cellName);
		}

		/// <summary>名前の範囲を変更</summary>
		public void ModifyRange(string cellName, Rectangle oldArea, Rectangle newArea) {
			if (!IsValid()) { return; }
			if (xlsBookInfo.xlsSheetData == null) {
				SetError(ErrorNo.SheetNotFound);
				return;
			}
			// A rectangle is rejected when its width and height are both negative, or when either
			// exceeds the column or row limit.
			if ((newArea.Width < 0 && newArea.Height < 0) || newArea.Width > _MAX_COLUMN || newArea.Height > _MAX_ROW) {
				SetError(ErrorNo.InvalidCell);
				return;
			}
			int result = xlsBookInfo.xlsSheetData.SetAreaAddress(cellName, oldArea, newArea);
			SetError((ErrorNo)result);
		}

		/// <summary>名前の範囲を追加</summary>
		public void AppendRange(string cellName, Rectangle rc) {
			if (!IsValid()) { return; }
			if (xlsBookInfo.xlsSheetData == null) {
				SetError(ErrorNo.SheetNotFound);
				return;
			}
			if ((rc.Width < 0 && rc.Height < 0) || rc.Width > _MAX_COLUMN || rc.Height > _MAX_ROW) {
				SetError(ErrorNo.InvalidCell);
				return;
			}
			int result = xlsBookInfo.xlsSheetData.SetAreaAddress(cellName, new Rectangle(-1, -1, -1, -1), rc);
			SetError((ErrorNo)result);
		}

		/// <summary>名前の範囲を削除</summary>
		public void DeleteRange(string cellName, Rectangle rc) {
			if (!IsValid()) { return; }
			if (xlsBookInfo.xlsSheetData == null) {
				SetError(ErrorNo.SheetNotFound);
				return;
			}
			if ((rc.Width < 0 && rc.Height < 0) || rc.Width > _MAX_COLUMN || rc.Height > _MAX_ROW) {
				SetError(ErrorNo.InvalidCell);
				return;
			}
			int result = xlsBookInfo.xlsSheetData.DeleteAreaAddress(cellName, rc);
			SetError((ErrorNo)result);
		}

		/// <summary>名前の削除</summary>
		public void DeleteName(string cellName, int index) {
			if (!IsValid()) { return; }
			if (xlsBookInfo.xlsSheetData == null) {
				SetError(ErrorNo.SheetNotFound);
				return;
			}
			int result = xlsBookInfo.xlsSheetData.DeleteName(index, cellName);
			SetError((ErrorNo)result);
		}

		/// <summary>セル属性の詳細</summary>
		public int GetAttrDetails(AttrType attrType) {
			if (!IsValid()) { return -1; }
			int detail = -1;
			// The attribute number comes from AttrNo, so the result follows cellString or Pos. Any
			// nonzero return from the book gives -1.
			if (xlsBookInfo.xlsBookData.GetAttrDetails(AttrNo, attrType, ref detail) != 0) {
				return -1;
			}
			return detail;
		}

		/// <summary>フォント情報の取得</summary>
		public void GetFontInfo(int fntNo, ref string fontName, ref double fontPoint, ref int fontColor, ref int fontStyle, ref int fontULine) {
			if (!IsValid()) { return; }
			xlsBookInfo.xlsBookData.GetFont(fntNo, ref fontName, ref fontPoint, ref fontColor, ref fontStyle, ref fontULine);
		}

		/// <summary>共有文字列の数</summary>
		public int SharedStringCount {
			get {
				if (!IsValid()) { return 0; }
				return xlsBookInfo.xlsSheetData.GetSharedStringCount();
			}
		}

		/// <summary>共有文字列の取得</summary>
		public string GetSharedString(int index) {
			if (!IsValid()) { return ""; }
			if (index < 0) { return ""; }
			if (xlsBookInfo.xlsSheetData == null) {
				SetError(ErrorNo.SheetNotFound);
				return "";
			}
			return xlsBookInfo.xlsSheetData.GetSharedString(index);
		}

		/// <summary>入力規則の数</summary>
		public int GetDataValidationCount() {
			if (!IsValid()) { return 0; }
			if (xlsBookInfo.xlsSheetData == null) {
				SetError(ErrorNo.SheetNotFound);
				return 0;
			}
			return xlsBookInfo.xlsSheetData.GetDataValidationCount();
		}

		/// <summary>入力規則の取得</summary>
		public DataValidation GetDataValidation(int index) {
			if (!IsValid()) { return null; }
			if (xlsBookInfo.xlsSheetData == null) {
				SetError(ErrorNo.SheetNotFound);
				return null;
			}
			return xlsBookInfo.xlsSheetData.GetDataValidation(index);
		}

		/// <summary>条件付き書式の数</summary>
		public int GetConditionalFormattingCount() {
			if (!IsValid()) { return 0; }
			if (xlsBookInfo.xlsSheetData == null) {
				SetError(ErrorNo.SheetNotFound);
				return 0;
			}
			return xlsBookInfo.xlsSheetData.GetConditionalFormattingCount();
		}

		/// <summary>条件付き書式の取得</summary>
		public ConditionalFormatting GetConditionalFormatting(int index) {
			if (!IsValid()) { return null; }
			if (xlsBookInfo.xlsSheetData == null) {
				SetError(ErrorNo.SheetNotFound);
				return null;
			}
			return xlsBookInfo.xlsSheetData.GetConditionalFormatting(index);
		}

		/// <summary>ハイパーリンクの数</summary>
		public int GetHyperlinkCount() {
			if (!IsValid()) { return 0; }
			if (xlsBookInfo.xlsSheetData == null) {
				SetError(ErrorNo.SheetNotFound);
				return 0;
			}
			return xlsBookInfo.xlsSheetData.GetHyperlinkCount();
		}

		/// <summary>ハイパーリンクの取得</summary>
		public Hyperlink GetHyperlink(int index) {
			if (!IsValid()) { return null; }
			if (xlsBookInfo.xlsSheetData == null) {
				SetError(ErrorNo.SheetNotFound);
				return null;
			}
			return xlsBookInfo.xlsSheetData.GetHyperlink(index);
		}

		/// <summary>余白の設定</summary>
		public void SetMargin(int left, int right, int top, int bottom) {
			if (!IsValid()) { return; }
			if (xlsBookInfo.xlsSheetData == null) {
				SetError(ErrorNo.SheetNotFound);
				return;
			}
			// Negative margins fall back to 20 for left and right and 25 for top and bottom. All
			// values are narrowed to short.
			if (left < 0) { left = 20; }
			if (right < 0) { right = 20; }
			if (top < 0) { top = 25; }
			if (bottom < 0) { bottom = 25; }
			int result = xlsBookInfo.xlsSheetData.SetMargin((short)left, (short)right, (short)top, (short)bottom);
			SetError((ErrorNo)result);
		}

		/// <summary>行の削除</summary>
		public void RowDelete(int sy, int count) {
			if (!IsValid()) { return; }
			if (xlsBookInfo.xlsSheetData == null) {
				SetError(ErrorNo.SheetNotFound);
				return;
			}
			// Rows are zero-based, and sy may be 0 to 65536. count must be positive and sy + count
			// at most 65537, so sy 65530 with count 8 is rejected.
			if (sy < 0 || sy > _MAX_ROW) {
				SetError(ErrorNo.InvalidCell);
				return;
			}
			if (count <= 0 || sy + count > _MAX_ROW + 1) {
				SetError(ErrorNo.InvalidParameter);
				return;
			}
			// Only validation failures are recorded; the sheet call's own result is not checked.
			xlsBookInfo.xlsSheetData.RowDelete(sy, count);
		}

		/// <summary>行のクリア</summary>
		public void RowClear(int sy, int count) {
			if (!IsValid()) { return; }
			if (xlsBookInfo.xlsSheetData == null) {
				SetError(ErrorNo.SheetNotFound);
				return;
			}
			if (sy < 0 || sy > _MAX_ROW) {
				SetError(ErrorNo.InvalidCell);
				return;
			}
			if (count <= 0 || sy + count > _MAX_ROW + 1) {
				SetError(ErrorNo.InvalidParameter);
				return;
			}
			xlsBookInfo.xlsSheetData.RowClear(sy, count);
		}

		/// <summary>行の挿入</summary>
		public void RowInsert(int sy, int count) {
			if (!IsValid()) { return; }
			if (xlsBookInfo.xlsSheetData == null) {
				SetError(ErrorNo.SheetNotFound);
				return;
			}
			if (sy < 0 || sy > _MAX_ROW) {
				SetError(ErrorNo.InvalidCell);
				return;
			}
			if (count <= 0 || sy + count > _MAX_ROW + 1) {
				SetError(ErrorNo.InvalidParameter);
				return;
			}
			xlsBookInfo.xlsSheetData.RowInsert(sy, count);
		}

		/// <summary>行のコピー</summary>
		public void RowCopy(int sy, int dy) {
			if (!IsValid()) { return; }
			if (xlsBookInfo.xlsSheetData == null) {
				SetError(ErrorNo.SheetNotFound);
				return;
			}
			// The destination may be -1, which clips without pasting so that RowPaste can place
			// the row later. Copying a row onto itself is rejected.
			if (sy < 0 || sy > _MAX_ROW || ((dy < 0 || dy > _MAX_ROW) && dy != -1) || sy == dy) {
				SetError(ErrorNo.InvalidCell);
				return;
			}
			ErrorNo error = ErrorNo.NoError;
			if (xlsBookInfo.xlsSheetData.RowClip(sy) != 0) {
				error = ErrorNo.CopyFailed;
			}
			// A paste failure overrides a clip failure in the recorded error.
			if (dy != -1 && xlsBookInfo.xlsSheetData.RowPaste(dy) != 0) {
				error = ErrorNo.PasteFailed;
			}
			SetError(error);
		}

		/// <summary>行の貼り付け</summary>
		public void RowPaste(int dy) {
			if (!IsValid()) { return; }
			if (xlsBookInfo.xlsSheetData == null) {
				SetError(ErrorNo.SheetNotFound);
				return;
			}
			if (dy < 0 || dy > _MAX_ROW) {
				SetError(ErrorNo.InvalidCell);
				return;
			}
			ErrorNo error = ErrorNo.NoError;
			if (xlsBookInfo.xlsSheetData.RowPaste(dy) != 0) {
				error = ErrorNo.PasteFailed;
			}
			SetError(error);
		}

		/// <summary>行のコピー（シート指定）</summary>
		public void RowCopyEx(int sheetNo, int sy, int dy, int count) {
			if (!IsValid()) { return; }
			if (sy < 0 || sy > _MAX_ROW) {
				SetError(ErrorNo.InvalidCell);
				return;
			}
			if ((dy < 0 || dy > _MAX_ROW) && dy != -1) {
				SetError(ErrorNo.InvalidCell);
				return;
			}
			// Only the end of the destination block is bounded; count's sign is not checked here.
			if (dy + count > _MAX_ROW + 1) {
				SetError(ErrorNo.InvalidCell);
				return;
			}
			if (xlsBookInfo.xlsSheetData == null) {
				SetError(ErrorNo.SheetNotFound);
				return;
			}
			ErrorNo error = ErrorNo.NoError;
			if (xlsBookInfo.xlsSheetData.RowCopyEx(sy, count, sheetNo, dy) != 0) {
				error = ErrorNo.CopyFailed;
			}
			SetError(error);
		}

		/// <summary>列の削除</summary>
		public void ColumnDelete(int sx, int count) {
			if (!IsValid()) { return; }
			if (xlsBookInfo.xlsSheetData == null) {
				SetError(ErrorNo.SheetNotFound);
				return;
			}
			if (sx < 0 || sx > _MAX_COLUMN) {
				SetError(ErrorNo.InvalidCell);
				return;
			}
			// Unlike the row methods, which require a positive count, a column count of zero
			// passes this check.
			if (count < 0 || sx + count > _MAX_COLUMN + 1) {
				SetError(ErrorNo.InvalidParameter);
				return;
			}
			xlsBookInfo.xlsSheetData.ColumnDelete(sx, count);
		}

		/// <summary>列のクリア</summary>
		public void ColumnClear(int sx, int count) {
			if (!IsValid()) { return; }
			if (xlsBookInfo.xlsSheetData == null) {
				SetError(ErrorNo.SheetNotFound);
				return;
			}
			if (sx < 0 || sx > _MAX_COLUMN) {
				SetError(ErrorNo.InvalidCell);
				return;
			}
			if (count < 0 || sx + count > _MAX_COLUMN + 1) {
				SetError(ErrorNo.InvalidParameter);
				return;
			}
			xlsBookInfo.xlsSheetData.ColumnClear(sx, count);
		}

		/// <summary>列の挿入</summary>
		public void ColumnInsert(int sx, int count) {
			if (!IsValid()) { return; }
			if (xlsBookInfo.xlsSheetData == null) {
				SetError(ErrorNo.SheetNotFound);
				return;
			}
			if (sx < 0 || sx > _MAX_COLUMN) {
				SetError(ErrorNo.InvalidCell);
				return;
			}
			if (count < 0 || sx + count > _MAX_COLUMN + 1) {
				SetError(ErrorNo.InvalidParameter);
				return;
			}
			xlsBookInfo.xlsSheetData.ColumnInsert(sx, count);
		}

		/// <summary>列のコピー</summary>
		public void ColumnCopy(int sx, int dx) {
			if (!IsValid()) { return; }
			if (xlsBookInfo.xlsSheetData == null) {
				SetError(ErrorNo.SheetNotFound);
				return;
			}
			if (sx < 0 || sx > _MAX_COLUMN || ((dx < 0 || dx > _MAX_COLUMN) && dx != -1) || sx == dx) {
				SetError(ErrorNo.InvalidCell);
				return;
			}
			ErrorNo error = ErrorNo.NoError;
			if (xlsBookInfo.xlsSheetData.ColumnClip(sx) != 0) {
				error = ErrorNo.CopyFailed;
			}
			if (dx != -1 && xlsBookInfo.xlsSheetData.ColumnPaste(dx) != 0) {
				error = ErrorNo.PasteFailed;
			}
			SetError(error);
		}

		/// <summary>列の貼り付け</summary>
		public void ColumnPaste(int dx) {
			if (!IsValid()) { return; }
			if (xlsBookInfo.xlsSheetData == null) {
				SetError(ErrorNo.SheetNotFound);
				return;
			}
			if (dx < 0 || dx > _MAX_COLUMN) {
				SetError(ErrorNo.InvalidCell);
				return;
			}
			ErrorNo error = ErrorNo.NoError;
			if (xlsBookInfo.xlsSheetData.ColumnPaste(dx) != 0) {
				error = ErrorNo.PasteFailed;
			}
			SetError(error);
		}

		/// <summary>印刷時の中央配置</summary>
		public void SetPrintCenter(int center) {
			if (!IsValid()) { return; }
			if (xlsBookInfo.xlsSheetData == null) {
				SetError(ErrorNo.SheetNotFound);
				return;
			}
			int result = xlsBookInfo.xlsSheetData.PrintCenter((short)center);
			// Only nonzero results are recorded, so an earlier error stays visible after a
			// successful call. The same holds for the print-setting methods that follow.
			if (result != 0) { SetError((ErrorNo)result); }
		}

		/// <summary>シートの印刷設定</summary>
		public void SetSheetMode(bool gridline, bool blackWhite, bool draft, bool headNo, int comment, int order) {
			if (!IsValid()) { return; }
			if (xlsBookInfo.xlsSheetData == null) {
				SetError(ErrorNo.SheetNotFound);
				return;
			}
			// Each true flag is passed as -2 and each false one as 0; comment and order pass
			// through unchanged.
			int result = xlsBookInfo.xlsSheetData.SetSheetMode((short)(gridline ? -2 : 0), (short)(blackWhite ? -2 : 0), (short)(draft ? -2 : 0), (short)(headNo ? -2 : 0), comment, order);
			if (result != 0) { SetError((ErrorNo)result); }
		}

		/// <summary>余白の設定（ヘッダー／フッター含む）</summary>
		public void SetMargin2(int left, int right, int top, int bottom, int header, int footer) {
			if (!IsValid()) { return; }
			if (xlsBookInfo.xlsSheetData == null) {
				SetError(ErrorNo.SheetNotFound);
				return;
			}
			int result = xlsBookInfo.xlsSheetData.SetMargin((short)left, (short)right, (short)top, (short)bottom, (short)header, (short)footer);
			if (result != 0) { SetError((ErrorNo)result); }
		}

		/// <summary>ページ設定</summary>
		public void SetPageMode2(int orientation, int scale, int paperSize, int pageStart) {
			if (!IsValid()) { return; }
			if (xlsBookInfo.xlsSheetData == null) {
				SetError(ErrorNo.SheetNotFound);
				return;
			}
			// -2 is passed for the page settings this method does not set.
			int result = xlsBookInfo.xlsSheetData.SetPageMode(orientation, scale, -2, -2, paperSize, -2, pageStart);
			if (result != 0) { SetError((ErrorNo)result); }
		}

		/// <summary>用紙サイズの設定</summary>
		public void SetPaperSize(double height, double width, string paperName, string printerName) {
			if (!IsValid()) { return; }
			if (xlsBookInfo.xlsSheetData == null) {
				SetError(ErrorNo.SheetNotFound);
				return;
			}
			// Sizes are multiplied by 10 and narrowed to ushort, so 100.5 becomes 1005. Only
			// negative results are recorded as errors.
			int result = xlsBookInfo.xlsSheetData.SetPaperSize((ushort)(height * 10), (ushort)(width * 10), paperName, printerName);
			if (result < 0) { SetError((ErrorNo)result); }
		}

		/// <summary>キーワードかどうか</summary>
		public bool IsKeyword(string value) {
			if (!IsValid()) { return false; }
			return XlsVarName.IsKeyword(value);
		}

		/// <summary>印刷範囲の設定</summary>
		public void PrintArea(int sx, int sy, int ex, int ey) {
			if (!IsValid()) { return; }
			if (xlsBookInfo.xlsSheetData == null) {
				SetError(ErrorNo.SheetNotFound);
				return;
			}
			// Start and end are swapped where needed, so the area always runs from the smaller
			// index to the larger.
			if (sx > ex) {
				int t = ex;
				ex = sx;
				sx = t;
			}
			if (sy > ey) {
				int t = ey;
				ey = sy;
				sy = t;
			}
			// The print area is stored as the defined name Print_Area with name code 6, which
			// GetPrintArea reads back.
			int result = xlsBookInfo.xlsSheetData.SetName(sx, sy, ex, ey, 6, "Print_Area", -1, -1, -1, -1);
			if (result != 0) { SetError((ErrorNo)result); }
		}

		/// <summary>印刷範囲の取得</summary>
		public Rectangle[] GetPrintArea() {
			if (!IsValid()) { return null; }
			if (xlsBookInfo.xlsSheetData == null) {
				SetError(ErrorNo.SheetNotFound);
				return null;
			}
			return xlsBookInfo.xlsSheetData.GetNameArea((byte)6, true);
		}

		/// <summary>印刷タイトルの設定</summary>
		public void PrintTitle(int sy, int ey, int sx, int ex) {
			if (!IsValid()) { return; }
			if (xlsBookInfo.xlsSheetData == null) {
				SetError(ErrorNo.SheetNotFound);
				return;
			}
			if (sx == -1 && sy == -1 && ex == -1 && ey == -1) {
				SetError(ErrorNo.InvalidCell);
				return;
			}
			int colSx = -1;
			int colSy = -1;
			int colEx = -1;
			int colEy = -1;
			int titleFlag = 0;
			// A missing end of a row or column pair is set from the other end. Bit 1 of titleFlag
			// marks row titles and bit 2 column titles.
			if (sy != -1 || ey != -1) {
				if (sy != -1 && ey == -1) { ey = sy; }
				if (sy == -1 && ey != -1) { sy = ey; }
				titleFlag |= 1;
			}
			if (sx != -1 || ex != -1) {
				if (sx != -1 && ex == -1) { ex = sx; }
				if (sx == -1 && ex != -1) { sx = ex; }
				titleFlag |= 2;
			}
			// Rows alone span all 256 columns; columns alone span all 65536 rows. With both, the
			// row block spans all columns and the column block is passed separately over all rows.
			// Rows 0..1 with column 0 therefore give 0..255 x 0..1 plus 0..0 x 0..65535.
			switch (titleFlag) {
			case 1:
				sx = 0;
				ex = 255;
				break;
			case 2:
				sy = 0;
				ey = 65535;
				break;
			default:
				colSx = sx;
				colEx = ex;
				sx = 0;
				ex = 255;
				colSy = 0;
				colEy = 65535;
				break;
			}
			int result = xlsBookInfo.xlsSheetData.SetName(sx, sy, ex, ey, 7, "Print_Titles", colSx, colSy, colEx, colEy);
			if (result != 0) { SetError((ErrorNo)result); }
		}

		/// <summary>ヘッダーの設定</summary>
		public void Header(string left, string center, string right) {
			if (!IsValid()) { return; }
			if (xlsBookInfo.xlsSheetData == null) {
				SetError(ErrorNo.SheetNotFound);
				return;
			}
			// Line breaks are normalised from CRLF to LF. The final argument 1 selects the header,
			// and Footer passes 0.
			if (!string.IsNullOrEmpty(left)) { left = left.Replace("\r\n", "\n"); }
			if (!string.IsNullOrEmpty(center)) { center = center.Replace("\r\n", "\n"); }
			if (!string.IsNullOrEmpty(right)) { right = right.Replace("\r\n", "\n"); }
			int result = xlsBookInfo.xlsSheetData.SetHeaderFooter(left, center, right, 1);
			if (result != 0) { SetError((ErrorNo)result); }
		}

		/// <summary>フッターの設定</summary>
		public void Footer(string left, string center, string right) {
			if (!IsValid()) { return; }
			if (xlsBookInfo.xlsSheetData == null) {
				SetError(ErrorNo.SheetNotFound);
				return;
			}
			if (!string.IsNullOrEmpty(left)) { left = left.Replace("\r\n", "\n"); }
			if (!string.IsNullOrEmpty(center)) { center = center.Replace("\r\n", "\n"); }
			if (!string.IsNullOrEmpty(right)) { right = right.Replace("\r\n", "\n"); }
			int result = xlsBookInfo.xlsSheetData.SetHeaderFooter(left, center, right, 0);
			if (result != 0) { SetError((ErrorNo)result); }
		}

		/// <summary>セルのクリア</summary>
		public void Clear() {
			if (!IsValid()) { return; }
			if (xlsBookInfo.xlsSheetData == null) {
				SetError(ErrorNo.SheetNotFound);
				return;
			}
			string nextCell = null;
			string varCell = null;
			Rectangle rc = CellToPosition(xlsBookInfo.xlsBookData, cellString, ref nextCell, ref varCell);
			if (rc.X == -1 || rc.Y == -1) {
				SetError(ErrorNo.ClearFailed);
				return;
			}
			ErrorNo error = ErrorNo.NoError;
			// Width and height are counts derived from the end coordinates. A1:C4 parses to
			// (0,0)-(2,3), so 3 columns by 4 rows are cleared.
			int width = (rc.Width != -1) ? rc.Width - rc.X + 1 : 1;
			int height = (rc.Height != -1) ? rc.Height - rc.Y + 1 : 1;
			if (xlsBookInfo.xlsSheetData.BlockClear(rc.X, rc.Y, width, height) != 0) {
				error = ErrorNo.ClearFailed;
			}
			SetError(error);
		}

		/// <summary>セルのクリア（モード指定）</summary>
		public void Clear(CellClearMode cellClearMode) {
			if (!IsValid()) { return; }
			if (cellClearMode == CellClearMode.All) {
				Clear();
				return;
			}
			string nextCell = null;
			string varCell = null;
			Rectangle rc = CellToPosition(xlsBookInfo.xlsBookData, cellString, ref nextCell, ref varCell);
			if (rc.X == -1 || rc.Y == -1) {
				SetError(ErrorNo.ClearFailed);
				return;
			}
			int result = 0;
			// Format mode applies attribute -15 over the whole range. The other mode writes a null
			// string into each cell, and a failure ends that row's inner loop.
			if (cellClearMode == CellClearMode.Format) {
				result = xlsBookInfo.xlsSheetData.SetAttr(rc.X, rc.Y, (rc.Width == -1) ? rc.X : rc.Width, (rc.Height == -1) ? rc.Y : rc.Height, -15);
			}
			else {
				for (int y = rc.Y; y <= (rc.Height == -1 ? rc.Y : rc.Height); y++) {
					for (int x = rc.X; x <= (rc.Width == -1 ? rc.X : rc.Width); x++) {
						result = xlsBookInfo.xlsSheetData.WriteString(x, y, (string)null);
						if (result != 0) { break; }
					}
				}
			}
			SetError((ErrorNo)result);
		}

		/// <summary>セルのコピー</summary>
		public void Copy(string cell) {
			if (!IsValid()) { return; }
			if (xlsBookInfo.xlsSheetData == null) {
				SetError(ErrorNo.SheetNotFound);
				return;
			}
			string nextCell = null;
			string varCell = null;
			Rectangle source = CellToPosition(xlsBookInfo.xlsBookData, cellString, ref nextCell, ref varCell);
			if (source.X == -1 || source.Y == -1) {
				SetError(ErrorNo.CopyFailed);
				return;
			}
			Rectangle dest = new Rectangle(-1, -1, -1, -1);
			if (!string.IsNullOrEmpty(cell)) {
				// The destination is always parsed as address text, so cellMode is forced to Cell
				// for that call and restored afterwards, even when the source came from Pos.
				CellMode saveMode = cellMode;
				cellMode = CellMode.Cell;
				dest = CellToPosition(xlsBookInfo.xlsBookData, cell, ref nextCell, ref varCell);
				cellMode = saveMode;
				if (dest.X == -1 || dest.Y == -1) {
					SetError(ErrorNo.CopyFailed);
					return;
				}
			}
			ErrorNo error = ErrorNo.NoError;
			// The source block is clipped first and pasted only when a destination was given;
			// without one, Paste can place the clip later.
			int width = (source.Width != -1) ? source.Width - source.X + 1 : 1;
			int height = (source.Height != -1) ? source.Height - source.Y + 1 : 1;
			if (xlsBookInfo.xlsSheetData.BlockClip(source.X, source.Y, width, height) != 0) {
				error = ErrorNo.CopyFailed;
			}
			if (dest.X != -1 && xlsBookInfo.xlsSheetData.BlockPaste(dest.X, dest.Y) != 0) {
				error = ErrorNo.PasteFailed;
			}
			SetError(error);
		}

		/// <summary>セルの貼り付け</summary>
		public void Paste() {
			if (!IsValid()) { return; }
			if (xlsBookInfo.xlsSheetData == null) {
				SetError(ErrorNo.SheetNotFound);
				return;
			}
			string nextCell = null;
			string varCell = null;
			Rectangle rc = CellToPosition(xlsBookInfo.xlsBookData, cellString, ref nextCell, ref varCell);
			if (rc.X == -1 || rc.Y == -1) {
				SetError(ErrorNo.PasteFailed);
				return;
			}
			ErrorNo error = ErrorNo.NoError;
			if (xlsBookInfo.xlsSheetData.BlockPaste(rc.X, rc.Y) != 0) {
				error = ErrorNo.PasteFailed;
			}
			SetError(error);
		}

		/// <summary>セルの指定</summary>
		public XlsCore Cell(string cell) {
			return Cell(cell, 0, 0);
		}

		/// <summary>セルの指定（オフセット付き）</summary>
		public XlsCore Cell(string cell, int cx, int cy) {
			if (!IsValid()) { return this; }
			if (string.IsNullOrEmpty(cell)) { return this; }
			// The offset is encoded into the address as _[cx:cy], which CellToPosition adds later.
			// Cell("B3", 2, 1) stores B3_[2:1], which resolves to column D, row 4.
			cellString = SetCell(cell, cx, cy);
			cellMode = CellMode.Cell;
			return this;
		}

		/// <summary>位置によるセルの指定</summary>
		public XlsCore Pos(int sx, int sy) {
			return Pos(sx, sy, -1, -1);
		}

		/// <summary>位置によるセル範囲の指定</summary>
		public XlsCore Pos(int sx, int sy, int ex, int ey) {
			if (!IsValid()) { return this; }
			// Coordinates are zero-based and stored as given. ex and ey are end positions, not
			// sizes, and -1 means the end equals the start.
			cellRectangle.X = sx;
			cellRectangle.Y = sy;
			cellRectangle.Width = ex;
			cellRectangle.Height = ey;
			cellMode = CellMode.Pos;
			return this;
		}

		/// <summary>属性付きで文字列を書き込む</summary>
		public void Str2(string value, int attr) {
			if (IsReadMode) { return; }
			if (!IsValid()) { return; }
			if (xlsBookInfo.xlsSheetData == null) {
				SetError(ErrorNo.SheetNotFound);
				return;
			}
			string cell = cellString;
			string nextCell = "";
			string varCell = "";
			ErrorNo error = ErrorNo.NoError;
			do {
				if (!string.IsNullOrEmpty(nextCell)) { cell = nextCell; }
				Rectangle rc = CellToPosition(xlsBookInfo.xlsBookData, cell, ref nextCell, ref varCell);
				// Unlike the Str setter, VarNameToString is called for every value, and its
				// success clears any error from the attributed write.
				if (!string.IsNullOrEmpty(varCell)) {
					int result = xlsBookInfo.xlsSheetData.WriteString(varCell, rc.X, rc.Y, value, attr);
					if (result != 0) { error = (ErrorNo)result; }
					result = xlsBookInfo.xlsSheetData.VarNameToString(varCell, value);
					if (result == 0) { error = ErrorNo.NoError; }
					varCell = "";
				}
				else {
					if (rc.X == -1 && rc.Y == -1) {
						SetError(ErrorNo.InvalidCell);
						return;
					}
					for (int y = rc.Y; y <= (rc.Height == -1 ? rc.Y : rc.Height); y++) {
						for (int x = rc.X; x <= (rc.Width == -1 ? rc.X : rc.Width); x++) {
							int result = xlsBookInfo.xlsSheetData.WriteString(x, y, value, attr);
							if (result != 0) {
								error = (ErrorNo)result;
								break;
							}
						}
						if (error != ErrorNo.NoError) { break; }
					}
				}
			} while (!string.IsNullOrEmpty(nextCell) && error == ErrorNo.NoError);
			SetError(error);
		}

		/// <summary>属性付きで整数を書き込む</summary>
		public void Long2(int value, int attr) {
			if (IsReadMode) { return; }
			if (!IsValid()) { return; }
			if (xlsBookInfo.xlsSheetData == null) {
				SetError(ErrorNo.SheetNotFound);
				return;
			}
			string cell = cellString;
			string nextCell = "";
			string varCell = "";
			ErrorNo error = ErrorNo.NoError;
			do {
				if (!string.IsNullOrEmpty(nextCell)) { cell = nextCell; }
				Rectangle rc = CellToPosition(xlsBookInfo.xlsBookData, cell, ref nextCell, ref varCell);
				if (!string.IsNullOrEmpty(varCell)) {
					int result = xlsBookInfo.xlsSheetData.WriteNumber(varCell, rc.X, rc.Y, value, attr);
					if (result != 0) { error = (ErrorNo)result; }
					varCell = "";
				}
				else {
					if (rc.X == -1 && rc.Y == -1) {
						SetError(ErrorNo.InvalidCell);
						return;
					}
					for (int y = rc.Y; y <= (rc.Height == -1 ? rc.Y : rc.Height); y++) {
						for (int x = rc.X; x <= (rc.Width == -1 ? rc.X : rc.Width); x++) {
							int result = xlsBookInfo.xlsSheetData.WriteNumber(x, y, value, attr);
							if (result != 0) {
								error = (ErrorNo)result;
								break;
							}
						}
						if (error != ErrorNo.NoError) { break; }
					}
				}
			} while (!string.IsNullOrEmpty(nextCell) && error == ErrorNo.NoError);
			SetError(error);
		}

		/// <summary>属性付きで実数を書き込む</summary>
		public void Double2(double value, int attr) {
			if (IsReadMode) { return; }
			if (!IsValid()) { return; }
			if (xlsBookInfo.xlsSheetData == null) {
				SetError(ErrorNo.SheetNotFound);
				return;
			}
			if (double.IsNaN(value) || double.IsInfinity(value)) {
				SetError(ErrorNo.InvalidData);
				return;
			}
			string cell = cellString;
			string nextCell = "";
			string varCell = "";
			ErrorNo error = ErrorNo.NoError;
			do {
				if (!string.IsNullOrEmpty(nextCell)) { cell = nextCell; }
				Rectangle rc = CellToPosition(xlsBookInfo.xlsBookData, cell, ref nextCell, ref varCell);
				if (!string.IsNullOrEmpty(varCell)) {
					int result = xlsBookInfo.xlsSheetData.WriteDouble(varCell, rc.X, rc.Y, value, attr);
					if (result != 0) { error = (ErrorNo)result; }
					varCell = "";
				}
				else {
					if (rc.X == -1 && rc.Y == -1) {
						SetError(ErrorNo.InvalidCell);
						return;
					}
					for (int y = rc.Y; y <= (rc.Height == -1 ? rc.Y : rc.Height); y++) {
						for (int x = rc.X; x <= (rc.Width == -1 ? rc.X : rc.Width); x++) {
							int result = xlsBookInfo.xlsSheetData.WriteDouble(x, y, value, attr);
							if (result != 0) {
								error = (ErrorNo)result;
								break;
							}
						}
						if (error != ErrorNo.NoError) { break; }
					}
				}
			} while (!string.IsNullOrEmpty(nextCell) && error == ErrorNo.NoError);
			SetError(error);
		}

		/// <summary>属性付きで値を書き込む</summary>
		public void Value2(object value, int attr) {
			if (IsReadMode) { return; }
			if (!IsValid()) { return; }
			if (value == null) { return; }
			double number = 0;
			try {
				switch (Type.GetTypeCode(value.GetType())) {
				case TypeCode.SByte:
				case TypeCode.Byte:
				case TypeCode.Int16:
				case TypeCode.UInt16:
				case TypeCode.Int32:
				case TypeCode.UInt32:
					Long2(Convert.ToInt32(value), attr);
					break;
				case TypeCode.Double:
				case TypeCode.Single:
				case TypeCode.Decimal:
					number = Convert.ToDouble(value);
					if (double.IsNaN(number) || double.IsInfinity(number)) {
						SetError(ErrorNo.InvalidData);
						return;
					}
					Double2(number, attr);
					break;
				case TypeCode.DateTime:
					number = Convert.ToDateTime(value).ToOADate();
					if (double.IsNaN(number) || double.IsInfinity(number)) {
						SetError(ErrorNo.InvalidData);
						return;
					}
					Double2(number, attr);
					break;
				case TypeCode.Int64:
				case TypeCode.UInt64:
					Double2(Convert.ToDouble(value), attr);
					break;
				default:
					Str2(value.ToString(), attr);
					break;
				}
			}
			catch {
				SetError(ErrorNo.InvalidData);
			}
		}

		/// <summary>
		/// 数式を書き込む
		/// </summary>
		/// <param name="function">数式</param>
		/// <param name="answer">数式の結果値（null の時は結果値なし）</param>
		public void Func2(string function, object answer) {
			if (IsReadMode) { return; }
			if (!IsValid()) { return; }
			if (string.IsNullOrEmpty(function)) { return; }
			if (function.Length <= 1) {
				SetError(ErrorNo.InvalidFormula);
				return;
			}
			if (xlsBookInfo.xlsSheetData == null) {
				SetError(ErrorNo.SheetNotFound);
				return;
			}
			string cell = cellString;
			string nextCell = "";
			string varCell = "";
			ErrorNo error = ErrorNo.NoError;
			FormulaAnswer formulaAnswer = null;
			bool noAnswer = false;
			int result = 0;
			// The optional cached result is converted once, before the write loop. Numbers and
			// dates become type 0 with the value in num; non-empty text becomes type 3 with its
			// length; DBNull or empty text means no cached result.
			if (answer != null) {
				formulaAnswer = new FormulaAnswer();
				try {
					switch (Type.GetTypeCode(answer.GetType())) {
					case TypeCode.DBNull:
						noAnswer = true;
						break;
					case TypeCode.Double:
						formulaAnswer.num = Convert.ToDouble(answer);
						if (double.IsNaN(formulaAnswer.num) || double.IsInfinity(formulaAnswer.num)) {
							SetError(ErrorNo.InvalidData);
							return;
						}
						formulaAnswer.type = 0;
						break;
					case TypeCode.Single:
					case TypeCode.Decimal:
						formulaAnswer.num = Convert.ToDouble(answer);
						// 負のゼロを正のゼロにする
						if (formulaAnswer.num == -0.0) { formulaAnswer.num = 0; }
						if (double.IsNaN(formulaAnswer.num) || double.IsInfinity(formulaAnswer.num)) {
							SetError(ErrorNo.InvalidData);
							return;
						}
						formulaAnswer.type = 0;
						break;
					case TypeCode.DateTime:
						formulaAnswer.num = Convert.ToDateTime(answer).ToOADate();
						if (double.IsNaN(formulaAnswer.num) || double.IsInfinity(formulaAnswer.num)) {
							SetError(ErrorNo.InvalidData);
							return;
						}
						formulaAnswer.type = 0;
						break;
					case TypeCode.SByte:
					case TypeCode.Byte:
					case TypeCode.Int16:
					case TypeCode.UInt16:
					case TypeCode.Int32:
						formulaAnswer.num = Convert.ToInt32(answer);
						formulaAnswer.type = 0;
						break;
					case TypeCode.UInt32:
					case TypeCode.Int64:
					case TypeCode.UInt64:
						formulaAnswer.num = Convert.ToDouble(answer);
						formulaAnswer.type = 0;
						break;
					default:
						string text = answer.ToString();
						if (text.Length == 0) {
							noAnswer = true;
						}
						else {
							// Text longer than 8192 characters is rejected with StringTooLong
							// before anything is written.
							if (text.Length > _MAX_FORMULALENGTH) {
								SetError(ErrorNo.StringTooLong);
								return;
							}
							formulaAnswer.s = text;
							formulaAnswer.len = (short)text.Length;
							formulaAnswer.type = 3;
						}
						break;
					}
				}
				catch {
					SetError(ErrorNo.InvalidData);
				}
			}
			do {
				if (!string.IsNullOrEmpty(nextCell)) { cell = nextCell; }
				Rectangle rc = CellToPosition(xlsBookInfo.xlsBookData, cell, ref nextCell, ref varCell);
				if (!string.IsNullOrEmpty(varCell)) {
					if (answer == null || noAnswer) {
						result = xlsBookInfo.xlsSheetData.WriteFormula(varCell, rc.X, rc.Y, function);
					}
					else {
						result = xlsBookInfo.xlsSheetData.WriteFormula(varCell, rc.X, rc.Y, function, 15, formulaAnswer);
					}
					if (result != 0) { error = (ErrorNo)result; }
					varCell = "";
				}
				else {
					if (rc.X == -1 && rc.Y == -1) {
						SetError(ErrorNo.InvalidCell);
						return;
					}
					// A failing cell records its error, but the rest of that row is still
					// attempted; the loop stops after the row.
					for (int y = rc.Y; y <= (rc.Height == -1 ? rc.Y : rc.Height); y++) {
						for (int x = rc.X; x <= (rc.Width == -1 ? rc.X : rc.Width); x++) {
							if (answer == null || noAnswer) {
								result = xlsBookInfo.xlsSheetData.WriteFormula(x, y, function);
							}
							else {
								result = xlsBookInfo.xlsSheetData.WriteFormula(x, y, function, 15, formulaAnswer);
							}
							if (result != 0) { error = (ErrorNo)result; }
						}
						if (error != ErrorNo.NoError) { break; }
					}
				}
			} while (!string.IsNullOrEmpty(nextCell) && error == ErrorNo.NoError);
			SetError(error);
		}

		/// <summary>右罫線</summary>
		public BorderStyle LineRight {
			set {
				if (!IsValid()) { return; }
				SetCellStyles(CellStyles.LineRight, "", 0, (int)value);
			}
		}

		/// <summary>左罫線</summary>
		public BorderStyle LineLeft {
			set {
				if (!IsValid()) { return; }
				SetCellStyles(CellStyles.LineLeft, "", 0, (int)value);
			}
		}

		/// <summary>上罫線</summary>
		public BorderStyle LineTop {
			set {
				if (!IsValid()) { return; }
				SetCellStyles(CellStyles.LineTop, "", 0, (int)value);
			}
		}

		/// <summary>下罫線</summary>
		public BorderStyle LineBottom {
			set {
				if (!IsValid()) { return; }
				SetCellStyles(CellStyles.LineBottom, "", 0, (int)value);
			}
		}

		/// <summary>右上がり斜線</summary>
		public BorderStyle LineRightUp {
			set {
				if (!IsValid()) { return; }
				SetCellStyles(CellStyles.LineRightUp, "", 0, (int)value);
			}
		}

		/// <summary>左上がり斜線</summary>
		public BorderStyle LineLeftUp {
			set {
				if (!IsValid()) { return; }
				SetCellStyles(CellStyles.LineLeftUp, "", 0, (int)value);
			}
		}

		/// <summary>罫線の描画</summary>
		public void Box(BorderStyle borderStyle, BoxType boxType) {
			WriteBox(borderStyle, boxType);
		}

		/// <summary>結合セルの数</summary>
		public int GetMergeCellCount() {
			if (!IsValid()) { return 0; }
			if (xlsBookInfo.xlsSheetData == null) {
				SetError(ErrorNo.SheetNotFound);
				return 0;
			}
			return xlsBookInfo.xlsSheetData.GetMergeCellCount();
		}

		/// <summary>結合セルの範囲</summary>
		public Rectangle[] GetMergeCellScope() {
			if (!IsValid()) { return null; }
			if (xlsBookInfo.xlsSheetData == null) {
				SetError(ErrorNo.SheetNotFound);
				return null;
			}
			// Returns null when there are no merged areas. The count is passed so the sheet can
			// size the returned array.
			int count = GetMergeCellCount();
			if (count == 0) { return null; }
			return xlsBookInfo.xlsSheetData.GetMergeCellScope(count);
		}

		/// <summary>画像データの取得</summary>
		public byte[] GetImageData(int index) {
			if (!IsValid()) { return null; }
			if (xlsBookInfo.xlsSheetData == null) {
				SetError(ErrorNo.SheetNotFound);
				return null;
			}
			int fileMode = -1;
			byte[] data = null;
			// The first call, with a null buffer, returns the size and storage mode. Mode 0 fills
			// the allocated array with a second call; any other mode writes a temporary file,
			// which is read back and then deleted. A size of zero or less returns null.
			int size = xlsBookInfo.xlsSheetData.GetImageBinary(index, ref data, ref fileMode, null);
			if (size <= 0) { return null; }
			data = new byte[size];
			if (fileMode == 0) {
				size = xlsBookInfo.xlsSheetData.GetImageBinary(index, ref data, ref fileMode, null);
			}
			else {
				string tempFile = GetTemporaryFileName();
				size = xlsBookInfo.xlsSheetData.GetImageBinary(index, ref data, ref fileMode, tempFile);
				if (size > 0) {
					try {
						data = File.ReadAllBytes(tempFile);
					}
					catch {
						SetError(ErrorNo.InvalidData);
					}
				}
				File.Delete(tempFile);
			}
			return data;
		}

		/// <summary>画像の追加</summary>
		public void AddImage(string fileName, int sxoff, int syoff, int exoff, int eyoff, int width, int height, DrawValue drawValue, int rowOffset, int sheetNo) {
			if (!IsValid()) { return; }
			if (string.IsNullOrEmpty(fileName)) { return; }
			XlsSheetData sheetData = null;
			// Only sheet numbers 1 to count - 1 select another sheet; 0 or an out-of-range number
			// uses the currently selected sheet.
			if (sheetNo > 0 && sheetNo < xlsBookInfo.xlsBookData.GetSheetCount()) {
				sheetData = xlsBookInfo.xlsBookData.xlsSheetData[sheetNo];
			}
			else {
				sheetData = xlsBookInfo.xlsSheetData;
			}
			if (sheetData == null) {
				SetError(ErrorNo.SheetNotFound);
				return;
			}
			if (!File.Exists(fileName)) {
				SetError(ErrorNo.FileNotFound);
				return;
			}
			// The anchor cells come from the current address, with ends filled in by GetCellScope.
			Rectangle rc = GetCellScope();
			if (rc.X == -1 || rc.Y == -1 || rc.Width == -1 || rc.Height == -1) {
				SetError(ErrorNo.InvalidCell);
				return;
			}
			IMAGEPROPERTIES imageProperties = new IMAGEPROPERTIES();
			if (!SetShapePosition(ref imageProperties, rc, sxoff, syoff, exoff, eyoff, width, height)) {
				SetError(ErrorNo.InvalidParameter);
				return;
			}
			imageProperties.lineForeColor = drawValue.lineColor;
			imageProperties.lineStyle = drawValue.lineStyle;
			imageProperties.lineWidth = drawValue.lineWeight;
			imageProperties.lineDash = drawValue.lineDash;
			imageProperties.isNoFill = drawValue.isNoFill;
			// 0xFFFF in any arrow field is replaced by 0 before drawing.
			imageProperties.arrowStyleS = (ushort)((drawValue.arrowStyleS == 0xFFFF) ? 0 : drawValue.arrowStyleS);
			imageProperties.arrowStyleE = (ushort)((drawValue.arrowStyleE == 0xFFFF) ? 0 : drawValue.arrowStyleE);
			imageProperties.arrowSizeS = (ushort)((drawValue.arrowSizeS == 0xFFFF) ? 0 : drawValue.arrowSizeS);
			imageProperties.arrowSizeE = (ushort)((drawValue.arrowSizeE == 0xFFFF) ? 0 : drawValue.arrowSizeE);
			// rowOffset is added to both anchor rows after SetShapePosition, so the sub-cell
			// offsets were computed from the row heights of the unshifted rows.
			imageProperties.pos.sy_cellno += (ushort)rowOffset;
			imageProperties.pos.ey_cellno += (ushort)rowOffset;
			string extension = Path.GetExtension(fileName);
			// Files ending in .emf or .wmf, in any case, set wmfMode 1; every other extension sets
			// 0.
			if (string.Compare(extension, ".emf", true) != 0 && string.Compare(extension, ".wmf", true) != 0) {
				imageProperties.wmfMode = 0;
			}
			else {
				imageProperties.wmfMode = 1;
			}
			int result = sheetData.DrawImageFile(0, imageProperties, fileName);
			SetError((ErrorNo)result);
		}

		/// <summary>線の追加</summary>
		public void AddLine(int shapeType, int sxoff, int syoff, int exoff, int eyoff, int width, int height, DrawValue drawValue, int rowOffset, int sheetNo) {
			if (!IsValid()) { return; }
			XlsSheetData sheetData = null;
			if (sheetNo > 0 && sheetNo < xlsBookInfo.xlsBookData.GetSheetCount()) {
				sheetData = xlsBookInfo.xlsBookData.xlsSheetData[sheetNo];
			}
			else {
				sheetData = xlsBookInfo.xlsSheetData;
			}
			if (sheetData == null) {
				SetError(ErrorNo.SheetNotFound);
				return;
			}
			if (shapeType < 0) {
				SetError(ErrorNo.InvalidParameter);
				return;
			}
			Rectangle rc = GetCellScope();
			if (rc.X == -1 || rc.Y == -1 || rc.Width == -1 || rc.Height == -1) {
				SetError(ErrorNo.InvalidCell);
				return;
			}
			IMAGEPROPERTIES imageProperties = new IMAGEPROPERTIES();
			if (!SetShapePosition(ref imageProperties, rc, sxoff, syoff, exoff, eyoff, width, height)) {
				SetError(ErrorNo.InvalidParameter);
				return;
			}
			imageProperties.lineForeColor = drawValue.lineColor;
			imageProperties.lineStyle = drawValue.lineStyle;
			imageProperties.lineWidth = drawValue.lineWeight;
			imageProperties.lineDash = drawValue.lineDash;
			imageProperties.isNoFill = drawValue.isNoFill;
			imageProperties.arrowStyleS = (ushort)((drawValue.arrowStyleS == 0xFFFF) ? 0 : drawValue.arrowStyleS);
			imageProperties.arrowStyleE = (ushort)((drawValue.arrowStyleE == 0xFFFF) ? 0 : drawValue.arrowStyleE);
			imageProperties.arrowSizeS = (ushort)((drawValue.arrowSizeS == 0xFFFF) ? 0 : drawValue.arrowSizeS);
			imageProperties.arrowSizeE = (ushort)((drawValue.arrowSizeE == 0xFFFF) ? 0 : drawValue.arrowSizeE);
			imageProperties.pos.sy_cellno += (ushort)rowOffset;
			imageProperties.pos.ey_cellno += (ushort)rowOffset;
			int result = sheetData.DrawShape(shapeType, imageProperties);
			SetError((ErrorNo)result);
		}

		/// <summary>図形の追加</summary>
		public void AddShape(int shapeType, int sxoff, int syoff, int exoff, int eyoff, int width, int height, DrawValue drawValue, int rowOffset, int sheetNo) {
			if (!IsValid()) { return; }
			XlsSheetData sheetData = null;
			if (sheetNo > 0 && sheetNo < xlsBookInfo.xlsBookData.GetSheetCount()) {
				sheetData = xlsBookInfo.xlsBookData.xlsSheetData[sheetNo];
			}
			else {
				sheetData = xlsBookInfo.xlsSheetData;
			}
			if (sheetData == null) {
				SetError(ErrorNo.SheetNotFound);
				return;
			}
			if (shapeType < 0) {
				SetError(ErrorNo.InvalidParameter);
				return;
			}
			Rectangle rc = GetCellScope();
			if (rc.X == -1 || rc.Y == -1 || rc.Width == -1 || rc.Height == -1) {
				SetError(ErrorNo.InvalidCell);
				return;
			}
			IMAGEPROPERTIES imageProperties = new IMAGEPROPERTIES();
			if (!SetShapePosition(ref imageProperties, rc, sxoff, syoff, exoff, eyoff, width, height)) {
				SetError(ErrorNo.InvalidParameter);
				return;
			}
			imageProperties.foreColor = drawValue.fillColor;
			imageProperties.lineForeColor = drawValue.lineColor;
			imageProperties.lineStyle = drawValue.lineStyle;
			imageProperties.lineWidth = drawValue.lineWeight;
			imageProperties.lineDash = drawValue.lineDash;
			imageProperties.isNoFill = drawValue.isNoFill;
			imageProperties.arrowStyleS = (ushort)((drawValue.arrowStyleS == 0xFFFF) ? 0 : drawValue.arrowStyleS);
			imageProperties.arrowStyleE = (ushort)((drawValue.arrowStyleE == 0xFFFF) ? 0 : drawValue.arrowStyleE);
			imageProperties.arrowSizeS = (ushort)((drawValue.arrowSizeS == 0xFFFF) ? 0 : drawValue.arrowSizeS);
			imageProperties.arrowSizeE = (ushort)((drawValue.arrowSizeE == 0xFFFF) ? 0 : drawValue.arrowSizeE);
			imageProperties.pos.sy_cellno += (ushort)rowOffset;
			imageProperties.pos.ey_cellno += (ushort)rowOffset;
			int result = sheetData.DrawShape(shapeType, imageProperties);
			SetError((ErrorNo)result);
		}

		/// <summary>テキストボックスの追加</summary>
		public void AddTextBox(int shapeType, string text, int sxoff, int syoff, int exoff, int eyoff, int width, int height, DrawValue drawValue, int rowOffset, int sheetNo) {
			if (!IsValid()) { return; }
			XlsSheetData sheetData = null;
			if (sheetNo > 0 && sheetNo < xlsBookInfo.xlsBookData.GetSheetCount()) {
				sheetData = xlsBookInfo.xlsBookData.xlsSheetData[sheetNo];
			}
			else {
				sheetData = xlsBookInfo.xlsSheetData;
			}
			if (sheetData == null) {
				SetError(ErrorNo.SheetNotFound);
				return;
			}
			if (shapeType < 0) {
				SetError(ErrorNo.InvalidParameter);
				return;
			}
			Rectangle rc = GetCellScope();
			if (rc.X == -1 || rc.Y == -1 || rc.Width == -1 || rc.Height == -1) {
				SetError(ErrorNo.InvalidCell);
				return;
			}
			IMAGEPROPERTIES imageProperties = new IMAGEPROPERTIES();
			if (!SetShapePosition(ref imageProperties, rc, sxoff, syoff, exoff, eyoff, width, height)) {
				SetError(ErrorNo.InvalidParameter);
				return;
			}
			imageProperties.foreColor = drawValue.fillColor;
			imageProperties.lineForeColor = drawValue.lineColor;
			imageProperties.lineStyle = drawValue.lineStyle;
			imageProperties.lineWidth = drawValue.lineWeight;
			imageProperties.lineDash = drawValue.lineDash;
			imageProperties.isNoFill = drawValue.isNoFill;
			imageProperties.arrowStyleS = (ushort)((drawValue.arrowStyleS == 0xFFFF) ? 0 : drawValue.arrowStyleS);
			imageProperties.arrowStyleE = (ushort)((drawValue.arrowStyleE == 0xFFFF) ? 0 : drawValue.arrowStyleE);
			imageProperties.arrowSizeS = (ushort)((drawValue.arrowSizeS == 0xFFFF) ? 0 : drawValue.arrowSizeS);
			imageProperties.arrowSizeE = (ushort)((drawValue.arrowSizeE == 0xFFFF) ? 0 : drawValue.arrowSizeE);
			imageProperties.pos.sy_cellno += (ushort)rowOffset;
			imageProperties.pos.ey_cellno += (ushort)rowOffset;
			// The font point in drawValue is divided by 100, so 1100 requests an 11-point font.
			// GetFontNo returns the matching font number.
			imageProperties.textFontNo = (ushort)xlsBookInfo.xlsBookData.GetFontNo(drawValue.fontName, drawValue.fontPoint / 100, drawValue.fontColor, drawValue.fontStyle, drawValue.fontULine);
			imageProperties.textBoxStr = text;
			if (!string.IsNullOrEmpty(imageProperties.textBoxStr)) {
				// An alignment of 0xFFFF defaults to 1, or to 3 when textVertical is 1. Alignment
				// is shifted left by 1 and anchor by 4, so alignment 2 with anchor 1 gives 4 | 16
				// = 20.
				if (drawValue.textAlign == 0xFFFF) {
					drawValue.textAlign = (ushort)((drawValue.textVertical != 1) ? 1 : 3);
				}
				imageProperties.textGrbit = (ushort)(drawValue.textAlign << 1);
				imageProperties.textGrbit |= (ushort)(drawValue.textAnchor << 4);
				imageProperties.text_rot = drawValue.textVertical;
			}
			int result = sheetData.DrawShape(shapeType, imageProperties);
			SetError((ErrorNo)result);
		}

		/// <summary>ページ設定の取得</summary>
		public void GetPageMode2(ref int paperSize, ref int scale, ref int orientation, ref int resolution) {
			int pageStart = -1;
			GetPageMode2(ref paperSize, ref scale, ref orientation, ref resolution, ref pageStart);
		}

		/// <summary>ページ設定の取得 (pageStart: シートの先頭ページ番号、シートが決めていない時は 0)</summary>
		internal void GetPageMode2(ref int paperSize, ref int scale, ref int orientation, ref int resolution, ref int pageStart) {
			if (!IsValid()) { return; }
			if (xlsBookInfo.xlsSheetData == null) {
				SetError(ErrorNo.SheetNotFound);
				return;
			}
			int fitWidth = -1;
			int fitHeight = -1;
			int options = -1;
			int result = xlsBookInfo.xlsSheetData.GetPageMode(ref orientation, ref scale, ref fitWidth, ref fitHeight, ref paperSize, ref resolution, ref pageStart, ref options);
			// When the sheet setup's fUsePage flag is 0, pageStart is reported as 0.
			if (xlsBookInfo.xlsSheetData.SETUP2.fUsePage == 0) { pageStart = 0; }
			SetError((ErrorNo)result);
		}

		/// <summary>用紙サイズの取得</summary>
		public void GetPaperSize(ref int height, ref int width, ref string paperName) {
			if (!IsValid()) { return; }
			if (xlsBookInfo.xlsSheetData == null) {
				SetError(ErrorNo.SheetNotFound);
				return;
			}
			int result = xlsBookInfo.xlsSheetData.GetPaperSize(ref height, ref width, ref paperName);
			// A returned size of exactly 2970 by 2100 is reported as 0 by 0.
			if (height == 2970 && width == 2100) {
				height = 0;
				width = 0;
			}
			SetError((ErrorNo)result);
		}

		/// <summary>余白の取得</summary>
		public void GetMargin(ref Rectangle margin, ref short header, ref short footer) {
			if (!IsValid()) { return; }
			if (xlsBookInfo.xlsSheetData == null) {
				SetError(ErrorNo.SheetNotFound);
				return;
			}
			int result = xlsBookInfo.xlsSheetData.GetMargin(ref margin, ref header, ref footer);
			SetError((ErrorNo)result);
		}

		/// <summary>ヘッダー／フッターの取得</summary>
		public void GetHeaderFooter(ref string header, ref string footer) {
			if (!IsValid()) { return; }
			if (xlsBookInfo.xlsSheetData == null) {
				SetError(ErrorNo.SheetNotFound);
				return;
			}
			int result = xlsBookInfo.xlsSheetData.GetHeaderFooter(ref header, ref footer);
			SetError((ErrorNo)result);
		}

		/// <summary>セルデータの順次読み込み</summary>
		public bool GetReadBin(ref int x, ref int y, ref int xfno, ref string s, ref int type, ref double dbl, ref int num, ref string formulaString, int offset, ref int next, bool isFirst, bool mode) {
			if (!IsValid()) { return false; }
			if (xlsBookInfo.xlsSheetData == null) {
				SetError(ErrorNo.SheetNotFound);
				return false;
			}
			bool found = true;
			// With mode false, data is read sequentially by byte offset and the next offset is
			// returned in next, where 0 or less means no more data. With mode true, GetData is
			// called with isFirst passed through, and next becomes -1 when nothing is found.
			if (!mode) {
				next = xlsBookInfo.xlsSheetData.GetReadBin(ref x, ref y, ref xfno, ref s, ref type, ref dbl, ref num, ref formulaString, ref offset);
				if (next <= 0) { found = false; }
			}
			else {
				found = xlsBookInfo.xlsSheetData.GetData(ref x, ref y, ref xfno, ref s, ref type, ref dbl, ref num, ref formulaString, isFirst);
				if (!found) { next = -1; }
			}
			return found;
		}

		/// <summary>書式文字列の取得</summary>
		public string GetFormat(int fmtNo) {
			if (!IsValid()) { return ""; }
			return xlsBookInfo.xlsBookData.GetFmt(fmtNo);
		}

		/// <summary>セルデータを書式に従って整形</summary>
		public string FormatCellData(int dataType, string stringData, double dblData, string format, int formatNo, bool formatMode, ref int color, ref bool isDateTime) {
			if (!IsValid()) { return ""; }
			int fontColor = -1;
			StringBuilder source = new StringBuilder(stringData);
			// Type 2 and type 3 values get a leading U+0001 marker before formatting. When no
			// display string is given, the marker is followed by the number's ToString text.
			if (dataType == 2 || dataType == 3) {
				if (string.IsNullOrEmpty(stringData)) {
					source = new StringBuilder("\u0001");
					source = source.Append(dblData.ToString());
				}
				else {
					source = source.Insert(0, "\u0001");
				}
			}
			StringBuilder formatted = new StringBuilder(JalvoRia.VBReport8.Format.FormatString(source.ToString(), dblData, format, formatNo, ref fontColor, ref isDateTime, formatMode));
			if (formatted.Length == 0) { return formatted.ToString(); }
			// A colour chosen by the format replaces the caller's colour only when it is not -1.
			if (fontColor != -1) { color = fontColor; }
			// The first character is removed for type 2 and type 3 data, or when it is the U+0002
			// marker, unless it is a NUL character.
			if (formatted[0] != '\0') {
				if (dataType == 2 || dataType == 3 || formatted[0] == '\u0002') {
					formatted = formatted.Remove(0, 1);
				}
			}
			return formatted.ToString();
		}

		/// <summary>列の属性番号</summary>
		public int GetColXfNo(int col) {
			if (!IsValid()) { return 0; }
			if (xlsBookInfo.xlsSheetData == null) {
				SetError(ErrorNo.SheetNotFound);
				return 0;
			}
			return xlsBookInfo.xlsSheetData.GetColXfNo(col);
		}

		/// <summary>列幅の取得</summary>
		public int GetColWidth(int col) {
			if (!IsValid()) { return 0; }
			if (xlsBookInfo.xlsSheetData == null) {
				SetError(ErrorNo.SheetNotFound);
				return 0;
			}
			return xlsBookInfo.xlsSheetData.GetColWidth(col);
		}

		/// <summary>列幅の一括取得</summary>
		public void GetColWidthEx(ref int[] colWidth, int col) {
			if (!IsValid()) { return; }
			if (xlsBookInfo.xlsSheetData == null) {
				SetError(ErrorNo.SheetNotFound);
				return;
			}
			xlsBookInfo.xlsSheetData.GetColWidthEx(ref colWidth, col);
		}

		/// <summary>行の高さの取得</summary>
		public double GetRowHeight(int row) {
			if (!IsValid()) { return 0; }
			if (xlsBookInfo.xlsSheetData == null) {
				SetError(ErrorNo.SheetNotFound);
				return 0;
			}
			return xlsBookInfo.xlsSheetData.GetRowHeight(row);
		}

		/// <summary>行の高さの一括取得</summary>
		public void GetRowHeightEx(ref int[] rowHeight, int row) {
			if (!IsValid()) { return; }
			if (xlsBookInfo.xlsSheetData == null) {
				SetError(ErrorNo.SheetNotFound);
				return;
			}
			xlsBookInfo.xlsSheetData.GetRowHeightEx(ref rowHeight, row);
		}

		/// <summary>改ページ数の取得</summary>
		public void GetBreakCount(ref int vCount, ref int hCount) {
			if (!IsValid()) { return; }
			if (xlsBookInfo.xlsSheetData == null) {
				SetError(ErrorNo.SheetNotFound);
				return;
			}
			xlsBookInfo.xlsSheetData.GetBreakCount(ref vCount, ref hCount);
		}

		/// <summary>垂直改ページの取得</summary>
		public void GetVBreak(int[] vBreak, int count) {
			if (!IsValid()) { return; }
			if (xlsBookInfo.xlsSheetData == null) {
				SetError(ErrorNo.SheetNotFound);
				return;
			}
			xlsBookInfo.xlsSheetData.GetVBreak(ref vBreak, count);
		}

		/// <summary>水平改ページの取得</summary>
		public void GetHBreak(int[] hBreak, int count) {
			if (!IsValid()) { return; }
			if (xlsBookInfo.xlsSheetData == null) {
				SetError(ErrorNo.SheetNotFound);
				return;
			}
			xlsBookInfo.xlsSheetData.GetHBreak(ref hBreak, count);
		}

		/// <summary>シートの印刷設定の取得</summary>
		public void GetSheetMode(ref int order, ref int center) {
			if (!IsValid()) { return; }
			if (xlsBookInfo.xlsSheetData == null) {
				SetError(ErrorNo.SheetNotFound);
				return;
			}
			short gridline = -1;
			short blackWhite = -1;
			short draft = -1;
			short headNo = -1;
			int comment = -1;
			// Only order and center reach the caller; the other settings are read into locals and
			// discarded.
			xlsBookInfo.xlsSheetData.GetSheetMode(ref gridline, ref blackWhite, ref draft, ref headNo, ref comment, ref order, ref center);
		}

		/// <summary>フォントの取得</summary>
		public void GetFont(int fontNo, ref string fontName, ref double fontPoint, ref int fontColor, ref int fontStyle, ref int fontULine) {
			if (!IsValid()) { return; }
			xlsBookInfo.xlsBookData.GetFont(fontNo, ref fontName, ref fontPoint, ref fontColor, ref fontStyle, ref fontULine);
		}

		/// <summary>カラーパレットの取得</summary>
		public Color[] GetPalette() {
			if (!IsValid()) { return null; }
			return xlsBookInfo.xlsBookData.GetPalette();
		}

		/// <summary>属性数の取得</summary>
		public void GetAttrCount(ref int attr, ref int format, ref int font) {
			if (!IsValid()) { return; }
			xlsBookInfo.xlsBookData.GetAttrCount(ref attr, ref format, ref font);
		}

		/// <summary>セル属性の取得</summary>
		public void GetAttr(int xfno, ref CellAttrInfo attr) {
			if (!IsValid()) { return; }
			if (xlsBookInfo.xlsSheetData == null) {
				SetError(ErrorNo.SheetNotFound);
				return;
			}
			// A missing attribute is replaced by a freshly constructed CELLATTR, so every field of
			// attr is always assigned.
			CELLATTR cellAttr = xlsBookInfo.xlsSheetData.GetAttr(xfno);
			if (cellAttr == null) {
				cellAttr = new CELLATTR();
			}
			attr.ifnt = cellAttr.ifnt;
			attr.ifmt = cellAttr.ifmt;
			attr.alc = cellAttr.alc;
			attr.fWrap = cellAttr.fWrap;
			attr.alcV = cellAttr.alcV;
			attr.dgTop = cellAttr.dgTop;
			attr.dgBottom = cellAttr.dgBottom;
			attr.dgLeft = cellAttr.dgLeft;
			attr.dgRight = cellAttr.dgRight;
			attr.icvTop = cellAttr.icvTop;
			attr.icvBottom = cellAttr.icvBottom;
			attr.icvLeft = cellAttr.icvLeft;
			attr.icvRight = cellAttr.icvRight;
			attr.fls = cellAttr.fls;
			attr.icvFore = cellAttr.icvFore;
			attr.icvBack = cellAttr.icvBack;
			attr.fShrinkToFit = cellAttr.fShrinkToFit;
			attr.fMergeCell = cellAttr.fMergeCell;
			attr.grbitDiag = cellAttr.grbitDiag;
			attr.dgDiag = cellAttr.dgDiag;
			attr.icvDiag = cellAttr.icvDiag;
			attr.cIndent = cellAttr.cIndent;
			attr.trot = cellAttr.trot;
			attr.fLocked = cellAttr.fLocked;
			attr.fHidden = cellAttr.fHidden;
		}

		/// <summary>図形数の取得</summary>
		public void GetShapeCount(ref int count, ref int pos) {
			if (!IsValid()) { return; }
			if (xlsBookInfo.xlsSheetData == null) {
				SetError(ErrorNo.SheetNotFound);
				return;
			}
			count = xlsBookInfo.xlsSheetData.GetShapeCount();
			// pos is always reset to 0; only the count comes from the sheet.
			pos = 0;
		}

		/// <summary>図形情報の取得</summary>
		public void GetShapeInfo(ref int shapeType, ref SHAPEDATA shapeData, ref SHAPEPOSITION shapePosition, ref TEXTBOXINFO textBoxInfo, bool isFirst) {
			if (!IsValid()) { return; }
			if (xlsBookInfo.xlsSheetData == null) {
				SetError(ErrorNo.SheetNotFound);
				return;
			}
			xlsBookInfo.xlsSheetData.GetShapeInfo(ref shapeType, ref shapeData, ref shapePosition, ref textBoxInfo, isFirst);
		}

		/// <summary>指定セルのデータ型</summary>
		public int GetDataType(int x, int y) {
			if (!IsValid()) { return 0; }
			int dataType = 0;
			double dbl = 0;
			int num = 0;
			short xfno = 0;
			string text = null;
			string formula = null;
			int type = xlsBookInfo.xlsSheetData.GetCellData(x, y, ref num, ref dbl, ref text, ref xfno, ref formula);
			// Only empty cells (0), integers (1, mapped to 3) and doubles (2, mapped to 2) are
			// refined through Tools.GetDataType using the cell's number format. Other types return
			// 0, and a missing format returns the mapped code.
			if (type == 1 || type == 2 || type == 0) {
				if (type == 1) {
					dataType = 3;
				}
				else if (type == 2) {
					dataType = 2;
				}
				int fmtNo = -1;
				xlsBookInfo.xlsBookData.GetAttrDetails(xfno, AttrType.Format, ref fmtNo);
				string format = xlsBookInfo.xlsBookData.GetFmt(fmtNo);
				if (format == null) { return dataType; }
				dataType = Tools.GetDataType(format, dataType);
			}
			return dataType;
		}

		/// <summary>結合セルの左上位置</summary>
		public Point GetMergeTop(int x, int y) {
			Point pos = new Point(x, y);
			if (!IsValid()) { return pos; }
			if (xlsBookInfo.xlsSheetData == null) {
				SetError(ErrorNo.SheetNotFound);
				return pos;
			}
			int count = GetMergeCellCount();
			if (count == 0) { return pos; }
			Rectangle[] scopes = xlsBookInfo.xlsSheetData.GetMergeCellScope(count);
			for (int i = 0; i < count; i++) {
				// Merged areas store end coordinates in Width and Height, and the cell is tested
				// as a one-cell rectangle. The first area containing it gives the top-left corner;
				// otherwise the input position is returned.
				if (XlsShared.IntersectRect(scopes[i].X, scopes[i].Y, scopes[i].Width, scopes[i].Height, x, y, x, y)) {
					pos.X = scopes[i].X;
					pos.Y = scopes[i].Y;
					return pos;
				}
			}
			return pos;
		}

		/// <summary>ファイルバージョンの取得</summary>
		public void GetVersion(ref int version) {
			if (!IsValid()) { return; }
			version = xlsBookInfo.xlsBookData.GetVersion();
		}

		/// <summary>指定セルの先頭位置</summary>
		public Point GetFirstPos() {
			Point pos = new Point(-1, -1);
			if (!IsValid()) { return pos; }
			if (xlsBookInfo.xlsSheetData == null) {
				SetError(ErrorNo.SheetNotFound);
				return pos;
			}
			string nextCell = null;
			string varCell = null;
			Rectangle rc = CellToPosition(xlsBookInfo.xlsBookData, cellString, ref nextCell, ref varCell);
			if (!string.IsNullOrEmpty(varCell)) {
				pos = VarNamePos(varCell, 0);
				if (pos.X == -1 || pos.Y == -1) {
					pos.X = -1;
					pos.Y = -1;
				}
			}
			else if (rc.X != -1 && rc.Y != -1) {
				pos.X = rc.X;
				pos.Y = rc.Y;
			}
			return pos;
		}

		/// <summary>シリアライズストリームのオープン</summary>
		public bool OpenStream(string fileName) {
			try {
				// OpenOrCreate keeps existing contents, so earlier reports stay in the file.
				// LoadSourceReport's seek to the end places new data after them.
				serializeStream = new FileStream(fileName, FileMode.OpenOrCreate, FileAccess.ReadWrite);
			}
			catch {
				return false;
			}
			return true;
		}

		/// <summary>シリアライズストリームのクローズ</summary>
		public void CloseStream() {
			if (serializeStream == null) { return; }
			serializeStream.Close();
			serializeStream = null;
		}

		/// <summary>ソースレポートの退避</summary>
		public void SetSourceReport() {
			if (sourceXls == null || actualXls == null) { return; }
			// Backs up the selected book as the source template that later LoadSourceReport calls
			// restore.
			sourceXls.BackupBookData(xlsBookInfo.xlsBookData);
		}

		/// <summary>ソースレポートの復元</summary>
		public long LoadSourceReport() {
			if (sourceXls == null || actualXls == null) { return -1; }
			if (serializeStream == null) { return -1; }
			// The template is restored into the selected book, its name table re-attached and its
			// current sheet reselected, so the cached sheet reference matches the restored data.
			// The stream is left positioned at its end, and that offset is returned.
			sourceXls.RestoreBookData(ref xlsBookInfo.xlsBookData);
			xlsBookInfo.xlsBookData.nameInfo.Attach(xlsBookInfo.xlsBookData.name, xlsBookInfo.xlsBookData.nameXTI);
			xlsBookInfo.xlsSheetData = xlsBookInfo.xlsBookData.SelectSheet(xlsBookInfo.xlsBookData.currentSheetNo);
			return serializeStream.Seek(0, SeekOrigin.End);
		}

		/// <summary>レポートの保存</summary>
		public int SaveReport() {
			if (sourceXls == null || actualXls == null) { return -1; }
			// Backs up the filled book, writes it to the serialize stream and returns the saved
			// size. Together with the offset from LoadSourceReport, the size is what
			// SaveReportFile takes.
			actualXls.BackupBookData(xlsBookInfo.xlsBookData);
			actualXls.SaveFile(serializeStream);
			return actualXls.GetSize();
		}

		/// <summary>レポートの解放</summary>
		public void ReleaseReport() {
			if (sourceXls == null || actualXls == null) { return; }
			// Destroys the book data restored into the selected book and releases actualXls.
			actualXls.DestroyBookData(ref xlsBookInfo.xlsBookData);
			actualXls.Release();
		}

		/// <summary>保存済みレポートをファイルへ出力</summary>
		public void SaveReportFile(long offset, int size) {
			if (serializeStream == null) { return; }
			// Reads one saved report back from offset and size into a new serializer, restores it
			// into the selected book, links it and closes that book.
			serializeStream.Seek(offset, SeekOrigin.Begin);
			XlsSerializer serializer = new XlsSerializer();
			serializer.LoadFile(serializeStream, size);
			serializer.RestoreBookData(ref xlsBookInfo.xlsBookData);
			serializer.LinkCloseFile(xlsBookInfo.xlsBookData);
			xlsBookInfo.xlsBookData.CloseBook();
		}

		/// <summary>
		/// CloseBook passes false so that the error it just recorded is kept.
		/// </summary>
		private void Initialize(bool clearError) {
			PositionToCell(0, 0, 0, 0);
			if (clearError) {
				errorNo = ErrorNo.NoError;
			}
		}

		/// <summary>
		/// Returns a book info to the not-open state with the default font name and an 11-point
		/// size. It does not dispose existing book data; TermBookInfo does that.
		/// </summary>
		private void InitBookInfo(XlsBookInfo bookInfo) {
			if (bookInfo == null) { return; }
			bookInfo.openMode = OpenMode.NotOpen;
			bookInfo.sheetNo = 0;
			bookInfo.fileName = "";
			bookInfo.embedName = "";
			bookInfo.defaultFontName = XlsBookData.DEFAULTFONTNAME;
			bookInfo.defaultFontPoint = 11;
			bookInfo.outStream = null;
			bookInfo.xlsBookData = null;
			bookInfo.xlsSheetData = null;
			bookInfo.defaultColWidth = 0;
			bookInfo.defaultCharWidth = 0;
		}

		private void TermBookInfo(XlsBookInfo bookInfo) {
			if (bookInfo == null) { return; }
			if (bookInfo.xlsBookData != null) {
				bookInfo.xlsBookData.Dispose();
				bookInfo.xlsBookData = null;
			}
		}

		/// <summary>
		/// Every book-dependent member starts with this check. No selected book, or no book data,
		/// records NotOpened.
		/// </summary>
		private bool IsValid() {
			if (xlsBookInfo == null || xlsBookInfo.xlsBookData == null) {
				SetError(ErrorNo.NotOpened);
				return false;
			}
			return true;
		}

		private bool IsReadMode {
			get {
				if (xlsBookInfo == null) { return false; }
				return xlsBookInfo.openMode == OpenMode.Read;
			}
		}

		/// <summary>
		/// The suffix is added only for a nonzero offset, so Cell(x) and Cell(x, 0, 0) store the
		/// same text.
		/// </summary>
		private string SetCell(string cell, int x, int y) {
			string result = cell;
			if (x != 0 || y != 0) {
				result = string.Format("{0}_[{1}:{2}]", result, x, y);
			}
			return result;
		}

		/// <summary>
		/// Converts zero-based coordinates to A1 text. Columns 26 and above get a first letter from
		/// (x / 26 - 1) % 26: 27 gives 0, so A, then 27 % 26 = 1, so B, producing AB. With ex -1 a
		/// single cell is returned; otherwise :end is appended.
		/// </summary>
		private string PositionToCell(int sx, int sy, int ex, int ey) {
			int length = 0;
			char[] buffer = new char[_MAX_CELL_POSITION];
			if (sx >= 26) {
				buffer[length++] = (char)('A' + (sx / 26 - 1) % 26);
			}
			buffer[length++] = (char)('A' + sx % 26);
			string row = string.Format("{0}", sy + 1);
			row.CopyTo(0, buffer, length, row.Length);
			length += row.Length;
			if (ex == -1) {
				return new string(buffer, 0, length);
			}
			buffer[length++] = ':';
			if (ex >= 26) {
				buffer[length++] = (char)('A' + (ex / 26 - 1) % 26);
			}
			buffer[length++] = (char)('A' + ex % 26);
			row = string.Format("{0}", ey + 1);
			row.CopyTo(0, buffer, length, row.Length);
			length += row.Length;
			return new string(buffer, 0, length);
		}

		/// <summary>
		/// Parses the _[x:y] suffix. A missing part leaves its offset at 0 and unparsable numbers
		/// give 0, so B3_[2:1] yields (2, 1) and B3 yields (0, 0).
		/// </summary>
		private Point CellToOffset(string cell) {
			Point offset = new Point(0, 0);
			if (string.IsNullOrEmpty(cell)) { return offset; }
			int index = cell.IndexOf("_[");
			if (index < 0) { return offset; }
			string rest = cell.Substring(index + 2);
			index = rest.IndexOf(":");
			if (index < 0) { return offset; }
			string part = rest.Substring(0, index);
			int value = 0;
			int.TryParse(part, out value);
			offset.X = value;
			part = rest.Substring(index + 1);
			index = part.IndexOf("]");
			if (index < 0) { return offset; }
			part = part.Substring(0, index);
			value = 0;
			int.TryParse(part, out value);
			offset.Y = value;
			return offset;
		}

		/// <summary>
		/// Parses an address into a zero-based rectangle whose Width and Height hold the end column
		/// and row, or -1 for a single cell. The unparsed rest after a comma goes to nextCell. Pos
		/// mode returns cellRectangle and leaves nextCell unchanged. Failure is reported as X = Y =
		/// -1.
		/// </summary>
		private Rectangle CellToPosition(XlsBookData bookData, string cell, ref string nextCell, ref string varCell) {
			if (cellMode == CellMode.Pos) {
				return cellRectangle;
			}
			Point offset = CellToOffset(cell);
			Rectangle rc = new Rectangle(0, 0, -1, -1);
			int index = 0;
			nextCell = "";
			// For a variable name, the text up to a comma or _[ is returned in varCell and only
			// the offset goes into rc. A null varCell means the caller does not handle variables,
			// so it receives the invalid position.
			if (XlsVarName.IsKeyword(cell)) {
				if (varCell == null) {
					rc.X = -1;
					rc.Y = -1;
					return rc;
				}
				index = cell.IndexOf(",");
				if (index >= 0) { nextCell = cell.Substring(index + 1); }
				if (index < 0) { index = cell.IndexOf("_["); }
				if (index >= 0) { cell = cell.Substring(0, index); }
				varCell = cell;
				rc.X = offset.X;
				rc.Y = offset.Y;
				return rc;
			}
			string upper = cell.ToUpper();
			bool isRange = false;
			bool isName = true;
			int pos = 0;
			// Letters build the column in base 26 with A = 1, digits build the row in base 10,
			// into X and Y before a colon and Width and Height after it. For A1:C4 that gives X =
			// 1, Y = 1, Width = 3, Height = 4 before the final -1 adjustment.
			for (; pos < cell.Length; pos++) {
				char ch = upper[pos];
				if (ch == ' ') { continue; }
				if (ch >= 'A' && ch <= 'Z') {
					isName = false;
					if (isRange) {
						rc.Width = rc.Width * 26 + (ch - 'A' + 1);
					}
					else {
						rc.X = rc.X * 26 + (ch - 'A' + 1);
					}
					// A column above 257 or a row above 65537 cannot be an address, so the text is
					// treated as a defined name. For example, TOTAL reaches 535 at its second
					// letter.
					if (rc.X > _MAX_COLUMN + 1) { isName = true; }
				}
				if (ch >= '0' && ch <= '9') {
					isName = false;
					if (isRange) {
						rc.Height = rc.Height * 10 + (ch - '0');
					}
					else {
						rc.Y = rc.Y * 10 + (ch - '0');
					}
					if (rc.Y > _MAX_ROW + 1) { isName = true; }
				}
				if (isName) { break; }
				if (ch == ':') {
					isRange = true;
					rc.Width = rc.Height = 0;
				}
				// A comma or _[ ends the address. A lone underscore, a backslash or a character
				// above 255 marks the text as a name.
				if (ch == ',' || (ch == '_' && pos + 1 < upper.Length && upper[pos + 1] == '[')) { break; }
				if (ch == '_' || ch == '\\' || ch >= 256) {
					isName = true;
					break;
				}
			}
			if (isName) {
				index = cell.IndexOf(",");
				if (index >= 0) {
					nextCell = upper.Substring(index + 1);
				}
				else {
					nextCell = "";
				}
				if (index < 0) { index = cell.IndexOf("_["); }
				if (index >= 0) { upper = upper.Substring(0, index); }
				rc.X = rc.Y = -1;
				// Names are looked up in upper case. When found, missing ends are set to the
				// start, and the offset is added to all four coordinates.
				if (xlsBookInfo.sheetNo == -1 || xlsBookInfo.xlsSheetData.GetNameArea(upper, true, ref rc) != 0) {
					rc.X = rc.Y = -1;
				}
				else {
					if (rc.Width == -1) { rc.Width = rc.X; }
					if (rc.Height == -1) { rc.Height = rc.Y; }
					rc.X += offset.X;
					rc.Y += offset.Y;
					rc.Width += offset.X;
					rc.Height += offset.Y;
				}
			}
			else {
				// Converts the one-based parsed values to zero-based and applies the offset: B3
				// gives (1, 2), and B3_[2:1] gives (3, 3).
				rc.X += offset.X - 1;
				rc.Y += offset.Y - 1;
				if (isRange) {
					rc.Width += offset.X - 1;
					rc.Height += offset.Y - 1;
				}
				// Only a comma at the stop position yields a remainder. Here the remainder keeps
				// its original case, whereas the name branch returns it upper-cased.
				if (pos < cell.Length && upper[pos] == ',') {
					nextCell = cell.Substring(pos + 1);
				}
			}
			return rc;
		}

		private bool GetCurrentPos(XlsBookData bookData, ref int x, ref int y) {
			if (xlsBookInfo.xlsSheetData == null) {
				SetError(ErrorNo.SheetNotFound);
				return false;
			}
			string cell = cellString;
			string varCell = "";
			// The address variable is also passed as nextCell, so only the first part of a list is
			// used.
			Rectangle rc = CellToPosition(bookData, cell, ref cell, ref varCell);
			if (!string.IsNullOrEmpty(varCell)) {
				Point varPos = xlsBookInfo.xlsSheetData.GetVarNamePos(varCell);
				if (varPos.X == -1 && varPos.Y == -1) { return false; }
				// A variable's position is the variable's cell plus the _[x:y] offset.
				x = rc.X + varPos.X;
				y = rc.Y + varPos.Y;
				return true;
			}
			x = rc.X;
			y = rc.Y;
			if (rc.X == -1 && rc.Y == -1) { return false; }
			return true;
		}

		/// <summary>
		/// Used for drawing anchors. An unresolvable address falls back to the current position,
		/// and missing ends are set to the start, so all four coordinates come back filled.
		/// </summary>
		private Rectangle GetCellScope() {
			string nextCell = null;
			string varCell = null;
			Rectangle rc = CellToPosition(xlsBookInfo.xlsBookData, cellString, ref nextCell, ref varCell);
			if (rc.X == -1 || rc.Y == -1) {
				int x = 0;
				int y = 0;
				GetCurrentPos(ref x, ref y);
				rc.X = x;
				rc.Y = y;
			}
			if (rc.Width == -1) { rc.Width = rc.X; }
			if (rc.Height == -1) { rc.Height = rc.Y; }
			return rc;
		}

		private Size GetCellPosition(string cell) {
			Size size = new Size(-1, -1);
			if (!IsValid()) { return size; }
			string target = cell;
			string varCell = "";
			Rectangle rc = CellToPosition(xlsBookInfo.xlsBookData, target, ref target, ref varCell);
			size.Width = rc.X;
			size.Height = rc.Y;
			return size;
		}

		private void SetCellStyles(CellStyles cellStyles, string s, double dbl, int num) {
			// A fresh attribute is initialised with fMergeCell set to -1, then SetCellAttr changes
			// the one field for this style. The same template is applied to every target, and only
			// the font index is recomputed per cell.
			CELLATTR cellAttr = new CELLATTR();
			cellAttr.Initialize();
			cellAttr.fMergeCell = -1;
			SetCellAttr(cellStyles, s, dbl, num, ref cellAttr);
			if (!IsValid()) { return; }
			if (xlsBookInfo.xlsSheetData == null) {
				SetError(ErrorNo.SheetNotFound);
				return;
			}
			string cell = cellString;
			string nextCell = null;
			string varCell = "";
			ErrorNo error = ErrorNo.NoError;
			do {
				if (!string.IsNullOrEmpty(nextCell)) { cell = nextCell; }
				Rectangle rc = CellToPosition(xlsBookInfo.xlsBookData, cell, ref nextCell, ref varCell);
				// Merging needs a real range; a single cell, or a range whose start equals its
				// end, is rejected.
				if (cellStyles == CellStyles.MergeCells) {
					if (rc.Width == -1 || (rc.X == rc.Width && rc.Y == rc.Height)) {
						SetError(ErrorNo.InvalidParameter);
						return;
					}
				}
				if (!string.IsNullOrEmpty(varCell)) {
					int index = -1;
					bool found = false;
					bool located = true;
					int result = 0;
					// Every occurrence of the variable is styled. GetVarNamePos sets index, and
					// the loop counts it down to 0, stopping at the first failed SetAttr. If the
					// variable is not found, the error is left unchanged.
					do {
						Point varPos = xlsBookInfo.xlsSheetData.GetVarNamePos(varCell, ref index, ref found);
						if (varPos.X < 0 || varPos.Y < 0) {
							located = false;
							break;
						}
						if (!SetFontInfo(varPos.X + rc.X, varPos.Y + rc.Y, cellStyles, s, dbl, num, ref cellAttr)) {
							SetError(ErrorNo.InvalidParameter);
							return;
						}
						result = xlsBookInfo.xlsSheetData.SetAttr(varPos.X + rc.X, varPos.Y + rc.Y, cellAttr);
						index--;
					} while (index >= 0 && result == 0);
					if (located) { error = (ErrorNo)result; }
					varCell = "";
				}
				else {
					if (rc.Height == -1) { rc.Height = rc.Y; }
					if (rc.Width == -1) { rc.Width = rc.X; }
					if (cellStyles == CellStyles.MergeCells) {
						if (!SetFontInfo(rc.X, rc.Y, cellStyles, s, dbl, num, ref cellAttr)) {
							SetError(ErrorNo.InvalidParameter);
							return;
						}
						// Merging applies the attribute once to the whole range, using the start
						// cell's font.
						int result = xlsBookInfo.xlsSheetData.SetAttr(rc.X, rc.Y, rc.Width, rc.Height, cellAttr);
						if (result != 0) {
							error = (ErrorNo)result;
							break;
						}
					}
					else {
						for (int y = rc.Y; y <= rc.Height; y++) {
							for (int x = rc.X; x <= rc.Width; x++) {
								if (!SetFontInfo(x, y, cellStyles, s, dbl, num, ref cellAttr)) {
									SetError(ErrorNo.InvalidParameter);
									return;
								}
								int result = xlsBookInfo.xlsSheetData.SetAttr(x, y, cellAttr);
								if (result != 0) {
									error = (ErrorNo)result;
									break;
								}
							}
							if (error != ErrorNo.NoError) { break; }
						}
					}
				}
			} while (!string.IsNullOrEmpty(nextCell) && error == ErrorNo.NoError);
			SetError(error);
		}

		/// <summary>
		/// Fills the attribute field for a non-font style. Font styles leave the template
		/// unchanged; SetFontInfo handles them per cell.
		/// </summary>
		private void SetCellAttr(CellStyles cellStyles, string s, double dbl, int num, ref CELLATTR cellAttr) {
			switch (cellStyles) {
			case CellStyles.Format:
				cellAttr.ifmt = (short)xlsBookInfo.xlsBookData.GetFmtNo(s);
				break;
			case CellStyles.LineRight:
				// Border values pack the line type in bits 24-27 and the palette colour in the low
				// 24 bits. A line type of 0 is stored as 0xFF.
				cellAttr.dgRight = (short)GetLineType(num);
				if (cellAttr.dgRight == 0) { cellAttr.dgRight = 0xFF; }
				cellAttr.icvRight = (short)GetColorPal(num);
				break;
			case CellStyles.LineLeft:
				cellAttr.dgLeft = (short)GetLineType(num);
				if (cellAttr.dgLeft == 0) { cellAttr.dgLeft = 0xFF; }
				cellAttr.icvLeft = (short)GetColorPal(num);
				break;
			case CellStyles.LineTop:
				cellAttr.dgTop = (short)GetLineType(num);
				if (cellAttr.dgTop == 0) { cellAttr.dgTop = 0xFF; }
				cellAttr.icvTop = (short)GetColorPal(num);
				break;
			case CellStyles.LineBottom:
				cellAttr.dgBottom = (short)GetLineType(num);
				if (cellAttr.dgBottom == 0) { cellAttr.dgBottom = 0xFF; }
				cellAttr.icvBottom = (short)GetColorPal(num);
				break;
			case CellStyles.LineRightUp:
				// Right-up diagonals use grbitDiag 2 and left-up diagonals 1. A zero line type
				// clears the diagonal flag.
				cellAttr.grbitDiag = 2;
				cellAttr.dgDiag = (short)GetLineType(num);
				if (cellAttr.dgDiag == 0) {
					cellAttr.grbitDiag = 0;
					cellAttr.dgDiag = 0xFF;
				}
				cellAttr.icvDiag = (short)GetColorPal(num);
				break;
			case CellStyles.LineLeftUp:
				cellAttr.grbitDiag = 1;
				cellAttr.dgDiag = (short)GetLineType(num);
				if (cellAttr.dgDiag == 0) {
					cellAttr.grbitDiag = 0;
					cellAttr.dgDiag = 0xFF;
				}
				cellAttr.icvDiag = (short)GetColorPal(num);
				break;
			case CellStyles.Locked:
				cellAttr.fLocked = (short)num;
				break;
			case CellStyles.Pattern:
				// The pattern comes from bits 24-30 and is reset to 0 outside 0..18; the low 24
				// bits become the foreground colour.
				cellAttr.fls = (short)GetPattern(num);
				if (cellAttr.fls < 0 || cellAttr.fls > 18) { cellAttr.fls = 0; }
				cellAttr.icvFore = (short)GetColorPal(num);
				break;
			case CellStyles.BackColor:
				cellAttr.icvBack = (short)num;
				break;
			case CellStyles.ForeColor:
				cellAttr.icvFore = (short)num;
				break;
			case CellStyles.HorizontalAlignment:
				// Values of 20 and up are alignment codes offset by 20, so 23 gives 3. Smaller
				// values select alignment 1 with that many indent levels.
				if (num >= 20) {
					cellAttr.alc = (short)(num - 20);
					break;
				}
				cellAttr.alc = 1;
				cellAttr.cIndent = (short)num;
				break;
			case CellStyles.VerticalAlignment:
				// The enum value is one above the stored code.
				cellAttr.alcV = (short)(num - 1);
				break;
			case CellStyles.Orientation:
				// Values 101, 102 and 103 select 0xFF, 90 and -90, and other values from 100 up
				// give 0. Otherwise an angle in -90..90 is stored as given, and anything else
				// becomes 0.
				if (num >= 100) {
					switch (num - 100) {
					case 1:
						cellAttr.trot = 0xFF;
						break;
					case 2:
						cellAttr.trot = 90;
						break;
					case 3:
						cellAttr.trot = -90;
						break;
					default:
						cellAttr.trot = 0;
						break;
					}
					break;
				}
				if (num < -90 || (num > 90 && num < 100)) {
					cellAttr.trot = 0;
					break;
				}
				cellAttr.trot = (short)num;
				break;
			case CellStyles.WrapText:
				cellAttr.fWrap = (short)num;
				break;
			case CellStyles.ShrinkToFit:
				cellAttr.fShrinkToFit = (short)num;
				break;
			case CellStyles.MergeCells:
				cellAttr.fMergeCell = (short)num;
				break;
			default:
				break;
			}
		}

		/// <summary>
		/// Sets the attribute's font index for one cell. The cell's current font number is kept
		/// unless this style changes a font property; then the changed property is combined with
		/// the cell's other font properties and GetFontNo supplies the font number. Returns false
		/// only when the cell's font cannot be read.
		/// </summary>
		private bool SetFontInfo(int x, int y, CellStyles cellStyles, string s, double dbl, int num, ref CELLATTR cellAttr) {
			string fontName = "";
			double fontPoint = -1;
			int fontColor = -1;
			int fontStyle = -1;
			int fontULine = -1;
			int fontNo = -1;
			cellAttr.ifnt = -1;
			if (xlsBookInfo.xlsSheetData.GetFontItem(x, y, ref fontName, ref fontPoint, ref fontColor, ref fontStyle, ref fontULine, ref fontNo) != 0) {
				return false;
			}
			cellAttr.ifnt = (short)fontNo;
			switch (cellStyles) {
			case CellStyles.FontName:
				// An unchanged value keeps the cell's existing font number.
				if (string.Compare(fontName, s) == 0) { return true; }
				fontName = s;
				break;
			case CellStyles.FontPoint:
				if (fontPoint == dbl) { return true; }
				fontPoint = dbl;
				break;
			case CellStyles.FontColor:
				if (fontColor == num) { return true; }
				fontColor = num;
				break;
			case CellStyles.FontStyle:
				if (fontStyle == num) { return true; }
				fontStyle = num;
				break;
			case CellStyles.FontULine:
				if (fontULine == num) { return true; }
				fontULine = num;
				break;
			default:
				return true;
			}
			if (!string.IsNullOrEmpty(fontName) || fontPoint != -1 || fontColor != -1 || fontStyle != -1 || fontULine != -1) {
				cellAttr.ifnt = (short)xlsBookInfo.xlsBookData.GetFontNo(fontName, fontPoint, fontColor, fontStyle, fontULine);
			}
			return true;
		}

		private void WriteBox(BorderStyle borderStyle, BoxType boxType) {
			if (!IsValid()) { return; }
			if (xlsBookInfo.xlsSheetData == null) {
				SetError(ErrorNo.SheetNotFound);
				return;
			}
			string cell = cellString;
			string nextCell = "";
			string varCell = "";
			ErrorNo error = ErrorNo.NoError;
			int result = 0;
			// The style value is packed as palette colour times 256 plus line type, so colour 16
			// with type 1 gives 4097.
			int lineValue = (int)GetColorPal((int)borderStyle) * 256 + GetLineType((int)borderStyle);
			do {
				if (!string.IsNullOrEmpty(nextCell)) { cell = nextCell; }
				Rectangle rc = CellToPosition(xlsBookInfo.xlsBookData, cell, ref nextCell, ref varCell);
				if (!string.IsNullOrEmpty(varCell)) {
					int index = -1;
					bool found = false;
					bool located = true;
					do {
						Point varPos = xlsBookInfo.xlsSheetData.GetVarNamePos(varCell, ref index, ref found);
						if (varPos.X < 0 || varPos.Y < 0) {
							located = false;
							break;
						}
						int x = varPos.X + rc.X;
						int y = varPos.Y + rc.Y;
						// Each variable occurrence gets the chosen border on its single cell. An
						// unrecognised box type draws a full box.
						switch (boxType) {
						case BoxType.Ltc:
							result = xlsBookInfo.xlsSheetData.LtcLine(x, y, x, y, lineValue);
							break;
						case BoxType.Over:
							result = xlsBookInfo.xlsSheetData.OverLine(x, y, x, y, lineValue);
							break;
						case BoxType.Under:
							result = xlsBookInfo.xlsSheetData.UnderLine(x, y, x, y, lineValue);
							break;
						case BoxType.Left:
							result = xlsBookInfo.xlsSheetData.LeftLine(x, y, x, y, lineValue);
							break;
						case BoxType.Right:
							result = xlsBookInfo.xlsSheetData.RightLine(x, y, x, y, lineValue);
							break;
						default:
							result = xlsBookInfo.xlsSheetData.BoxLine(x, y, x, y, lineValue);
							break;
						}
						index--;
					} while (index >= 0 && result == 0);
					if (located) { error = (ErrorNo)result; }
					varCell = "";
				}
				else {
					if (rc.Height == -1) { rc.Height = rc.Y; }
					if (rc.Width == -1) { rc.Width = rc.X; }
					// For an address, the start and end are passed to a single sheet call covering
					// the whole rectangle.
					switch (boxType) {
					case BoxType.Ltc:
						result = xlsBookInfo.xlsSheetData.LtcLine(rc.X, rc.Y, rc.Width, rc.Height, lineValue);
						break;
					case BoxType.Over:
						result = xlsBookInfo.xlsSheetData.OverLine(rc.X, rc.Y, rc.Width, rc.Height, lineValue);
						break;
					case BoxType.Under:
						result = xlsBookInfo.xlsSheetData.UnderLine(rc.X, rc.Y, rc.Width, rc.Height, lineValue);
						break;
					case BoxType.Left:
						result = xlsBookInfo.xlsSheetData.LeftLine(rc.X, rc.Y, rc.Width, rc.Height, lineValue);
						break;
					case BoxType.Right:
						result = xlsBookInfo.xlsSheetData.RightLine(rc.X, rc.Y, rc.Width, rc.Height, lineValue);
						break;
					default:
						result = xlsBookInfo.xlsSheetData.BoxLine(rc.X, rc.Y, rc.Width, rc.Height, lineValue);
						break;
					}
					if (result != 0) { error = (ErrorNo)result; }
				}
			} while (!string.IsNullOrEmpty(nextCell) && error == ErrorNo.NoError);
			SetError(error);
		}

		private int GetLineType(int val) {
			// Masks off bits 28-31 and shifts down by 24, so 0x12FF0000 gives 2.
			return (val & 0x0FFFFFFF) >> 24;
		}

		private uint GetColorPal(int val) {
			// Keeps the low 24 bits, so 0x12FF0000 gives 0xFF0000.
			return (uint)(val & 0x00FFFFFF);
		}

		private int GetPattern(int val) {
			// Takes bits 24-30, so 0x12FF0000 gives 0x12, which is 18.
			return (val >> 24) & 0x7F;
		}

		private bool IsIndex(int val) {
			// True when any of bits 28-30 is set.
			return (val & 0x70000000) != 0;
		}

		private string GetTemporaryFileName() {
			// With a configured folder, Tools.GetRandomFileName builds a name there with the tmp
			// argument. Otherwise Path.GetTempFileName creates an empty file in the system
			// temporary folder and returns its path.
			string fileName = "";
			if (!string.IsNullOrEmpty(temporaryPath)) {
				Tools.GetRandomFileName(temporaryPath, "", "tmp", out fileName);
			}
			else {
				fileName = Path.GetTempFileName();
			}
			return fileName;
		}

		internal void SetError(ErrorNo err) {
			// Negative codes are stored as their absolute value, so -5 and 5 record the same
			// error.
			errorNo = (ErrorNo)(((int)err >= 0) ? (int)err : -(int)err);
		}

		private bool MutexSet(uint milliseconds) {
			// Waits on the process-wide mutex for the given milliseconds, converted to ticks (5000
			// ms is 50,000,000 ticks). A timeout of int.MaxValue or more bypasses locking. A null
			// mutex raises NullReferenceException, which is reported as failure.
			if (waitTimeout >= int.MaxValue) { return true; }
			try {
				if (mutex.SafeWaitHandle.IsInvalid) { return false; }
				return mutex.WaitOne(new TimeSpan((long)milliseconds * 10000), false);
			}
			catch (NullReferenceException) {
				return false;
			}
		}

		private bool MutexReset() {
			// Pairs with a successful MutexSet. The same int.MaxValue bypass applies, so setting
			// and resetting are skipped together.
			if (waitTimeout >= int.MaxValue) { return true; }
			try {
				if (mutex.SafeWaitHandle.IsInvalid) { return false; }
				mutex.ReleaseMutex();
			}
			catch (NullReferenceException) {
				return false;
			}
			return true;
		}

		private int CreateBook(string fileName, int sheetMax, xlsVersion fileVersion, ref XlsBookInfo bookInfo) {
			if (bookInfo == null) { return -1; }
			// A book info still marked as open is first closed without saving.
			if (bookInfo.openMode != OpenMode.NotOpen) {
				CloseBook(false, bookInfo);
			}
			// Clearing the error here means a successful create leaves NoError.
			Initialize(true);
			if (string.IsNullOrEmpty(fileName)) {
				SetError(ErrorNo.FileNotFound);
				return -1;
			}
			// Paths longer than 516 characters are rejected.
			if (fileName.Length > 516) {
				SetError(ErrorNo.FileNameTooLong);
				return -1;
			}
			if (sheetMax <= 0) { sheetMax = _SHEET_MAX; }
			// Book creation runs inside the mutex. A timeout returns -1 with Timeout and creates
			// nothing.
			if (!MutexSet(waitTimeout)) {
				SetError(ErrorNo.Timeout);
				return -1;
			}
			bookInfo.xlsBookData = new XlsBookData();
			bookInfo.xlsBookData.StreamMode = streamMode;
			int result = bookInfo.xlsBookData.CreateBook(fileName, sheetMax, (int)fileVersion);
			MutexReset();
			// A negative result is recorded, but the book info is still marked Create and sheet 0
			// selected, so the return value is the only sign of failure.
			if (result < 0) { SetError((ErrorNo)result); }
			bookInfo.fileName = fileName;
			bookInfo.openMode = OpenMode.Create;
			bookInfo.xlsSheetData = bookInfo.xlsBookData.SelectSheet(0);
			return result;
		}

		private int ReadBook(string fileName, ref XlsBookInfo bookInfo) {
			if (bookInfo == null) { return -1; }
			if (bookInfo.openMode != OpenMode.NotOpen) {
				CloseBook(false, bookInfo);
			}
			Initialize(true);
			if (string.IsNullOrEmpty(fileName)) {
				SetError(ErrorNo.FileNotFound);
				return -1;
			}
			if (fileName.Length > 516) {
				SetError(ErrorNo.FileNameTooLong);
				return -1;
			}
			if (!MutexSet(waitTimeout)) {
				SetError(ErrorNo.Timeout);
				return -1;
			}
			bookInfo.xlsBookData = new XlsBookData();
			bookInfo.xlsBookData.StreamMode = streamMode;
			int result = 0;
			// An exception from ReadBook releases the mutex, records OpenFailed and disposes the
			// partly built book data.
			try {
				result = bookInfo.xlsBookData.ReadBook(fileName);
			}
			catch (Exception) {
				MutexReset();
				SetError(ErrorNo.OpenFailed);
				TermBookInfo(bookInfo);
				return -1;
			}
			MutexReset();
			if (result < 0) { SetError((ErrorNo)result); }
			bookInfo.fileName = fileName;
			// Read mode makes every value setter return without writing.
			bookInfo.openMode = OpenMode.Read;
			bookInfo.xlsSheetData = bookInfo.xlsBookData.SelectSheet(0);
			return result;
		}

		private int OpenBook(string fileName, string templateName, string password, ref XlsBookInfo bookInfo) {
			if (bookInfo == null) { return -1; }
			if (bookInfo.openMode != OpenMode.NotOpen) {
				CloseBook(false, bookInfo);
			}
			Initialize(true);
			if (string.IsNullOrEmpty(fileName)) {
				SetError(ErrorNo.FileNotFound);
				return -1;
			}
			if (fileName.Length > 516 || (!string.IsNullOrEmpty(templateName) && templateName.Length > 516)) {
				SetError(ErrorNo.FileNameTooLong);
				return -1;
			}
			if (!MutexSet(waitTimeout)) {
				SetError(ErrorNo.Timeout);
				return -1;
			}
			bookInfo.xlsBookData = new XlsBookData();
			bookInfo.xlsBookData.StreamMode = streamMode;
			// The stored keyword is re-applied through the Keyword setter, which acts on
			// xlsBookInfo. OpenBookEx passes that same object, and the non-Ex overloads pass
			// workBookInfo.
			Keyword = keyword;
			int result = 0;
			try {
				if (string.IsNullOrEmpty(templateName)) {
					// Without a template, the file itself is opened for editing (ReadWrite). With
					// a template, the template is opened and fileName is passed as the output
					// (Overlay).
					result = bookInfo.xlsBookData.OpenBook(fileName, (string)null, password, temporaryPath);
					bookInfo.openMode = OpenMode.ReadWrite;
				}
				else {
					result = bookInfo.xlsBookData.OpenBook(templateName, fileName, password, temporaryPath);
					bookInfo.openMode = OpenMode.Overlay;
				}
			}
			catch (Exception) {
				MutexReset();
				SetError(ErrorNo.OpenFailed);
				TermBookInfo(bookInfo);
				return -1;
			}
			MutexReset();
			if (result < 0) { SetError((ErrorNo)result); }
			bookInfo.fileName = fileName;
			bookInfo.xlsSheetData = bookInfo.xlsBookData.SelectSheet(0);
			return result;
		}

		/// <summary>
		/// Ends a book according to how it was opened. A created book is saved when closeMode is
		/// true and discarded otherwise; a read book is simply closed; an opened book receives
		/// closeMode. A book in any other mode returns with no cleanup.
		/// </summary>
		private void CloseBook(bool closeMode, XlsBookInfo bookInfo) {
			if (bookInfo == null || bookInfo.xlsBookData == null) {
				SetError(ErrorNo.NotOpened);
				return;
			}
			int result;
			switch (bookInfo.openMode) {
			case OpenMode.Create:
				if (closeMode) {
					result = bookInfo.xlsBookData.CloseBook();
				}
				else {
					result = bookInfo.xlsBookData.CancelClose();
				}
				break;
			case OpenMode.Read:
				result = bookInfo.xlsBookData.ReadClose();
				break;
			case OpenMode.ReadWrite:
			case OpenMode.Overlay:
				result = bookInfo.xlsBookData.OpenClose(closeMode);
				break;
			default:
				return;
			}
			ErrorNo error = (ErrorNo)result;
			// For stream output, the finished temporary file is copied to the caller's stream in
			// one buffer and then deleted. A copy failure replaces the close result with
			// StreamWrite.
			if (bookInfo.outStream != null) {
				try {
					using (FileStream fs = new FileStream(bookInfo.fileName, FileMode.Open)) {
						byte[] buffer = new byte[fs.Length];
						fs.Read(buffer, 0, (int)fs.Length);
						bookInfo.outStream.Write(buffer, 0, (int)fs.Length);
					}
				}
				catch {
					error = ErrorNo.StreamWrite;
				}
				File.Delete(bookInfo.fileName);
			}
			// The temporary template written by OpenBookEmbed is deleted here.
			if (!string.IsNullOrEmpty(bookInfo.embedName)) {
				File.Delete(bookInfo.embedName);
			}
			SetError(error);
			// The book data is disposed after the error is recorded, and Initialize(false) keeps
			// that error.
			TermBookInfo(bookInfo);
			Initialize(false);
		}

		private void SetDefaultWidth() {
			if (xlsBookInfo == null) { return; }
			SetDefaultWidth(xlsBookInfo);
		}

		private void SetDefaultWidth(XlsBookInfo bookInfo) {
			// Converts the default font size to pixels at 96 dpi and halves it to get a character
			// width. 11 points gives 15 px and width 8, so the column width is 2048 + 2048 / 8 =
			// 2304.
			int fontPixel = (int)(bookInfo.defaultFontPoint * 96.0 / 72.0 + 0.5);
			int charWidth = (int)(fontPixel / 2.0 + 0.5);
			bookInfo.defaultColWidth = 2048 + 2048 / charWidth;
			bookInfo.defaultCharWidth = charWidth;
			defaultColWidth = bookInfo.defaultColWidth;
			defaultCharWidth = bookInfo.defaultCharWidth;
		}

		private int GetDefaultColWidth(){
			const int defaultFontPixel = 15;								///< 規定フォントの高さ（ピクセル）

			// Uses the selected book's cached width when a book and sheet are open, computing it
			// first if it is zero. Otherwise it falls back to the last computed value, and finally
			// to the value for a 15-pixel font, 2304.
			if (this.xlsBookInfo != null && this.xlsBookInfo.xlsBookData != null && this.xlsBookInfo.xlsSheetData != null) {
				if (this.xlsBookInfo.defaultColWidth == 0) {
					this.SetDefaultWidth();
				}
				if (this.xlsBookInfo.defaultColWidth > 0) {
					return this.xlsBookInfo.defaultColWidth;
				}
			}

			if (this.defaultColWidth > 0) { return this.defaultColWidth; }

			int chX = (int)(defaultFontPixel / 2.0 + 0.5);
			chX = 2048 + 2048 / chX;
			return chX;
		}
		private int GetDefCharWidth(){
			const int defaultFontPixel = 15;								///< 規定フォントの高さ（ピクセル）

			// Same fallback order as GetDefaultColWidth; the final fallback is a character width
			// of 8.
			if (this.xlsBookInfo != null && this.xlsBookInfo.xlsBookData != null && this.xlsBookInfo.xlsSheetData != null) {
				if (this.xlsBookInfo.defaultCharWidth == 0) {
					this.SetDefaultWidth();
				}
				if (this.xlsBookInfo.defaultCharWidth > 0) {
					return this.xlsBookInfo.defaultCharWidth;
				}
			}

			if (this.defaultCharWidth > 0) { return this.defaultCharWidth; }

			return (int)(defaultFontPixel / 2.0 + 0.5);
		}

		private void SetDefaultRowHeight() {
			int xfno;
			int attrNo;

			Dictionary<int, double> rowHeightDic = new Dictionary<int, double>();

			// The loop variable walks the sheets of the selected book.
			for (xfno = 0; xfno < this.xlsBookInfo.xlsBookData.xlsSheetData.Count; xfno++) {
				XlsSheetData sheetData = this.xlsBookInfo.xlsBookData.xlsSheetData[xfno];
				if(sheetData == null) { continue; }
				// Sheets that have bit 0 of their default-row-height flags set and also have
				// stored row heights are skipped.
				if (((sheetData.DEFAULTROWHEIGHT.grbit & 0x0001) != 0) && (sheetData.rowHeight.dataCount > 0)) { continue; }

				double defaultHeight = 0;

				// Columns are scanned in runs. A column with column info jumps to that run's last
				// column plus one; a column without it uses font 0 and advances by one. The
				// tallest default height among the fonts found wins, and the dictionary computes
				// each font's height only once.
				for (attrNo = 0; attrNo < _MAX_COLUMN; ) {
					int fntNo = 0;
					COLINFO colInfo = sheetData.SelectColumn(attrNo);
					if (colInfo != null) {
						fntNo = xlsBookInfo.xlsBookData.GetCellFntNo(colInfo.ixfe);
					}

					if (!rowHeightDic.ContainsKey(fntNo)) {
						string fontName = "";
						double fontPoint = 0;
						int fntColor = 0, fntStyle = 0, fntULine = 0;
						GetFont(fntNo, ref fontName, ref fontPoint, ref fntColor, ref fntStyle, ref fntULine);
						rowHeightDic.Add(fntNo, Tools.GetDefaultRowHeight(fontName, fontPoint));
					}
					double defHeight = rowHeightDic[fntNo];
					if (defaultHeight < defHeight) { defaultHeight = defHeight; }

					attrNo = (colInfo != null) ? colInfo.colLast + 1 : attrNo + 1;
				}

				// The height is stored in twentieths of a point, so 15.0 becomes 300.
				sheetData.DEFAULTROWHEIGHT.miyRw = (ushort)(defaultHeight * 20.0);
			}

			// The book's fontInfos collection is cleared once all heights are rebuilt.
			this.xlsBookInfo.xlsBookData.fontInfos.Clear();
		}
		
		/// <summary>
		/// Turns a cell range plus pixel offsets or sizes into cell-and-fraction anchors:
		/// horizontal fractions are in 1/1024 of a column, vertical ones in 1/256 of a row. A
		/// column's pixel width is its width / 256 times the default character width; a row's pixel
		/// height is its points times 96/72. Returns true on every path.
		/// </summary>
		private bool SetShapePosition(ref IMAGEPROPERTIES imageProperties, Rectangle rc, int sx, int sy, int ex, int ey, int w, int h) {
			double unitWidth;
			double chw = 0;
			imageProperties.pos.sx_cellno = (ushort)rc.X;
			imageProperties.pos.sy_cellno = (ushort)rc.Y;
			imageProperties.pos.sx_ofs_per1024 = (ushort)((sx != -1) ? sx : 0);
			imageProperties.pos.sy_ofs_per256 = (ushort)((sy != -1) ? sy : 0);
			imageProperties.pos.ex_cellno = (ushort)rc.Width;
			imageProperties.pos.ey_cellno = (ushort)rc.Height;

			// A start offset wider than the anchor column moves the anchor right. With 72-px
			// columns, sx 100 skips one column and leaves 28 px, stored as 28 * 1024 / 72 = 398.
			if (sx > 0) {
				for (int xcel = 0; ((rc.X + xcel) <= _MAX_COLUMN); xcel++) {
					unitWidth = xlsBookInfo.xlsSheetData.GetColWidth(rc.X + xcel) / 256.0;
					chw = unitWidth * this.GetDefCharWidth();
					if (sx <= chw) { break; }
					sx = (int)(sx - chw);
					imageProperties.pos.sx_cellno++;
				}
				imageProperties.pos.sx_ofs_per1024 = (ushort)(sx * 1024 / chw);
			}

			// A width walks columns from the start column until the accumulated pixels reach w.
			// With 72-px columns, sx 28 and w 100, the first column adds 72 - 28 = 44 and the next
			// reaches 116, so that next column is the end, at (100 - 44) * 1024 / 72 = 796. Past
			// the last column, the end is clamped to the last column with nonzero width.
			if (w != -1) {
				double len = 0;
				int lxcel = 0;
				double lchw = 0;
				double lenWithCell = 0;
				int xcel = imageProperties.pos.sx_cellno;
				for (; len < w; ) {
					unitWidth = xlsBookInfo.xlsSheetData.GetColWidth(xcel) / 256.0;
					chw = unitWidth * this.GetDefCharWidth();
					if (chw > 0) {
						lxcel = xcel;
						lchw = chw;
					}
					if ((xcel == imageProperties.pos.sx_cellno) && (sx > 0)) {
						lenWithCell = len + (chw - sx);
					}
					else {
						lenWithCell = len + chw;
					}
					if ((lenWithCell >= w) || (xcel > _MAX_COLUMN)) {
						if (xcel > _MAX_COLUMN) {
							xcel = lxcel;
							w = (int)len;
							len -= (int)lchw;
						}
						imageProperties.pos.ex_cellno = (ushort)xcel;
						imageProperties.pos.ex_ofs_per1024 = (ushort)((w - len) * 1024 / chw);
						// When start and end fall in the same column and there is a start offset,
						// the start fraction is added so that the end fraction is measured from
						// the column's left edge.
						if ((xcel != imageProperties.pos.sx_cellno) || (sx == 0)) { break; }
						imageProperties.pos.ex_ofs_per1024 += imageProperties.pos.sx_ofs_per1024;
						break;
					}
					len += chw;
					if ((xcel == imageProperties.pos.sx_cellno) && (sx > 0)) {
						len -= sx;
					}
					xcel++;
				}
			}
			else if (ex != -1) {
				// Without a width, ex is an offset walked from the range's end column in the same
				// way as sx. With neither, the end fraction is 1023, the full column.
				for (int xcel = 0; ((rc.Width + xcel) <= _MAX_COLUMN); xcel++) {
					unitWidth = xlsBookInfo.xlsSheetData.GetColWidth(rc.Width + xcel) / 256.0;
					chw = unitWidth * this.GetDefCharWidth();
					if (ex <= chw) { break; }
					ex = (int)(ex - chw);
					imageProperties.pos.ex_cellno++;
				}
				imageProperties.pos.ex_ofs_per1024 = (ushort)(ex * 1024 / chw);
			}
			else {
				imageProperties.pos.ex_ofs_per1024 = 1024 - 1;
			}
			// Vertical offsets mirror the horizontal ones, in rows. A 15-point row is 20 px, so sy
			// 30 moves one row down and stores 10 * 256 / 20 = 128.
			if (sy > 0) {
				double unitHeight = 0;
				for (int ycel = 0; ((rc.Y + ycel) <= _MAX_ROW); ycel++) {
					unitHeight = xlsBookInfo.xlsSheetData.GetRowHeight(rc.Y + ycel);
					unitHeight = unitHeight * 96.0 / 72;
					if (sy <= unitHeight) { break; }
					sy = (int)(sy - unitHeight);
					imageProperties.pos.sy_cellno++;
				}
				imageProperties.pos.sy_ofs_per256 = (ushort)(sy * 256 / unitHeight);
			}

			if (h != -1) {
				double len = 0;
				int lycel = 0;
				double unitHeight;
				double lheight = 0;
				double lenWithCell = 0;
				int ycel = imageProperties.pos.sy_cellno;
				for (; len < h; ) {
					unitHeight = xlsBookInfo.xlsSheetData.GetRowHeight(ycel);
					// A negative row height is replaced by GetRowHeight(-1) from the sheet before
					// conversion.
					if (unitHeight < 0) { unitHeight = this.GetRowHeight(-1); }

					unitHeight = unitHeight * 96.0 / 72;
					if (unitHeight > 0) {
						lycel = ycel;
						lheight = unitHeight;
					}
					if ((ycel == imageProperties.pos.sy_cellno) && (sy > 0)) {
						lenWithCell = len + (unitHeight - sy);
					}
					else {
						lenWithCell = len + unitHeight;
					}
					if ((lenWithCell >= h) || (ycel > _MAX_ROW)) {
						if (ycel > _MAX_ROW) {
							ycel = lycel;
							h = (int)len;
							len -= (int)lheight;
						}
						imageProperties.pos.ey_cellno = (ushort)ycel;
						imageProperties.pos.ey_ofs_per256 = (ushort)((h - len) * 256 / unitHeight);
						if ((ycel != imageProperties.pos.sy_cellno) || (sy <= 0)) { break; }
						imageProperties.pos.ey_ofs_per256 += imageProperties.pos.sy_ofs_per256;
						break;
					}
					len += unitHeight;
					if ((ycel == imageProperties.pos.sy_cellno) && (sy > 0)) {
						len -= sy;
					}
					ycel++;
				}
			}
			else if (ey != -1) {
				double unitHeight = 0;
				for (int ycel = 0; ((rc.Height + ycel) <= _MAX_ROW); ycel++) {
					unitHeight = xlsBookInfo.xlsSheetData.GetRowHeight(rc.Height + ycel);
					unitHeight = unitHeight * 96.0 / 72;
					if (ey <= unitHeight) { break; }
					ey = (int)(ey - unitHeight);
					imageProperties.pos.ey_cellno++;
				}
				imageProperties.pos.ey_ofs_per256 = (ushort)(ey * 256 / unitHeight);
			}
			else {
				// With neither a height nor an end offset, the end fraction is 255, the value of
				// _MAX_FORMAT.
				imageProperties.pos.ey_ofs_per256 = (ushort)(_MAX_FORMAT);
			}
			imageProperties.grfPersistent = 0;
			// If the end lies left of the start, the columns and their fractions are swapped and
			// flag 0x40 is set. A reversed fraction within one column is swapped in the same way.
			if (imageProperties.pos.ex_cellno < imageProperties.pos.sx_cellno) {
				ushort t;
				//入力位置が逆方向の場合（右から左）
				t = imageProperties.pos.sx_cellno;
				imageProperties.pos.sx_cellno = imageProperties.pos.ex_cellno;
				imageProperties.pos.ex_cellno = t;

				t = imageProperties.pos.sx_ofs_per1024;
				imageProperties.pos.sx_ofs_per1024 = imageProperties.pos.ex_ofs_per1024;
				imageProperties.pos.ex_ofs_per1024 = t;

				imageProperties.grfPersistent |= 0x00000040;
			}
			else if (imageProperties.pos.sx_cellno == imageProperties.pos.ex_cellno) {
				if (imageProperties.pos.sx_ofs_per1024 > imageProperties.pos.ex_ofs_per1024) {
					ushort t;
					t = imageProperties.pos.sx_ofs_per1024;
					imageProperties.pos.sx_ofs_per1024 = imageProperties.pos.ex_ofs_per1024;
					imageProperties.pos.ex_ofs_per1024 = t;
					imageProperties.grfPersistent |= 0x00000040;
				}
			}
			// Rows are normalised the same way, with flag 0x80.
			if (imageProperties.pos.sy_cellno > imageProperties.pos.ey_cellno) {
				ushort t;
				//入力位置が逆方向の場合（下から上）
				t = imageProperties.pos.sy_cellno;
				imageProperties.pos.sy_cellno = imageProperties.pos.ey_cellno;
				imageProperties.pos.ey_cellno = t;

				t = imageProperties.pos.sy_ofs_per256;
				imageProperties.pos.sy_ofs_per256 = imageProperties.pos.ey_ofs_per256;
				imageProperties.pos.ey_ofs_per256 = t;

				imageProperties.grfPersistent |= 0x00000080;
			}
			else if (imageProperties.pos.sy_cellno == imageProperties.pos.ey_cellno) {
				if (imageProperties.pos.sy_ofs_per256 > imageProperties.pos.ey_ofs_per256) {
					ushort t;
					t = imageProperties.pos.sy_ofs_per256;
					imageProperties.pos.sy_ofs_per256 = imageProperties.pos.ey_ofs_per256;
					imageProperties.pos.ey_ofs_per256 = t;
					imageProperties.grfPersistent |= 0x00000080;
				}
			}
			return true;
		}

		/// <summary>
		/// 文字列をセル位置（X, Y）に変換
		/// </summary>
		/// <param name="A1String">文字列</param>
		/// <param name="sx">開始列番号</param>
		/// <param name="sy">開始行番号</param>
		/// <param name="ex">終了列番号</param>
		/// <param name="ey">終了行番号</param>
		/// <param name="sRelativFlg">開始列番号／行番号の相対位置</param>
		/// <param name="eRelativFlg">終了列番号／行番号の相対位置</param>
		/// <returns></returns>
		public static bool XlsSharedA1toXYW(string A1String,
			ref int sx, ref int sy, ref int ex, ref int ey, ref int sRelativFlg, ref int eRelativFlg) {
			// A static pass-through to XlsShared.A1toXYW, so callers can parse A1 text without an
			// instance.
			return XlsShared.A1toXYW(A1String, ref sx, ref sy, ref ex, ref ey, ref sRelativFlg, ref eRelativFlg);
		}
	}
}
