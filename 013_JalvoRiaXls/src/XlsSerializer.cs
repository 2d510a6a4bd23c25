/*
 * Saves a report book held in XlsBookData and its XlsStorage, and manages the storage's file link.
 * BackupBookData clears the inherited record table with Release, then appends records in a fixed
 * order: file name, the fixed-size book and storage records, the sheet list, both shared-string
 * lists, the book-level lists, then for each sheet a SheetDataRecord followed by that sheet's
 * lists and byte fields, tagged with the sheet number in the ext slot. The restore half of this
 * partial class reads the table back in that stored order, so a new record needs a matching case
 * there and must sit where its dependencies allow. Separately, MemoryBackupBookData keeps one deep
 * copy in the xlsBookData field for MemoryRestoreBookData.
 */
using System;
using System.Drawing.Drawing2D;
using System.Text;
using JalvoRia.VBReport8;
using JalvoRia.VBReport8.Function;
using JalvoRia.VBReport8.Data;

namespace JalvoRia.Xls
{
	//********************************************************
	// XlsSerializerクラス
	// Serializerクラスを継承し、
	// 帳票ブックデータの退避復元処理が含まれる 
	//********************************************************
	internal partial class XlsSerializer : Serializer{
		#region フィールド
		/// <summary>
		/// Single in-memory snapshot slot: each MemoryBackupBookData disposes and replaces it, and
		/// MemoryRestoreBookData copies out of it, so only the latest snapshot can be restored.
		/// </summary>
		private XlsBookData        xlsBookData;							// メモリ保持のためのデータ
		#endregion

		//********************************************************
		// コンストラクタ
		//********************************************************
		public XlsSerializer() 
		{
		}

		#region リセット
		//--------------------------------------
		// 保持している領域を破棄
		//--------------------------------------
		internal int DestroyBookData( ref XlsBookData bookData ){
			// Returns -2 for a missing book. Otherwise the storage is disposed, the caller's
			// variable is cleared and 0 is returned.
			if( bookData == null ){
				return -2;
			}

			// データ破棄
			bookData.baseXlsStorage.Dispose();

			// Because bookData is passed by ref, this nulls the caller's own variable, not just a
			// local copy.
			bookData = null;
			return 0;
		}
		#endregion

		#region ファイル切替え
		//********************************************************
		// リンクファイル切替
		//********************************************************
		internal int LinkCloseFile(XlsBookData bookData ){
			// Passing null makes the two-argument overload fall back to the book's own fileName.
			return LinkCloseFile( bookData , null );
        }
		internal int LinkCloseFile(XlsBookData bookData , string fileName) 
		{
			if( bookData == null ){
				return -2;
			}

			// A null or empty name reopens the file the book already records, so
			// LinkCloseFile(book, "") behaves like LinkCloseFile(book).
			if( string.IsNullOrEmpty(fileName) ){
				fileName = bookData.fileName;
			}

			//	ファイル再オープン
			if( !bookData.baseXlsStorage.ReOpen(fileName) ){
				// Callers can tell the failures apart by the return value: -2 means no book, -3
				// means ReOpen reported failure, and 0 means the storage was reopened.
				return -3;
			}
			return 0;
		}
		#endregion

		#region メモリ内上書き(メモリI/O)
		//********************************************************
		// メモリ内に帳票ブックデータ完全バックアップ
		//   ・引数として帳票ブックデータを渡すことで、その内容を丸ごと上書きする
		// 　・バックアップ済みのデータがあれば破棄する
		//********************************************************
		internal void MemoryBackupBookData(XlsBookData bookData) 
		{
			//すでに退避データがあれば破棄
			if (xlsBookData != null) {
				// The previous snapshot is disposed before a new one is allocated, so at most one
				// copy is held at a time.
				xlsBookData.Dispose();
			}
			// 帳票ブックデータデータ退避のための領域確保
			xlsBookData		= new XlsBookData();
			// 帳票ブックデータデータのメモリデータコピー
			bookData.CopyTo(ref xlsBookData);
		}
		//********************************************************
		// ファイルに帳票ブックデータ完全バックアップ
		//********************************************************
		internal void BackupBookData(XlsBookData bookData) 
		{
			//初期化
			Release();

			//　引数チェック
			if( bookData == null ){
				// Release has already run, so a null book leaves an empty record table rather than
				// the previous backup.
				return;
			}
			//--------------------------------------------------------
			// Excelブックレベルのデータを退避
			//--------------------------------------------------------
			Backup((short)SerializeRecordId.XlsBookData_fileName , (short)-1 , bookData.fileName , (short)-1);
			// The file name and the fixed 2650-byte BookDataRecord carry the book's scalar state.
			// On restore they depend on no other record.
			Backup_BookDataRecord(bookData );

			//--------------------------------------------------------
			// ストレージ情報を退避
			//--------------------------------------------------------
			Backup_XlsStorageRecord( bookData.baseXlsStorage );
			// Written after Backup_XlsStorageRecord. On restore the storage record replaces
			// SharedString with a new empty one and keeps the saved counters, so both
			// shared-string records below must stay after it.
			Backup_SheetListRecord( bookData.baseXlsStorage );

			//**************************************************
			// XlsStorage内共有文字列領域（sharedString / memorySharedStrings）の退避
			//  書込み済み内容はsharedStringにのみ記録されている.
			//  それ以外はmemorySharedStrings内に記録されている
			//**************************************************
			//書込み済み内容を退避
			Backup((short)SerializeRecordId.XlsStorage_sharedString , (short)-1 , bookData.baseXlsStorage.sharedString.sharedStrings , false );
			//取出し準備中の内容を退避
			Backup((short)SerializeRecordId.XlsStorage_memorySharedString , (short)-1 , bookData.baseXlsStorage.sharedString.memorySharedStrings , false );

			//**************************************************
			// XlsBookData内情報の退避
			//**************************************************
			Backup((short)SerializeRecordId.XlsBookData_init , (short)-1 , bookData.init, false );
			// Each book-level list is stored with sheet number -1 and flag false. Restore matches
			// purely on the record id, so adding a list here needs a matching case in
			// RestoreBookData.
			Backup((short)SerializeRecordId.XlsBookData_font , (short)-1 , bookData.font, false );
			Backup((short)SerializeRecordId.XlsBookData_fmt , (short)-1 , bookData.fmt, false );
			Backup((short)SerializeRecordId.XlsBookData_xf , (short)-1 , bookData.xf, false );
			Backup((short)SerializeRecordId.XlsBookData_xfu , (short)-1 , bookData.xfu, false );
			Backup((short)SerializeRecordId.XlsBookData_style , (short)-1 , bookData.style , false );
			Backup((short)SerializeRecordId.XlsBookData_palette , (short)-1 , bookData.palette , false );
			Backup((short)SerializeRecordId.XlsBookData_sheet , (short)-1 , bookData.sheet , false );
			Backup((short)SerializeRecordId.XlsBookData_name , (short)-1 , bookData.name , false );
			Backup((short)SerializeRecordId.XlsBookData_image97 , (short)-1 , bookData.image97, false );
			Backup((short)SerializeRecordId.XlsBookData_sharedString , (short)-1 , bookData.sharedString , false );
			Backup((short)SerializeRecordId.XlsBookData_frts , (short)-1 , bookData.frts , false );
			Backup((short)SerializeRecordId.XlsBookData_end , (short)-1 , bookData.end , false );
			Backup((short)SerializeRecordId.XlsBookData_extsst , (short)-1 , bookData.extsst , false );
			Backup((short)SerializeRecordId.XlsBookData_useselfs , (short)-1 , bookData.useselfs , false );
			Backup((short)SerializeRecordId.XlsBookData_country , (short)-1 , bookData.country , false );

			// The name-related lists are stored the same way as the lists above and are restored
			// by id into the same fields.
			Backup((short)SerializeRecordId.XlsBookData_nameEx , (short)-1 , bookData.nameEx , false );
			Backup((short)SerializeRecordId.XlsBookData_nameXTI , (short)-1 , bookData.nameXTI , false );
			Backup((short)SerializeRecordId.XlsBookData_nameWork , (short)-1 , bookData.nameWork , false );
            // defaultFontName is stored as a string record. Restore accepts it only when its
            // stored hdr.len is from 1 to 63.
            Backup((short)SerializeRecordId.XlsBookData_defaultFontName, (short)-1, bookData.defaultFontName, (short)-1);

			//---------------------------------------------------------------------
			//各シートシートごとにExcelシートレベルのデータを退避
			//---------------------------------------------------------------------
			for (int i = 0, cnt = bookData.maxSheet; i < cnt; i++) {
				// Sheets are saved in index order 0 to maxSheet-1, so maxSheet must not exceed the
				// entries in xlsSheetData. The index becomes each record's ext value, which
				// restore uses as the insert position; for example, three sheets give ext 0, 1 and
				// 2.
				BackupSheetData(bookData.xlsSheetData[i] , i );
			}
		}
		#endregion

		#region メモリ内復元(メモリI/O)
		//********************************************************
		// メモリ内から帳票ブックデータへ復元
		//********************************************************
		internal int MemoryRestoreBookData(ref XlsBookData bookData) 
		{
			//退避データがなければ異常終了
			if (xlsBookData == null) {
				return -1;
			}
			if (bookData == null) {
				bookData          = new XlsBookData();
			}
			xlsBookData.CopyTo(ref bookData);
			return 0;
		}
		#endregion

		#region シートデータ退避
		//********************************************************
		// シートごとのデータを退避
		//********************************************************
		private void BackupSheetData(XlsSheetData xlsSheetData, int sheetNo) 
		{
			// SheetDataRecord must be first. On restore it creates the XlsSheetData object that
			// every following per-sheet record is written into, until the next sheet's
			// SheetDataRecord.
			Backup_SheetDataRecord( xlsSheetData , sheetNo );
			Backup((short)SerializeRecordId.XlsSheetData_init , (short)sheetNo , xlsSheetData.init , false );
			Backup((short)SerializeRecordId.XlsSheetData_init2 , (short)sheetNo , xlsSheetData.init2 , false );
			Backup((short)SerializeRecordId.XlsSheetData_colWidth , (short)sheetNo , xlsSheetData.colWidth , true );
			Backup((short)SerializeRecordId.XlsSheetData_rowHeight , (short)sheetNo , xlsSheetData.rowHeight );
			Backup((short)SerializeRecordId.XlsSheetData_data , (short)sheetNo , (XlsList)xlsSheetData.data , true );
			Backup((short)SerializeRecordId.XlsSheetData_mergeCell , (short)sheetNo , xlsSheetData.mergeCell , false );
			Backup((short)SerializeRecordId.XlsSheetData_pageBreakV , (short)sheetNo , xlsSheetData.pageBreakV , false );
			Backup((short)SerializeRecordId.XlsSheetData_pageBreakH , (short)sheetNo , xlsSheetData.pageBreakH , false );
			Backup((short)SerializeRecordId.XlsSheetData_row1 , (short)sheetNo , xlsSheetData.row1 , false );
			Backup((short)SerializeRecordId.XlsSheetData_row2 , (short)sheetNo , xlsSheetData.row2 , false );
			Backup((short)SerializeRecordId.XlsSheetData_chart , (short)sheetNo , xlsSheetData.chart , true );
			Backup((short)SerializeRecordId.XlsSheetData_comment , (short)sheetNo , xlsSheetData.comment , true );
			Backup((short)SerializeRecordId.XlsSheetData_sort , (short)sheetNo , xlsSheetData.sort , false );
			Backup((short)SerializeRecordId.XlsSheetData_end , (short)sheetNo , xlsSheetData.end , false );
			Backup((short)SerializeRecordId.XlsSheetData_dv , (short)sheetNo , xlsSheetData.dv , false );
			Backup((short)SerializeRecordId.XlsSheetData_printerEnv3c , (short)sheetNo , xlsSheetData.printerEnv3c , false );
			// Nullable byte arrays are passed with an explicit length of 0 when null instead of
			// being dereferenced. The same pattern is used for codeName, header, footer and
			// selectCell below.
			Backup((short)SerializeRecordId.XlsSheetData_printerEnv , (short)sheetNo , xlsSheetData.printerEnv != null ? xlsSheetData.printerEnv.Length : 0 , xlsSheetData.printerEnv , (short)-1 );
			Backup((short)SerializeRecordId.XlsSheetData_pageRowBreak , (short)sheetNo , xlsSheetData.pageRowBreak );
			Backup((short)SerializeRecordId.XlsSheetData_pageColBreak , (short)sheetNo , xlsSheetData.pageColBreak );
			Backup((short)SerializeRecordId.XlsSheetData_xlsVarName , (short)sheetNo , xlsSheetData.xlsVarName );
			// The string list is flattened with ToArray. Restore rebuilds a new List<string> from
			// the saved array.
			Backup((short)SerializeRecordId.XlsSheetData_refSheetTable , (short)sheetNo , xlsSheetData.refSheetTable.ToArray() );
			Backup((short)SerializeRecordId.XlsSheetData_textBoxVarName , (short)sheetNo , xlsSheetData.textBoxVarName );
			Backup((short)SerializeRecordId.XlsSheetData_codeName , (short)sheetNo , xlsSheetData.codeName != null ? xlsSheetData.codeName.Length : 0 , xlsSheetData.codeName , (short)-1 );
			Backup((short)SerializeRecordId.XlsSheetData_header , (short)sheetNo , xlsSheetData.header != null ? xlsSheetData.header.Length : 0 , xlsSheetData.header , (short)-1 );
			Backup((short)SerializeRecordId.XlsSheetData_footer , (short)sheetNo , xlsSheetData.footer != null ? xlsSheetData.footer.Length : 0 , xlsSheetData.footer , (short)-1 );
			Backup((short)SerializeRecordId.XlsSheetData_selectCell , (short)sheetNo , xlsSheetData.selectCell != null ? xlsSheetData.selectCell.Length : 0 , xlsSheetData.selectCell , (short)-1 );
			// refSheets goes in as a string. Restore decodes it back as UTF-16 only when the bytes
			// come back non-null.
			Backup((short)SerializeRecordId.XlsSheetData_refSheets , (short)sheetNo , xlsSheetData.refSheets , (short)-1 );
			// sheetName is a BiffString, stored in its GetBytes form. Restore creates a new
			// BiffString and feeds these bytes to SetBytes.
			byte[] sheetNameBytes = xlsSheetData.sheetName.GetBytes();
			Backup((short)SerializeRecordId.XlsSheetData_sheetName , (short)sheetNo , sheetNameBytes.Length , sheetNameBytes , (short)-1 );
		}
		#endregion

		#region レコード退避
		//********************************************************
		// 帳票ブックデータをBookDataRecordとして退避
		//********************************************************
		private int Backup_BookDataRecord(XlsBookData bookData) 
		{
			// Copies the scalar book state into a fixed 2650-byte BookDataRecord. The same size is
			// hard-coded in Restore_BookDataRecord, so both constants must change together if the
			// layout changes.
			BookDataRecord       bookDataRecord = new BookDataRecord();
			bookDataRecord.isNormalEnd      = bookData.isNormalEnd;
			bookDataRecord.isReadMode       = bookData.isReadMode;
			bookDataRecord.maxSheet         = bookData.maxSheet;
			bookDataRecord.baseFmtNo        = bookData.baseFmtNo;
			bookDataRecord.currentSheetNo   = bookData.currentSheetNo;
			bookDataRecord.externSheet      = bookData.externSheet;
			bookDataRecord.xtiCount         = bookData.xtiCount;
			bookDataRecord.defaultFontPoint = bookData.defaultFontPoint;
			bookDataRecord.colOffset        = bookData.colOffset;
			bookDataRecord.colOffset2       = bookData.colOffset2;
			bookDataRecord.rowOffset        = bookData.rowOffset;
			bookDataRecord.selectSheetNo    = bookData.selectSheetNo;
			bookDataRecord.macro            = bookData.macro;
			bookDataRecord.colSheetNo       = bookData.colSheetNo;
			bookDataRecord.colSheetNo2      = bookData.colSheetNo2;
			bookDataRecord.rowSheetNo       = bookData.rowSheetNo;
			bookDataRecord.groupSheetNo     = bookData.groupSheetNo;
			bookDataRecord.version          = bookData.version;
			bookDataRecord.rowHeight        = bookData.rowHeight;
			bookDataRecord.posCount         = bookData.posCount;
			bookDataRecord.rowCount         = bookData.rowCount;
			bookDataRecord.rowMax           = bookData.rowMax;
			bookDataRecord.isProtect        = bookData.isProtect;
			bookDataRecord.isOverlay        = bookData.isOverlay;
			// オーバーレイ情報退避
			if (bookData.overlayInfo != null) {
				// Overlay fields are copied only when overlayInfo exists. Otherwise the record
				// keeps its defaults, and restore always builds a new OverlayInfo from whatever
				// the record holds.
				bookDataRecord.overlayInfo.fileName         = bookData.overlayInfo.fileName;
				bookDataRecord.overlayInfo.templateFileName = bookData.overlayInfo.templateFileName;
				bookDataRecord.overlayInfo.isOverWrite      = bookData.overlayInfo.isOverWrite;
			}
			bookDataRecord.isContinue       = bookData.isContinue;
			bookDataRecord.isOverWrite      = bookData.isOverWrite;
			bookDataRecord.isOverlay        = bookData.isOverlay;
			bookDataRecord.defaultColWidth  = bookData.defaultColWidth;
			// Returns Backup's result, with sheet number -1 marking the record as book-level.
			return Backup((short)SerializeRecordId.XlsBookData, (short)-1, 2650, bookDataRecord.GetBytes(), (short)-1);
		}

		//********************************************************
		// XlsStorage情報をXlsStorageRecordとして退避
		//********************************************************
		private int Backup_XlsStorageRecord(XlsStorage xlsStorage) 
		{
			// Packs storage state into an 8820-byte XlsStorageRecord. Restore_XlsStorageRecord
			// reads exactly 8820 bytes back.
			XlsStorageRecord     xlsStorageRecord = new XlsStorageRecord();
			xlsStorageRecord.sheetCount        = xlsStorage.sheetCount;
			xlsStorageRecord.excelVersion      = xlsStorage.excelVersion;
			xlsStorageRecord.sysXf             = xlsStorage.sysXf;
			xlsStorageRecord.isCompressionMode = xlsStorage.isCompressionMode;
			xlsStorageRecord.isLinkFilesMode   = xlsStorage.isLinkFilesMode;
			xlsStorageRecord.isBlank           = xlsStorage.isBlank;
			xlsStorageRecord.xfno              = xlsStorage.xfno;
			xlsStorageRecord.readOffset        = xlsStorage.readOffset;
			xlsStorageRecord.readLength        = xlsStorage.readLength;
			xlsStorageRecord.readSheetNo       = xlsStorage.readSheetNo;
			xlsStorageRecord.X                 = xlsStorage.X;
			xlsStorageRecord.Y                 = xlsStorage.Y;
			// Excelバージョン情報退避
			xlsStorageRecord.versionIsvalid    = xlsStorage.version != null;
			if (xlsStorage.version != null) {
				xlsStorageRecord.version       = xlsStorage.version;
			}
			// 共有文字列情報退避
			xlsStorageRecord.sharedStringRecord.cellCount      = xlsStorage.sharedString.cellCount;
			// The shared-string counters and the current block buffer travel inside this record.
			// Restore holds them in a local buffer until the XlsStorage_sharedString record has
			// reloaded the string blocks, then applies them.
			xlsStorageRecord.sharedStringRecord.stringCount    = xlsStorage.sharedString.stringCount;
			xlsStorageRecord.sharedStringRecord.stringNo       = xlsStorage.sharedString.stringNo;
			xlsStorageRecord.sharedStringRecord.orgStringCount = xlsStorage.sharedString.orgStringCount;
			xlsStorageRecord.sharedStringRecord.blockBuffer    = xlsStorage.sharedString.blockBuffer;
			xlsStorageRecord.sharedStringRecord.blockPos       = xlsStorage.sharedString.blockPos;
			xlsStorageRecord.sharedStringRecord.sstBucketSize  = xlsStorage.sharedString.sstBucketSize;
			xlsStorageRecord.sharedStringRecord.absPos         = xlsStorage.sharedString.absPos;
			xlsStorageRecord.sharedStringRecord.isHeader       = xlsStorage.sharedString.isHeader;
			xlsStorageRecord.sharedStringRecord.isMemorySharedStringChange = xlsStorage.sharedString.isMemorySharedStringChange;
			return Backup((short)SerializeRecordId.XlsStorage, (short)-1, 8820, xlsStorageRecord.GetBytes(), (short)-1);
		}

		//********************************************************
		// シートリストをSheetListRecordとして退避
		//********************************************************
		private int Backup_SheetListRecord(XlsStorage xlsStorage) 
		{
			// Builds the record by hand instead of through Backup: one 76-byte SheetListRecord
			// slot per sheet, packed back to back and added with AddRecord.
			SerializeRecord      record     = new SerializeRecord();
			int                  sheetCount = xlsStorage.sheetCount;
			// For example, 3 sheets give 228 bytes with slots at offsets 0, 76 and 152. Restore
			// divides hdr.len by 76 to recover the count.
			int                  dataLength = 76 * sheetCount;
			record.data     = new byte[dataLength];
			record.hdr.id   = (short)SerializeRecordId.XlsStorage_SheetList;
			record.hdr.ext  = 0;
			record.hdr.len  = dataLength;
			record.hdr.type = 106;

			XLBOUNDSHEET         xlBoundSheet = xlsStorage.sheetList;
			// Walks the linked sheetList through next for sheetCount nodes, so the list must hold
			// at least that many.
			for (int sheetNo = 0, posi = 0; sheetNo < sheetCount; sheetNo++, posi += 76) {
				SheetListRecord   sheetListRecord = new SheetListRecord();
				sheetListRecord.lbPlyPos    = xlBoundSheet.lbPlyPos;				// シート名データの開始位置
				sheetListRecord.grbit       = xlBoundSheet.grbit;					// シート種別
				sheetListRecord.len         = xlBoundSheet.len;					// シート名長
				sheetListRecord.isValidData = xlBoundSheet.isValidData;			// データ書込みフラグ
				sheetListRecord.offsetPos   = xlBoundSheet.offsetPos;				// 書込み位置
				// The name is encoded as UTF-16 at two bytes per character, and len*2 bytes are
				// copied. For example, a 5-character name fills 10 bytes of the slot's sheetName.
				System.Array.Copy(Encoding.Unicode.GetBytes(xlBoundSheet.sheetName), sheetListRecord.sheetName, xlBoundSheet.len * 2);	// シート名
				System.Array.Copy(sheetListRecord.GetBytes(), 0, record.data, posi, 76);
				xlBoundSheet = xlBoundSheet.next;
			}
			// The record is appended directly with AddRecord, so its header fields set above are
			// what restore sees.
			return AddRecord(record);
		}

		//********************************************************
		// シートデータをSheetDataRecordとして退避
		//********************************************************
		private int Backup_SheetDataRecord(XlsSheetData xlsSheetData, int sheetNo) 
		{
			// Fixed 238-byte record whose ext carries sheetNo. Restore_SheetDataRecord reads 238
			// bytes, and RestoreBookData uses ext as the list index.
			SheetDataRecord      sheetDataRecord = new SheetDataRecord();
			sheetDataRecord.sPoint.value     = xlsSheetData.sPoint.value;
			sheetDataRecord.ePoint.value     = xlsSheetData.ePoint.value;
			sheetDataRecord.currentX         = xlsSheetData.currentX;
			sheetDataRecord.currentY         = xlsSheetData.currentY;
			sheetDataRecord.sx               = xlsSheetData.sx;
			sheetDataRecord.ex               = xlsSheetData.ex;
			sheetDataRecord.dataSize         = xlsSheetData.dataSize;
			sheetDataRecord.rowCount         = xlsSheetData.rowCount;
			sheetDataRecord.blockCount       = xlsSheetData.blockCount;
			sheetDataRecord.isDispGrid       = xlsSheetData.isDispGrid;
			sheetDataRecord.standWidth       = xlsSheetData.standWidth;
			sheetDataRecord.sheetState       = xlsSheetData.sheetState;
			sheetDataRecord.isFit            = xlsSheetData.isFit;
			// The upper-case members from MERGECELL to GUTS are saved here. The restore side
			// copies them into the record only before parsing and never back onto the sheet.
			sheetDataRecord.MERGECELL        = xlsSheetData.MERGECELL;
			sheetDataRecord.WINDOW2          = xlsSheetData.WINDOW2;
			sheetDataRecord.SETUP            = xlsSheetData.SETUP;
			sheetDataRecord.SETUP2           = xlsSheetData.SETUP2;
			sheetDataRecord.WINDOW           = xlsSheetData.WINDOW;
			sheetDataRecord.GCW              = xlsSheetData.GCW;
			sheetDataRecord.MARGIN           = xlsSheetData.MARGIN;
			sheetDataRecord.WSBOOL           = xlsSheetData.WSBOOL;
			sheetDataRecord.INDEX            = xlsSheetData.INDEX;
			sheetDataRecord.DEFAULTROWHEIGHT = xlsSheetData.DEFAULTROWHEIGHT;
			sheetDataRecord.DEFCOLWIDTH      = xlsSheetData.DEFCOLWIDTH;
			sheetDataRecord.SCL              = xlsSheetData.SCL;
			sheetDataRecord.GUTS             = xlsSheetData.GUTS;
			sheetDataRecord.printGridLines   = xlsSheetData.printGridLines;
			sheetDataRecord.printHeadNo      = xlsSheetData.printHeadNo;
			sheetDataRecord.printHCenter     = xlsSheetData.printHCenter;
			sheetDataRecord.printVCenter     = xlsSheetData.printVCenter;
			sheetDataRecord.isTabSelected    = xlsSheetData.isTabSelected;
			return Backup((short)SerializeRecordId.XlsSheetData, (short)sheetNo, 238, sheetDataRecord.GetBytes(), (short)-1);
		}
		#endregion
	}
}
