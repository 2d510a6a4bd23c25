/*
 * Converts between BIFF string bytes and .NET strings, and between A1 references and zero-based
 * column and row numbers, with a few byte-array and range helpers. When reading, an option byte
 * whose masked bit is set selects UTF-16 over Latin-1. SetString picks UTF-16 only when a
 * character exceeds 0xFF and reports that choice in grbit. A1toXYW splits a range at the colon and
 * parses each part with A1toXY, whose relative-reference flags use the same bit layout Cells uses
 * to place $ signs.
 */
using System;
using System.Text;

namespace JalvoRia.Xls
{
    /// <summary>
    /// BIFF 文字列・セル番地などの共通処理
    /// </summary>
    internal static class XlsShared
    {
        /// <summary>
        /// 8 ビット ("圧縮") 文字列の文字コード。BIFF8 では ISO-8859-1 です。
        /// </summary>
        internal static readonly Encoding Latin1 = Encoding.GetEncoding(28591);

        /// <summary>
        /// オプションバイト付きの文字列を取得します
        /// </summary>
        /// <param name="bytes">データ</param>
        /// <param name="pos">オプションバイト (bit 0: UTF-16) の位置。文字はその次から続きます。</param>
        /// <param name="flagMask">オプションバイトと比べるビット</param>
        /// <returns>配列の終わりまでの文字列</returns>
        internal static string GetUniString(byte[] bytes, int pos, byte flagMask)
        {
            // Takes every byte after the option byte; for a 10-byte array with pos 2 that is 7
            // bytes.
            return GetUniString(bytes, pos, flagMask, bytes.Length - pos - 1);
        }

        /// <summary>
        /// オプションバイト付きの文字列を byteLen バイト取得します
        /// </summary>
        internal static string GetUniString(byte[] bytes, int pos, byte flagMask, int byteLen)
        {
            if (bytes == null || pos < 0 || pos >= bytes.Length) return "";
            // A length past the end is cut to the bytes after the option byte, and a negative one
            // becomes 0, giving an empty string.
            byteLen = Math.Max(0, Math.Min(byteLen, bytes.Length - pos - 1));
            if ((bytes[pos] & flagMask) != 0)
            {
                // Clearing bit 0 drops an odd trailing byte so only whole UTF-16 units are
                // decoded; 7 bytes become 6, three characters.
                return Encoding.Unicode.GetString(bytes, pos + 1, byteLen & ~1);
            }
            return Latin1.GetString(bytes, pos + 1, byteLen);
        }

        /// <summary>
        /// オプションバイト (bit 0: UTF-16) の後に続く byteLen バイトの文字列を取得します
        /// </summary>
        internal static string GetString(byte[] bytes, int flagPos, int byteLen, bool hasFlag)
        {
            if (!hasFlag)
            {
                // Without an option byte the text starts at flagPos itself, one byte earlier than
                // in the flagged case.
                return Latin1.GetString(bytes, flagPos, Math.Min(byteLen, bytes.Length - flagPos));
            }
            return GetUniString(bytes, flagPos, 0x01, byteLen);
        }

        /// <summary>
        /// 文字列を BIFF の文字データに変換します
        /// </summary>
        /// <param name="s">文字列</param>
        /// <param name="biffString">cch (文字数) と grbit (1: UTF-16, 0: 8 ビット) を設定します</param>
        /// <returns>文字データ (オプションバイトを含まない)</returns>
        internal static byte[] SetString(string s, ref BiffString biffString)
        {
            if (biffString == null) biffString = new BiffString();
            if (s == null) s = "";
            bool isUnicode = false;
            foreach (char c in s)
            {
                // One character above 0xFF sends the whole string to UTF-16: "abc" takes 3 bytes,
                // while "aあ" takes 4.
                if (c > 0xFF) { isUnicode = true; break; }
            }
            // cch counts chars, so UTF-16 output is twice cch bytes.
            biffString.cch = (ushort)s.Length;
            biffString.grbit = (byte)(isUnicode ? 1 : 0);
            return isUnicode ? Encoding.Unicode.GetBytes(s) : Latin1.GetBytes(s);
        }

        internal static bool ArrayEquals(byte[] a, byte[] b)
        {
            // Two nulls are equal; a null against an array is not.
            if (a == null || b == null) return a == b;
            if (a.Length != b.Length) return false;
            return ArrayEquals(a, b, a.Length);
        }

        /// <summary>
        /// 先頭から count バイトを比較します
        /// </summary>
        internal static bool ArrayEquals(byte[] a, byte[] b, int count)
        {
            if (a == null || b == null) return a == b;
            // A count beyond either array returns false rather than reading past the end.
            if (a.Length < count || b.Length < count) return false;
            for (int i = 0; i < count; i++)
            {
                if (a[i] != b[i]) return false;
            }
            return true;
        }

        internal static void Fill<T>(ref T[] array, T value, int start, int count)
        {
            // The loop also stops at the array end, so a count running past it fills only what
            // fits.
            for (int i = start; i < start + count && i < array.Length; i++)
            {
                array[i] = value;
            }
        }

        /// <summary>
        /// 列番号 (0 から) を列名 ("A" から "IV") に変換します
        /// </summary>
        internal static string GetColumnName(int x)
        {
            string name = "";
            // Shifts to a 1-based base 26 with no zero digit, where A is 1; x = 27 becomes 28,
            // giving B and then A, so "AB".
            x++;
            while (x > 0)
            {
                name = (char)('A' + (x - 1) % 26) + name;
                x = (x - 1) / 26;
            }
            return name;
        }

        /// <summary>
        /// 図形の色 (OfficeArtCOLORREF) を変換します。
        /// 配色番号 (0x08xxxxxx) はパレット番号 (0x01xxxxxx) にし、それ以外はそのまま返します。
        /// </summary>
        internal static uint GetPaletteRGB(uint color)
        {
            if ((color & 0x08000000) != 0)
            {
                // Keeps the low 16 bits and sets bit 24, so 0x08000005 becomes 0x01000005.
                return 0x01000000 | (color & 0x0000FFFF);
            }
            return color;
        }

        /// <summary>
        /// 2 つの範囲 (終了位置を含む) が重なるかどうか
        /// </summary>
        internal static bool IntersectRect(int sx1, int sy1, int ex1, int ey1, int sx2, int sy2, int ex2, int ey2)
        {
            // Ends are inclusive, so column spans 0 to 2 and 2 to 5 overlap at column 2.
            return sx1 <= ex2 && sx2 <= ex1 && sy1 <= ey2 && sy2 <= ey1;
        }

        /// <summary>
        /// A1 形式の番地 ("A1", "$B$2", "A1:C3") を列・行番号 (0 から) に変換します
        /// </summary>
        /// <param name="sRelativFlg">開始位置の相対参照 (bit 0: 列, bit 1: 行)</param>
        /// <param name="eRelativFlg">終了位置の相対参照 (bit 0: 列, bit 1: 行)</param>
        internal static bool A1toXYW(string a1, ref int sx, ref int sy, ref int ex, ref int ey, ref int sRelativFlg, ref int eRelativFlg)
        {
            if (string.IsNullOrEmpty(a1)) return false;
            string[] parts = a1.Split(':');
            if (parts.Length > 2) return false;
            if (!A1toXY(parts[0], ref sx, ref sy, ref sRelativFlg)) return false;
            if (parts.Length == 1)
            {
                ex = sx;
                ey = sy;
                eRelativFlg = sRelativFlg;
                return true;
            }
            // The end is parsed on its own and not ordered against the start, so "C3:A1" is
            // accepted as written.
            return A1toXY(parts[1], ref ex, ref ey, ref eRelativFlg);
        }

        private static bool A1toXY(string a1, ref int x, ref int y, ref int relative)
        {
            int i = 0;
            // Both bits start set (relative); a leading $ clears bit 0 and a $ before the digits
            // clears bit 1, so "$B$2" gives 0.
            int flags = 3;
            int col = 0;
            int row = 0;
            if (i < a1.Length && a1[i] == '$') { flags &= ~1; i++; }
            int start = i;
            while (i < a1.Length && char.IsLetter(a1[i]))
            {
                // Letters count in base 26 with A as 1: "AB" is 28, stored as x 27; "IV" is 256,
                // the largest accepted.
                col = col * 26 + (char.ToUpperInvariant(a1[i]) - 'A' + 1);
                i++;
            }
            if (i == start || col > 256) return false;
            if (i < a1.Length && a1[i] == '$') { flags &= ~2; i++; }
            start = i;
            while (i < a1.Length && char.IsDigit(a1[i]))
            {
                row = row * 10 + (a1[i] - '0');
                // Stopping as soon as the row passes 65536 keeps a long digit run from overflowing
                // row.
                if (row > 65536) return false;
                i++;
            }
            // No digits, trailing text, or row 0 as in "A0" fails; x, y and relative change only
            // on success.
            if (i == start || i != a1.Length || row == 0) return false;
            x = col - 1;
            y = row - 1;
            relative = flags;
            return true;
        }

        /// <summary>
        /// セル番地
        /// </summary>
        internal class Cells
        {
            private int x;
            private int y;
            private int relFlags;

            /// <summary>
            /// Flags 3 marks both parts relative, so the name carries no $.
            /// </summary>
            internal Cells(int x, int y) : this(x, y, 3)
            {
            }

            /// <param name="relFlags">bit 0: 列が相対参照, bit 1: 行が相対参照 (絶対参照には $ を付けます)</param>
            internal Cells(int x, int y, int relFlags)
            {
                this.x = x;
                this.y = y;
                this.relFlags = relFlags;
            }

            internal string GetName()
            {
                // For example, Cells(27, 9, 0) yields "$AB$10" and Cells(1, 1) yields "B2".
                return string.Format("{0}{1}{2}{3}",
                    (relFlags & 1) != 0 ? "" : "$", GetColumnName(x),
                    (relFlags & 2) != 0 ? "" : "$", y + 1);
            }
        }
    }
}
