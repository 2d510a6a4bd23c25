using System;
using System.Collections.Generic;
using System.Diagnostics;

namespace JalvoRia.Xls {
	/// <summary>
	/// 定義の情報を表すクラスです。
	/// </summary>
	class NameArea {
		/// <summary>
		/// Fixed bytes of the NAME record ahead of the name text; the name bytes start right after
		/// this header and the area list after the name.
		/// </summary>
		private const int SIZEOF_NAME = 15;
		/// <summary>
		/// 定義を含むレコードをXLSのリストのノード形式で保有します。
		/// </summary>
		internal XlsListNode nowNode;
		/// <summary>
		/// 定義のリストアドレスです。
		/// </summary>
		/// <remarks>
		/// 有効な値のみが存在します。
		/// </remarks>
		internal List<OneArea> oneAreaList = new List<OneArea>();
		/// <summary>
		/// 定義に付いている名前
		/// </summary>
		internal string name;
		/// <summary>
		/// 定義のレコードサイズです。
		/// </summary>
		internal int recordLength = -1;
		/// <summary>
		/// 数定義に付いている名前の総バイトサイズ(byte*2で取得)
		/// </summary>
		internal int nameByteSize;
		/// <summary>
		/// 自分を包括するオブジェクト
		/// </summary>
		internal NameInfo parent;
		/// <summary>
		/// NAMEレコード
		/// </summary>
		internal byte[] record;
		/// <summary>
		/// 構造体の生成。
		/// </summary>
		public NameArea() {
		}
		/// <summary>
		/// 指定のindexへエリアを設定します。
		/// </summary>
		/// <remarks>
		/// 以下の操作に使われました。
		/// ・名前定義の作成
		/// ・名前定義の更新
		/// </remarks>
		/// <param name="index">
		/// 設定先のインデックスです。
		/// -1は最後に追加を意味します。
		/// </param>
		/// <param name="sheetNo">
		/// 設定する値です。
		/// </param>
		/// <param name="sx">
		/// 設定する値です。
		/// </param>
		/// <param name="sy">
		/// 設定する値です。
		/// </param>
		/// <param name="ex">
		/// 設定する値です。
		/// </param>
		/// <param name="ey">
		/// 設定する値です。
		/// </param>
		/// <returns>
		/// 成功ならばtrueです。
		/// </returns>
		internal bool SetOneArea(int index, short sheetNo, short sx, short sy,
			short ex, short ey) {
			// Area-list slot to fill; an index of -1 appends a new entry first and then fills it.
			OneArea oneArea = null;
			int count = this.oneAreaList.Count;

			// Only an index past the end is rejected here; -1 falls through to the append branch
			// below.
			if (count <= index) {
				return false;
			}

			// 追加
			if (index == -1) {
				oneArea = new OneArea();
				this.oneAreaList.Add( oneArea );
				index = count;
			}

			oneArea = this.oneAreaList[index];

			// With ex and ey both -1 the area is a single cell (type 0x3A, 7 bytes); otherwise it
			// is a range (type 0x3B, 11 bytes).
			oneArea.nameType = (ex == -1 && ey == -1)? (short)0x3A : (short)0x3B;

			oneArea.sheetNo = sheetNo;
			oneArea.sy = (ushort)sy;
			oneArea.ey = (ushort)ey;
			oneArea.sx = sx;
			oneArea.ex = ex;

			// Every edit rebuilds the whole NAME record so the stored bytes never lag behind
			// oneAreaList.
			this.UpdateBiffRecord();

			return true;
		}
		/// <summary>
		/// 定義の中の一エリアを消します
		/// </summary>
		/// <remarks>
		/// もし一つしかなければ、定義自体をそもそも消した方がいいですが
		/// それは上の階層の仕事かな・・・
		/// </remarks>
		/// <param name="index">消すエリア</param>
		/// <returns></returns>
		internal bool DeleteOneArea(int index) {
			// Out-of-range indexes return false and leave the record unchanged.
			if( this.oneAreaList.Count <= index ) {
				return false;
			}
			if( index < 0 ) {
				return false;
			}
			// Removing the last area leaves an empty list, which UpdateBiffRecord refuses to
			// encode, so the old bytes stay in place.
			this.oneAreaList.RemoveAt( index );

			this.UpdateBiffRecord();
			return true;
		}
		/// <summary>
		/// NAMEレコードの中身を最新状態に更新する
		/// </summary>
		/// <returns></returns>
		internal bool UpdateBiffRecord() {
			// Rebuilds the record from oneAreaList: header and name copied as they are, then a
			// 0x29 prefix when there is more than one area, then each area, with a 0x10 byte after
			// every area except the first.
			int nameCount = this.oneAreaList.Count;
			// With no areas there is nothing to encode, so the existing record is left alone.
			if( nameCount < 1 ) {
				return false;
			} // 1以上は必須				

			int  recordLength, i;
			recordLength = SIZEOF_NAME + this.nameByteSize;
			// nameCount-1 : 名前エリアの数-1がユニオンの区切りとして存在する
			int unionNameCount = nameCount-1;

			int oneNameAreaRecordSize = 0;
			// Size of the area tokens, e.g. two areas of 7 and 11 bytes plus one separator byte
			// give 19.
			for( i = 0; i < nameCount; i++ ) {
				switch( this.oneAreaList[i].nameType ) {
					case 0x3a:
					case 0x3c:
						// 先頭座標のみ指定
						// xlsの仕様は何故0x3aと0x3bが逆転しているのかが今ひとつ良くわからん
						// 有効エリアは65535で26621 65535(LE)だしなぁ
						oneNameAreaRecordSize += 7;
						break;
					case 0x3b:
					case 0x3d:
						// 先頭座標と最終座標を指定
						oneNameAreaRecordSize += 11;
						break;
					default:
						// in.
						Debug.Assert( false );
						// An unknown token type stops the rebuild and leaves the old record in
						// place.
						return false;
				} // switch
			} // for
			oneNameAreaRecordSize += unionNameCount;// 区切り分
			recordLength += oneNameAreaRecordSize;

			// recordLength の確定 ---
			// 次をチェックしておく
			// ユニオンの区切りレコード 3byte
			if( unionNameCount != 0 ) { // in.
				// The 3-byte 0x29 prefix appears only when there are two or more areas, matching
				// the write loop below.
				recordLength += 3;
			}

			Byte[] newRecord = new Byte[ 0x2020 ]; // 8224 はExcelで許容できる最大値のはず

			// The scratch buffer holds 0x2020 bytes, so any larger length would overrun it.
			if( recordLength > 0x2020 ||
				this.recordLength > 0x2020 ) { // in. (ばか除けで二重チェック)
				Debug.Assert( false );
				return false;
			}

			// オリジナル定義から確率されているレコードサイズ設定などをいじって
			// この定義の情報にする。

			int listIndex = SIZEOF_NAME + this.nameByteSize;

			// 基本情報なのでまずはコピーする。

			Array.Copy( this.nowNode.data, 0, newRecord, 0, listIndex );
			Byte[] tmpb = null;

			// ...だけど、複数ある時だけは区切りを挿入される必要があるがな・・・
			if( nameCount > 1 ) { // xlsの仕様では 1 >つまり、2つ以上の寺
				// 区切りレコードを作る。
				newRecord[ listIndex ] = 0x29;

				// The prefix carries the size of the area tokens that follow it, not counting the
				// prefix itself.
				tmpb = BitConverter.GetBytes( (short)oneNameAreaRecordSize );
				tmpb.CopyTo( newRecord, listIndex + 1 );

				listIndex += 3;
				// From here on the count includes the prefix, since it is later written as the
				// formula length at offset 4.
				oneNameAreaRecordSize += 3;
			}

			for( i = 0; i < nameCount; i ++ ) {
				OneArea oneNameArea = this.oneAreaList[i];
				// NameType
				// ※Union以外は3Aしか入らない
				newRecord[listIndex] = (byte)oneNameArea.nameType;

				// SheetID
				tmpb = BitConverter.GetBytes( oneNameArea.sheetNo );
				tmpb.CopyTo( newRecord, listIndex + 1 );

				if( oneNameArea.nameType == 0x3a ||
					oneNameArea.nameType == 0x3c ) {
					// 	左上 Upper-left
					tmpb = BitConverter.GetBytes( (short)( oneNameArea.sy ) );
					tmpb.CopyTo( newRecord, listIndex + 3 ); // yy

					tmpb = BitConverter.GetBytes( oneNameArea.sx );
					tmpb.CopyTo( newRecord, listIndex + 5 ); // x

					listIndex += 7;
				} // if

				if( oneNameArea.nameType == 0x3b ||
					oneNameArea.nameType == 0x3d ) {
					// いんぽてんとー
					// 3b 41 00 00 00 0e 00 3b 41 0f 00 78 4e 00 00 10
					// x1 = 0f 00 → 15
					// x2 = 78 4e → 20088(Last Row)
					// y1 =  0e 00 → 14
					// y2 = ff 2f → 12287(Last Col)

					// たまに無い時があるんだよなぁ・・・
					// 「Y」の数値に「65535」を入れているみたい

					// 左上 Upper-left
					tmpb = BitConverter.GetBytes( (short)( oneNameArea.sy ) );
					tmpb.CopyTo( newRecord, listIndex + 3 ); // yy

					// 右下 Lower-right
					tmpb = BitConverter.GetBytes( (short)( oneNameArea.ey ) );
					tmpb.CopyTo( newRecord, listIndex + 5 ); // yy

					//--
					// Tbl
					tmpb = BitConverter.GetBytes( oneNameArea.sx );
					tmpb.CopyTo( newRecord, listIndex + 7 ); // xx
					tmpb = BitConverter.GetBytes( oneNameArea.ex );
					tmpb.CopyTo( newRecord, listIndex + 9 ); // xx

					listIndex += 11;
				}

				// 連結のために先頭以外は0x10をいれる
				if( i > 0 ) {
					newRecord[listIndex ++ ] = 0x10; // ユニオン
				}
			} // for

			// When the length is unchanged the bytes are overwritten in place and the list links
			// stay as they are.
			if( recordLength == this.recordLength ) {
				// レコードサイズが同一の場合は、NodeのDataだけ更新する。
				Array.Copy( newRecord, this.nowNode.data, recordLength );
				return true;
			} // if

			// レコードサイズが違う場合は、新規にnewRecordを生成する。

			// 上で生成した汎用領域(recordLength)から取り出す。
			// 処理の一部を後で見たらわかんねーだろうと思うので理由を。
			//		この処理はNode領域を確保する。
			//		そのため、汎用領域がそのままNodeのData | NodeにはlistSizeの長さしかないので

			this.recordLength = recordLength;
			tmpb = new byte[recordLength];
			// The node data must be exactly recordLength long, so the slice is cut from the
			// oversized buffer.
			Array.Copy( newRecord, 0, tmpb, 0, recordLength ); // 新規領域に確定保存できれば良い(必要以上のサイズは不要)

			// nameのユニオンの区切りを更新
			Array.Copy( BitConverter.GetBytes( (short)oneNameAreaRecordSize ),
				0, tmpb, 4, 2 ); // 2バイト

			// ノードの生成・・・
			XlsListNode newNode = new XlsListNode( tmpb );
			// The formula length at offset 4 is updated above because the token size has changed.
			newNode.id = (short)RecordId.Name;
			newNode.len = (short)recordLength;
			newNode.sid = (short)oneNameAreaRecordSize; // 種別設定で、ゼロ以上のサイズは、コード内で何処かに修正されるはず

			// リンクを抜き差しする
			XlsList serchList = this.parent.nameList;

			// The id and length values are only needed to drive SortedRead; serchLen ends up as
			// the length of the old node when it is found.
			short serchId = -1;		// ダミー
			short serchLen = -1;	// ダミー
			tmpb = null;			// ダミー
			XlsListNode buffNode = null;
			serchList.Top();
			while( true ) {
				// 走査しながら順番に取り出す
				if( serchList.SortedRead( ref serchId, ref serchLen, ref tmpb, 0 ) != 0 ) {
					break; // 最後まで行ったら抜ける
				}

				// Nodes are matched by reference, because the old node is the one that has to be
				// unlinked.
				if( (Object)serchList.nowNode == (Object)this.nowNode ) {
					// 特定領域の物なら
					break;
				} // if

				// 一つ前のNodeを保存しておく
				buffNode = serchList.nowNode;// 忘れてしまいそうだから先に保存しておく
			} // while

			// The node was not found in the name list, so nothing is relinked.
			if( (Object)serchList.nowNode != (Object)this.nowNode ) {
				Debug.Assert( false );
				// こんなんじゃエラー(無いと思うけど)
				return false;
			} // if

			// つなぎは、変更した直後のレコード部分なので
			// その直後のリンクを保管しておく
			newNode.nextNode = serchList.nowNode.nextNode;

			// The new node takes the old node's place; with no predecessor it becomes the head of
			// the list.
			if( buffNode != null ) {
				// 直前に何か有れば
				// そいつのリンクへノードを設定する
				buffNode.nextNode = newNode;
			} else {
				serchList.firstNode = newNode; // 先頭の場合は入れ替える
			} // if

			// リストサイズをいじる

			// 古い物をはずす
			serchList.dataSize -= serchLen;
			// 新しい物を入れる
			serchList.dataSize += recordLength;

			// The tail of the list moves to the replacement too, so later appends stay linked.
			if( (Object)serchList.appendNode == (Object)this.nowNode ) {
				serchList.appendNode = newNode;
			} // if

			// From here on the name points at the replacement node, so the next update searches
			// for this one.
			this.nowNode = newNode; // あたらしー

			return true;
		} // UpdateBiffRecord

	}
}
