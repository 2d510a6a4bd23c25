using System;
using System.Collections.Generic;

namespace JalvoRia.Xls {
	/// <summary>
	/// 改ページの情報を扱います
	/// </summary>
	class PageBreak : XlsDisposable {
		/// <summary>
		/// 改ページ行/列の配列
		/// </summary>
		internal List<ushort> pageBreakList = new List<ushort>();

		/// <summary>
		/// 構造体の生成
		/// </summary>
		public PageBreak() {
		}

		//---
		/// <summary>
		/// IXlsDisposable.Dispose における実装部
		/// </summary>
		/// <param name="disposing">マネージドリソースを解放するなら true。 </param>
		protected override void Dispose(bool disposing) {
			if( !this.disposed ) {
				if( disposing ) {
					this.pageBreakList.Clear();
					this.pageBreakList = null;
				}
				this.disposed = true;
			}
		}

		//---
		/// <summary>
		/// 引数に指定した先へ、保有しているすべてのデータを複製し書き出します。
		/// </summary>
		/// <param name="destination">
		/// 値の受渡し先です。
		/// </param>
		internal void CopyTo(ref PageBreak destination) {
			if( destination == null ) {
				return;
			}

			if( destination.pageBreakList == null ) {
				// A destination whose list was nulled by Dispose gets a new list; entries are
				// appended, not replaced.
				destination.pageBreakList = new List<ushort>();
			}
			for( int ii = 0; ii < this.pageBreakList.Count; ii++ ) {
				destination.pageBreakList.Add( this.pageBreakList[ii] );
			}
		} // CopyTo

		//---
		internal bool Search(ushort data, ref int index) {
			// Binary search over a list kept in ascending order; on a miss, index is where data
			// would be inserted.
			int min = 0;
			// max is exclusive, so index never reaches Count while in the loop.
			int max = this.pageBreakList.Count;

			index = (min + max) / 2;

			if (this.pageBreakList.Count == 0) {
				return false;
			}

			while (true) {
				if (this.pageBreakList[index] < data) {
					min = index;
				} else if (this.pageBreakList[index] > data) {
					max = index;
				} else {
					return true;
				}

				index = (min + max) / 2;
				// The range has shrunk to one slot, so the loop stops.
				if (index == min) {
					break;
				}
			}

			if (this.pageBreakList[index] == data) {
				return true;
			}

			// A value below data puts the insertion point one slot further on.
			if (this.pageBreakList[index] < data) {
				index ++;
			}

			return false;
		} // Search

		// 改ページの数
		internal int Count {
			get {
				return this.pageBreakList.Count;
			}
		}

		//---
		/// <summary>
		/// 改ページの行/列番号を設定します
		/// </summary>
		/// <param name="index">設定するindex</param>
		/// <param name="data">設定する値</param>
		internal void SetData(int index, ushort data) {
			// An index at or past the end appends instead of writing into that slot.
			if (index >= this.pageBreakList.Count) {
				this.pageBreakList.Add( data );
				return;
			}

			this.pageBreakList[index] = data;
		} // SetData

		//---
		/// <summary>
		/// 改ページの行/列番号を取得します
		/// </summary>
		/// <param name="index">取得するindex</param>
		/// <returns></returns>
		internal ushort GetData(int index) {
			if (index >= this.pageBreakList.Count) {
				// 0xFFFF stands for "no break" when the index is out of range.
				return 0xffff;
			}

			return this.pageBreakList[index];
		}

		//---
		/// <summary>
		/// 改ページを挿入します
		/// </summary>
		/// <param name="index">挿入位置</param>
		/// <param name="data">値</param>
		internal void Insert(int index, ushort data) {
			this.pageBreakList.Insert( index, data );
		} // Insert

		//---
		/// <summary>
		/// 改ページを削除します
		/// </summary>
		/// <param name="index"></param>
		internal void RemoveAt(int index) {
			this.pageBreakList.RemoveAt( index );
		} // RemoveAt
	}
}
