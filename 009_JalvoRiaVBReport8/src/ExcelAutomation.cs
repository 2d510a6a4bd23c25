/*
 * Drives an Excel instance through wrapper objects to do four jobs: recalculate and resave a
 * workbook, refresh the chart images held in saved view data, merge the document's report sheets
 * into one output workbook, and print selected pages. The save and print methods first check
 * IsInstalled and the wrapper's IsValid, then turn DisplayAlerts off and turn it back on at the
 * end. The save methods also force DefaultSaveFormat to OpenXMLWorkbook and restore the old format
 * afterwards. SaveAs hands off to SaveAs2 on newer Excel; both copy each report's sheet in behind
 * a scratch sheet, restore sheet names and delete the scratch sheet. PrintOut uses GetPrintPage
 * and FormatHeaderFooter to print one page at a time, and AutomationProgress handlers can halt
 * saving or printing.
 */
using System;
using System.Collections;
using System.Drawing;
using System.Drawing.Imaging;
using System.Collections.Generic;
using System.IO;
using System.Windows.Forms;

namespace JalvoRia.VBReport8
{
	/// <summary>
	/// ExcelAutomation の概要の説明です。
	/// </summary>
	public class ExcelAutomation : IDisposable
	{
		// Excelのファイル形式 (xlWorkbookNormal)
		private const Int32 xlWorkbookNormal = -4143;
		// Excelのファイル形式 (xlExcel8)
		private const Int32 xlExcel8 = 56;

		/// <summary>
		/// Set once by Dispose(bool), so later Dispose calls do nothing.
		/// </summary>
		protected bool disposed = false;
		// Excelのアプリケーションオブジェクト
		private ExcelApplication excelApplication = null;
		// XML形式のExcelファイルを書き込むことの出来るクラスのインスタンス
		private Document document = null;
		/// <summary>
		/// Handlers return true to ask for a stop. With several subscribers, only the last
		/// handler's return value reaches e.Stop, because a multicast delegate returns the result
		/// of its last call.
		/// </summary>
		public event AutomationProgressEventHandler AutomationProgress = null;
		public delegate bool AutomationProgressEventHandler(object sender, AutomationProgressEventArgs e);
		protected virtual void OnAutomationProgress(AutomationProgressEventArgs e)
		{
			if (AutomationProgress != null)
			{
				// e.Stop is overwritten by the handler's result. With no subscriber, it keeps the
				// isStop value the caller put into the event args.
				e.Stop = AutomationProgress(this, e);
			}
		}
		/// <summary>
		/// デフォルトコンストラクタ
		/// </summary>
		public ExcelAutomation()
		{
			// The document stays null here, so SaveAs, SaveAs2 and PrintOut, which read document,
			// need the Document setter called first; Save(fileName) does not use the document.
			excelApplication = new ExcelApplication();
		}
		/// <summary>
		/// ExcelAutomationのインスタンスを初期化します
		/// </summary>
		/// <param name="document">ExcelApplicationのインスタンス</param>
		public ExcelAutomation(Document document)
		{
			excelApplication = new ExcelApplication();
			this.document = document;
		}
		public ExcelAutomation(Document document, bool useTwoExcelTasks)
		{
			// The flag is passed on to the ExcelApplication wrapper unchanged.
			excelApplication = new ExcelApplication(useTwoExcelTasks);
			this.document = document;
		}
		/// <summary>
		/// Write-only, so a caller can swap the document between operations on the same Excel
		/// instance.
		/// </summary>
		public Document Document { set { this.document = value; } }
		/// <summary>
		/// Excelがインストールされているかを調べます
		/// </summary>
		/// <returns>Excelがインストールされている場合はtrue、されていない場合はfalse</returns>
		public static bool IsInstalled // Excelがインストールされているかを調べる
		{
			get
			{
				Type type = null;
				try
				{
					// A NotImplementedException from the platform falls back to the wrapper's own
					// ProgID lookup; any other exception is ignored and leaves type null.
					type = Type.GetTypeFromProgID("Excel.Application");
				}
				catch (NotImplementedException)
				{
					type = ExcelApplication.TypeFromProgIdAttribute("Excel.Application");
				}
				catch
				{
				}
				if (type == null)
				{
					// Counts down from 16 to 8 and stops at the first registered ProgID. The Type
					// is only tested for null and never instantiated, so the check does not start
					// Excel.
					for (Int32 i = 16; i >= 8; i--)
					{
						try
						{
							type = Type.GetTypeFromProgID("Excel.Application." + i.ToString());
						}
						catch
						{
						}
						if (type != null)
						{
							break;
						}
					}
				}
				return type != null;
			}
		}
		/// <summary>
		/// ExcelのファイルをExcelファイルとして上書き保存します
		/// </summary>
		/// <param name="fileName">ファイル名</param>
		public void Save(String fileName)
		{
			// Every failure here returns silently with no result. IsInstalled repeats the registry
			// lookup on each call.
			if (!IsInstalled)
			{
				return;
			}
			if (!excelApplication.IsValid)
			{
				return;
			}
			// 元のフォーマットを保存しておく
			FileFormat DefaultSaveFormat = excelApplication.DefaultSaveFormat;
			// The original format is kept in a local so it can be restored at the end. It is
			// changed only when it differs, and the same test gates the restore.
			if (DefaultSaveFormat != FileFormat.OpenXMLWorkbook)
			{
				excelApplication.DefaultSaveFormat = FileFormat.OpenXMLWorkbook;
			}
			//SaveAs の実行中に表示される確認メッセージ、警告メッセージを非表示にする
			excelApplication.DisplayAlerts = false;
			Workbooks workbooks = excelApplication.Workbooks();
			// The workbook is opened from fileName and saved back to that same path, so the file
			// is rewritten in place after CalculateFull.
			Workbook workbook = workbooks.Open(fileName);
			// ブック全体を計算
			excelApplication.CalculateFull();
			// 指定されたファイル名に保存
			workbook.Save();
			// ワークブックを閉じる
			workbook.Close(false);
			// Close first, then drop it from the wrapper's collection, then Release; the workbook
			// object is not used after this.
			workbooks.Remove(workbook);
			workbook.Release();
			// SaveAs の実行中に表示される確認メッセージ、警告メッセージを表示する
			excelApplication.DisplayAlerts = true;
			// 元のフォーマットに戻す
			if (DefaultSaveFormat != FileFormat.OpenXMLWorkbook)
			{
				excelApplication.DefaultSaveFormat = DefaultSaveFormat;
			}
		}
		/// <summary>
		/// OpenXMLフォーマットのExcelファイルを上書き保存します
		/// </summary>
		/// <param name="fileName">ファイル名</param>
		/// <param name="viewData">VBReport4.Shared.ViewBackupクラスのデータ</param>
		public void Save(String fileName, ViewData viewData)
		{
			// Opens the file, exports each chart on viewData.sheetName as PNG bytes and merges
			// them into viewData.shapeInfo, either into a matching saved entry or as a new entry.
			// The workbook is then saved in place.
			if (!IsInstalled)
			{
				return;
			}
			if (!excelApplication.IsValid)
			{
				return;
			}
			// 元のフォーマットを保存しておく
			FileFormat DefaultSaveFormat = excelApplication.DefaultSaveFormat;
			if (DefaultSaveFormat != FileFormat.OpenXMLWorkbook)
			{
				excelApplication.DefaultSaveFormat = FileFormat.OpenXMLWorkbook;
			}
			//SaveAs の実行中に表示される確認メッセージ、警告メッセージを非表示にする
			excelApplication.DisplayAlerts = false;
			Workbooks workbooks = excelApplication.Workbooks();
			Workbook workbook = workbooks.Open(fileName);
			// ブック全体を計算
			excelApplication.CalculateFull();
			int shapeIndex = 0;
			Worksheet worksheet = workbook.Worksheets(viewData.sheetName);
			// 選択セルの位置を調べる
			Point pos = excelApplication.ActiveCellAddress;
			// Zoom is forced to 100 while exporting and restored from baseZoom after the loop.
			double baseZoom = excelApplication.ActiveWindowZoom;
			// グラフ描画時の倍率に設定する
			excelApplication.ActiveWindowZoom = 100;
			// Counted once before the loop; chart objects are addressed from 1 to chartCount.
			int chartCount = worksheet.ChartObjects().Count;
			for (int i = 1; i <= chartCount; i++)
			{
				ChartObject chartObject = worksheet.ChartObjects(i);
				Chart chart = chartObject.Chart;
				// 図の描画位置を調べる
				Double Left = chartObject.Left;
				Double Top = chartObject.Top;
				Double Width = chartObject.Width;
				Double Height = chartObject.Height;
				Point topLeftCell = chartObject.TopLeftCell;
				// グラフ部分を描画するためセルを選択するとグラフは最小化される
				worksheet.Cells(topLeftCell.Y + 1, topLeftCell.X + 1).Activate();
				// An empty document temp path falls back to the system temp folder; a random .png
				// name is made inside it for each chart.
				string tempFolder = Document.TemporaryPath;
				if (string.IsNullOrEmpty(tempFolder))
				{
					tempFolder = Path.GetTempPath();
				}
				String tempPng = "";
				Tools.GetRandomFileName(tempFolder, "", "png", out tempPng);
				// グラフをPNGファイルに出力
				chart.Export(tempPng, "PNG", false);
				worksheet.Cells(pos.Y, pos.X).Activate();
				ShapeInfo shapeInfo = new ShapeInfo();
				shapeInfo.graphImage = System.IO.File.ReadAllBytes(tempPng);
				// An empty export triggers the clipboard path. The code copies the chart area,
				// prefers the "PNG" clipboard format, falls back to a Bitmap and writes the result
				// over the temp file. If neither format yields data, the temp file is deleted
				// here, because continue skips the delete at the end of the loop. Any exception
				// leaves graphImage empty.
				if (shapeInfo.graphImage.Length == 0)
				{
					try
					{
						ChartArea chartArea = chart.ChartArea;
						// Clearing first stops an older clipboard entry from being read back as
						// this chart's image.
						Clipboard.Clear();
						chartArea.Copy();
						IDataObject dataObject = Clipboard.GetDataObject();
						if (dataObject.GetDataPresent("PNG"))
						{
							MemoryStream serverClipboardData = (MemoryStream)(dataObject.GetData("PNG"));
							if (serverClipboardData == null)
							{
								System.IO.File.Delete(tempPng);
								continue;
							}
							Image image = Image.FromStream(serverClipboardData);
							image.Save(tempPng);
						}
						else
						{
							Bitmap bitmap = dataObject.GetData(typeof(System.Drawing.Bitmap)) as Bitmap;
							if (bitmap == null)
							{
								System.IO.File.Delete(tempPng);
								continue;
							}
							bitmap.Save(tempPng);
						}
						byte[] buffer = System.IO.File.ReadAllBytes(tempPng);
						shapeInfo.graphImage = buffer;
						Clipboard.Clear();
					}
					catch
					{
					}
				}
				// VbReport4.Shared.ViewBackup.AddShapeで使うデータ
				shapeInfo.graphArea = new Rectangle((int)(Left * 96.0 / 72), (int)(Top * 96.0 / 72), (int)(Width * 96 / 72.0), (int)(Height * 96 / 72.0));
				Point bottomRightCell = chartObject.BottomRightCell;
				// Location is the top-left cell and Size holds the bottom-right cell's coordinates
				// as they are. The match below compares this same pair against the saved shapes.
				shapeInfo.rect = new Rectangle(topLeftCell, (Size)bottomRightCell);
				String chartName = "";
				chartName = chart.Name;
				// Strips a leading "sheetName " from the chart name, ignoring case. For example,
				// sheet "Data" and chart "data Chart 1" give "Chart 1", which is then compared
				// with the saved shape names.
				if (!string.IsNullOrEmpty(viewData.sheetName))
				{
					if (string.Compare(viewData.sheetName + " ", 0, chartName, 0, viewData.sheetName.Length + 1, true) == 0)
					{
						chartName = chartName.Substring(viewData.sheetName.Length + 1);
					}
				}
				// 可能ならば、チャートデータをユーザーが潰していたら、
				// 今追加したデータによって(名前で区別できれば)追加されるし、
				// そうでなければ後ろに追加される
				if (shapeInfo.graphImage.Length != 0)
				{
					// shapeIndex is not reset for each chart, so every saved shape is matched at most once
					// and in order. A chart with no match is appended, and shapeIndex moves past it.
					for (; shapeIndex < viewData.shapeCount; shapeIndex++)
					{
						ShapeInfo tempShapeInfo = viewData.shapeInfo[shapeIndex];
						// Reached only when graphImage is not empty. A saved entry matches when
						// its drawType is 5, its shapeType is 0, its rect is equal, and its name
						// is empty or equal to chartName. On a match the image and area are copied
						// into that saved entry.
						if (tempShapeInfo.drawType == 5)
						{
							if (tempShapeInfo.shapeType == 0)
							{
								if (tempShapeInfo.rect == shapeInfo.rect)
								{
									if (string.IsNullOrEmpty(tempShapeInfo.name) || tempShapeInfo.name == chartName)
									{
										tempShapeInfo.graphImage = shapeInfo.graphImage;
										tempShapeInfo.graphArea = shapeInfo.graphArea;
										// The null marks the chart as consumed so the append below
										// is skipped. shapeIndex is advanced here because break
										// skips the for-loop increment.
										shapeInfo = null;
										shapeIndex++;
										break;
									}
								}
							}
						}
					}
					// After a failed search shapeIndex equals shapeCount. Appending then leaves it
					// equal again, so later charts can only be appended. Example: two saved shapes
					// and the first chart unmatched make it entry 3, with shapeIndex 3 and
					// shapeCount 3.
					if (shapeIndex >= viewData.shapeCount)
					{
						if (shapeInfo != null)
						{
							viewData.shapeInfo.Add(shapeInfo);
							viewData.shapeCount++;
							shapeIndex++;
						}
					}
				}
				// The temp PNG is removed once its bytes are held in memory.
				System.IO.File.Delete(tempPng);
			}
			// 大きさを戻す
			excelApplication.ActiveWindowZoom = baseZoom;
			// Saves in place after restoring the zoom, so the activated cells and the restored
			// zoom are what get stored.
			workbook.Save();
			// ワークブックを閉じる
			workbook.Close(false);
			workbooks.Remove(workbook);
			workbook.Release();
			// SaveAs の実行中に表示される確認メッセージ、警告メッセージを表示する
			excelApplication.DisplayAlerts = true;
			// 元のフォーマットに戻す
			if (DefaultSaveFormat != FileFormat.OpenXMLWorkbook)
			{
				excelApplication.DefaultSaveFormat = DefaultSaveFormat;
			}
		}
		/// <summary>
		/// グラフ図を生成します
		/// </summary>
		/// <param name="fileName">ファイル名</param>
		/// <returns></returns>
		static Image CreateImage(string fileName)
		{
			System.IO.FileStream fs = new System.IO.FileStream(fileName, System.IO.FileMode.Open, System.IO.FileAccess.Read);
			System.Drawing.Image image = System.Drawing.Image.FromStream(fs);
			fs.Close();
			return image;
		}
		/// <summary>
		/// 指定したExcelフォーマットでファイルを保存します
		/// </summary>
		/// <param name="fileName">ファイル名</param>
		/// <param name="version">Excelのバージョン</param>
		/// <returns>保存成功時は0、それ以外はエラー番号</returns>
		public ErrorNo SaveAs(String fileName, Int32 version)
		{
			// version is compared with 2007, so a year-like value is expected. This path builds
			// the output from a temp copy of the document file and one copied sheet per report.
			if (!IsInstalled)
			{
				return ErrorNo.ExcelNotInstalled;
			}
			if (!excelApplication.IsValid)
			{
				return ErrorNo.ExcelObjectIsInvalid;
			}
			// Excel newer than 12 with a 2007+ target goes to SaveAs2. Excel 12 itself continues
			// here, and older Excel with a 2007+ target is refused. For example, Version 14 with
			// version 2010 calls SaveAs2.
			if (excelApplication.Version > 12 && version >= 2007)
			{
				return this.SaveAs2(fileName, version);
			}
			if (excelApplication.Version < 12 && version >= 2007)
			{
				return ErrorNo.ExcelObjectVersionIsInvalid;
			}
			// 元のフォーマットを保存しておく
			FileFormat DefaultSaveFormat = excelApplication.DefaultSaveFormat;
			if (DefaultSaveFormat != FileFormat.OpenXMLWorkbook)
			{
				// Excel2007の標準のフォーマットにしておかないと、Excel2007がインストールされたパソコンで開いたとき、互換モードで表示されてしまう。
				excelApplication.DefaultSaveFormat = FileFormat.OpenXMLWorkbook;
			}
			// errorNo 0 means success. Every failure below sets a code and jumps to FINALY so
			// cleanup still runs.
			Boolean isStop = false;
			ErrorNo errorNo = 0;
			//SaveAs の実行中に表示される確認メッセージ、警告メッセージを非表示にする
			excelApplication.DisplayAlerts = false;
			String tempFileName = "";
			Workbooks workbooks = null;
			Workbook workbook = null, book = null;
			Worksheet worksheet;
			// The base workbook depends on the reports. With reports present and a non-Create
			// report type, the base is a temp copy of the document's file. Otherwise a new
			// workbook is added and its "Sheet1" becomes the base sheet.
			List<ReportInfo> reportInfo = document.ReportInfo;
			// 作成するExcelファイルのレポートが存在するとき
			if (reportInfo.Count > 0 && document.ReportType != ReportType.Create)
			{
				if (!string.IsNullOrEmpty(Document.TemporaryPath))
				{
					// A document temp path gives a document-made name; otherwise GetTempFileName
					// creates an empty temp file, which the copy overwrites.
					tempFileName = document.GetRandomExcelName();
				}
				else
				{
					tempFileName = System.IO.Path.GetTempFileName();
				}
				// テンプレートの場合の処理
				String sourceFileName = document.FileName;
				// 他のソフト側なのでスレッドの実行をわずかな時間(1ms)遅らせて
				// ファイルが触られている可能性があるのを回避
				System.Threading.Thread.Sleep(1);
				// Copies with overwrite and then clears the attributes, so a read-only source
				// still gives a copy that Excel can open and that the cleanup can delete.
				System.IO.File.Copy(sourceFileName, tempFileName, true);
				System.IO.File.SetAttributes(tempFileName, System.IO.FileAttributes.Normal);
				// 他のソフト側なのでスレッドの実行をわずかな時間(1ms)遅らせて
				// ファイルが触られている可能性があるのを回避
				System.Threading.Thread.Sleep(1);
				workbooks = excelApplication.Workbooks();
				workbook = workbooks.Open(tempFileName);
				if (document.ReportType != ReportType.Create)
				{
					Boolean selected = workbook.Sheets(1).Select(true);
					if (!selected)
					{
						errorNo = ErrorNo.CantUpdateNewExcelFile;
						// A failed select leaves the temp workbook open, and FINALY closes it and
						// deletes the temp file.
						goto FINALY;
					}
					workbook.Sheets().Add();
				}
				worksheet = workbook.Sheets(1);
			}
			else
			{
				workbooks = excelApplication.Workbooks();
				workbook = workbooks.Add();
				worksheet = workbook.Sheets("Sheet1");
			}
			{
				// Walks from Count down to 1 so that deleting name n leaves the indices of names 1
				// to n-1 unchanged. Each name is repointed and renamed before it is deleted.
				Int32 nameIndex = workbook.Names.Count;
				for (; nameIndex > 0; nameIndex--)
				{
					// インポートの時も同じ問題があった
					// テンプレートを複数読み込むと(Mergeを使った時)、テンプレートに作成された名前同士が衝突してしまうので、重複名のリネームを行う
					String uniqueName = "__NAME_Modify__";
					Name name = workbook.Names.Item(nameIndex);
					uniqueName += nameIndex.ToString();
					name.RefersToR1C1 = "=R1";
					name.NameValue = uniqueName;
					name.Delete();
					name.Release();
				}
			}
			// 出力されたレポートと同じ名前を持つワークシートと重複しない新しい名前をつける
			worksheet.Name = "__WorkSheet66234__";
			System.Collections.ArrayList sheetList = new System.Collections.ArrayList();
			{
				// Deletes sheet 2 count-1 times, because each delete moves the next sheet into
				// position 2. For example, 4 sheets give three deletes, leaving only the scratch
				// sheet.
				Int32 count = workbook.Sheets().Count;
				for (Int32 i = 2; i <= count; i++)
				{
					if (!workbook.Sheets(2).Delete())
					{
						errorNo = ErrorNo.CantUpdateNewExcelFile;
						goto FINALY;
					}
				}
			}
			// Maps a report's original sheet name to the name of its first copy in the output, for
			// the rename-back loop after the copies.
			Dictionary<string, string> sheetNames = new Dictionary<string, string>();
			for (Int32 i = 0; i < reportInfo.Count; i++)
			{
				ReportInfo info = reportInfo[i];
				// 保存中の表示の處理を行う
				AutomationProgressEventArgs newReportExcelEventResult = new AutomationProgressEventArgs(ProgressType.Save, i + 1, reportInfo.Count, isStop);
				this.OnAutomationProgress(newReportExcelEventResult);
				isStop = newReportExcelEventResult.Stop;
				// 中止が押されたら
				if (isStop)
				{
					errorNo = ErrorNo.UserStopped;
					goto FINALY;
				}
				// A report without a file is written out by document.Save(i), and info is read
				// again so the file name that call recorded is used.
				if (info.fileName == "")
				{
					document.Save(i);
					info = reportInfo[i];
				}
				book = workbooks.Open(info.fileName);
				if (book == null)
				{
					errorNo = ErrorNo.CantUpdateNewExcelFile;
					goto FINALY;
				}
				// Styles are merged only from the first report's book; later books only have their
				// sheet copied.
				if (i == 0)
				{
					if (!workbook.Styles.Merge(book))
					{
						workbooks.Close();
						errorNo = ErrorNo.CantUpdateNewExcelFile;
						goto FINALY;
					}
				}
				Int32 sheetCount = workbook.Sheets().Count;
				Worksheet lastSheet = workbook.Sheets(sheetCount);
				Worksheet bookSheet = book.Sheets(info.sheetName);
				Int32 nIndex = -1;
				Int32 nCount = 0;
				// 重複するシート名の数を調べる
				if (sheetList.Count > 0)
				{
					// sheetList is kept sorted by SortComparer so BinarySearch can find a name. A
					// new name is added with count 1 and the list is re-sorted; a repeated name
					// has its count increased and the entry stored back.
					System.Collections.IComparer comparer = new SearchComparer();
					nIndex = sheetList.BinarySearch(info.sheetName, comparer);
				}
				if (nIndex < 0)
				{
					SheetNameInfo sheetNameInfo = new SheetNameInfo();
					sheetNameInfo.sheetName = info.sheetName;
					sheetNameInfo.count = ++nCount;
					sheetList.Add(sheetNameInfo);
					System.Collections.IComparer comparer = new SortComparer();
					sheetList.Sort(comparer);
				}
				else
				{
					SheetNameInfo sheetNameInfo = (SheetNameInfo)sheetList[nIndex];
					nCount = ++(sheetNameInfo.count);
					sheetList[nIndex] = sheetNameInfo;
				}
				// The source sheet is renamed to "Name (n)" before copying, so no copy clashes
				// with an earlier one. For example, the third "Sales" becomes "Sales (3)", and the
				// first, "Sales (1)", is renamed back later.
				bookSheet.Name = GetCopySheetName(info.sheetName, nCount);
				if (!bookSheet.Copy(lastSheet, false))
				{
					errorNo = ErrorNo.CantUpdateNewExcelFile;
					goto FINALY;
				}
				// Only the first copy of each name is recorded, so later duplicates keep their "
				// (n)" suffix.
				if (nCount == 1)
				{
					// コピーしたシートが重複しなかった時
					sheetNames.Add(info.sheetName, workbook.Sheets(workbook.Sheets().Count).Name);
				}
				if (!book.Close(false))
				{
					errorNo = ErrorNo.CantUpdateNewExcelFile;
					goto FINALY;
				}
				workbooks.Remove(book);
				book = null;
				Int32 sheetCount2 = workbook.Sheets().Count;
			}
			// 名前を戻す
			for (Int32 i = 0; i < sheetList.Count; i++)
			{
				// Gives each first copy its original name back. For example, "Sales (1)" becomes
				// "Sales" while "Sales (2)" stays as it is.
				SheetNameInfo sheetNameInfo = (SheetNameInfo)(sheetList[i]);
				workbook.Worksheets(sheetNames[sheetNameInfo.sheetName]).Name = sheetNameInfo.sheetName;
			}
			// DefaultSheet is treated as a 1-based report position capped at the report count. The
			// +1 skips the scratch sheet that is still first, so DefaultSheet 2 selects
			// Worksheets(3), the second report.
			Int32 nDefaultSheet = document.DefaultSheet;
			if (nDefaultSheet > reportInfo.Count)
			{
				nDefaultSheet = reportInfo.Count;
			}
			Worksheet defaultSheet = workbook.Worksheets(nDefaultSheet + 1);
			defaultSheet.Select(true);
			// GetCellPos returns zero-based coordinates, so both are shifted by one for Cells,
			// which takes the row first.
			Point cellPos = this.GetCellPos(document.DefaultCell);
			defaultSheet.Cells(cellPos.Y + 1, cellPos.X + 1).Activate();
			// The scratch sheet is deleted only after another sheet has been selected, so it is
			// not the active sheet when it is removed.
			if (!worksheet.Delete())
			{
				errorNo = ErrorNo.CantUpdateNewExcelFile;
				goto FINALY;
			}
			// 指定されたファイル名にExcelファイルを保存する
			Boolean saved;
			// Excel before 12 saves as xlWorkbookNormal. Later versions save as xlExcel8 for the
			// Excel2003 file type, and otherwise in the default format, which was set to
			// OpenXMLWorkbook above.
			if (excelApplication.Version < 12)
			{
				saved = workbook.SaveAs(fileName, xlWorkbookNormal);
			}
			else
			{
				if (document.ExcelFileType == ExcelFileType.Excel2003)
				{
					saved = workbook.SaveAs(fileName, xlExcel8);
				}
				else
				{
					saved = workbook.SaveAs(fileName);
				}
			}
			if (!saved)
			{
				errorNo = ErrorNo.CantUpdateNewExcelFile;
			}
		// Reached on success and from every goto. An error code already set is kept, but a failed
		// close replaces it.
		FINALY:
			if (book != null)
			{
				book.Close(false);
				workbooks.Remove(book);
				book.Release();
			}
			if (workbook != null)
			{
				if (!workbook.Close(false))
				{
					errorNo = ErrorNo.CantUpdateNewExcelFile;
				}
				workbooks.Remove(workbook);
				workbook.Release();
			}
			// SaveAs の実行中に表示される確認メッセージ、警告メッセージを表示する
			excelApplication.DisplayAlerts = true;
			// The temp copy is deleted with up to three attempts one second apart, in case Excel
			// still holds the file; a delete that keeps failing is ignored.
			if (tempFileName != "")
			{
				for (int i = 0; i < 3; i++)
				{
					try
					{
						System.IO.File.Delete(tempFileName);
						break;
					}
					catch
					{
					}
					System.Threading.Thread.Sleep(1000);
				}
			}
			// 元のフォーマットに戻す
			if (DefaultSaveFormat != FileFormat.OpenXMLWorkbook)
			{
				excelApplication.DefaultSaveFormat = DefaultSaveFormat;
			}
			return errorNo;
		}
		/// <summary>
		/// 指定したExcelフォーマットでファイルを保存します
		/// </summary>
		/// <param name="fileName">ファイル名</param>
		/// <param name="version">Excelのバージョン</param>
		/// <returns>保存成功時は0、それ以外はエラー番号</returns>
		public ErrorNo SaveAs2(String fileName, Int32 version)
		{
			// Same flow as SaveAs, with three differences. The temp copy is the base whenever
			// there are reports. Very hidden sheets are made deletable first. The output is closed
			// and reopened from the temp file after every 20 opened source books.
			if (!IsInstalled)
			{
				return ErrorNo.ExcelNotInstalled;
			}
			if (!excelApplication.IsValid)
			{
				return ErrorNo.ExcelObjectIsInvalid;
			}
			// 元のフォーマットを保存しておく
			FileFormat DefaultSaveFormat = excelApplication.DefaultSaveFormat;
			if (DefaultSaveFormat != FileFormat.OpenXMLWorkbook)
			{
				// Excel2007の標準のフォーマットにしておかないと、Excel2007がインストールされたパソコンで開いたとき、互換モードで表示されてしまう。
				excelApplication.DefaultSaveFormat = FileFormat.OpenXMLWorkbook;
			}
			Boolean isStop = false;
			ErrorNo errorNo = 0;
			//SaveAs の実行中に表示される確認メッセージ、警告メッセージを非表示にする
			excelApplication.DisplayAlerts = false;
			String tempFileName = "";
			Workbooks workbooks = null;
			Workbook workbook = null;
			Workbook[] books = null;
			Worksheet worksheet = null;
			List<ReportInfo> reportInfo = document.ReportInfo;
			// Unlike SaveAs, ReportType is not tested here, so a Create document with reports also
			// starts from a copy of its file.
			if (reportInfo.Count > 0)
			{
				if (!string.IsNullOrEmpty(Document.TemporaryPath))
				{
					tempFileName = document.GetRandomExcelName();
				}
				else
				{
					tempFileName = Path.GetTempFileName();
				}
				// テンプレートの場合の処理
				String sourceFileName = document.FileName;
				// 他のソフト側なのでスレッドの実行をわずかな時間(1ms)遅らせて
				// ファイルが触られている可能性があるのを回避
				System.Threading.Thread.Sleep(1);
				System.IO.File.Copy(sourceFileName, tempFileName, true);
				System.IO.File.SetAttributes(tempFileName, System.IO.FileAttributes.Normal);
				// 他のソフト側なのでスレッドの実行をわずかな時間(1ms)遅らせて
				// ファイルが触られている可能性があるのを回避
				System.Threading.Thread.Sleep(1);
				workbooks = excelApplication.Workbooks();
				workbook = workbooks.Open(tempFileName);
				if (document.ReportType != ReportType.Create)
				{
					Boolean selected = workbook.Sheets(1).Select(true);
					if (!selected)
					{
						errorNo = ErrorNo.CantUpdateNewExcelFile;
						goto FINALY;
					}
					workbook.Sheets().Add();
				}
				worksheet = workbook.Sheets(1);
			}
			else
			{
				workbooks = excelApplication.Workbooks();
				workbook = workbooks.Add();
				worksheet = workbook.Sheets("Sheet1");
			}
			{
				Int32 nameIndex = workbook.Names.Count;
				for (; nameIndex > 0; nameIndex--)
				{
					// インポートの時も同じ問題があった
					// テンプレートを複数読み込むと(Merge を使った時)、
					// テンプレートに作成された名前同士が衝突してしまうので、
					// 重複名のリネームを行う
					String uniqueName = "__NAME_Modify__";
					Name name = workbook.Names.Item(nameIndex);
					uniqueName += nameIndex.ToString();
					name.RefersToR1C1 = "=R1";
					name.NameValue = uniqueName;
					name.Delete();
					name.Release();
				}
			}
			worksheet.Name = "__WorkSheet66234__";
			// 出力されたレポートと同じ名前を持つワークシートと
			// 重複しない新しい名前をつける
			System.Collections.ArrayList sheetList = new System.Collections.ArrayList();
			{
				Int32 count = workbook.Sheets().Count;
				for (Int32 i = 2; i <= count; i++)
				{
					// Always index 2, since each delete moves the following sheet down into that
					// position.
					Worksheet oldSheet = workbook.Sheets(2);
					// 完全に非表示のシートは削除できないので状態を変更する
					if (oldSheet.Visible == 2)
					{
						oldSheet.Visible = 0;
					}
					if (!oldSheet.Delete())
					{
						errorNo = ErrorNo.CantUpdateNewExcelFile;
						goto FINALY;
					}
				}
			}
			{
				Int32 count = 0;
				// Source books stay open in books until their batch is flushed, so at most 20 are
				// open at once.
				const Int32 maxBookCount = 20;
				books = new Workbook[maxBookCount];
				Dictionary<string, string> sheetNames = new Dictionary<string, string>();
				for (Int32 i = 0; i < reportInfo.Count; i++)
				{
					ReportInfo info = reportInfo[i];
					// 保存中の表示の處理を行う
					AutomationProgressEventArgs newReportExcelEventResult = new AutomationProgressEventArgs(ProgressType.Save, i + 1, reportInfo.Count, isStop);
					this.OnAutomationProgress(newReportExcelEventResult);
					isStop = newReportExcelEventResult.Stop;
					// 中止が押されたら
					if (isStop)
					{
						errorNo = ErrorNo.UserStopped;
						goto FINALY;
					}
					if (info.fileName == "")
					{
						document.Save(i);
						info = reportInfo[i];
					}
					// count indexes the current batch, not the report; it goes back to 0 after
					// each flush.
					books[count] = workbooks.Open(info.fileName);
					if (books[count] == null)
					{
						errorNo = ErrorNo.CantUpdateNewExcelFile;
						goto FINALY;
					}
					if (i == 0)
					{
						if (!workbook.Styles.Merge(books[count]))
						{
							errorNo = ErrorNo.CantUpdateNewExcelFile;
							goto FINALY;
						}
					}
					Int32 sheetCount = workbook.Sheets().Count;
					Worksheet lastSheet = workbook.Sheets(sheetCount);
					Worksheet bookSheet = books[count].Sheets(info.sheetName);
					Int32 nIndex = -1;
					Int32 nCount = 0;
					// 重複するシート名の数を調べる
					if (sheetList.Count > 0)
					{
						System.Collections.IComparer comparer = new SearchComparer();
						nIndex = sheetList.BinarySearch(info.sheetName, comparer);
					}
					if (nIndex < 0)
					{
						SheetNameInfo sheetNameInfo = new SheetNameInfo();
						sheetNameInfo.sheetName = info.sheetName;
						sheetNameInfo.count = ++nCount;
						sheetList.Add(sheetNameInfo);
						System.Collections.IComparer comparer = new SortComparer();
						sheetList.Sort(comparer);
					}
					else
					{
						SheetNameInfo sheetNameInfo = (SheetNameInfo)sheetList[nIndex];
						nCount = ++(sheetNameInfo.count);
						sheetList[nIndex] = sheetNameInfo;
					}
					bookSheet.Name = GetCopySheetName(info.sheetName, nCount);
					if (!bookSheet.Copy(lastSheet, false))
					{
						errorNo = ErrorNo.CantUpdateNewExcelFile;
						goto FINALY;
					}
					if (nCount == 1)
					{
						// コピーしたシートが重複しなかった時
						sheetNames.Add(info.sheetName, workbook.Sheets(workbook.Sheets().Count).Name);
					}
					count += 1;
					if (count == maxBookCount)
					{
						if (!workbook.Close(true))
						{
							errorNo = ErrorNo.CantUpdateNewExcelFile;
							goto FINALY;
						}
						for (Int32 j = 0; j < count; j++)
						{
							if (!books[j].Close(false))
							{
								errorNo = ErrorNo.CantUpdateNewExcelFile;
								goto FINALY;
							}
							workbooks.Remove(books[j]);
							books[j] = null;
						}
						books = new Workbook[maxBookCount];
						workbook = workbooks.Open(tempFileName);
						count = 0;
					}
					Int32 sheetCount2 = workbook.Sheets().Count;
				}
				// A final partial batch is flushed the same way. With an exact multiple of 20,
				// such as 40 reports, the loop's last flush has already reopened the workbook.
				if (count > 0)
				{
					if (!workbook.Close(true))
					{
						errorNo = ErrorNo.CantUpdateNewExcelFile;
						goto FINALY;
					}
					for (Int32 j = 0; j < count; j++)
					{
						if (!books[j].Close(false))
						{
							errorNo = ErrorNo.CantUpdateNewExcelFile;
							goto FINALY;
						}
						workbooks.Remove(books[j]);
						books[j] = null;
					}
					workbook = workbooks.Open(tempFileName);
				}
				// 名前を戻す
				for (Int32 i = 0; i < sheetList.Count; i++)
				{
					SheetNameInfo sheetNameInfo = (SheetNameInfo)sheetList[i];
					String name = sheetNames[sheetNameInfo.sheetName];
					workbook.Worksheets(name).Name = sheetNameInfo.sheetName;
				}
				Int32 nDefaultSheet = document.DefaultSheet;
				if (nDefaultSheet > reportInfo.Count)
				{
					nDefaultSheet = reportInfo.Count;
				}
				Worksheet defaultSheet = workbook.Worksheets(nDefaultSheet + 1);
				defaultSheet.Select(true);
				Point cellPos = GetCellPos(document.DefaultCell);
				defaultSheet.Cells(cellPos.Y + 1, cellPos.X + 1).Activate();
				// The scratch sheet is found by name, because the worksheet reference from before
				// the reopen points to a closed workbook.
				if (!workbook.Sheets("__WorkSheet66234__").Delete())
				{
					errorNo = ErrorNo.CantUpdateNewExcelFile;
					goto FINALY;
				}
				// 指定されたファイル名にExcelファイルを保存する
				Boolean saved;
				if (excelApplication.Version < 12)
				{
					saved = workbook.SaveAs(fileName, xlWorkbookNormal);
				}
				else
				{
					if (document.ExcelFileType == ExcelFileType.Excel2003)
					{
						saved = workbook.SaveAs(fileName, xlExcel8);
					}
					else
					{
						saved = workbook.SaveAs(fileName);
					}
				}
				if (!saved)
				{
					errorNo = ErrorNo.CantUpdateNewExcelFile;
				}
			}
		FINALY:
			if (books != null)
			{
				// Closes and removes any source books of a batch cut short by an error or a stop.
				Int32 bookCount = books.Length;
				for (Int32 i = 0; i < bookCount; i++)
				{
					if (books[i] != null)
					{
						books[i].Close(false);
						workbooks.Remove(books[i]);
						books[i] = null;
					}
				}
				books = null;
			}
			if (workbook != null)
			{
				if (!workbook.Close(false))
				{
					errorNo = ErrorNo.CantUpdateNewExcelFile;
				}
				workbooks.Remove(workbook);
				workbook.Release();
			}
			// SaveAs の実行中に表示される確認メッセージ、警告メッセージを表示する
			excelApplication.DisplayAlerts = true;
			if (tempFileName != "")
			{
				for (int i = 0; i < 3; i++)
				{
					try
					{
						System.IO.File.Delete(tempFileName);
						break;
					}
					catch
					{
					}
					System.Threading.Thread.Sleep(1000);
				}
			}
			// 元のフォーマットに戻す
			if (DefaultSaveFormat != FileFormat.OpenXMLWorkbook)
			{
				excelApplication.DefaultSaveFormat = DefaultSaveFormat;
			}
			return errorNo;
		}
		/// <summary>
		/// printPageInfo selects global page numbers across all reports. Each selected page is sent
		/// to Excel as its own single-page print, with FirstPageNumber set so the printed numbers
		/// follow the global sequence.
		/// </summary>
		public ErrorNo PrintOut(String printPageInfo, Int32 copies)
		{
			if (!IsInstalled)
			{
				return ErrorNo.ExcelNotInstalled;
			}
			if (!excelApplication.IsValid)
			{
				return ErrorNo.ExcelObjectIsInvalid;
			}
			if (excelApplication.Version < 12 && document.ExcelFileType == ExcelFileType.Excel2007)
			{
				return ErrorNo.ExcelObjectVersionIsInvalid;
			}
			bool isStop = false;
			int reportIndex;
			int firstPageNumber = 1;
			int pageNo = 1;
			int from = 1;
			int to = 1;
			// total is the number of pages in the reports before the current one, so report pages
			// map to global pages total+1 to total+realPageCount.
			int total = 0;
			ErrorNo errorNo = 0;
			// 出力を始め印刷命令後に"サーバーでエラーが発行されました"が印刷失敗を表すダイアログが
			// 表示されるのを防ぐ
			excelApplication.DisplayAlerts = false;
			List<ReportInfo> reportInfo = document.ReportInfo;
			Workbooks workbooks = excelApplication.Workbooks();
			Workbook workbook = null;
			// printAllCount counts the selected pages from 1 to AllPage and is used as the
			// denominator for progress; printCount goes up once per printed page.
			int printCount = 1;
			int printAllCount = 0;
			FromTo fromTo = new FromTo(printPageInfo);
			for (int pageIndex = 0; pageIndex < document.AllPage; pageIndex++)
			{
				if (fromTo.Check(pageIndex + 1))
				{
					printAllCount++;
				}
			}
			for (reportIndex = 0; reportIndex < reportInfo.Count; reportIndex++)
			{
				// Starts the search at this report's first global page.
				pageNo = total + 1;
				ReportInfo info = reportInfo[reportIndex];
				AutomationProgressEventArgs printExcelEventResult = new AutomationProgressEventArgs(ProgressType.Print, printCount, printAllCount, isStop);
				this.OnAutomationProgress(printExcelEventResult);
				isStop = printExcelEventResult.Stop;
				// 中止が押されたら
				if (isStop)
				{
					errorNo = ErrorNo.UserStoppedAfterPrint;
					break;
				}
				// A report with no selected page is skipped without being opened, and total still
				// grows by its page count.
				if (!GetPrintPage(reportIndex, ref pageNo, ref firstPageNumber, ref from, ref to, total, printPageInfo, document.AllPage))
				{
					total += info.realPageCount;
					continue;
				}
				if (info.fileName == "")
				{
					document.Save(reportIndex);
					info = reportInfo[reportIndex];
				}
				workbook = workbooks.Open(info.fileName);
				if (workbook == null)
				{
					errorNo = ErrorNo.PrintFailed;
					break;
				}
				// ブック全体を計算
				excelApplication.CalculateFull();
				// 印刷対象のシートを取得
				Worksheet worksheet = workbook.Sheets(info.sheetName);
				// シートを選択する
				Boolean selected = worksheet.Select(true);
				if (!selected)
				{
					errorNo = ErrorNo.PrintFailed;
					break;
				}
				// Prints one page per pass. GetPrintPage moves pageNo to the next selected page;
				// the increment below steps past the page just printed.
				while (GetPrintPage(reportIndex, ref pageNo, ref firstPageNumber, ref from, ref to, total, printPageInfo, document.AllPage))
				{
					pageNo = pageNo + 1;
					// 印刷中の表示の処理を行う
					AutomationProgressEventArgs printCurrentExcelEventResult = new AutomationProgressEventArgs(ProgressType.PrintCurrent, printCount, printAllCount, isStop);
					this.OnAutomationProgress(printCurrentExcelEventResult);
					isStop = printCurrentExcelEventResult.Stop;
					// 中止が押されたら
					if (isStop)
					{
						errorNo = ErrorNo.UserStoppedAfterPrint;
						goto FINALLY;
					}
					// Runs again for every page. The header and footer texts written back below
					// are re-read on the next page, where &N has already been replaced.
					PageSetup pageSetup = worksheet.PageSetup;
					pageSetup.FirstPageNumber = firstPageNumber;
					string LH = "";
					string CH = "";
					string RH = "";
					string LF = "";
					string CF = "";
					string RF = "";
					LH = pageSetup.LeftHeader.Length != 0 ? "&L" + pageSetup.LeftHeader : "";
					CH = pageSetup.CenterHeader.Length != 0 ? "&C" + pageSetup.CenterHeader : "";
					RH = pageSetup.RightHeader.Length != 0 ? "&R" + pageSetup.RightHeader : "";
					LF = pageSetup.LeftFooter.Length != 0 ? "&L" + pageSetup.LeftFooter : "";
					CF = pageSetup.CenterFooter.Length != 0 ? "&C" + pageSetup.CenterFooter : "";
					RF = pageSetup.RightFooter.Length != 0 ? "&R" + pageSetup.RightFooter : "";
					// Each side is rebuilt as "&L…&C…&R…" and split again after expansion. For
					// example, a center header "Page &P of &N" with 12 pages becomes "Page &P of
					// 12", and &P is left for Excel to fill from FirstPageNumber.
					FormatHeaderFooter(LH + CH + RH, out LH, out CH, out RH, document.AllPage);
					FormatHeaderFooter(LF + CF + RF, out LF, out CF, out RF, document.AllPage);
					pageSetup.LeftHeader = LH;
					pageSetup.CenterHeader = CH;
					pageSetup.RightHeader = RH;
					pageSetup.LeftFooter = LF;
					pageSetup.CenterFooter = CF;
					pageSetup.RightFooter = RF;
					// ここで印刷
					worksheet.PrintOut(from, to, copies, false, document.PrinterName); // 標準フラグ
					System.Threading.Thread.Sleep(1);
					printCount++;
				}
				if (!workbook.Close(false))
				{
					errorNo = ErrorNo.UserStoppedAfterPrint;
					break;
				}
				workbooks.Remove(workbook);
				workbook = null;
				// Advanced only after the report's workbook has closed; on a break, total is no
				// longer used.
				total += info.realPageCount;
			}
		// Reached after a break or a stop inside the page loop; it closes a workbook that is still
		// open.
		FINALLY:
			if (workbook != null)
			{
				workbook.Close(false);
				workbooks.Remove(workbook);
			}
			// SaveAs の実行中に表示される確認メッセージ、警告メッセージを表示する
			excelApplication.DisplayAlerts = true;
			return errorNo;
		}
		/// <summary>
		/// Returns true when a selected global page exists in this report at or after pageNo;
		/// pageNo is left on that page, from and to name the sheet page, and startNo gets its
		/// number. On false, pageNo has gone past the report's last page or AllPage. Example: total
		/// 10 with 5 pages checks pages 11 to 15.
		/// </summary>
		internal bool GetPrintPage(int reportIndex, ref int pageNo, ref int startNo, ref int from, ref int to, int total, string printPageInfo, int allPage)
		{
			bool isPrint = false;
			// Walks the global page number pageNo forward, staying within this report's span
			// (total + realPageCount) and the document's page count. It stops at the first page
			// the requested range selects.
			while (pageNo <= allPage && document.ReportInfo[reportIndex].realPageCount + total >= pageNo)
			{
				// A new FromTo is parsed for every page checked.
				isPrint = new FromTo(printPageInfo).Check(pageNo);
				if (isPrint)
				{
					break;
				}
				pageNo = pageNo + 1;
			}
			if (isPrint)
			{
				// pageInReport is the page's position inside this report, counted from 1. The loop finds the
				// pageInReport-th sheet page that this report's own pageInfo selects, so hidden or skipped
				// sheet pages are not counted. Example: pageInfo "1,3-5" with pageInReport=2 gives from=3. If
				// pageInfo never selects pageInReport pages, this loop never ends.
				Int32 pageInReport = pageNo;
				pageInReport -= total;
				FromTo fromTo = new FromTo(document.ReportInfo[reportIndex].pageInfo);
				int selectedCount = 0;
				from = 1;
				while (true)
				{
					if (fromTo.Check(from))
					{
						selectedCount++;
					}
					if (selectedCount == pageInReport)
					{
						break;
					}
					from = from + 1;
				}
				// startNo becomes the number printed on the physical page "from", so the page
				// numbers follow the global sequence. Example: pageNo=12 and from=3 give a
				// FirstPageNumber of 10.
				startNo = pageNo - from + 1;
				to = from;
			}
			return isPrint;
		}
		#region IDisposableメンバ
		/// <summary>
		/// Excelオートメーションのインスタンスを開放します
		/// </summary>
		public void Dispose()
		{
			// ファイナライザによるアンマネージドリソースの開放を
			// 抑制するため
			Dispose(true);
			GC.SuppressFinalize(this);
		}
		#endregion
		/// <summary>
		/// Excelオートメーションのインスタンスを破棄します
		/// </summary>
		/// <param name="disposing"></param>
		protected virtual void Dispose(Boolean disposing)
		{
			// Only the disposing path releases the ExcelApplication. Afterwards IsValid returns
			// false, because the field is null.
			if (!disposed)
			{
				if (disposing)
				{
					excelApplication.Dispose();
					excelApplication = null;
				}
				disposed = true;
			}
		}
		/// <summary>
		/// セル位置を取得する
		/// </summary>
		/// <param name="cell">セル位置</param>
		/// <returns></returns>
		private Point GetCellPos(String cell)
		{
			// Returns zero-based X as the column and Y as the row, or (0,0) when the text has no
			// leading letter or its row does not parse.
			Point p = new Point(0, 0);
			// 文字列をコピー
			String str = cell.ToUpper().Trim();
			Int32[] letters = new Int32[3];
			letters[1] = 'Y' - 'A';
			letters[2] = 'Z' - 'A';
			Int32 i = 0;
			// Reads up to three leading letters, shifting earlier ones left so the last letter
			// read sits in letters[2]. For "AA10" the slots go (24,25,0) and then (25,0,0), which
			// gives (16900+703) % 17576 = 27, column AA.
			for (; i < 3;)
			{
				if (i >= str.Length)
				{
					break;
				}
				if ('Z' < str[i] || str[i] < 'A')
				{
					break;
				}
				letters[0] = letters[1];
				letters[1] = letters[2];
				letters[2] = ((Int32)str[i] - (Int32)'A');
				i++;
			}
			// 列位置の計算
			if (0 < i)
			{
				// Column letters become a 1-based column number. Each unused leading slot of
				// letters counts as -1 (slot 1 starts at 'Y'-'A' and slot 2 at 'Z'-'A', and the
				// +703 and modulo 17576 cancel the offset). Worked example: "B3" gives slots (24,
				// 25, 1) → (16224+650+1+703) % 17576 = 2, which is column B.
				Int32 column = (letters[0] * 676 + letters[1] * 26 + letters[2] + 703) % 17576;
				Int32 row = 0;
				Int32 cnt = 1;
				try
				{
					// Everything after the letters must parse as an integer. "C5" gives (2,4),
					// while "ABCD1" stops at three letters and fails on "D1", leaving (0,0).
					row = Int32.Parse(str.Substring(i));
					p.Y = row - cnt;
					p.X = column - cnt;
				}
				catch
				{
				}
			}
			return p;
		}
		/// <summary>
		/// 重複のない新しいシート名を取得する
		/// </summary>
		/// <param name="sheetName">重複の対象となったシート名</param>
		/// <param name="index">重複の数</param>
		/// <returns>重複のない新しいシート名</returns>
		private String GetCopySheetName(String sheetName, Int32 index)
		{
			String newName = sheetName;
			String suffix = string.Format(" ({0})", index);
			// Keeps the result within 31 characters by cutting the name, not the suffix. For
			// example, a 30-character name with " (2)" keeps 27 characters plus the suffix.
			if (newName.Length + suffix.Length > 31)
			{
				// 31文字以上にならないように切る
				newName = newName.Substring(0, 31 - suffix.Length);
			}
			newName += suffix;
			// 参照渡しではなく値渡しにしないと、
			// 戻り値をそのまま使ってはいけないので
			return (String)newName.Clone();
		}
		/// <summary>
		/// Expands the page-count and file-name codes in a combined header or footer, then splits
		/// it into left, center and right texts with GetTokenString. For example,
		/// "&amp;LTitle&amp;CPage &amp;P of &amp;N" with 8 pages gives "Title", "Page &amp;P of 8"
		/// and "".
		/// </summary>
		void FormatHeaderFooter(string headerFooter, out String left, out String center, out String right, int allPage)
		{
			string ret = headerFooter;
			bool hasDelimiter = false;
			// Both cases of each code are replaced; other codes such as &P stay in the text.
			if (headerFooter.IndexOf("&N") >= 0 || headerFooter.IndexOf("&n") >= 0 || headerFooter.IndexOf("&F") >= 0 || headerFooter.IndexOf("&f") >= 0)
			{
				ret = headerFooter;
				ret = ret.Replace("&N", allPage.ToString());
				ret = ret.Replace("&n", allPage.ToString());
				ret = ret.Replace("&F", "(FileName)");
				ret = ret.Replace("&f", "(FileName)");
			}
			left = GetTokenString(ret, "&L");
			if (left != "")
			{
				hasDelimiter = true;
			}
			center = GetTokenString(ret, "&C");
			if (center != "")
			{
				hasDelimiter = true;
			}
			right = GetTokenString(ret, "&R");
			if (right != "")
			{
				hasDelimiter = true;
			}
			// Text without any section marker is placed in the center section.
			if (!hasDelimiter && ret.Length > 0)
			{
				center = ret;
			}
		}
		/// <summary>
		/// Collects the text after tokenString up to the next section marker. If another marker is
		/// met, it jumps to the next occurrence of tokenString and keeps collecting, so repeated
		/// sections are joined. For example, "&amp;La&amp;Cb&amp;Lc" with "&amp;L" gives "ac".
		/// </summary>
		String GetTokenString(String sourceString, String tokenString)
		{
			int nLength;
			string token;
			int tokenPos = 0;
			int i;
			String tokenText = "";
			// トーケンを検索
			tokenPos = sourceString.IndexOf(tokenString);
			// If the first section marker before this point is tokenString itself, the text before
			// it joins this section. For example, "Hi&Cx" gives a center of "Hix".
			if (tokenPos >= 0)
			{
				nLength = sourceString.Length;
				// トーケンを発見した個所が文字列の最初でない場合
				if (tokenPos != 0)
				{
					// 検索終了位置までをトーケンを検索していく
					for (i = 0; i < tokenPos; i++)
					{
						// 0から順にトーケンを検索していく
						i = sourceString.IndexOf("&", i);
						// 見つけたトーケンのトーケンを取得
						token = sourceString.Substring(i, 2);
						// トーケンが有効な物の場合
						if (token == "&L" || token == "&C" || token == "&R")
						{
							// 見つけたトーケンが今発見個所よりも前にある場合
							if (i != tokenPos)
							{
								// Another section marker comes first, so the leading text belongs
								// to that section instead.
								break;
							}
							tokenText += sourceString.Substring(0, tokenPos);
							break;
						}
					}
				}
				tokenPos = tokenPos + 2;
				// トーケンの次の位置から文字列の最後まで
				for (i = tokenPos; i < nLength; i++)
				{
					// 最後の文字
					if (i == nLength - 1)
					{
						// The last character is appended directly, because Substring(i, 2) would
						// run past the end of the string.
						tokenText += sourceString[i];
						break;
					}
					// 指定したトーケンを取得
					token = sourceString.Substring(i, 2);
					// トーケンが有効な物
					if (token == "&L" || token == "&C" || token == "&R")
					{
						// 違うトーケンの場合
						if (token != tokenString)
						{
							// 指定したトーケンから先を更に検索
							i = sourceString.IndexOf(tokenString, i + 1);
							// No further occurrence of tokenString remains, so collecting stops.
							if (i < 0)
							{
								break;
							}
						}
						// Together with the loop's own increment, this skips both characters of
						// the marker.
						i = i + 1;
					}
					else
					{
						tokenText += sourceString[i];
					}
				}
			}
			return tokenText;
		}
		/// <summary>
		/// Excelがインストールされているかを判定する
		/// </summary>
		/// <returns>Excelがインストールされているならtrue、それ以外はfalse</returns>
		public bool IsValid()
		{
			// Returns false after Dispose, because the application field is set to null there.
			if (excelApplication == null)
			{
				return false;
			}
			return excelApplication.IsValid;
		}
		/// <summary>
		/// インストールされているExcelのバージョンを取得する
		/// </summary>
		/// <returns></returns>
		public double Version()
		{
			// Returns 0 when Excel is unusable or the object has been disposed; callers can
			// therefore compare the result with 12 without checking IsValid first.
			if (!IsValid())
			{
				return 0d;
			}
			return excelApplication.Version;
		}
	}
}
