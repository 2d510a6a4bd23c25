/*
 * Rebuilds an XlsBookData from the record table written by BackupBookData. RestoreBookData walks
 * the table once in stored order and dispatches on each record id, so dependencies are positional.
 * The XlsStorage record must precede the shared-string records, because it creates a new
 * SharedString and keeps the saved counters in a local XlsStorageRecord. Each XlsSheetData record
 * creates the sheet that the per-sheet records after it fill. Fixed-size records are parsed from
 * 2650-, 8820- and 238-byte buffers, the sheet list from 76-byte slots, and unknown ids are
 * skipped.
 */
using System;
using System.Drawing.Drawing2D;
using System.Text;
using JalvoRia.VBReport8;
using JalvoRia.VBReport8.Function;
using JalvoRia.VBReport8.Data;

namespace JalvoRia.Xls
{
	//----------------------------------------------------------------
	// XlsSerializer クラス
	//----------------------------------------------------------------
	internal partial class XlsSerializer : Serializer
	{
		//--------------------------------------------------------
		// Serializeデータ取出し処理
		// bookData	: 帳票ブックコード
		//--------------------------------------------------------
		internal int RestoreBookData(ref XlsBookData bookData)
		{
			//--------------------------------------------------------
			// 初期化
			//--------------------------------------------------------
			if( bookData == null ){
				// A null caller variable gets a fresh book. An existing one is refilled in place
				// and keeps any fields that no record overwrites.
				bookData = new XlsBookData();
			}
			//--------------------------------------------------------
			// XlsStorageクラスを新規作成
			//--------------------------------------------------------
			XlsStorage           newXlsStorage     = new XlsStorage();
			// The storage is always replaced by a new one, so no state from the previous storage
			// object carries into the restored book.
			bookData.baseXlsStorage                = newXlsStorage;

			//--------------------------------------------------------
			// 旧状態再現用バッファ
			//--------------------------------------------------------
			XlsSheetData         newSheetData      = null;
			// Holds the shared-string counters parsed from the XlsStorage record until the later
			// XlsStorage_sharedString record applies them.
			XlsStorageRecord     xlsStorageRecord  = new XlsStorageRecord();  // XlsStorage復元用バッファ 
			// Reused scratch buffer for shared-string blocks, refSheets and sheetName bytes. Each
			// use resets it to null first.
			byte[]               byteBuffer        = null;                    // XlsStorage復元用バッファ 

			// Single pass in table order. newSheetData always refers to the sheet created by the
			// most recent XlsSheetData record.
			for (int i = 0, cnt = serializeTable.Count; i < cnt; i++) {
				SerializeRecord   rec   = serializeTable[i];
				SerializeRecordId recId = (SerializeRecordId)rec.hdr.id;
				switch (recId) {					
				case SerializeRecordId.XlsBookData:
					Restore_BookDataRecord(ref bookData, rec);
					break;
				case SerializeRecordId.XlsBookData_fileName:
					if (rec.hdr.len >= 1) {
						// The whole payload is decoded as UTF-16. A zero-length record leaves the
						// current fileName as it is.
						bookData.fileName = Encoding.Unicode.GetString(rec.data);
					}
					break;
				case SerializeRecordId.XlsStorage:
					// xlsStorageRecord is passed by ref so the parsed counters stay available to
					// the shared-string case below.
					Restore_XlsStorageRecord(ref bookData, rec, ref xlsStorageRecord);
					break;
				case SerializeRecordId.XlsStorage_SheetList:
					Restore_SheetListRecord(ref bookData, rec);
					break;
				case SerializeRecordId.XlsStorage_sharedString: {
					// The blocks were saved as an XlsList. They are restored into this temporary
					// list and then replayed block by block into the new SharedString.
					XlsList   zzzList = new XlsList();
					//　XlsListを復元
					Restore(rec, rec.hdr.id, ref zzzList, false);
					short    divNo = -1;
					short    sno   = -1;
					byteBuffer     = null;
					// Returns -1 at once, with the records read so far already applied.
					// SharedString exists here only if something, such as the storage record, has
					// created it.
					if (bookData.baseXlsStorage.sharedString == null) {
						//未対応処理
						return -1;
					}
					// Read returns 0 while blocks remain. Each block's bytes go to BlockAreaCopy
					// together with its sno.
					zzzList.Top();
					while (zzzList.Read(ref divNo, ref sno, ref byteBuffer) == 0) {
						//bookData.baseXlsStorage.sharedStringに文字列を登録
						bookData.baseXlsStorage.sharedString.BlockAreaCopy(byteBuffer, sno);
					}
					//bookData.baseXlsStorage.sharedStringの情報を復元
					bookData.baseXlsStorage.sharedString.cellCount  = xlsStorageRecord.sharedStringRecord.cellCount;
					// The counters are applied after the blocks are replayed, overwriting any
					// values BlockAreaCopy may have set.
					bookData.baseXlsStorage.sharedString.stringCount= xlsStorageRecord.sharedStringRecord.stringCount;
					bookData.baseXlsStorage.sharedString.stringNo   = xlsStorageRecord.sharedStringRecord.stringNo;
					bookData.baseXlsStorage.sharedString.orgStringCount = xlsStorageRecord.sharedStringRecord.orgStringCount;
					// An existing blockBuffer is reused. The copy length is always the saved
					// buffer's length.
					if (bookData.baseXlsStorage.sharedString.blockBuffer == null) {
						bookData.baseXlsStorage.sharedString.blockBuffer = new byte[xlsStorageRecord.sharedStringRecord.blockBuffer.Length];
					}
					System.Array.Copy(xlsStorageRecord.sharedStringRecord.blockBuffer, bookData.baseXlsStorage.sharedString.blockBuffer, xlsStorageRecord.sharedStringRecord.blockBuffer.Length);
					bookData.baseXlsStorage.sharedString.blockPos   = xlsStorageRecord.sharedStringRecord.blockPos;
					bookData.baseXlsStorage.sharedString.sstBucketSize = xlsStorageRecord.sharedStringRecord.sstBucketSize;
					bookData.baseXlsStorage.sharedString.absPos     = xlsStorageRecord.sharedStringRecord.absPos;
					bookData.baseXlsStorage.sharedString.isHeader   = xlsStorageRecord.sharedStringRecord.isHeader;
					bookData.baseXlsStorage.sharedString.isMemorySharedStringChange
						= xlsStorageRecord.sharedStringRecord.isMemorySharedStringChange;
					}
					break;
				case SerializeRecordId.XlsStorage_memorySharedString:
					// memorySharedStrings is restored straight into the SharedString, so this
					// record must also come after the XlsStorage record, whose restore replaces
					// SharedString.
					Restore(rec, rec.hdr.id, ref bookData.baseXlsStorage.sharedString.memorySharedStrings, false);
					break;

				//シートデータ以外
				case SerializeRecordId.XlsBookData_init:
					// Book-level lists map one id to one field. The trailing false matches the
					// flag every book-level list was saved with.
					Restore(rec, rec.hdr.id, ref bookData.init, false);
					break;
				case SerializeRecordId.XlsBookData_font:
					Restore(rec, rec.hdr.id, ref bookData.font, false);
					break;
				case SerializeRecordId.XlsBookData_fmt:
					Restore(rec, rec.hdr.id, ref bookData.fmt, false);
					break;
				case SerializeRecordId.XlsBookData_xf:
					Restore(rec, rec.hdr.id, ref bookData.xf, false);
					break;
				case SerializeRecordId.XlsBookData_xfu:
					Restore(rec, rec.hdr.id, ref bookData.xfu, false);
					break;
				case SerializeRecordId.XlsBookData_style:
					Restore(rec, rec.hdr.id, ref bookData.style, false);
					break;
				case SerializeRecordId.XlsBookData_palette:
					Restore(rec, rec.hdr.id, ref bookData.palette, false);
					break;
				case SerializeRecordId.XlsBookData_sheet:
					Restore(rec, rec.hdr.id, ref bookData.sheet, false);
					break;
				case SerializeRecordId.XlsBookData_name:
					Restore(rec, rec.hdr.id, ref bookData.name, false);
					break;
				case SerializeRecordId.XlsBookData_image97:
					Restore(rec, rec.hdr.id, ref bookData.image97, false);
					break;
				case SerializeRecordId.XlsBookData_sharedString:
					Restore(rec, rec.hdr.id, ref bookData.sharedString, false);
					break;
				case SerializeRecordId.XlsBookData_frts:
					Restore(rec, rec.hdr.id, ref bookData.frts, false);
					break;
				case SerializeRecordId.XlsBookData_end:
					Restore(rec, rec.hdr.id, ref bookData.end, false);
					break;
				case SerializeRecordId.XlsBookData_extsst:
					Restore(rec, rec.hdr.id, ref bookData.extsst, false);
					break;
				case SerializeRecordId.XlsBookData_useselfs:
					Restore(rec, rec.hdr.id, ref bookData.useselfs, false);
					break;
				case SerializeRecordId.XlsBookData_country:
					Restore(rec, rec.hdr.id, ref bookData.country, false);
					break;
				case SerializeRecordId.XlsBookData_nameEx:
					Restore(rec, rec.hdr.id, ref bookData.nameEx, false);
					break;
				case SerializeRecordId.XlsBookData_nameXTI:
					Restore(rec, rec.hdr.id, ref bookData.nameXTI, false);
					break;
				case SerializeRecordId.XlsBookData_nameWork:
					Restore(rec, rec.hdr.id, ref bookData.nameWork, false);
					break;
				case SerializeRecordId.XlsBookData_defaultFontName:
					// A font name is accepted only when hdr.len is from 1 to 63. Otherwise the
					// previous defaultFontName stays.
					if (rec.hdr.len >= 1 && rec.hdr.len < 64) {
						bookData.defaultFontName = Encoding.Unicode.GetString(rec.data);
					}
					break;

				//ここからシートデータ
				case SerializeRecordId.XlsSheetData:{
					// Starts a new current sheet linked back to this book. Every per-sheet case
					// below writes into it until the next XlsSheetData record.
					newSheetData = new XlsSheetData();
					newSheetData.xlsBookData = bookData;
					Restore_SheetDataRecord(ref newSheetData, rec);
					// ext holds the sheet index written at backup. Inserting into an empty list in
					// order 0, 1, 2 rebuilds the sheets in their saved order.
					bookData.xlsSheetData.Insert(rec.hdr.ext, newSheetData);
					break;
					}
				case SerializeRecordId.XlsSheetData_init:
					// Per-sheet lists are restored into newSheetData, the sheet created by the
					// latest XlsSheetData record.
					Restore(rec, rec.hdr.id, ref newSheetData.init, false);
					break;
				case SerializeRecordId.XlsSheetData_init2:
					Restore(rec, rec.hdr.id, ref newSheetData.init2, false);
					break;
				case SerializeRecordId.XlsSheetData_colWidth:
					Restore(rec, rec.hdr.id, ref newSheetData.colWidth, false);
					break;
				case SerializeRecordId.XlsSheetData_rowHeight:
					Restore(rec, rec.hdr.id, ref newSheetData.rowHeight);
					break;
				case SerializeRecordId.XlsSheetData_data:
					Restore(rec, rec.hdr.id, ref newSheetData.data);
					break;
				case SerializeRecordId.XlsSheetData_mergeCell:
					Restore(rec, rec.hdr.id, ref newSheetData.mergeCell, false);
					break;
				case SerializeRecordId.XlsSheetData_pageBreakV:
					Restore(rec, rec.hdr.id, ref newSheetData.pageBreakV, false);
					break;
				case SerializeRecordId.XlsSheetData_pageBreakH:
					Restore(rec, rec.hdr.id, ref newSheetData.pageBreakH, false);
					break;
				case SerializeRecordId.XlsSheetData_row1:
					Restore(rec, rec.hdr.id, ref newSheetData.row1, false);
					break;
				case SerializeRecordId.XlsSheetData_row2:
					Restore(rec, rec.hdr.id, ref newSheetData.row2, false);
					break;
				case SerializeRecordId.XlsSheetData_chart:
					Restore(rec, rec.hdr.id, ref newSheetData.chart, false);
					break;
				case SerializeRecordId.XlsSheetData_comment:
					Restore(rec, rec.hdr.id, ref newSheetData.comment, false);
					break;
				case SerializeRecordId.XlsSheetData_sort:
					Restore(rec, rec.hdr.id, ref newSheetData.sort, false);
					break;
				case SerializeRecordId.XlsSheetData_end:
					Restore(rec, rec.hdr.id, ref newSheetData.end, false);
					break;
				case SerializeRecordId.XlsSheetData_dv:
					Restore(rec, rec.hdr.id, ref newSheetData.dv, false);
					break;
				case SerializeRecordId.XlsSheetData_printerEnv3c:
					Restore(rec, rec.hdr.id, ref newSheetData.printerEnv3c, false);
					break;
				case SerializeRecordId.XlsSheetData_codeName:
					// Byte fields come back through the overload taking a length, given -1 here,
					// unlike the fixed-size records, which pass 2650, 8820 or 238.
					Restore(rec, rec.hdr.id, -1, ref newSheetData.codeName);
					break;
				case SerializeRecordId.XlsSheetData_header:
					Restore(rec, rec.hdr.id, -1, ref newSheetData.header);
					break;
				case SerializeRecordId.XlsSheetData_footer:
					Restore(rec, rec.hdr.id, -1, ref newSheetData.footer);
					break;
				case SerializeRecordId.XlsSheetData_printerEnv:
					Restore(rec, rec.hdr.id, -1, ref newSheetData.printerEnv);
					break;
				case SerializeRecordId.XlsSheetData_selectCell:
					Restore(rec, rec.hdr.id, -1, ref newSheetData.selectCell);
					break;
				case SerializeRecordId.XlsSheetData_refSheets:
					byteBuffer    = null;
					Restore(rec, rec.hdr.id, -1, ref byteBuffer);
					// A null result leaves refSheets unchanged. Otherwise the bytes are decoded as
					// UTF-16, the inverse of the string stored at backup.
					if (byteBuffer != null) {
						newSheetData.refSheets = Encoding.Unicode.GetString(byteBuffer);
					}
					break;
				case SerializeRecordId.XlsSheetData_sheetName:
					byteBuffer = null;
					Restore(rec, rec.hdr.id, -1, ref byteBuffer);
					// A new BiffString is always created and filled from the stored bytes,
					// reversing BiffString.GetBytes at backup.
					newSheetData.sheetName = new BiffString();
					newSheetData.sheetName.SetBytes(byteBuffer);
					break;
				case SerializeRecordId.XlsSheetData_refSheetTable:
					string[] tmp = null;
					Restore(rec, rec.hdr.id, ref tmp);
					// The saved array is wrapped in a new List<string>, replacing the sheet's
					// previous list.
					newSheetData.refSheetTable = new System.Collections.Generic.List<string>(tmp);
					break;
				case SerializeRecordId.XlsSheetData_xlsVarName:
					Restore(rec, rec.hdr.id, ref newSheetData.xlsVarName);
					break;
				case SerializeRecordId.XlsSheetData_textBoxVarName:
					Restore(rec, rec.hdr.id, ref newSheetData.textBoxVarName);
					break;
				case SerializeRecordId.XlsSheetData_pageRowBreak:
					Restore(rec, rec.hdr.id, ref newSheetData.pageRowBreak);
					break;
				case SerializeRecordId.XlsSheetData_pageColBreak:
					Restore(rec, rec.hdr.id, ref newSheetData.pageColBreak);
					break;

				default:
					break;
				}//div of switch
			}

			//　シート名カウンタの復元
			bookData.sheetNameCounter = bookData.baseXlsStorage.sheetCount;
			// sheetNameCounter has just been taken from the restored storage sheetCount, not from
			// the number of sheets inserted.
			return 0;			
		}

		//********************************************************
		// BookDataRecordを帳票ブックデータへ復元
		//********************************************************
		private void Restore_BookDataRecord(ref XlsBookData bookData, SerializeRecord rec) 
		{
			// Reads the fixed 2650-byte payload written by Backup_BookDataRecord and parses it
			// through the BookDataRecord constructor.
			byte[] buffer = new byte[2650];
			Restore(rec, rec.hdr.id, 2650, ref buffer);
			BookDataRecord       bookDataRecord = new BookDataRecord(buffer);

			bookData.isNormalEnd      = bookDataRecord.isNormalEnd;
			bookData.isReadMode       = bookDataRecord.isReadMode;
			bookData.maxSheet         = bookDataRecord.maxSheet;
			bookData.baseFmtNo        = bookDataRecord.baseFmtNo;
			bookData.currentSheetNo   = bookDataRecord.currentSheetNo;
			// externSheet is copied into the book's existing array rather than replaced, so that
			// array must already be at least as long as the saved one.
			System.Array.Copy(bookDataRecord.externSheet, bookData.externSheet, bookDataRecord.externSheet.Length);
			bookData.xtiCount         = bookDataRecord.xtiCount;
			bookData.defaultFontPoint = bookDataRecord.defaultFontPoint;
			bookData.colOffset        = bookDataRecord.colOffset;
			bookData.colOffset2       = bookDataRecord.colOffset2;
			bookData.rowOffset        = bookDataRecord.rowOffset;
			bookData.selectSheetNo    = bookDataRecord.selectSheetNo;
			bookData.macro            = bookDataRecord.macro;
			bookData.colSheetNo       = bookDataRecord.colSheetNo;
			bookData.colSheetNo2      = bookDataRecord.colSheetNo2;
			bookData.rowSheetNo       = bookDataRecord.rowSheetNo;
			bookData.groupSheetNo     = bookDataRecord.groupSheetNo;
			bookData.version          = bookDataRecord.version;
			bookData.rowHeight        = bookDataRecord.rowHeight;
			bookData.posCount         = bookDataRecord.posCount;
			bookData.rowCount         = bookDataRecord.rowCount;
			bookData.rowMax           = bookDataRecord.rowMax;
			bookData.isProtect        = bookDataRecord.isProtect;

			// オーバーレイ情報復帰
			bookData.overlayInfo                  = new OverlayInfo();
			// overlayInfo is always rebuilt, even if it was null at backup, in which case it
			// receives the record's default values.
			bookData.overlayInfo.fileName         = bookDataRecord.overlayInfo.fileName;
			bookData.overlayInfo.templateFileName = bookDataRecord.overlayInfo.templateFileName;
			bookData.overlayInfo.isOverWrite      = bookDataRecord.overlayInfo.isOverWrite;

			bookData.isContinue       = bookDataRecord.isContinue;
			bookData.isOverWrite      = bookDataRecord.isOverWrite;
			bookData.isOverlay        = bookDataRecord.isOverlay;
			bookData.defaultColWidth  = bookDataRecord.defaultColWidth;
		}

		//********************************************************
		// XlsStorageRecordを帳票ブックデータへ復元
		// 復元内容		: XlsBookData.baseXlsStorage内情報
		//                (共有文字列情報はxlsStorageRecordに保持)
		//********************************************************
		private void Restore_XlsStorageRecord(ref XlsBookData bookData, SerializeRecord rec , ref XlsStorageRecord xlsStorageRecord) 
		{
			// Mirrors Backup_XlsStorageRecord: it reads 8820 bytes and hands the parsed record
			// back through the ref parameter for the shared-string case.
			byte[] buffer = new byte[8820];
			Restore(rec, rec.hdr.id, 8820, ref buffer);
			xlsStorageRecord = new XlsStorageRecord();
			// エンコード情報復帰
            xlsStorageRecord.sysXf = bookData.baseXlsStorage.sysXf;
            // sysXf and xfno are copied from the fresh storage into the record before SetBytes
            // parses it. They are not written back to the storage afterwards.
            xlsStorageRecord.xfno  = bookData.baseXlsStorage.xfno;
			// バイト列からバイナリとして書式解釈
			xlsStorageRecord.SetBytes(buffer, 0);

			//通常使用情報
			bookData.baseXlsStorage.excelVersion  = xlsStorageRecord.excelVersion;  //excelVersion復帰
			// sheetCount later becomes the book's sheetNameCounter at the end of RestoreBookData.
			bookData.baseXlsStorage.sheetCount    = xlsStorageRecord.sheetCount;    //sheetCount 復帰

			bookData.baseXlsStorage.isCompressionMode = xlsStorageRecord.isCompressionMode;     // 圧縮モード(初期値：false) 復帰
			bookData.baseXlsStorage.isLinkFilesMode   = xlsStorageRecord.isLinkFilesMode;       // リンク帳票モード(初期値：false) 復帰
			// The version is restored only if the backup flagged it present. Otherwise the new
			// storage keeps its own version value.
			if( xlsStorageRecord.versionIsvalid && xlsStorageRecord.version != null ){
				bookData.baseXlsStorage.version = new byte[xlsStorageRecord.version.Length];
				// Excelバージョン情報復帰 
				System.Array.Copy(xlsStorageRecord.version , bookData.baseXlsStorage.version , xlsStorageRecord.version.Length);
			}
			bookData.baseXlsStorage.isBlank		  = xlsStorageRecord.isBlank;		// ファイルが未保存か復帰

			// 取出し用
			bookData.baseXlsStorage.readLength    = xlsStorageRecord.readLength;    //readLength 復帰
			// The read position and sheet are restored so that reading can continue from where it
			// stood at backup.
			bookData.baseXlsStorage.readOffset    = xlsStorageRecord.readOffset;    //readOffset 復帰
			bookData.baseXlsStorage.readSheetNo   = xlsStorageRecord.readSheetNo;   //readSheetNo 復帰
			bookData.baseXlsStorage.X             = xlsStorageRecord.X;             //X 復帰
			// Set before the new empty SharedString is created below. The later
			// XlsStorage_sharedString and memorySharedString records fill that SharedString.
			bookData.baseXlsStorage.Y             = xlsStorageRecord.Y;             //Y 復帰
			// 共有文字列領域を新規作成
			bookData.baseXlsStorage.sharedString  = new SharedString();
		}


		//********************************************************
		// SheetListRecordを記帳票ブックデータへ復元
		//********************************************************
		private void Restore_SheetListRecord(ref XlsBookData bookData, SerializeRecord rec) 
		{
			// The count comes from the payload size. For example, hdr.len 228 gives 3 slots read
			// at offsets 0, 76 and 152.
			int 
				sheetCount   = rec.hdr.len / 76;										// XLBOUNDSHEETの数
			// Nodes are appended after the storage's current head. When the head is null, the
			// first new node becomes the head.
			XLBOUNDSHEET 
				lastPosition = bookData.baseXlsStorage.sheetList;						// 最新位置保持用

			//---------------------------------	
			// コピー
			//---------------------------------	
			for (int sheetNo = 0, posi  = 0; sheetNo < sheetCount; sheetNo++, posi += 76) {
				XLBOUNDSHEET      XlBoundSheet = new XLBOUNDSHEET();
				// Each slot is parsed from its own 76-byte offset in the payload.
				SheetListRecord   sheetRecord  = new SheetListRecord(rec.data, posi);
				//XLBoundSheetデータの作成
				if (bookData.baseXlsStorage.sheetList == null) {
					//シートリストの先頭登録
					bookData.baseXlsStorage.sheetList = XlBoundSheet;
				}
				XlBoundSheet.lbPlyPos	= sheetRecord.lbPlyPos;				// シート名データの開始位置
				XlBoundSheet.grbit		= sheetRecord.grbit;				// シート種別
				XlBoundSheet.len		= sheetRecord.len;					// シート名長
				XlBoundSheet.isValidData= sheetRecord.isValidData;			// データ書込みフラグ
				XlBoundSheet.offsetPos	= sheetRecord.offsetPos;			// 書込み位置
				// The slot's whole sheetName buffer is decoded as UTF-16, whereas backup wrote
				// only len*2 bytes into it.
				XlBoundSheet.sheetName 	= Encoding.Unicode.GetString(sheetRecord.sheetName); // シート名
				XlBoundSheet.next		= null;
				if (lastPosition != null) {
					lastPosition.next   = XlBoundSheet;						// 最新位置要素の拡張
				} else {
					//シートリストの先頭登録
					bookData.baseXlsStorage.sheetList = XlBoundSheet;
				}
				// Advances the tail so the next slot links after this node, keeping the saved
				// sheet order.
				lastPosition = XlBoundSheet;
			}
		}

		//********************************************************
		// SheetDataRecordを記帳票ブックデータへ復元
		//********************************************************
		private void Restore_SheetDataRecord(ref XlsSheetData sheetData, SerializeRecord rec) 
		{
			// Reads the 238-byte payload written by Backup_SheetDataRecord.
			byte[] buffer = new byte[238];
			Restore(rec, rec.hdr.id, 238, ref buffer);
			SheetDataRecord      sheetDataRecord = new SheetDataRecord();
			// 処理簡易化のためにバイナリ解釈前に復元
			sheetDataRecord.MERGECELL   = sheetData.MERGECELL; 		
			sheetDataRecord.WINDOW2     = sheetData.WINDOW2;      
			sheetDataRecord.SETUP       = sheetData.SETUP;        
			sheetDataRecord.SETUP2      = sheetData.SETUP2;       
			sheetDataRecord.WINDOW      = sheetData.WINDOW;       
			sheetDataRecord.GCW         = sheetData.GCW;          
			sheetDataRecord.MARGIN      = sheetData.MARGIN;       
			sheetDataRecord.WSBOOL      = sheetData.WSBOOL;       
			sheetDataRecord.INDEX		= sheetData.INDEX;		
			sheetDataRecord.DEFAULTROWHEIGHT = sheetData.DEFAULTROWHEIGHT;
			sheetDataRecord.DEFCOLWIDTH      = sheetData.DEFCOLWIDTH;
			sheetDataRecord.SCL              = sheetData.SCL;
			sheetDataRecord.GUTS             = sheetData.GUTS;
			// バイナリ解釈
			sheetDataRecord.SetBytes(buffer, 0);

			// レコード種別ごとにシートデータへの反映を実施
			sheetData.sPoint.value     = sheetDataRecord.sPoint.value;   //sPoint復帰
			// Only the position, size, grid, state and print fields parsed from the payload are
			// applied to the sheet.
			sheetData.ePoint.value     = sheetDataRecord.ePoint.value;   //ePoint復帰
			sheetData.currentX         = sheetDataRecord.currentX;       //currentX 復帰
			sheetData.currentY         = sheetDataRecord.currentY;       //currentY 復帰
			sheetData.sx               = sheetDataRecord.sx;             //sx 復帰
			sheetData.ex               = sheetDataRecord.ex;             //ex 復帰
			sheetData.dataSize         = sheetDataRecord.dataSize;       //dataSize 復帰
			sheetData.rowCount         = sheetDataRecord.rowCount;       //rowCount 復帰
			sheetData.blockCount       = sheetDataRecord.blockCount;     //blockCount 復帰
			sheetData.isDispGrid       = sheetDataRecord.isDispGrid;     //isDispGrid 復帰
			sheetData.standWidth       = sheetDataRecord.standWidth;     //standWidth 復帰
			sheetData.sheetState       = sheetDataRecord.sheetState;     //sheetState 復帰
			sheetData.isFit            = sheetDataRecord.isFit;          //レイアウト次第(縮小)印刷の有無復帰
			sheetData.printGridLines   = sheetDataRecord.printGridLines; //シート印刷時の枠線の有無復帰
			sheetData.printHeadNo      = sheetDataRecord.printHeadNo;    //見出し印刷の有無復帰
			sheetData.printHCenter     = sheetDataRecord.printHCenter;   //水平垂直方向の中央印刷時の水平方向モード復帰
			sheetData.printVCenter     = sheetDataRecord.printVCenter;   //水平垂直方向の中央印刷時の垂直方向モード復帰
			sheetData.isTabSelected    = sheetDataRecord.isTabSelected;  //タブの切替え状態復帰
		}
	}
}
