using System;
using System.Collections.Generic;

namespace JalvoRia.Xls {
	// 名称定義直接に関係する情報です
	class NameInfo : XlsDisposable {
		/// <summary>
		/// 実行時に保有している名前定義に関する情報です。
		/// </summary>
		internal XlsList nameList = null; // 名前定義リスト
		/// <summary>
		/// 外部参照先シートリストです
		/// </summary>
		/// <remarks>
		/// 編集上は使ってませんです
		/// </remarks>
		internal XlsList list0017 = null; // 外部参照先シートリスト
		/// <summary>
		/// 名前定義の一覧です。
		/// </summary>
		internal List<NameArea> nameAreas = new List<NameArea>();
		/// <summary>
		/// 構造体の生成
		/// </summary>
		public NameInfo() {
		}
		/// <summary>
		/// IXlsDisposable.Dispose における実装部
		/// </summary>
		/// <param name="disposing">マネージドリソースを解放するなら true。 </param>
		protected override void Dispose(bool disposing) {
			// Safe to call more than once; the list is cleared only on an explicit dispose.
			if( !this.disposed ) {
				if( disposing ) {
					this.nameAreas.Clear();
					this.nameAreas = null;
				}
				this.disposed = true;
			}
		}
		/// <summary>
		/// 補足情報をXLSから取得し、保持した状態にします
		/// </summary>
		internal void Attach(XlsList nameList, XlsList list0017) {
			// nameリストとXLSの補足レコードのポインタをいただいてきます

			this.nameAreas.Clear();
			this.nameList = nameList;
			this.list0017 = list0017;

			// ちなみにxls的にはリスト0017が無くとも、定義は作ることが出来ますが
			// サンプルもそんな作り方してなかったし、
			// 0017を作るプロトコルがなかったので

			short id = -1;
			short len = -1;
			byte[] data = null;

			// XLSから取って来て、nameAreasに詰め詰め・・・
			nameList.Top();
			// Rebuilds nameAreas from the NAME records, so its indexes follow the order in which
			// SortedRead returns them.
			while( nameList.SortedRead( ref id, ref len, ref data, 0 ) == 0 ) {
				if( id == (short)RecordId.Name ) {
					// 登録準備
					this.Append( nameList.nowNode );
				} // if
			} // while
		} // Attach

		// SheetNoをIndex
		// data[2bytes]:Name.SheetNo

		// Index
		// data[4bytes] = {iSupBook, iTabFirst, iTabLast}
		internal int IndexToSheetNo(int sheetIndexNo) {
			// Returns -1 when there is no list, the index is out of range, or no entry is found.
			if( this.list0017 == null ) {
				return -1;
			} // if

			if( sheetIndexNo < 0 ||
				sheetIndexNo >= this.list0017.dataCount ) {
				return -1;
			} // if

			short id = -1;
			short len = -1;
			byte[] data = null;
			int index = 0;

			this.list0017.Top();
			while( this.list0017.SortedRead( ref id, ref len, ref data, 0 ) == 0 ) {
				if( index == sheetIndexNo ) {
					XTI xti = new XTI( data );
					// Gives the first sheet of the entry; the last sheet of a span is ignored.
					return xti.itabFirst;
				} // if
				index++;
			} // while

			// なかったら・・・
			return -1;
		} // IndexToSheetNo

		/// index取得
		/// SheetNoからIndexを取得する仕組み
		/// テーブルから引っ張りまわしてIndexを取得する。
		/// 無い場合は生成して返す
		/// @return -1 エラー 0～ インデックスNo
		/// sheetNo					[in]　シートNo
		/// 戻り値					[out]　インデックスNo
		internal int SheetNoToIndex(int sheetNo) {
			if( this.list0017 == null ) {
				return -1;
			} // if

			// パラメタチェック
			if( sheetNo < 0 ) {
				return -1;
			} // if

			short id = -1;
			short len = -1;
			byte[] data = null;
			XTI xti = null;
			int index = 0;

			this.list0017.Top();
			// Linear search for the first entry whose itabFirst..itabLast span covers sheetNo;
			// this uses Read, not SortedRead as the other lookups do.
			while( this.list0017.Read( ref id, ref len, ref data ) == 0 ) {
				xti = new XTI( data );

				// 処理速度を考えて直書き
				int itab_first = xti.itabFirst;
				int itab_last = xti.itabLast;

				// 一致したらindexを返す
				if( itab_first <= sheetNo && itab_last >= sheetNo ) {
					// インデックスはリストの上から何番目かという概念
					//       ↓
					// 1 0x17 8 4 0       0       7  -- itab_first itab_last
					//
					// 0 0x17 8 4 65535 65535 65535
					return index;
				} // if
				index++;
			} // while

			// なかったら(ヽ´ん｀)[無かったら作る]

			xti = new XTI();
			// No match was found, so a single-sheet entry is appended; its index is the count
			// reached by the loop.
			xti.iSUPBOOK = 0;
			xti.itabFirst = (ushort)sheetNo;
			xti.itabLast = (ushort)sheetNo;
			data = xti.GetBytes();

			// 決まったらお仕事
			// いや、もしも順不同だったら、大問題の予感・・・

			this.list0017.Append( (short)FileFormat.RecName.EXTERNSHEET, (short)data.Length, data );

			return index;
		} // SheetNoToIndex

		/// sheetIndexNoからのSheetNoのチェック
		internal bool CheckSheetNoFromIndex(int sheetIndexNo, int sheetNo) {
			if( this.list0017 == null ) {
				return false;
			} // if

			if( sheetIndexNo < 0 ||
				sheetIndexNo >= this.list0017.dataCount ) {
				return false;
			} // if

			short id = -1;
			short len = -1;
			byte[] data = null;
			int index = 0;

			this.list0017.Top();
			while( this.list0017.Read( ref id, ref len, ref data ) == 0 ) {

				if( index == sheetIndexNo ) {
					// itabFirst is read at byte 2 and itabLast at byte 4 of the entry.
					int itab_first = XlsBitConverter.ToInt16( data, 2 );
					int itab_last = XlsBitConverter.ToInt16( data, 4 );

					// 名前のあるシートの範囲にシートNOが存在したら
					if( itab_first <= sheetNo && itab_last >= sheetNo ) {
						return true;
					} // if
				} // if
				index++;
			} // while
			return false;
		} // CheckSheetNoFromIndex

		/// <summary>
		/// 名前定義のエリアの単位で削除し
		/// リストから削除します。
		/// </summary>
		/// <param name="index">
		/// 削除するエリアのインデックスです。
		/// </param>
		/// <returns>
		/// 成功ならばtrueです。
		/// </returns>
		internal bool DeleteArea(int index) {
			XlsList areaList = this.nameList;
			short id = -1;
			short len = -1;
			byte[] rec = null;
			XlsListNode prev = null;

			int cnt = 0;

			areaList.Top();
			// cnt counts only NAME records, so the index lines up with nameAreas.
			while (areaList.SortedRead(ref id, ref len, ref rec, 0) == 0) {
				if (id == (short)RecordId.Name) {
					if (index == cnt) {
						break;
					}
					cnt++;
				}
				prev = areaList.nowNode;
			}
			if (index != cnt) {
				return false;
			}

			// findednode
			XlsListNode now = areaList.nowNode;
			if (prev != null) {
				prev.nextNode = now.nextNode;
			} else {
				areaList.firstNode = now.nextNode;
			}
			// The 4 extra bytes are the record header that len does not include.
			areaList.dataSize -= len + 4;
			areaList.dataCount --;

			// Keeps nameAreas in the same order as the list after a record is unlinked.
			this.nameAreas.RemoveAt(index);
			return true;
		} // DeleteArea

		//---
		internal bool ChangeAddress(int sheetNo, int sx, int sy,
			int dxCount, int dyCount, int rx, int ry, XlsListEx listEx) {
			int cnt = this.nameAreas.Count;
			for (int i = 0; i < cnt; i++) {
				NameArea nameArea = this.nameAreas[i];
				int oneAreaCnt = nameArea.oneAreaList.Count;
				bool isChanged = false;

				for (int j = 0; j < oneAreaCnt; j++) {
					OneArea oneArea = nameArea.oneAreaList[j];

					// 上記条件は列関連の挿入で使用
					// 下記条件は行関連の挿入で使用
					// 挿入ではセルシフトの前に実行されていないと異動できないのでその条件を記述
					// 異動してからこの処理をしてるのでその条件も記述

					// シートNoが一緒の設定のみ検索。
					if( this.CheckSheetNoFromIndex( oneArea.sheetNo, sheetNo ) ) {
						// 列を異動させる場合、行全体を指す定義は対象にしない
						if (( dxCount <= 0 && rx <= 0 ) || ( oneArea.ex != 255 || oneArea.sx != 0 || oneArea.ey < 0 || oneArea.sy < 0 )) {
							// 行を異動させる場合、列全体を指す定義は対象にしない
							if (( dyCount <= 0 && ry <= 0 ) || ( oneArea.ey != 65535 || oneArea.sy != 0 || oneArea.ex < 0 || oneArea.sx < 0 )) {
								// The shift is applied in place through the ref fields; a nonzero
								// result means the area changed.
								var result = listEx.NameAddressChange(sx, sy, dxCount, dyCount, rx, ry,
									oneArea.nameType, ref oneArea.sx, ref oneArea.sy, ref oneArea.ex, ref oneArea.ey);
								if (result != 0) {
									isChanged = true;
								} // if

								// 1つの分割エリアを消す時にタイプを変更　nameType None⇒Area
								if (result == 2) {
									// Adding 2 turns a single-cell type into the matching range
									// type (0x3A to 0x3C, 0x3B to 0x3D).
									oneArea.nameType += (short)0x02;
								} // if

								if (isChanged == true) {
									// NAMEレコードの更新
									nameArea.UpdateBiffRecord();
								} // if
							} // if
						} // if
					} // if
				} // for
			} // for

			return true;
		}  // ChangeAddress

		/// <summary>
		/// シート削除時に名前定義中の対象シートを削除する＋インデックスのシートNoを前詰めする
		/// </summary>
		/// <param name="sheetNo"></param>
		/// <param name="count"></param>
		/// <returns></returns>
		internal bool DeleteSheet( int sheetNo, int count ) {
			int nameAreaCnt = this.nameAreas.Count;

			// 立てに回すよ
			for( int i = ( nameAreaCnt - 1 ); i >= 0; i-- ) {
				// シートNoは1始まり
				int name_sheet_no = XlsBitConverter.ToInt16( this.nameAreas[i].record, 8 );

				// シートで指定されてる名前の時のみ
				// 0 = ブック全体の名前
				if( name_sheet_no > 0 ) {
					// -1 = indexNoなので、それな値を作る。
					int name_sheet_index = name_sheet_no - 1;

					// シートNoがこの定義だったら
					if( name_sheet_index >= sheetNo &&
						// 複数シート削除でなく、単独なら
						name_sheet_index < ( sheetNo + count ) ) {
						// このレコード削除
						this.DeleteArea( i );
					} else if( name_sheet_index >= ( sheetNo + count ) ) {
						// 後ろのシートの名前はシートNoを前詰め
						int new_sheet_no = name_sheet_no - count;
						this.nameAreas[i].record[8] = (byte)( new_sheet_no & 0xFF );
						this.nameAreas[i].record[9] = (byte)( ( new_sheet_no >> 8 ) & 0xFF );
					} // if
				} // if
			} // for

			return true;
		} // DeleteSheet

		//-! Private Method ------------------------------------------------------------
		/// <summary>
		/// リストへ追加します
		/// </summary>
		/// <param name="nowNode"></param>
		/// <returns></returns>
		private int Append(XlsListNode nowNode) {
			byte[] data = nowNode.data;
			// Byte 3 is the name length in characters, and a nonzero byte 14 means two bytes per
			// character.
			int nameLen = (int)data[3]; // 含めたBYTE数
			// in.
			if (data[14] != 0) {
				nameLen *= 2; // 中身が16bit文字の場合は倍
			}

			// 0x0F + 名前の長さ 以降が名前以降のデータにする
			int recOfs = 0x0F + nameLen;
			int recLen = nowNode.len;

			// 名前関係レコードの長さ
			int recLenByName = 0x0F + nameLen;

			int restLen = recLen - recLenByName;
			NameArea nowNameArea = new NameArea();
			nowNameArea.parent = this;
			nowNameArea.nowNode = nowNode;
			nowNameArea.recordLength = nowNode.len;
			nowNameArea.record = nowNode.data;

			string name;
			name = XlsShared.GetString( data, 0x0E, nameLen, true );
			nowNameArea.name = name;
			nowNameArea.nameByteSize = nameLen;
			this.nameAreas.Add( nowNameArea );

			OneArea oneNameArea = null;

			// Walks the tokens after the name, collecting only area tokens and skipping over 0x29
			// prefixes (plus their 2 length bytes) and 0x10 separators.
			for( int i = 0; i < restLen; i++ ) {
				byte ch = data[recOfs + i];
				switch( ch ) {
					case 0x10:
						// 区切り ユニオン
						continue;
					case 0x29:
						// 区切り ユニオン
						i += 2;
						continue;
					case 0x3a: // Sheet指定のエリア
					case 0x3c:
						// Sheet指定のエリア
						oneNameArea = new OneArea();
						oneNameArea.nameType = (short)data[recOfs + i];
						try {
							oneNameArea.sheetNo = XlsBitConverter.ToInt16( data, recOfs + i + 1 ); // 本来Byteだが16bit扱い
							oneNameArea.sy = XlsBitConverter.ToUInt16( data, recOfs + i + 3 ); // unsigned int
							oneNameArea.sx = XlsBitConverter.ToInt16( data, recOfs + i + 5 );
						} catch {
							// A truncated token is skipped rather than aborting the parse.
							i += 6;
							continue;
						} // try-catch
						// 最後が0000000A
						i += 6;
						nowNameArea.oneAreaList.Add( oneNameArea );
						// in.
						continue;
					case 0x3b: // Sheet指定で範囲選択
					case 0x3d:
						// Sheet指定で範囲選択
						oneNameArea = new OneArea();
						oneNameArea.nameType = (short)data[recOfs + i];
						try {
							oneNameArea.sheetNo = XlsBitConverter.ToInt16( data, recOfs + i + 1 ); // 本来Byteだが16bit扱い
							oneNameArea.sy = XlsBitConverter.ToUInt16( data, recOfs + i + 3 ); // unsigned int
							oneNameArea.ey = XlsBitConverter.ToUInt16( data, recOfs + i + 5 );
							oneNameArea.sx = XlsBitConverter.ToInt16( data, recOfs + i + 7 );
							oneNameArea.ex = XlsBitConverter.ToInt16( data, recOfs + i + 9 );
						} catch {
							i += 10;
							continue;
						} // try-catch
						// 最後が0008000000000000000300000000
						i += 10;
						nowNameArea.oneAreaList.Add( oneNameArea );
						// in.
						continue;
					default:
						continue;
				}
			} // for

			return 0;
		} // Append
	} // Class NameInfo
} // namespace JalvoRia.Xls
