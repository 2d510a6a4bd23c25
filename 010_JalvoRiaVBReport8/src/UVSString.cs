/*
 * Stores text as a list of uint elements, where a character followed by a variation selector
 * (U+FE00 to U+FE0F or U+E0100 to U+E01EF) is packed into one element. The packed element holds
 * the base code point in bits 0 to 21, a selector index in bits 22 to 29, and the 0x40000000 flag
 * tested by IsCodeWithUVS. Append turns UTF-16 into this list in two passes, and GetCodeWithUVS
 * with ConvertFromUtf32 unpacks elements again for ToString. Length, the indexer and Substring
 * therefore count a base-plus-selector pair as one element, while IndexOf, Trim and TrimEnd work
 * on the string form and map back.
 */
using System.Text;
using System;
using System.Collections.Generic;

namespace JalvoRia.VBReport8
{
    public class UVSString: IEnumerable<uint>
    {
        /// <summary>
        /// 指定されたコードポイントがUVS付きかどうかを判定します。
        /// </summary>
        /// <param name="ch">コードポイント</param>
        /// <returns>true:UVS付き false:UVSなし</returns>
        public static Boolean IsCodeWithUVS(uint ch)
        {
            //第31ビットが立っているなら、UVS付き
            return (ch & 0x40000000) != 0;
        }
        /// <summary>
        /// 指定されたコードポイントからUVSの1文字目とUVSコードを取得します。
        /// </summary>
        /// <param name="ch">UVS付きのコードポイント</param>
        /// <returns>0番目：UVSの1文字目 1番目：UVSコード</returns>
        public static uint[] GetCodeWithUVS(uint ch)
        {
            // A plain value comes back as a one-element array, so callers must handle both array
            // lengths.
            if (!IsCodeWithUVS(ch))
            {
                //UVS付きでなければ、単純に返す
                return new uint[] { ch };
            }
			
            // Index 0 to 239 means U+E0100 plus the index, and 240 to 255 means U+FE00 plus the
            // low four bits. For example, U+845B packed with U+E0101 has field 1 and gives
            // {0x845B, 0xE0101}. Packed with U+FE0F it has field 255, which gives {0x845B,
            // 0xFE0F}.
            uint selectorField = (ch & 0x3FC00000) >> 22;
            uint selectorCodePoint = 0;
			
            if (selectorField >= 0 && selectorField <= 239)
            {
                selectorCodePoint = 0xe0100 | selectorField;
            }
            else
            {
                selectorCodePoint = 0xfe00 | (selectorField & 0xF);
            }
			
            return new uint[] { GetBaseCodePoint(ch), selectorCodePoint };
        }

        /// <summary>
        /// 指定されたコードポイントからUVS付きの1文字目を取得します。
        /// </summary>
        /// <param name="ch">UVS付きのコードポイント</param>
        /// <returns>0番目：UVSの1文字目</returns>
        public static uint GetBaseCodePoint(uint ch)
        {
            // Every Unicode scalar fits in 22 bits, so for an unpacked code point this mask
            // changes nothing.
            return ch & 0x3FFFFF;
        }

        /// <summary>
        /// 指定されたコードポイントからUVS付きの文字を取得します。
        /// </summary>
        /// <param name="ch">UVS付きのコードポイント</param>
        public static string ConvertFromUtf32(uint ch)
        {
            var sb = new StringBuilder();
            foreach (var codePoint in GetCodeWithUVS(ch))
            {
                // Char.ConvertFromUtf32 throws on surrogate values and on anything above U+10FFFF,
                // so every stored base must be a valid scalar value.
                sb.Append(Char.ConvertFromUtf32((int)codePoint));
            }
            return sb.ToString();
        }

        List<uint> internalCodepointList = new List<uint>();

        /// <summary>
        /// When false, Append drops control characters below U+0020. The flag is carried into every
        /// instance made by Clone, Substring, Trim, TrimEnd and the + operators.
        /// </summary>
        bool allowSystemCode = true;

        /// <summary>
        /// UVSStringクラスのインスタンスを初期化します。
        /// </summary>
        public UVSString()
        {

        }
        /// <summary>
        /// UVSStringクラスのインスタンスを初期化します。
        /// </summary>
        /// <param name="value">UVS付き文字列</param>
        public UVSString(string value) : this(value, true)
        {
            
        }
        /// <summary>
        /// UVSStringクラスのインスタンスを初期化します。
        /// </summary>
        /// <param name="value">UVS付き文字列</param>
        /// <param name="allowSystemCode">システムコードを含む場合にtrue</param>
        public UVSString(string value, Boolean allowSystemCode)
        {
            this.allowSystemCode = allowSystemCode;
            Set(value);
        }
        /// <summary>
        /// UVSStringクラスのインスタンスを初期化します。
        /// </summary>
        /// <param name="value">UVS付き文字列のコードポイントの配列</param>
        private UVSString(uint[] value, Boolean allowSystemCode)
        {
            this.allowSystemCode = allowSystemCode;
            this.internalCodepointList.AddRange(value);
        }

        /// <summary>
        /// 指定したインデックス番目のコードポイントを返します。
        /// </summary>
        public uint this[int index]
        {
            get
            {
                return internalCodepointList[index];
            }
        }

        /// <summary>
        /// 文字列を設定します。
        /// </summary>
        public string Value
        {
            set
            {
                Set(value);
            }
        }
        /// <summary>
        /// 現在のインスタンスの長さを取得します。
        /// </summary>
        public int Length
        {
            get 
            { 
                // Counts elements, not UTF-16 units. "A" followed by U+845B with U+E0100 has
                // Length 2 but a ToString() length of 4.
                return this.internalCodepointList.Count; 
            }
        }
        
        /// <summary>
        /// 現在のインスタンスのUVS付き文字列を返します。
        /// </summary>
        public override string ToString()
        {
            var sb = new StringBuilder();
            foreach (var codePoint in internalCodepointList)
            {
                sb.Append(ConvertFromUtf32(codePoint));
            }
            return sb.ToString();
        }
        /// <summary>
        /// 現在のインスタンスのUVS付き文字列と指定されたオブジェクトを比較します。
        /// </summary>
        public override Boolean Equals(object obj)
        {
            return base.Equals(obj);
        }
        /// <summary>
        /// 現在のインスタンスのハッシュ値を取得します。
        /// </summary>
        public override int GetHashCode()
        {
            return base.GetHashCode();
        }

        /// <summary>
        /// 2つのインスタンスのUVS付き文字列を連結します。
        /// </summary>
        /// <param name="a">UVSString</param>
        /// <param name="b">UVSString</param>
        public static UVSString operator +(UVSString a, UVSString b)
        {
            var result = a.Clone();
            // Copies b's elements as they are, so the result keeps a's allowSystemCode even if b
            // was built with a different setting.
            result.internalCodepointList.AddRange(b.internalCodepointList.ToArray());
            return result;
        }

        /// <summary>
        /// インスタンスのUVS付き文字列と文字列を連結します。
        /// </summary>
        /// <param name="a">UVSString</param>
        /// <param name="b">string</param>
        public static UVSString operator +(UVSString a, string b)
        {
            var result = a.Clone();
            // b is parsed on its own, so a selector at the start of b is dropped instead of being
            // packed into a's last element.
            result.Append(b);
            return result;
        }

        /// <summary>
        /// UVSStringと指定されたコードポイントを連結します。
        /// </summary>
        /// <param name="a">UVSString</param>
        /// <param name="b">コードポイント</param>
        public static UVSString operator +(UVSString a, int b)
        {
            var result = a.Clone();
            // The int is cast and stored as is, with no surrogate pairing or selector packing. It
            // must already be a code point or packed value that ToString can render.
            result.internalCodepointList.Add((uint)b);
            return result;
        }

        /// <summary>
        /// UVSStringの等価演算子
        /// </summary>
        /// <param name="a">UVSString</param>
        /// <param name="b">UVSString</param>
        public static Boolean operator ==(UVSString a, UVSString b)
        {
            if ((object)a == null) return (object)b == null;
            // This call binds to Equals(UVSString), so == compares the element lists one by one.
            // Two nulls count as equal.
            return a.Equals(b);
        }
        /// <summary>
        /// UVSStringの不等価演算子
        /// </summary>
        /// <param name="a">UVSString</param>
        /// <param name="b">UVSString</param>
        public static Boolean operator !=(UVSString a, UVSString b)
        {
            return !(a == b);
        }

        /// <summary>
        /// 文字列に含まれるコードポイントを繰り返す列挙子を返します。
        /// </summary>
        public IEnumerator<uint> GetEnumerator()
        {
            foreach (var code in this.internalCodepointList)
            {
                yield return code;
            }
            yield break;
        }

        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }

        /// <summary>
        /// 文字列がUVS付きかどうかを返します。
        /// </summary>
        public Boolean IsContainedUVS()
        {
            if (internalCodepointList == null)
            {
                return false;
            }

            foreach (var ch in internalCodepointList)
            {
                if (IsCodeWithUVS(ch))
                {
                    return true;
                }
            }

            return false;
        }

        /// <summary>
        /// このインスタンスと等しい内容で新しいインスタンスを生成します。
        /// </summary>
        /// <returns>新しいインスタンス</returns>
        public UVSString Clone()
        {
            return new UVSString(internalCodepointList.ToArray(), allowSystemCode);
        }

        /// <summary>
        /// 指定したオブジェクトがこのインスタンスと等しいかを判定します。
        /// </summary>
        /// <param name="b">比較対象</param>
        /// <returns>等しい場合にTrueを返します。</returns>
        public Boolean Equals(UVSString b)
        {
            if ((object)b == null) return false;
            if (this.internalCodepointList.Count != b.internalCodepointList.Count) return false;
            for (int i = 0; i < internalCodepointList.Count; i++)
            {
                if (this.internalCodepointList[i] != b.internalCodepointList[i]) return false;
            }
            return true;
        }

        /// <summary>
        /// 指定したインデックスから始まる部分文字列を返します。
        /// </summary>
        /// <param name="start">開始位置</param>
        /// <returns>部分文字列</returns>
        public UVSString Substring(int start)
        {
            return Substring(start, internalCodepointList.Count - start);
        }

        /// <summary>
        /// 指定したインデックスから指定した文字数でで構成される部分文字列を返します。
        /// </summary>
        /// <param name="start">部分文字列の開始位置</param>
        /// <param name="length">返す部分文字列の文字数</param>
        public UVSString Substring(int start, int length)
        {
            // Start and length count elements. A negative length throws when the array is
            // allocated, and a range past the end throws in List.CopyTo.
            var codePointArray = new uint[length];
            internalCodepointList.CopyTo(start, codePointArray, 0, codePointArray.Length);
            return new UVSString(codePointArray, this.allowSystemCode);
        }

        /// <summary>
        /// 先頭と末尾の空白文字をすべて削除します。
        /// </summary>
        public UVSString Trim()
        {
            // Works through the string form and re-parses it, so string.Trim decides what
            // whitespace is, and Append rebuilds each packed pair.
            return new UVSString(this.ToString().Trim(), this.allowSystemCode);
        }

        /// <summary>
        /// 末尾の指定した文字をすべて削除します。
        /// </summary>
        /// <param name="ch">文字</param>
        public UVSString TrimEnd(char ch)
        {
            return new UVSString(this.ToString().TrimEnd(ch), this.allowSystemCode);
        }

        /// <summary>
        /// 現在の文字列で指定された文字が見つかる位置を返します。見つからない場合は-1が返されます。
        /// </summary>
        /// <param name="value">検索する文字</param>
        public int IndexOf(char value)
        {
            return this.IndexOf(value.ToString());
        }

        /// <summary>
        /// 現在の文字列で指定された文字列が見つかる位置を返します。見つからない場合は-1が返されます。
        /// </summary>
        /// <param name="value">検索する文字列</param>
        public int IndexOf(string value)
        {
            // The match is found in the UTF-16 string, then mapped to an element index by
            // subtracting each element's rendered length until zero is reached. Take [U+0041,
            // U+845B with U+E0100], which renders as 4 chars. Searching for U+845B finds 1 and
            // returns element 1. Searching for the selector finds 2, which steps 2, 1, -2 and
            // returns -1 because the match begins inside an element.
            var index = this.ToString().IndexOf(value);
            if (index < 0) { return -1; }

            for (int i = 0; i < this.internalCodepointList.Count; i++)
			{
                if (index == 0)
                {
                    return i;
                }
                if (index < 0) { return -1; }

                index -= ConvertFromUtf32(internalCodepointList[i]).Length;
			}
            return -1;
        }

        void Set(string value)
        {
            this.internalCodepointList.Clear();
            Append(value);
        }
        
        void Append(string value)
        {
            // The first pass turns UTF-16 into code points, with -1 marking an entry to drop, and
            // last carries a pending high surrogate into the next char. The pair D840 DC0B becomes
            // 0x40 * 1024 + 0x0B + 0x10000 = 0x2000B. A high surrogate not followed by a low one
            // is discarded, and the current char is then handled on its own. A lone low surrogate,
            // or a control char when allowSystemCode is false, becomes -1. A high surrogate at the
            // very end is never added. The value must not be null.
            var codePoints = new List<long>();
            long last = -1;
            foreach (var ch in value)
            {
                if (last >= 55296 && last <= 56319)//If high surrogate
                {
                    last = ch >= 56320 && ch <= 57343 //And current char is low surrogate
                        ? (long)((last - 55296) * 1024.0 + (ch - 56320) + 65536) //then use UTF32.
                        : -1;
                }
                if (last == -1)
                {
                    last = ch;
                }

                if (last < 55296 || last > 56319) //if current character is NOT high surrogate
                {
                    if (last >= 56320 && last <= 57343)
                    {
                        last = -1; //if invalid current character, such as alone low surrogate.
                    }
                    if (last < 32 && !allowSystemCode)
                    {
                        last = -1;
                    }
                    codePoints.Add(last);
                    last = -1;
                }
            }
            // The second pass drops -1 entries and any selector with nothing to attach to, and
            // folds a selector into the element before it. Only the first selector after a base is
            // kept. For A, FE00, FE01, the code packs A with FE00, i++ skips FE00, and FE01 is
            // then skipped as standalone.
            for (int i = 0; i < codePoints.Count; i++)
            {
                last = codePoints[i];
                if (last == -1) continue;
                if (last >= 0xE0100 && last <= 0xE01EF) continue; //If UVS char, skip
                if (last >= 0xFE00 && last <= 0xFE0F) continue; //If UVS char, skip
                // Bases below U+0020 are never packed, so a selector after a control character is
                // dropped on the next iteration.
                if (last >= 32 && i+1 < codePoints.Count)
                {
                    long packedCodePoint = MekeCodeWithUvs(last, codePoints[i + 1]);
                    // MekeCodeWithUvs returns its input unchanged when the next entry is not a
                    // selector, including -1, and that is how a pair is detected.
                    if (last != packedCodePoint)
                    {
                        last = packedCodePoint;
                        i++;
                    }
                }
                internalCodepointList.Add((uint)last);
            }
        }
        /// <summary>
        /// 2 つのコードポイントを UVS 付きコードポイントに変換します。
        /// </summary>
        /// <param name="codepoint">UVSの1文字目</param>
        /// <param name="nextCodepoint">UVS</param>
        public static long MekeCodeWithUvs(long codepoint, long nextCodepoint)
        {
            // Bit 8 is set before the shift, so it lands on the 0x40000000 flag, with the selector
            // index in the eight bits below it. U+E0100 to U+E01EF give indexes 0 to 239, for
            // example 0xEF | 0x100 = 0x1EF. U+FE00 to U+FE0F give 240 to 255, for example 0x0F |
            // 0x1F0 = 0x1FF.
            if (nextCodepoint >= 0xE0100 && nextCodepoint <= 0xE01EF)
            {
                long selectorBits = ((nextCodepoint & 0xFF) | 0x100) << 22;
                codepoint |= selectorBits;
            }
            else if (nextCodepoint >= 0xFE00 && nextCodepoint <= 0xFE0F)
            {
                long selectorBits = ((nextCodepoint & 0xFF) | 0x1F0) << 22;
                codepoint |= selectorBits;
            }
            return codepoint;
        }

    }
}
