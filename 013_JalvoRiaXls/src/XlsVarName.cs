/*
 * Holds a sheet's variable-name cells (text starting with the keyword, "**" by default) as VarName
 * records, each with a position, a format index and the name. Append keeps the list sorted by sy
 * and then sx. Search and start find a name by case-insensitive match, optionally pinned to a
 * position. VarName reads and writes one record as four 16-bit fields followed by the name in
 * UTF-16. CopyTo rebuilds another list through Append, and Dispose empties the list.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;

namespace JalvoRia.Xls
{
    /// <summary>
    /// 変数名 (キーワードで始まる文字列のセル、例 "**name") ひとつ
    /// </summary>
    internal class VarName
    {
        internal ushort sx;
        internal ushort sy;
        internal short ixfe;
        /// <summary>変数名 (キーワードを含みます)</summary>
        internal string str;
        /// <summary>変数名の文字数</summary>
        internal short len;

        public VarName()
        {
        }

        /// <summary>
        /// sx, sy, ixfe, len (各 2 バイト) と len 文字の UTF-16 から読み込みます
        /// </summary>
        public VarName(byte[] bytes, int pos)
        {
            sx = XlsBitConverter.ToUInt16(bytes, pos);
            sy = XlsBitConverter.ToUInt16(bytes, pos + 2);
            ixfe = XlsBitConverter.ToInt16(bytes, pos + 4);
            len = XlsBitConverter.ToInt16(bytes, pos + 6);
            // len counts characters, so the name takes len * 2 bytes after the 8-byte header.
            str = Encoding.Unicode.GetString(bytes, pos + 8, len * 2);
        }

        internal byte[] GetBytes()
        {
            // Writes the fields in the same order the constructor reads them, and the name with no
            // terminator. A later read only gets the whole name back when len matches str.Length.
            MemoryStream ms = new MemoryStream();
            BinaryWriter w = new BinaryWriter(ms);
            w.Write(sx); w.Write(sy); w.Write(ixfe); w.Write(len);
            w.Write(Encoding.Unicode.GetBytes(str));
            return ms.ToArray();
        }
    }

    /// <summary>
    /// シートの変数名の一覧 (位置の順)
    /// </summary>
    internal class XlsVarName : XlsDisposable
    {
        /// <summary>
        /// 変数名への書込み方法 (VarInsertMode の値。bit 1: テキストボックスの変数名を扱わない)
        /// </summary>
        internal static int insertMode;
        /// <summary>
        /// 変数名を表すキーワード
        /// </summary>
        internal static string keyword = "**";

        internal List<VarName> varNameList = new List<VarName>();

        /// <summary>
        /// 文字列が変数名 (キーワードの後に名前が続くもの) かどうか
        /// </summary>
        internal static bool IsKeyword(string s)
        {
            // The keyword must be followed by at least one character: with "**", the string "**a"
            // passes and "**" alone does not. An empty keyword makes every string fail.
            return !string.IsNullOrEmpty(s) && !string.IsNullOrEmpty(keyword)
                && s.Length > keyword.Length && s.StartsWith(keyword, StringComparison.Ordinal);
        }

        /// <summary>
        /// 変数名を位置 (行、列) の順に追加します
        /// </summary>
        internal void Append(ushort sx, ushort sy, short ixfe, string str, short len)
        {
            VarName varName = new VarName();
            varName.sx = sx;
            varName.sy = sy;
            varName.ixfe = ixfe;
            varName.str = str;
            varName.len = len;
            // Insertion from the end keeps the list ordered, and a duplicate position goes after
            // the entries already there. Example: with (sx,sy) entries (1,2), (5,2), (0,3),
            // appending (3,2) steps back past (0,3) and (5,2), then inserts at index 1.
            int i = varNameList.Count;
            while (i > 0 && (varNameList[i - 1].sy > sy || (varNameList[i - 1].sy == sy && varNameList[i - 1].sx > sx)))
            {
                i--;
            }
            varNameList.Insert(i, varName);
        }

        /// <summary>
        /// 変数名を探します。sx, sy が 0xFFFF でなければ位置も比べます。
        /// </summary>
        /// <param name="pos">見つかった変数名の番号 + 1 (見つからなければ 0)</param>
        /// <returns>見つかれば 0、なければ -1</returns>
        internal int Search(string name, int sx, int sy, ref int pos)
        {
            // pos is one-based so that 0 can mean not found. The first matching entry in list
            // order wins.
            pos = 0;
            for (int i = 0; i < varNameList.Count; i++)
            {
                VarName v = varNameList[i];
                if (string.Compare(v.str, name, StringComparison.OrdinalIgnoreCase) != 0) continue;
                if (sx != 0xFFFF && v.sx != sx) continue;
                if (sy != 0xFFFF && v.sy != sy) continue;
                pos = i + 1;
                return 0;
            }
            return -1;
        }

        /// <summary>
        /// 変数名の最初の位置を返します
        /// </summary>
        internal bool start(string name, ref int index)
        {
            int pos = 0;
            if (Search(name, 0xFFFF, 0xFFFF, ref pos) != 0) return false;
            // Turns Search's one-based pos into a zero-based list index. On failure, index is left
            // as the caller passed it.
            index = pos - 1;
            return true;
        }

        internal void CopyTo(ref XlsVarName destination)
        {
            // The destination is cleared first. Entries go back in through Append, so the
            // destination ends up in the same sorted order.
            destination.varNameList.Clear();
            foreach (VarName v in varNameList)
            {
                destination.Append(v.sx, v.sy, v.ixfe, v.str, v.len);
            }
        }

        protected override void Dispose(bool disposing)
        {
            if (!disposed && disposing)
            {
                varNameList.Clear();
            }
            base.Dispose(disposing);
        }
    }
}
