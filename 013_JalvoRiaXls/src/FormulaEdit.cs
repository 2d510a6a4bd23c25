using System.IO; // Stream
using Encoding = System.Text.Encoding;

namespace JalvoRia.Xls {
	/// <summary>
	/// FORMULA計算の実装の内部処理で使う値を保持します。
	/// </summary>
	class FORMULADATA {
		internal uint type;
		internal char[] data;
		internal int dataCount;
		internal int x1;
		internal int y1;
		internal int x2;
		internal int y2;
		internal int ss;
		internal int se;
		internal int xs;
		internal int infunc;
		/// <summary>
		/// 構造体の生成。
		/// </summary>
		public FORMULADATA() {
		}
	}

	/// <summary>
	/// TABLE計算取得の実装の内部処理で使う値を保持します。
	/// </summary>
	class TABLEDATA {
		internal byte type;
		internal char[] data;
		public TABLEDATA() {
		}
	}

	/// <summary>
	/// ERR名競合名管理構造体です
	/// </summary>
	class ERRORLIST {
		internal string name;
		internal byte cd;
		public ERRORLIST(string name, byte cd) {
			this.name = name;
			this.cd = cd;
		}
	}

	/// <summary>
	/// フォーミューラファイル(FML)に含まれているの管理情報に対応するクラスです。
	/// </summary>
	class FORMULALIST {
		internal string name; // 指定の関数名
		/// <summary>
		/// Code of the routine that is actually run for this function name.
		/// </summary>
		internal ushort cd; // 実際に呼ぶ処理の番号
		/// <summary>
		/// min and max bound the argument count that is accepted for the function.
		/// </summary>
		internal byte min; // 引数の最小数
		internal byte max; // 引数の最大数
		internal byte type; // 返す値の型($だの%だの&だの)
		internal byte value; // 内部用値（ベース変換時の何とか式フラグとか・・・

		/// <summary>
		/// 数式関数リストのデータ
		/// </summary>
		/// <param name="name">名前</param>
		/// <param name="cd">本体実装のcd(要するに実行関数本体）</param>
		/// <param name="min">最小値</param>
		/// <param name="max">最大値</param>
		/// <param name="type">タイプ</param>
		/// <param name="value">値</param>
		public FORMULALIST(string name, ushort cd, byte min, byte max, byte type, byte value) {
			this.name = name;
			this.cd = cd;
			this.min = min;
			this.max = max;
			this.type = type;
			this.value = value;
		} // new
	} // 数式関数リストのデータ

	/// <summary>
	/// 数式の関数リストの実行関数参照の変換リストのクラスです。
	/// </summary>
	class FORMULAREFCONVERTLIST {
		internal ushort cd;			// 処理のコード
		/// <summary>
		/// 0 means off, 1 a range, 2 an area.
		/// </summary>
		internal byte area;			// 処理対象範囲 (0:off 1:range 2:area)
		internal ushort append;		// 処理コードの追加フラグ
		/// <summary>
		/// Bit map of the argument positions that are called as a single cell or as a range.
		/// </summary>
		internal uint argPosMap;	// 特定の引数singlecellor範囲で呼ぶかフラグ

		/// <summary>
		/// 数式リストの中の範囲選択の変換情報
		/// </summary>
		/// <param name="cd"></param>
		/// <param name="area"></param>
		/// <param name="append"></param>
		/// <param name="argPosMap"></param>
		public FORMULAREFCONVERTLIST(ushort cd, byte area, ushort append, uint argPosMap) {
			// もともとbaseconvert.dataにあった数式・関数の個々の変換情報
			this.cd = cd;
			this.area = area;
			this.append = append;
			this.argPosMap = argPosMap;
		} // new
	} // 数式の関数リストの実行関数参照の変換リストのクラス

} // namespace JalvoRia.Xls
