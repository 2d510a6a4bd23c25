/*
 * Holds the in-memory state of one worksheet of a BIFF workbook: its record lists, window and
 * print settings structures, name tables and print buffers. It also answers per-sheet queries and
 * edits. Queries branch on xlsBookData.isReadMode. In read mode they scan records straight from
 * the shared baseXlsStorage stream, decrypting each record in place when
 * storage.crypt.IsDecryptDone() is true. In write mode they read or change sorted in-memory lists
 * such as colWidth and rowHeight. Read-mode column and row lookups keep resume state in
 * xlsBookData between calls, keyed by the current sheet number. CopyTo copies lists, settings and
 * buffers into another instance, and Dispose releases the owned lists.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Runtime.InteropServices;

namespace JalvoRia.Xls
{
	/// <summary>
	/// シートデータ情報を保持するクラスです
	/// </summary>
	internal partial class XlsSheetData : XlsDisposable
	{
		/// <summary>
		/// XlsBookDataオブジェクトの参照を保持する変数
		/// </summary>
		internal XlsBookData xlsBookData;
		/// <summary>
		/// 現在セル位置
		/// </summary>
		internal int currentX;
		/// <summary>
		/// 現在行位置
		/// </summary>
		internal int currentY;
		/// <summary>
		/// 開始列
		/// </summary>
		internal short sx;
		/// <summary>
		/// 終了列
		/// </summary>
		internal short ex;
		/// <summary>
		/// dataSize, rowCount and blockCount are only carried over by CopyTo in this file;
		/// read-mode row lookups use the separate counters held on xlsBookData instead.
		/// </summary>
		internal int dataSize;
		internal int rowCount;
		internal int blockCount;
		/// <summary>
		/// 列の標準幅
		/// </summary>
		internal short standWidth;
		/// <summary>
		/// シートの表示および操作状態を保持する変数
		/// </summary>
		internal short sheetState;
		internal bool isFit;
		/// <summary>
		/// 印刷で出力するグリッド線の指示
		/// </summary>
		internal ushort printGridLines;
		/// <summary>
		/// 印刷行列番号出力の指示
		/// </summary>
		internal ushort printHeadNo;
		/// <summary>
		/// 印刷結果画像を水平方向中央寄せするかの指示
		/// </summary>
		internal ushort printHCenter;
		/// <summary>
		/// 印刷結果画像を垂直方向中央寄せするかの指示
		/// </summary>
		internal ushort printVCenter;
		/// <summary>
		/// コード名
		/// </summary>
		internal byte[] codeName;
		/// <summary>
		/// 印刷ヘッダー文字列
		/// </summary>
		internal byte[] header;
		/// <summary>
		/// 印刷フッター文字列
		/// </summary>
		internal byte[] footer;
		/// <summary>
		/// プリンター環境情報
		/// </summary>
		internal byte[] printerEnv;
		/// <summary>
		/// selectCell is the one buffer CopyTo assigns by reference, so after a copy both sheets
		/// point at the same array and a write through either is seen by both.
		/// </summary>
		internal byte[] selectCell;
		/// <summary>
		/// 参照シート名の一覧
		/// </summary>
		internal string refSheets;
		/// <summary>
		/// シート名を記録したバイト配列を保持する変数
		/// </summary>
		internal BiffString sheetName;
		internal byte[] sheetOfs;
		/// <summary>
		/// Changed only through SetTabSelected here; CopyTo always clears it on the destination, so
		/// a copied sheet never starts with its tab selected.
		/// </summary>
		internal bool isTabSelected;
		internal int attrReset;
		/// <summary>
		/// 条件付き書式の一覧
		/// </summary>
		internal List<VBReport8.ConditionalFormatting> conditionalFormattings;
		/// <summary>
		/// ハイパーリンクの一覧
		/// </summary>
		internal List<VBReport8.Hyperlink> hyperlinks;
		/// <summary>
		/// 各種初期設定を保持するList
		/// </summary>
		internal XlsList init;
		internal XlsList init2;
		/// <summary>
		/// colWidth holds 12-byte COLINFO records kept in column order. SelectColumn, SetColWidth,
		/// GetColWidth and GetColWidthEx all walk it in that order and stop early once a record
		/// starts past the wanted column. The constructor also hands this same object to
		/// data.sheetDataList.
		/// </summary>
		internal XlsList colWidth;
		/// <summary>
		/// セル結合情報を保持するList
		/// </summary>
		internal XlsList mergeCell;
		internal XlsList pageBreakV;
		internal XlsList pageBreakH;
		internal XlsList row1;
		internal XlsList row2;
		/// <summary>
		/// セルの値などのシートデータを保持するList
		/// </summary>
		internal XlsListEx data;
		/// <summary>
		/// rowHeight holds 16-byte ROW records keyed by row number. Reads pass 0x01 to SortedRead,
		/// and writes key SortedAppend on the row number. The constructor also shares this list
		/// with data.sheetDataList.
		/// </summary>
		internal XlsListEs rowHeight;
		internal XlsList chart;
		internal XlsList comment;
		internal XlsList sort;
		internal XlsList end;
		/// <summary>
		/// データの入力規則の設定情報を保持するList
		/// </summary>
		internal XlsList dv;
		/// <summary>
		/// 選択範囲の結合したセルの情報 
		/// </summary>
		internal MERGECELL MERGECELL = new MERGECELL();
		/// <summary>
		/// シートの表示設定
		/// </summary>
		internal WINDOW2 WINDOW2 = new WINDOW2();
		/// <summary>
		/// シートの印刷設定
		/// </summary>
		internal SETUP SETUP = new SETUP();
		/// <summary>
		/// シートの印刷設定
		/// </summary>
		internal SETUP2 SETUP2 = new SETUP2();
		/// <summary>
		/// ワークブックのウィンドウ表示設定
		/// </summary>
		internal WINDOW WINDOW = new WINDOW();
		/// <summary>
		/// グループセルの設定
		/// </summary>
		internal GCW GCW = new GCW();
		/// <summary>
		/// ワークシート設定
		/// </summary>
		internal WSBOOL WSBOOL = new WSBOOL();
		/// <summary>
		/// セルのインデックス
		/// </summary>
		internal INDEX INDEX = new INDEX();
		/// <summary>
		/// セルの標準高さの設定 
		/// </summary>
		internal DEFAULTROWHEIGHT DEFAULTROWHEIGHT = new DEFAULTROWHEIGHT();
		/// <summary>
		/// セルの標準幅の設定
		/// </summary>
		internal DEFCOLWIDTH DEFCOLWIDTH = new DEFCOLWIDTH();
		/// <summary>
		/// 倍率
		/// </summary>
		internal SCL SCL = new SCL();
		/// <summary>
		/// ガターの設定
		/// </summary>
		internal GUTS GUTS = new GUTS();
		/// <summary>
		/// 印刷マージン
		/// </summary>
		internal MARGIN MARGIN = new MARGIN();

		/// <summary>
		/// 開始位置
		/// </summary>
		internal RefValue<int> sPoint = new RefValue<int>();
		/// <summary>
		/// 終了位置
		/// </summary>
		internal RefValue<int> ePoint = new RefValue<int>();

		/// <summary>
		/// グリッド線を印刷するかどうかを指示する変数
		/// </summary>
		internal short isDispGrid = 1;

		/// <summary>
		/// 印刷時のシート縦方向の改ページ位置を記録するクラス
		/// </summary>
		internal PageBreak pageRowBreak = new PageBreak();
		/// <summary>
		/// 印刷時のシート横方向の改ページ位置を記録するクラス
		/// </summary>
		internal PageBreak pageColBreak = new PageBreak();
		/// <summary>
		/// 数式変数の一覧を保持するクラス
		/// </summary>
		internal XlsVarName xlsVarName = new XlsVarName();
		/// <summary>
		/// テキストボックスに使用する変数の管理を行うクラス
		/// </summary>
		internal BitTable textBoxVarName = new BitTable();

		/// <summary>
		/// 参照シート名の文字列をテーブルに保存する配列を保持する変数
		/// </summary>
		internal List<string> refSheetTable = new List<string>();
		/// <summary>
		/// プリンター環境情報が0x3cのレコードを保持するList
		/// </summary>
		internal XlsList printerEnv3c = new XlsList();

		/// <summary>
		/// 指定したカテゴリの配列を取得する場合の比較文字列を指定する定数
		/// </summary>
		const int DC_PAPERNAMES = 16;
		/// <summary>
		/// 指定したカテゴリの配列を取得する場合の比較文字列を指定する定数
		/// </summary>
		const int DC_PAPERS = 2;

		/// <summary>
		/// 指定したメモリオブジェクトをロックします
		/// </summary>
		/// <param name="hMem">メモリオブジェクトのハンドル</param>
		/// <returns>ロックされたメモリブロックの最初のメモリ位置のポインタ</returns>
		[DllImport("kernel32.dll")]
		private static extern IntPtr GlobalLock(IntPtr hMem);
		/// <summary>
		/// 指定したメモリオブジェクトのロックを解除します
		/// </summary>
		/// <param name="hMem">ロックを解除するメモリオブジェクトのハンドル</param>
		/// <returns>メモリオブジェクトがまだロックされている場合、FALSE</returns>
		[DllImport("kernel32.dll")]
		private static extern bool GlobalUnlock(IntPtr hMem);
		/// <summary>
		/// 指定したメモリオブジェクトを開放します
		/// </summary>
		/// <param name="hMem">破棄するメモリオブジェクトのハンドル</param>
		/// <returns>メモリオブジェクトが正常に破棄された場合に、返り値は NULL</returns>
		[DllImport("kernel32.dll")]
		private static extern IntPtr GlobalFree(IntPtr hMem);
		/// <summary>
		/// 指定したプリンタでサポートされている機能を取得します。
		/// </summary>
		/// <param name="device">プリンタのモデル名を指定します。</param>
		/// <param name="port">出力ポートの名称を指定します。</param>
		/// <param name="capability">取得するプリンタの情報を指定します。</param>
		/// <param name="outputBuffer">プリンタの情報を返す格納先バッファへのポインタ</param>
		/// <param name="deviceMode">NULL の場合は、ドライバに保存してある DEVMODE 構造体をもとにして情報を返します。</param>
		/// <returns>指定したプリンタでサポートされているかどうかを表す値。</returns>
		[DllImport("winspool.drv")]
		private static extern int DeviceCapabilities(string device, string port, int capability, IntPtr outputBuffer, IntPtr deviceMode);

		/// <summary>
		/// Creates every record list, then hands mergeCell, colWidth, rowHeight, xlsVarName, sPoint
		/// and ePoint to data.sheetDataList by reference, so edits made through either path land in
		/// the same objects. Replacing one of these fields after construction would leave data
		/// looking at the old object. sPoint starts at 16777216 and ePoint at -1, so the pair
		/// begins with start above end. The text box name table is sized to 1024 bits.
		/// </summary>
		public XlsSheetData()
			: base()
		{
			this.init = new XlsList();
			this.init2 = new XlsList();
			this.colWidth = new XlsList();
			this.mergeCell = new XlsList();
			this.pageBreakV = new XlsList();
			this.pageBreakH = new XlsList();
			this.row1 = new XlsList();
			this.row2 = new XlsList();
			this.data = new XlsListEx();
			this.rowHeight = new XlsListEs();
			this.chart = new XlsList();
			this.comment = new XlsList();
			this.sort = new XlsList();
			this.end = new XlsList();
			this.dv = new XlsList();

			data.sheetDataList.list00e5 = this.mergeCell;
			data.sheetDataList.list007d = this.colWidth;
			data.sheetDataList.list0208 = this.rowHeight;
			data.sheetDataList.xlsVarName = xlsVarName;
			data.sheetDataList.sPoint = sPoint;
			data.sheetDataList.ePoint = ePoint;

			sPoint.value = 16777216;
			ePoint.value = -1;

			textBoxVarName.SetBitSize(1024);
		}

		#region IDisposable メンバ
		/// <summary>
		/// Runs its body once per instance because of the inherited disposed flag. With disposing
		/// true it releases the owned lists, both page-break tables, the name table and
		/// printerEnv3c, and only empties refSheetTable, which is a plain List&lt;string&gt;.
		/// xlsBookData is not disposed here.
		/// </summary>
		protected override void Dispose(bool disposing)
		{
			if (!disposed)
			{
				if (disposing)
				{
					pageRowBreak.Dispose();
					pageColBreak.Dispose();
					init.Dispose();
					init2.Dispose();
					colWidth.Dispose();
					mergeCell.Dispose();
					pageBreakV.Dispose();
					pageBreakH.Dispose();
					row1.Dispose();
					row2.Dispose();
					data.Dispose();
					rowHeight.Dispose();
					chart.Dispose();
					sort.Dispose();
					end.Dispose();
					dv.Dispose();
					xlsVarName.Dispose();
					printerEnv3c.Dispose();
					refSheetTable.Clear();
				}

				disposed = true;
			}
		}
		#endregion

		#region 指定Xlsデータの内容をコピー
		/// <summary>
		/// 指定Xlsデータの内容をコピー(Deep copy)
		/// </summary>
		internal void CopyTo(ref XlsSheetData destination)
		{
			// A null destination makes the copy a silent no-op. The ref parameter itself is never
			// replaced; only the members of the object it points at are overwritten.
			if (destination == null)
			{
				return;
			}

			// 各リストをコピー
			destination.init.Copy(this.init, false,false);
			destination.init2.Copy(this.init2, false,false);
			destination.colWidth.Copy(this.colWidth, true,false);
			destination.mergeCell.Copy(this.mergeCell, false,false);
			destination.pageBreakV.Copy(this.pageBreakV, false,false);
			destination.pageBreakH.Copy(this.pageBreakH, false,false);
			destination.row1.Copy(this.row1, false,false);
			destination.row2.Copy(this.row2, false,false);
			destination.data.Copy(this.data, true,false);
			this.rowHeight.CopyTo(ref destination.rowHeight);			// rowHeightには情報量が大きい独自メソッドがあるので、rowHeightだけ独自のメソッドを呼ぶのみとする
			destination.chart.Copy(this.chart, true,false);
			destination.comment.Copy(this.comment, true,false);
			destination.sort.Copy(this.sort, false,false);
			destination.end.Copy(this.end, false,false);
			destination.dv.Copy(this.dv, false,false);
			destination.printerEnv3c.Copy(this.printerEnv3c, false, false);
			// 各変数をコピー
			destination.currentX = this.currentX;
			destination.currentY = this.currentY;
			destination.sx = this.sx;
			destination.ex = this.ex;
			destination.rowCount = this.rowCount;
			destination.blockCount = this.blockCount;
			destination.dataSize = this.dataSize;

			destination.isDispGrid = this.isDispGrid;

			// Only the values move. The destination keeps its own RefValue objects, which its
			// constructor already wired into its data.sheetDataList, so the copy's points stay
			// linked to the copy's data list.
			destination.sPoint.value = this.sPoint.value;
			destination.ePoint.value = this.ePoint.value;

			// 各構造体をコピー
			this.DEFCOLWIDTH.CopyTo(ref destination.DEFCOLWIDTH);		//標準の列幅の情報
			this.DEFAULTROWHEIGHT.CopyTo(ref destination.DEFAULTROWHEIGHT);	//標準の行の高さの情報
			this.SETUP.CopyTo(ref destination.SETUP);				//シートのプリントアウトの設定
			this.SETUP2.CopyTo(ref destination.SETUP2);				//シートのプリントアウトの設定
			this.MARGIN.CopyTo(ref destination.MARGIN);				//プリントアウトのマージン
			this.MERGECELL.CopyTo(ref destination.MERGECELL);		//セルの結合と分割
			this.GCW.CopyTo(ref destination.GCW);					//ビットマップでシートを含むときの情報
			this.WINDOW2.CopyTo(ref destination.WINDOW2);			//シートのウィンドウ情報
			this.WSBOOL.CopyTo(ref destination.WSBOOL);				//アウトラインな中、シートの保護、ボタンなどを含む各種情報
			this.WINDOW.CopyTo(ref destination.WINDOW);				//ウィンドウ情報
			this.SCL.CopyTo(ref destination.SCL);					//シートのページ画像の倍率
			this.GUTS.CopyTo(ref destination.GUTS);					//シートのガターの設定

			this.textBoxVarName.CopyTo(ref destination.textBoxVarName);	//TEXTBOXに使用する固有な変数名下一覧

			destination.standWidth = this.standWidth;					//列の標準幅
			destination.sheetState = this.sheetState;					//シートの表示および操作状態
			// Byte buffers are copied element by element into the destination's existing array
			// when it has one, so that array must be at least as long as the source. A new array
			// is made only when the destination field is null, and a null source buffer leaves the
			// destination's buffer as it was.
			if (this.codeName != null)
			{
				if (destination.codeName == null)
				{
					destination.codeName = new byte[this.codeName.Length];
				}
				this.codeName.CopyTo(destination.codeName, 0);			//コード名
			}
			destination.isFit = this.isFit;							//現在シートの印刷画像を全部ページのサイズで規模縮小し印刷するか決まり

			this.xlsVarName.CopyTo(ref destination.xlsVarName);			//数式変数の一覧

			destination.refSheets = this.refSheets;					//参照シート名の一覧
			destination.printGridLines = this.printGridLines;			//印刷で出力するグリッド線の指示
			destination.printHeadNo = this.printHeadNo;					//印刷行列番号出力の指示
			destination.printVCenter = this.printVCenter;				//印刷結果画像を垂直方向中央寄せするかの指示
			destination.printHCenter = this.printHCenter;				//印刷結果画像を水平方向中央寄せするかの指示
			if (this.header != null)
			{
				if (destination.header == null)
				{
					destination.header = new byte[this.header.Length];
				}
				this.header.CopyTo(destination.header, 0);				//印刷ヘッダー文字列
			}
			if (this.footer != null)
			{
				if (destination.footer == null)
				{
					destination.footer = new byte[this.footer.Length];
				}
				this.footer.CopyTo(destination.footer, 0);			//印刷フッター文字列
			}
			if (this.printerEnv != null)
			{
				if (destination.printerEnv == null)
				{
					destination.printerEnv = new byte[this.printerEnv.Length];
				}
				this.printerEnv.CopyTo(destination.printerEnv, 0);		//プリンター環境情報
			}
			destination.selectCell = this.selectCell;

			this.pageRowBreak.CopyTo(ref destination.pageRowBreak);		//印刷時のシート縦方向の改ページ位置
			this.pageColBreak.CopyTo(ref destination.pageColBreak);		//印刷時のシート横方向の改ページ位置

			// A new BiffString is always created before copying, so the copy never shares the
			// source's name object; a null source name leaves the destination's name untouched.
			if (this.sheetName != null)
			{
				destination.sheetName = new BiffString();
				this.sheetName.CopyTo(ref destination.sheetName);
			}

			// The destination table is emptied first, so afterwards it lists exactly the source's
			// names in the same order instead of a merge of both.
			if (this.refSheetTable != null)
			{
				destination.refSheetTable.Clear();
				for (int i = 0, count = this.refSheetTable.Count; i < count; i++)
				{
					destination.refSheetTable.Add(this.refSheetTable[i]);
				}
			}

			destination.isTabSelected = false;						//現在シートのタブが選択中であるか
		}
		#endregion

		/// <summary>
		/// 数式依存関係自動解析を行うかどうかを指示を行います。
		/// </summary>
		/// <param name="insertMode">ExVarInsertMode列挙型で表されるセルの書式計画</param>
		/// <returns>正常時に0を返します。</returns>
		internal int VarInsertMode(VBReport8.VarInsertMode insertMode)
		{
			// insertMode is a static member of the XlsVarName type, so this switches the mode for
			// every sheet in the process, not just this one. The return value is always 0.
			XlsVarName.insertMode = (int)insertMode;
			return 0;
		}

		/// <summary>
		/// ゼロ値の表示設定を取得します
		/// </summary>
		internal int GetDspZeros()
		{
			// Read mode rescans the stream from its start and returns bit 4 of grbit from the
			// first 0x023e record as 0 or 1; if no such record appears, the result is 1. Write
			// mode reads the same bit from the in-memory WINDOW2. Example: grbit 0x00B6 gives
			// (0xB6 >> 4) & 1 = 1.
			if (xlsBookData == null || xlsBookData.baseXlsStorage == null)
			{
				return -3;
			}

			if (xlsBookData.isReadMode == true)
			{
				short rid = -1, rsiz = -1;
				XlsStorage storage = xlsBookData.baseXlsStorage;
				storage.Seek();
				// The loop continues only while ReadHeader returns 4 and each body read delivers
				// all rsiz bytes; anything else ends the scan.
				while (storage.ReadHeader(ref rid, ref rsiz) == 4)
				{
					if (storage.ReadStream(storage.buffer, rsiz) != rsiz)
					{
						break;
					}
					//暗号が設定されている場合はその解除
					if (storage.crypt.IsDecryptDone())
					{
						// The stream position after the body read, minus rsiz, is the offset where
						// the body began. BiffRecDecrypt receives that offset with the id and
						// size, and decrypts storage.buffer in place before the body is parsed.
						storage.crypt.BiffRecDecrypt((uint)(storage.Seek(0, System.IO.SeekOrigin.Current) - rsiz), (ushort)rid, (ushort)rsiz, storage.buffer);
					}
					if (rid == 0x023e)
					{
						return ((new WINDOW2(storage.buffer).grbit >> 4) & 0x0001);
					}
				}
			}
			else
			{
				return ((WINDOW2.grbit >> 4) & 0x0001);
			}
			return 1;
		}
		/// <summary>
		/// シートをXLSのワークブック内のどのステータスで保存されているか返します
		/// </summary>
		internal int GetSheetState()
		{
			// In read mode the name bytes of each 0x0085 record are compared with this sheet's
			// sheetName.rgb, so sheetName must already be set. The matching record's grbit is
			// returned, or 0 when none matches. Write mode returns the stored sheetState.
			if (xlsBookData == null || xlsBookData.baseXlsStorage == null)
			{
				return -3;
			}

			if (xlsBookData.isReadMode == true)
			{
				short rid = -1, rsiz = -1;
				XlsStorage storage = xlsBookData.baseXlsStorage;
				storage.Seek();
				while (storage.ReadHeader(ref rid, ref rsiz) == 4)
				{
					if (storage.ReadStream(storage.buffer, rsiz) != rsiz)
					{
						break;
					}
					//暗号が設定されている場合はその解除
					if (storage.crypt.IsDecryptDone())
					{
						storage.crypt.BiffRecDecrypt((uint)(storage.Seek(0, System.IO.SeekOrigin.Current) - rsiz), (ushort)rid, (ushort)rsiz, storage.buffer);
					}
					if (rid == 0x0085)
					{
						// シートの名付け(0x0085)
						BOUNDSHEET boundSheet = new BOUNDSHEET(storage.buffer);
						if (XlsShared.ArrayEquals(boundSheet.rgch, this.sheetName.rgb))
						{
							return boundSheet.grbit;
						}
					}
				}
			}
			else
			{
				return this.sheetState;
			}
			return 0;
		}

		/// <summary>
		/// 既に保護シートであるかどうかを返します
		/// </summary>
		internal int CheckProtectedSheet()
		{
			// Returns -304 for protected and 0 otherwise. Write mode uses the book-level isProtect
			// flag. Read mode stops at the first 0x0012 record from the start of the stream and
			// tests its first 16-bit value for non-zero; it returns 0 when no such record exists.
			if (xlsBookData == null || xlsBookData.baseXlsStorage == null)
			{
				return -3;
			}

			if (xlsBookData.isReadMode == false)
			{
				if (xlsBookData.isProtect == true)
				{
					return -304;
				}
				else
				{
					return 0;
				}
			}
			else
			{
				short rid = -1, rsiz = -1;
				XlsStorage storage = xlsBookData.baseXlsStorage;
				storage.Seek();
				while (storage.ReadHeader(ref rid, ref rsiz) == 4)
				{
					if (storage.ReadStream(storage.buffer, rsiz) != rsiz)
					{
						break;
					}
					//暗号が設定されている場合はその解除
					if (storage.crypt.IsDecryptDone())
					{
						storage.crypt.BiffRecDecrypt((uint)(storage.Seek(0, System.IO.SeekOrigin.Current) - rsiz), (ushort)rid, (ushort)rsiz, storage.buffer);
					}
					if (rid == 0x0012)
					{
						// 保護(0x0012)
						if (XlsBitConverter.ToInt16(storage.buffer, 0) != 0)
						{
							return -304;
						}
						else
						{
							return 0;
						}
					}
				}
			}
			return 0;
		}

		/// <summary>
		/// シート名を設定します
		/// </summary>
		internal void SetSheetName(string sheetName)
		{
			// The BiffString is created on first use. XlsShared.SetString fills it through the ref
			// argument, and its return value becomes rgb, which GetSheetName and GetSheetState
			// later read.
			if (this.sheetName == null)
			{
				this.sheetName = new BiffString();
			}

			this.sheetName.rgb = XlsShared.SetString(sheetName, ref this.sheetName);
		}

		/// <summary>
		/// シート名を返します
		/// </summary>
		internal string GetSheetName()
		{
			// grbit 1 means the name bytes are UTF-16; any other value decodes them as Latin-1,
			// the 8-bit form of BIFF8 text.
			if (sheetName.grbit == 1)
			{
				// sheetName is used here without a null check, so SetSheetName, or CopyTo from a
				// named sheet, must have run first.
				return Encoding.Unicode.GetString(sheetName.rgb);
			}
			else
			{
				return XlsShared.Latin1.GetString(sheetName.rgb);
			}
		}

		/// <summary>
		/// 現在シートのタブが選択中であるかどうかを設定します
		/// </summary>
		/// <param name="tabSelected">選択中かどうか</param>
		internal int SetTabSelected(bool tabSelected)
		{
			this.isTabSelected = tabSelected;
			return 0;
		}

		/// <summary>
		/// 現在シートのタブが選択中であるかどうかを返します
		/// </summary>
		internal bool GetTabSelected()
		{
			return this.isTabSelected;
		}

		#region 列幅の設定
		/// <summary>
		/// 指定された列の情報を含む構造体を返します
		/// </summary>
		/// <param name="rx">列</param>
		internal COLINFO SelectColumn(int rx)
		{
			short rid = -1, rsiz = -1;
			byte[] buf = null;
			COLINFO colinfo = new COLINFO();

			if (xlsBookData == null || xlsBookData.baseXlsStorage == null)
			{
				return null;
			}

			// Walks colWidth from the top in column order. Records ending before rx are skipped,
			// and the first record reaching rx either covers it and is returned, or starts past
			// it, which ends the search with null. Example: with records 0..3 and 8..9 and rx 5,
			// the second record starts at 8 > 5, so the result is null.
			colWidth.Top();
			while (colWidth.SortedRead(ref rid, ref rsiz, ref buf, 0) == 0)
			{
				colinfo.SetBytes(buf);
				if (colinfo.colLast >= rx)
				{
					if (colinfo.colFirst > rx)
					{
						break;
					}
					if ((colinfo.colFirst <= rx) && (colinfo.colLast >= rx))
					{
						return colinfo;
					}
				}
			}
			return null;
		}

		/// <summary>
		/// 列幅を指定された値に設定します
		/// </summary>
		/// <param name="sx">開始列</param>
		/// <param name="ex">終了列</param>
		/// <param name="width">列幅</param>
		internal int SetColWidth(int sx, int ex, int width)
		{
			short rid = -1, rsiz = -1;
			byte[] recordData = null;
			COLINFO colinfo = new COLINFO();
			COLINFO newColinfo = new COLINFO();
			short oldFirst, oldLast;
			short ixfe, grbit;
			ushort dx;

			if (xlsBookData == null || xlsBookData.baseXlsStorage == null)
			{
				return -3;								/* xlsファイルが開いていません */
			}
			// Columns must lie in 0..255. The range is then put in order so sx ≤ ex; for example
			// (7, 3) becomes 3..7.
			if (sx < 0 || sx >= 256 || ex < 0 || ex >= 256)
			{
				return -32;								/* 列の値が範囲外です */
			}
			if (xlsBookData.isReadMode == true)
			{
				return -6;								/* readモードです */
			}

			if (sx > ex)
			{
				int ii = sx;
				sx = ex;
				ex = ii;
			}

			// A negative width skips conversion and capping and goes unchanged to the
			// four-argument SetColWidth overload. A non-negative width goes through ColReVal and
			// is capped at 25500.
			if (width >= 0)
			{			// Width変換
				width = ColReVal(width);
				if (width > 25500)
				{
					width = 25500;
				}
			}

			// The first record that fully contains sx..ex is split around the requested range. An
			// exact match is updated in place. A shared start shrinks the record to sx..ex and
			// appends the tail ex+1..oldLast with the old values. A shared end trims the record to
			// oldFirst..sx-1 and appends sx..ex with the new width. Otherwise the record keeps the
			// head, then the tail and the middle are appended. Example: an existing 2..9 with a
			// request for 4..6 gives 2..3 and 7..9 with the old values, plus 4..6 with the new
			// width.
			colWidth.Top();
			while (colWidth.SortedRead(ref rid, ref rsiz, ref recordData, 0) == 0)
			{
				colinfo.SetBytes(recordData);
				if (colinfo.colFirst <= sx && colinfo.colLast >= ex)
				{

					oldFirst = (short)colinfo.colFirst;
					oldLast = (short)colinfo.colLast;
					dx = colinfo.coldx;
					ixfe = colinfo.ixfe;
					grbit = (short)colinfo.grbit;

					if (oldFirst == sx && oldLast == ex)
					{
						SetColWidth(sx, ex, width, colinfo);

						// When the record's grbit is 0x03 and IsBitOn reports the GCW bit for sx
						// as set, coldx is forced to 0 after the width is applied and written back
						// with Update.
						if (colinfo.grbit == 0x03 && IsBitOn(this.GCW.grbitGCW, sx) != 0)
						{
							colinfo.coldx = 0;
							colinfo.Update();
						}
						return 0;
					}
					else if (oldFirst == sx)
					{
						colinfo.colFirst = (ushort)sx;
						colinfo.colLast = (ushort)ex;
						SetColWidth(sx, ex, width, colinfo);

						if (colinfo.grbit == 0x03 && IsBitOn(this.GCW.grbitGCW, sx) != 0)
						{
							colinfo.coldx = 0;
							colinfo.Update();
						}
						// The tail starts as a byte copy of the updated record. Its saved
						// pre-change width, format index and flags are then restored, so only the
						// requested columns change.
						newColinfo.SetBytes(colinfo.GetBytes());
						newColinfo.colFirst = (ushort)(ex + 1);
						newColinfo.colLast = (ushort)oldLast;
						newColinfo.ixfe = ixfe;
						newColinfo.coldx = dx;
						newColinfo.grbit = (ushort)grbit;
					}
					else if (oldLast == ex)
					{
						// The existing record keeps only the columns before sx, and Update writes
						// that shrink back into the list before the new sx..ex record is appended.
						colinfo.colLast = (ushort)(sx - 1);
						colinfo.Update();

						newColinfo.SetBytes(colinfo.GetBytes());
						newColinfo.colFirst = (ushort)sx;
						newColinfo.colLast = (ushort)ex;
						SetColWidth(sx, ex, width, newColinfo);

						if (newColinfo.grbit == 0x01 && IsBitOn(this.GCW.grbitGCW, sx) != 0)
						{
							newColinfo.coldx = 0;
						}
					}
					else
					{
						newColinfo.ixfe = (short)GetXfno(15, sx, -1);
						colinfo.colLast = (ushort)(sx - 1);
						colinfo.Update();

						newColinfo.SetBytes(colinfo.GetBytes());
						newColinfo.colFirst = (ushort)(ex + 1);
						newColinfo.colLast = (ushort)oldLast;
						newColinfo.ixfe = ixfe;
						newColinfo.coldx = dx;
						newColinfo.grbit = (ushort)grbit;
						// The tail is appended first and the middle second, both through
						// SortedAppend with the first and last column as keys.
						colWidth.SortedAppend((short)RecordID.COLINFO, (short)12, newColinfo.GetBytes(), 0, (short)newColinfo.colFirst, (short)newColinfo.colLast, 0, 0);

						newColinfo.SetBytes(colinfo.GetBytes());
						newColinfo.colFirst = (ushort)sx;
						newColinfo.colLast = (ushort)ex;
						SetColWidth(sx, ex, width, newColinfo);

						if (newColinfo.grbit == 0x01 && IsBitOn(this.GCW.grbitGCW, sx) != 0)
						{
							newColinfo.coldx = 0;
						}
					}
					return colWidth.SortedAppend((short)RecordID.COLINFO, (short)12, newColinfo.GetBytes(), 0, (short)newColinfo.colFirst, (short)newColinfo.colLast, 0, 0);
				}
				else if (colinfo.colFirst >= sx && colinfo.colLast <= ex)
				{
					SetColWidth(sx, ex, width, colinfo);
				}
			}


			// When no record contained the whole range, a new sx..ex record is built with grbit
			// 0x02, rsv 4 and the format index from GetXfno(15, sx, -1). It is given the width and
			// appended. This also happens after any inner records were updated above.
			ixfe = (short)GetXfno(15, sx, -1);

			colinfo = new COLINFO();
			colinfo.colFirst = (ushort)sx;
			colinfo.colLast = (ushort)ex;
			colinfo.coldx = 0;
			colinfo.ixfe = ixfe;
			colinfo.grbit = 0x02;
			colinfo.rsv = 4;
			SetColWidth(sx, ex, width, colinfo);

			return colWidth.SortedAppend((short)RecordID.COLINFO, (short)12, colinfo.GetBytes(), 0, (short)colinfo.colFirst, (short)colinfo.colLast, 0, 0);
		}

		/// <summary>
		/// 指定された列の幅を返します
		/// </summary>
		/// <param name="col">指定する列</param>
		internal int GetColWidth(int col)
		{
			short rid = -1, rsiz = -1;
			byte[] recordData = null;
			int point, col1;
			COLINFO colinfo;

			if (xlsBookData == null || xlsBookData.baseXlsStorage == null)
			{
				return -3;
			}

			// In write mode a negative currentSheetNo returns the book default at once. Otherwise
			// the fallback is standWidth when non-zero, else the book default. The first colWidth
			// record covering col gives coldx, or 0 when bit 0 of grbit is set. Example: a record
			// 4..6 with coldx 3000 gives 3000 for col 5, while col 7 with standWidth 0 gives
			// defaultColWidth.
			if (xlsBookData.isReadMode == false)
			{
				col1 = col;
				if (xlsBookData.currentSheetNo < 0)
				{
					return xlsBookData.defaultColWidth;
				}
				else
				{
					if (standWidth != 0)
					{
						point = standWidth;
					}
					else
					{
						point = xlsBookData.defaultColWidth;
					}
				}
				colinfo = new COLINFO();
				colWidth.Top();
				while (colWidth.SortedRead(ref rid, ref rsiz, ref recordData, 0) == 0)
				{
					colinfo.SetBytes(recordData);
					if (colinfo.colLast >= col1)
					{
						if (colinfo.colFirst > col1)
						{
							break;
						}
						if (colinfo.colFirst <= col1 && colinfo.colLast >= col1)
						{
							if ((colinfo.grbit & 1) != 0)
							{
								return 0;
							}
							return colinfo.coldx;
						}
					}
				}
				return point;
			}
			else
			{
				ushort tmp;
				// Read mode keeps colOffset and colSheetNo in xlsBookData, so successive calls
				// resume where the previous scan stopped. Switching sheets or passing a negative
				// col resets the offset, and a negative col then just returns 0. On a new sheet,
				// standWidth is refreshed from GetStandWidth.
				if (xlsBookData.colSheetNo != xlsBookData.currentSheetNo || col < 0)
				{
					xlsBookData.colOffset = 0;
					xlsBookData.colSheetNo = (short)xlsBookData.currentSheetNo;
					if (col < 0)
					{
						return 0;
					}
					else if (xlsBookData.currentSheetNo >= 0)
					{
						standWidth = (short)GetStandWidth();
					}
					else
					{
						return 0;
					}
				}
				if (xlsBookData.currentSheetNo < 0)
				{
					return 0;
				}

				int sheetStart = xlsBookData.GetStartPos(xlsBookData.currentSheetNo);
				if (xlsBookData.colOffset == 0)
				{
					xlsBookData.colOffset = sheetStart;
				}

				XlsStorage storage = xlsBookData.baseXlsStorage;
				storage.Seek((long)xlsBookData.colOffset);
				// Each record that does not answer the request advances colOffset by rsiz + 4, the
				// body plus its 4-byte header. A match returns without advancing, so the same
				// record is seen again next time. Because the scan starts at colOffset, a column
				// whose COLINFO lies before that offset is missed and gets the default, so columns
				// are best requested in ascending order.
				while (storage.ReadRecord(ref rid, ref rsiz) == 0)
				{
					// The scan ends at EOF, or at the first ROW record once standWidth is known,
					// so the cell records that follow are not walked.
					if (rid == XlsRecordId.RECORD_EOF ||
						(rid == (short)RecordID.ROW && standWidth != 0))
					{
						break;
					}
					else if (rid == (short)RecordID.COLINFO)
					{
						int colFirst = XlsBitConverter.ToInt16(storage.buffer, 0);
						int colLast = XlsBitConverter.ToInt16(storage.buffer, 2);
						if (col >= colFirst && col <= colLast)
						{
							tmp = XlsBitConverter.ToUInt16(storage.buffer, 4);
							if ((XlsBitConverter.ToUInt16(storage.buffer, 8) & 1) == 1)
							{
								return 0;	/* 非表示 */
							}
							return tmp;
						}
					}
					else if (rid == 0x0099)
					{
						tmp = XlsBitConverter.ToUInt16(storage.buffer, 0);
						standWidth = (short)tmp;
						return tmp;
					}
					xlsBookData.colOffset += rsiz + 4;
				}
				// Running off the end clears colOffset so the next call starts again from the
				// sheet start. The answer then falls back to standWidth, or to the book default.
				xlsBookData.colOffset = 0;
				if (standWidth != 0)
				{
					return standWidth;
				}
				return xlsBookData.defaultColWidth;
			}
		}

		/// <summary>
		/// すべての列の幅を返します
		/// </summary>
		/// <param name="colWidth">返す整数型配列</param>
		/// <param name="col">列の数</param>
		internal int GetColWidthEx(ref int[] colWidth, int col)
		{
			short rid = -1, rsiz = -1;
			byte[] recordData = null;

			if (xlsBookData == null || xlsBookData.baseXlsStorage == null)
			{
				return -3;
			}

			if (!xlsBookData.isReadMode)
			{
				if (xlsBookData.currentSheetNo < 0)
				{
					return -4;								/* シートが指定されていません */
				}

				int point;
				if (standWidth != 0)
				{
					point = standWidth;
				}
				else
				{
					point = xlsBookData.defaultColWidth;
				}

				// Fills colWidth[0..col-1] in one ordered pass. Gaps before each record get point,
				// covered columns get coldx (or 0 when bit 0 of grbit is set), and everything
				// after the last record gets point. Example: col 5 with one record 1..2 of coldx
				// 300 and default d gives {d, 300, 300, d, d}. The array must hold at least col
				// entries.
				int pos = 0;
				COLINFO colinfo = new COLINFO();
				this.colWidth.Top();
				while (this.colWidth.SortedRead(ref rid, ref rsiz, ref recordData, 0) == 0)
				{
					if (pos == col)
					{
						break;
					}
					colinfo.SetBytes(recordData);
					for (; pos < colinfo.colFirst && pos < col; pos++)
					{
						colWidth[pos] = point;
					}
					if (colinfo.colFirst <= pos && colinfo.colLast >= pos)
					{
						for (; pos <= colinfo.colLast; pos++)
						{
							if (pos == col)
							{
								break;
							}
							if ((colinfo.grbit & 1) != 0)
							{
								colWidth[pos] = 0;
							}
							else
							{
								colWidth[pos] = colinfo.coldx;
							}
						}
					}
				}
				for (; pos < col; pos++)
				{
					colWidth[pos] = point;
				}
				return 0;
			}
			else
			{
				return -6;								/* readモードです */
			}
		}

		/// <summary>
		/// 列幅を指定された値に設定します(xls本体には設定しません)
		/// </summary>
		/// <param name="sx">開始列</param>
		/// <param name="ex">終了列</param>
		/// <param name="width">設定値</param>
		internal int SetDirectColWidth(int sx, int ex, int width)
		{
			return 0;
		}
		#endregion

		#region 行高さの設定
		/// <summary>
		/// 指定した行高さを設定します
		/// </summary>
		/// <param name="y">設定する行数</param>
		/// <param name="height">高さ</param>
		internal int SetRowHeight(int y, double height)
		{
			short rid = -1, rsiz = -1;
			byte[] recordData = null;
			ROW row;
			ROW newRow;
			int n;

			if (xlsBookData == null || xlsBookData.baseXlsStorage == null)
			{
				return -3;
			}
			if (xlsBookData.isReadMode == true)
			{
				return -6;
			}

			/* 高さの変換 */
			height = RowReVal(height);

			// After RowReVal the height must lie in 0..409. It is stored as height × 20 in a
			// 16-bit field, so 15.0 becomes 300 and 409 becomes 8180.
			if (height < 0.0 || height > 409.0)
			{
				return -34;
			}
			newRow = new ROW((ushort)y, 0, 0, (short)(height * 20.0), 0, 0, 0x0140, 0);
			// A zero height marks the row with grbit 0x0120 instead of 0x0140. Bit 0x20 is the
			// flag that GetRowHeight and GetRowHeightEx read as a zero-height row.
			if (height == 0.0)
			{
				newRow.grbit = 0x0120;
			}

			row = new ROW();
			rowHeight.Top();
			// Reads rowHeight in row order until it reaches or passes y; only an existing record
			// for y affects the new one.
			while ((n = rowHeight.SortedRead(ref rid, ref rsiz, ref recordData, 0x01)) == 0)
			{
				row.SetBytes(recordData);

				if (row.rw > y)
				{
					break;
				}
				else if (row.rw == y)
				{
					// Hiding keeps the existing stored height in miyRw, so that value survives
					// while bit 0x20 is set. A non-zero height ORs in the old flags plus 0x40 and
					// then clears 0x20, so setting a height also unhides the row. The old ixfe is
					// carried over in both cases.
					if (height == 0.0)
					{
						newRow.grbit |= (short)(row.grbit | 0x20);
						newRow.miyRw = row.miyRw;
					}
					else
					{
						newRow.grbit |= (short)(row.grbit | 0x40);
						if ((height != 0.0) && ((newRow.grbit & 0x20) != 0))
							newRow.grbit = (short)(newRow.grbit & (~0x20));	/* マスク解除 */
					}
					newRow.ixfe = row.ixfe;
					break;
				}
			}
			// 16 is the ROW record length passed to SortedAppend. The append keyed by row
			// number replaces or inserts the row entry.
			return rowHeight.SortedAppend((short)RecordID.ROW, 16, newRow.GetBytes(), newRow.rw, 0, 0);
		}

		/// <summary>
		/// 指定した行高さを返します
		/// </summary>
		/// <param name="row">行</param>
		internal double GetRowHeight(int row)
		{
			short rid = -1, rsiz = -1;
			byte[] recordData = null;

			if (xlsBookData == null || xlsBookData.baseXlsStorage == null)
			{
				return -3;
			}

			int temp = 0;
			if (xlsBookData.isReadMode == false)
			{
				// In write mode the value starts from DEFAULTROWHEIGHT.miyRw and is replaced by
				// the row's ROW record when one exists, or by 0 when its bit 0x20 is set. The
				// result is value / 20; a negative value, or no current sheet, gives 13.5.
				// Example: miyRw 270 gives 13.5, and 300 gives 15.
				if (xlsBookData.currentSheetNo < 0)
				{
					return 13.5;
				}
				else
				{
					temp = this.DEFAULTROWHEIGHT.miyRw;
				}

				int n = row;
				ROW rowRecord = new ROW();
				// Top(n) positions the list using the row number before reading. The loop still
				// checks rw and stops at the first record past n.
				rowHeight.Top((uint)n);
				while (rowHeight.SortedRead(ref rid, ref rsiz, ref recordData, 0x01) == 0)
				{
					rowRecord.SetBytes(recordData);
					if (rowRecord.rw > n)
					{
						break;
					}
					else if (rowRecord.rw == n)
					{
						temp = rowRecord.miyRw;
						if (!((rowRecord.grbit & 0x20) != 0))
						{
							break;
						}
						else
						{
							temp = 0;
							break;
						}
					}
				}
				if (temp < 0)
				{
					return 13.5;
				}

				return temp / 20d;
			}

			int pos = 0, colmax = 0;
			// Read mode caches its progress in xlsBookData: rowSheetNo, the block position array
			// rowPos, the index posCount, rowOffset, rowCount and the sheet's default height. A
			// different sheet or a negative row resets posCount, rowCount, rowOffset and the
			// default height, and a negative row then returns 0.
			if (xlsBookData.rowSheetNo != xlsBookData.currentSheetNo ||
				row < 0)
			{
				xlsBookData.posCount = -1;
				xlsBookData.rowCount = 0;
				xlsBookData.rowOffset = 0;
				xlsBookData.rowHeight = 13.5;
				if (row < 0)
				{
					return 0;
				}
			}
			xlsBookData.rowSheetNo = (short)xlsBookData.currentSheetNo;

			if (xlsBookData.currentSheetNo < 0)
			{
				return 0;
			}

			double height;
			XlsStorage storage = xlsBookData.baseXlsStorage;
			// With no resume offset, the default height is taken from the first 0x0225 record's
			// 16-bit value at offset 2, divided by 20.
			if (xlsBookData.rowOffset == 0)
			{
				pos = xlsBookData.GetStartPos(xlsBookData.currentSheetNo);
				storage.Seek((long)pos);
				while (storage.ReadRecord(ref rid, ref rsiz) == 0)
				{
					if (rid == 0x0225)
					{
						xlsBookData.rowHeight = XlsBitConverter.ToUInt16(storage.buffer, 2);
						xlsBookData.rowHeight = xlsBookData.rowHeight / 20.0;
						break;
					}
				}
			}

			int x;
			pos = xlsBookData.GetStartPos(xlsBookData.currentSheetNo);
			storage.Seek((long)pos);
			// The first 0x020b record supplies a row range and, from byte 16 onward, a list of
			// 4-byte stream positions. When both ends of the range are 0, the default height is
			// returned at once.
			while (storage.ReadRecord(ref rid, ref rsiz) == 0)
			{
				if (rid == 0x020b)
				{
					int firstRow = (int)XlsBitConverter.ToUInt16(storage.buffer, 4);	// 最初の行
					int lastRow = (int)XlsBitConverter.ToUInt16(storage.buffer, 8);	// 最後の行
					if ((firstRow == 0) && (lastRow == 0))
					{
						return xlsBookData.rowHeight;
					}
					// 16 is the byte offset of the first row-block position.
					temp = 16;
					break;
				}
			}

			// rowPos gets one slot per 4-byte position plus a trailing -1 sentinel. Example: rsiz
			// 24 gives (24 - 16) / 4 + 1 = 3 slots, holding two positions and then -1.
			if (xlsBookData.rowOffset == 0)
			{
				xlsBookData.rowPos = new int[(rsiz - temp) / 4 + 1];
				for (int i = temp; i < rsiz; i += 4)
				{
					xlsBookData.rowPos[colmax] = XlsBitConverter.ToInt32(storage.buffer, i);
					colmax++;
				}
				xlsBookData.rowPos[colmax] = -1;
			}
			bool flag = false;
			// Each pass moves to the next stored position when there is no resume offset, and
			// reaching -1 returns the default height. At each position, the first 32-bit value x
			// is a backward distance to a record at pos - x. The 16-bit value at offset 4, held in
			// the reused variable height, locates a second record at pos - x + height. If that
			// record's row number is below the requested row, the block is skipped. Otherwise the
			// block is used when the record at pos - x is at or below the row, or while on the
			// first block.
			while (true)
			{
				if (xlsBookData.rowOffset == 0)
				{
					xlsBookData.posCount++;
					if (xlsBookData.posCount == 0)
					{
						flag = true;
					}
					xlsBookData.rowCount = 0;
				}
				pos = xlsBookData.rowPos[xlsBookData.posCount];
				if (pos == -1)
				{
					xlsBookData.posCount = -1;
					return xlsBookData.rowHeight;
				}
				storage.Seek((long)pos);
				storage.ReadRecord(ref rid, ref rsiz);
				x = XlsBitConverter.ToInt32(storage.buffer, 0);
				height = XlsBitConverter.ToUInt16(storage.buffer, 4);
				xlsBookData.rowMax = rsiz < 6 ? 0 : (rsiz - 4) / 2;
				if (x != 0)
				{
					storage.Seek((long)(pos - x + height));
					storage.ReadRecord(ref rid, ref rsiz);
					if (XlsBitConverter.ToUInt16(storage.buffer, 0) < row)
					{
						xlsBookData.rowOffset = 0;
					}
					else
					{
						storage.Seek((long)(pos - x));
						storage.ReadRecord(ref rid, ref rsiz);
						if (XlsBitConverter.ToUInt16(storage.buffer, 0) <= row || xlsBookData.posCount <= 0 || flag)
						{
							break;
						}
						xlsBookData.posCount = -1;
						xlsBookData.rowOffset = 0;
					}
				}
			}
			// Row scanning starts at pos - x, which also becomes rowOffset, and stops at the first
			// non-ROW record. A matching ROW advances rowOffset past itself. It returns its 16-bit
			// height at offset 6 divided by 20, or 0 when bit 0x20 of the flags at offset 12 is
			// set. Meeting a higher row number first means the row has no record, so it gets the
			// default height.
			int rowstart = pos - x;
			xlsBookData.rowOffset = rowstart;
			storage.Seek((long)xlsBookData.rowOffset);
			int rowNo;
			while (storage.ReadRecord(ref rid, ref rsiz) == 0)
			{
				if (rid != (short)RecordID.ROW)
				{
					break;
				}
				else if (rid == (short)RecordID.ROW)
				{
					rowNo = (int)XlsBitConverter.ToUInt16(storage.buffer, 0);
					if (row == rowNo)
					{
						xlsBookData.rowOffset += rsiz + 4;
						xlsBookData.rowCount++;
						height = XlsBitConverter.ToUInt16(storage.buffer, 6);
						height = height / 20d;
						if ((XlsBitConverter.ToUInt16(storage.buffer, 12) & 0x0020) == 0x0020)
						{
							return 0d;
						}
						return height;
					}
					else if (row < rowNo)
					{
						return xlsBookData.rowHeight;
					}
				}
			}
			// Running out of records clears the whole read cache, rowPos included, and returns
			// 13.5.
			xlsBookData.rowSheetNo = -1;
			xlsBookData.posCount = -1;
			xlsBookData.rowCount = 0;
			xlsBookData.rowOffset = 0;
			xlsBookData.rowHeight = 13.5;
			xlsBookData.rowPos = null;
			return 13.5;
		}

		/// <summary>
		/// すべての行高さを指定した配列に返します
		/// </summary>
		/// <param name="rowHeight">設定する行高さ配列</param>
		/// <param name="row">行の番号</param>
		internal int GetRowHeightEx(ref int[] rowHeight, int row)
		{
			short rid = -1, rsiz = -1;
			byte[] recordData = null;

			if (xlsBookData == null || xlsBookData.baseXlsStorage == null)
			{
				return -3;
			}

			if (!xlsBookData.isReadMode)
			{
				if (xlsBookData.currentSheetNo < 0)
				{
					return -4;								/* シートが指定されていません */
				}

				// Writes each row's height in hundredths of a point, miyRw / 20 × 100 (for example
				// 300 gives 1500), and 0 for rows with bit 0x20 set. Rows between records get the
				// DEFAULTROWHEIGHT value converted the same way. The pass stops once pos reaches
				// row, and rows after the last record are not written. Each record's own slot is
				// written before the gap fill, so the array must cover every record's row number.
				int temp = this.DEFAULTROWHEIGHT.miyRw;
				int n = 0;
				int pos = 0;
				ROW rowRecord = new ROW();
				this.rowHeight.Top((uint)n);
				while (this.rowHeight.SortedRead(ref rid, ref rsiz, ref recordData, 0x01) == 0)
				{
					if (pos == row)
					{
						break;
					}
					rowRecord.SetBytes(recordData);
					if ((rowRecord.grbit & 0x20) != 0)
					{
						rowHeight[rowRecord.rw] = 0;
					}
					else
					{
						rowHeight[rowRecord.rw] = (int)((rowRecord.miyRw / 20d) * 100d);
					}

					if (rowRecord.rw != pos)
					{
						while (pos != rowRecord.rw)
						{
							rowHeight[pos++] = (int)((temp / 20d) * 100d);
							if (pos == rowRecord.rw)
							{
								break;
							}
						}
					}
					pos++;
				}
				return 0;
			}
			else
			{
				return -6;								/* 書き込みモードではありません */
			}
		}
		#endregion

		#region 最大セル、筆者等の値の取得

		/// <summary>
		/// シートの使用範囲の最終列と最終行を返します
		/// </summary>
		/// <param name="x">最終列</param>
		/// <param name="y">最終行</param>
		internal int GetMaxData(ref int x, ref int y)
		{
			short rid = -1, rsiz = -1;

			if (xlsBookData == null || xlsBookData.baseXlsStorage == null)
			{
				return -3;
			}

			// StartSheet positions the stream at the current sheet. The first 0x0200 record before
			// EOF gives y from its 32-bit value at offset 4 and x from its 16-bit value at offset
			// 10. A result of -1 means no such record was found, and x and y are then left
			// unchanged.
			xlsBookData.StartSheet(xlsBookData.currentSheetNo);
			XlsStorage storage = xlsBookData.baseXlsStorage;
			while (storage.ReadRecord(ref rid, ref rsiz) == 0)
			{
				if (rid == XlsRecordId.RECORD_EOF)
				{
					break;
				}
				else if (rid == 0x0200)
				{
					y = XlsBitConverter.ToInt32(storage.buffer, 4);
					x = XlsBitConverter.ToUInt16(storage.buffer, 10);
					return 0;
				}
			}
			return -1;
		}

		/// <summary>
		/// 参照シート名の一覧を指定された参照シート名に据える作業を行います
		/// </summary>
		/// <param name="sheetName">据える参照シート名</param>
		internal int SetRefSheet(string sheetName)
		{
			int ii, jj, len;

			if (xlsBookData == null || xlsBookData.baseXlsStorage == null)
			{
				return -3;
			}

			// Validates sheetName as names separated by '/', each 1 to 31 characters long,
			// checking no more than maxSheet names; any text beyond that is not checked but is
			// still stored. Example: "Sales/Cost" passes with lengths 5 and 4, "A//B" fails on the
			// empty middle name, and an empty string fails because no name is read.
			int count = xlsBookData.maxSheet;

			for (ii = 0, jj = 0; ii < count && jj < sheetName.Length; ii++)
			{
				for (len = 0; jj < sheetName.Length; jj++)
				{
					if (sheetName[jj] == '/')
					{
						jj++;
						break;
					}
					else
					{
						len++;
					}
				}
				if (len == 0 || len > 31)
				{
					return -34;
				}
			}
			if (ii == 0)
			{
				return -34;
			}

			// Only when nameXTI holds no entries is a 4-byte record with id 0x01ae appended to
			// nameEx. It holds maxSheet and 0x0401 as two 16-bit values.
			if (xlsBookData.nameXTI.dataCount == 0)
			{
				byte[] buf = new byte[4];
				Array.Copy(BitConverter.GetBytes((ushort)xlsBookData.maxSheet), 0, buf, 0, 2);
				Array.Copy(BitConverter.GetBytes((ushort)0x0401), 0, buf, 2, 2);
				xlsBookData.nameEx.Append((short)0x01ae, (short)4, buf);
			}

			this.refSheets = sheetName;
			return 0;
		}
		#endregion

		/// <summary>
		/// グリッド線の表示設定を変更します。(XLSブック内の情報は変更しません)
		/// </summary>
		/// <param name="gridMode">ON/OFF状態</param>
		internal int SetGridMode(int gridMode)
		{
			if (xlsBookData == null || xlsBookData.baseXlsStorage == null)
			{
				return -3;
			}			

			// Only the in-memory isDispGrid changes here; gridMode is cast to short without any
			// range check.
			this.isDispGrid = (short)gridMode;
			return 0;
		}

		#region 表示位置・サイズ・色の設定

		/// <summary>
		/// 指定されたシートのズームを設定します
		/// </summary>
		/// <param name="zoom">ズームレベル</param>
		internal int SetZoom(int zoom)
		{
			if (xlsBookData == null || xlsBookData.baseXlsStorage == null)
			{
				return -3;
			}

			// A zoom of 10..400 is stored in SCL as the fraction nscl/dscl. The first divisor in
			// the table that divides zoom exactly is applied to both zoom and 100. Example: 150
			// uses 50 and gives 3/2, 75 uses 25 and gives 3/4, and 37 uses 1 and gives 37/100.
			if (zoom < 10 || zoom > 400)
			{
				return -34;
			}

			ushort zoomScale = (ushort)zoom;
			ushort numerator = 100;
			int[] divisors = new int[] {100, // numerator/1
									50,  // numerator/2
									25,  // numerator/4
									20,  // numerator/5
									10,  // numerator/10
									5,   // numerator/20
									4,   // numerator/25
									2,   // numerator/50
									1,   // numerator/100
									0 };
			// Divisor 1 divides every integer, so the loop always returns at that entry or
			// earlier.
			for (int i = 0, n = divisors.Length; i < n; i++)
			{
				if ((zoomScale / divisors[i]) * divisors[i] == zoomScale)
				{
					SCL.nscl = (ushort)(zoomScale / divisors[i]);
					SCL.dscl = (ushort)(numerator / divisors[i]);
					return 0;
				}
			}
			return -34;					/* 規定外 */
		}
		#endregion
	}
}
