/*
 * Builds one list of the workbook's shared strings from raw SST and CONTINUE bodies plus later
 * additions, returns strings by index, and writes the whole list back. Parse decodes lazily into
 * strings, and stringIndex maps each distinct text to its first index; any BlockAreaCopy clears
 * that cache so the next call rebuilds it from both raw lists. WriteString reuses or appends a
 * string and sets stringNo, which the caller reads afterwards. WriteRecords re-encodes every
 * string into records of at most 8224 bytes and notes the EXTSST bucket positions as it goes.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;

namespace JalvoRia.Xls
{
    /// <summary>
    /// 共有文字列テーブル (SST / EXTSST)
    /// </summary>
    /// <remarks>
    /// The SST and CONTINUE data read from a book are kept as they came (sharedStrings, one node
    /// per record) and decoded on first use; strings written later are added to the table and to
    /// memorySharedStrings. The writer emits the whole table as SST, CONTINUE and EXTSST.
    /// The counters (cellCount is SST's cstTotal, stringCount its cstUnique) and the other state
    /// fields are SharedStringRecord's, the snapshot the serializer keeps of this table.
    /// </remarks>
    internal class SharedString : SharedStringRecord
    {
        /// <summary>読み込んだ SST と CONTINUE のデータ (BlockAreaCopy に渡されたまま)</summary>
        internal XlsList sharedStrings = new XlsList();
        /// <summary>読込み後に追加した文字列 (UTF-16)</summary>
        internal XlsList memorySharedStrings = new XlsList();

        private List<string> strings;
        private Dictionary<string, int> stringIndex;

        /// <summary>
        /// SST (先頭は cstTotal と cstUnique の 8 バイト) またはその CONTINUE のデータを追加します
        /// </summary>
        internal void BlockAreaCopy(byte[] bytes, int len)
        {
            // The first block appended to an empty list is tagged SST, and each later one
            // CONTINUE.
            sharedStrings.Append((sharedStrings.dataCount == 0 ? XlsRecordId.RECORD_SST : XlsRecordId.RECORD_CONTINUE), (short)len, bytes);
            strings = null;
        }

        /// <summary>
        /// EXTSST から区画の大きさを取り込みます
        /// </summary>
        internal bool Set_sst(byte[] bytes)
        {
            short dsst = XlsBitConverter.ToInt16(bytes, 0);
            // A dsst of zero or less is rejected and the current bucket size kept, which also
            // keeps the modulo in WriteRecords from dividing by zero.
            if (dsst <= 0) return false;
            sstBucketSize = dsst;
            return true;
        }

        /// <summary>
        /// 読み込んだデータから文字列の一覧を作ります
        /// </summary>
        internal void SetSharedString()
        {
            Parse();
            // orgStringCount takes the count as parsed at this point, read strings and any earlier
            // additions together.
            orgStringCount = stringCount;
        }

        internal string GetString(int index)
        {
            Parse();
            // An index outside the table gives an empty string rather than an exception.
            if (index < 0 || index >= strings.Count) return "";
            return strings[index];
        }

        /// <summary>
        /// 文字列をテーブルに加え (同じ文字列があればそれを使い)、その番号を stringNo にします
        /// </summary>
        internal void WriteString(string s)
        {
            Parse();
            int no;
            if (!stringIndex.TryGetValue(s, out no))
            {
                no = strings.Count;
                strings.Add(s);
                stringIndex[s] = no;
                byte[] bytes = Encoding.Unicode.GetBytes(s);
                // The new string is also kept as UTF-16 bytes, so a rebuild after a later
                // BlockAreaCopy finds it again at the end of the table.
                memorySharedStrings.Append(0, (short)bytes.Length, bytes);
                stringCount = (uint)strings.Count;
                isMemorySharedStringChange = true;
            }
            stringNo = (uint)no;
            // cellCount grows on every call, reuses included: writing A twice adds one string and
            // 2 to cellCount.
            cellCount++;
        }

        private void Parse()
        {
            if (strings != null) return;
            strings = new List<string>();
            stringIndex = new Dictionary<string, int>();
            List<byte[]> chunks = new List<byte[]>();
            short id = -1, len = -1;
            byte[] data = null;
            sharedStrings.Top();
            while (sharedStrings.Read(ref id, ref len, ref data) == 0)
            {
                byte[] chunk = new byte[len];
                Array.Copy(data, chunk, len);
                chunks.Add(chunk);
            }
            // With fewer than 8 bytes in the first block there is no cstTotal or cstUnique to
            // read, so the table holds only the added strings.
            if (chunks.Count > 0 && chunks[0].Length >= 8)
            {
                Reader r = new Reader(chunks);
                cellCount = r.UInt32();
                uint count = r.UInt32();
                // Stops after cstUnique strings or at the end of the data, whichever comes first.
                for (uint i = 0; i < count && !r.End; i++)
                {
                    Add(r.String());
                }
            }
            memorySharedStrings.Top();
            while (memorySharedStrings.Read(ref id, ref len, ref data) == 0)
            {
                Add(Encoding.Unicode.GetString(data, 0, len));
            }
            stringCount = (uint)strings.Count;
        }

        private void Add(string s)
        {
            // A duplicate still takes a slot, so indexes keep the file's order, but stringIndex
            // keeps the first position.
            if (!stringIndex.ContainsKey(s)) stringIndex[s] = strings.Count;
            strings.Add(s);
        }

        /// <summary>
        /// SST (と CONTINUE) と EXTSST を書き込みます
        /// </summary>
        /// <param name="w">ブックのストリーム (現在位置が SST の位置)</param>
        internal void WriteRecords(BinaryWriter w)
        {
            Parse();
            // 8224 is the largest record body BIFF8 allows: the 8228-byte record limit less the
            // 4-byte header.
            const int MAX = 8224;
            MemoryStream rec = new MemoryStream();
            short recId = XlsRecordId.RECORD_SST;
            long recStart = w.BaseStream.Position;
            List<uint> ibs = new List<uint>();
            List<ushort> offsets = new List<ushort>();
            // cstTotal is written as at least the number of unique strings.
            rec.Write(BitConverter.GetBytes(cellCount < stringCount ? stringCount : cellCount), 0, 4);
            rec.Write(BitConverter.GetBytes((uint)strings.Count), 0, 4);
            for (int i = 0; i < strings.Count; i++)
            {
                string s = strings[i];
                bool high = false;
                // One character above 0xFF makes the whole string 2 bytes per character; otherwise
                // each character takes 1 byte.
                foreach (char c in s) { if (c > 0xFF) { high = true; break; } }
                // The 3-byte string header is never split; move to a new record if it does not fit.
                if (rec.Length + 3 + (high ? 2 : 1) > MAX)
                {
                    Flush(w, ref recId, rec);
                    recStart = w.BaseStream.Position;
                }
                // Every sstBucketSize-th string records its absolute stream position and its
                // offset from the record start, header included: with a bucket size of 8, string 0
                // at body offset 8 of a record starting at 1000 gives 1012 and 12.
                if (i % sstBucketSize == 0)
                {
                    ibs.Add((uint)(recStart + 4 + rec.Length));
                    offsets.Add((ushort)(4 + rec.Length));
                }
                rec.Write(BitConverter.GetBytes((ushort)s.Length), 0, 2);
                // The option byte sets no rich-text or extended flags, so no run or extension data
                // follows the characters.
                rec.WriteByte((byte)(high ? 1 : 0));
                int pos = 0;
                while (pos < s.Length)
                {
                    // Room is counted in characters; a 2-byte string with one byte left has room 0
                    // and moves to a new record.
                    int room = (int)((MAX - rec.Length) / (high ? 2 : 1));
                    if (room <= 0)
                    {
                        Flush(w, ref recId, rec);
                        recStart = w.BaseStream.Position;
                        // A string carried into a CONTINUE must open with a new option byte that
                        // gives its character width.
                        rec.WriteByte((byte)(high ? 1 : 0));
                        continue;
                    }
                    int n = Math.Min(room, s.Length - pos);
                    byte[] b = high ? Encoding.Unicode.GetBytes(s.Substring(pos, n)) : XlsShared.Latin1.GetBytes(s.Substring(pos, n));
                    rec.Write(b, 0, b.Length);
                    pos += n;
                }
            }
            Flush(w, ref recId, rec);

            // EXTSST holds 2 bytes of bucket size plus 8 per bucket (position, offset, 2 reserved
            // bytes), so 3 buckets give a length of 26.
            w.Write((short)0x00FF);
            w.Write((short)(2 + ibs.Count * 8));
            w.Write((ushort)sstBucketSize);
            for (int i = 0; i < ibs.Count; i++)
            {
                w.Write(ibs[i]);
                w.Write(offsets[i]);
                w.Write((ushort)0);
            }
        }

        private static void Flush(BinaryWriter w, ref short recId, MemoryStream rec)
        {
            w.Write(recId);
            w.Write((short)rec.Length);
            w.Write(rec.GetBuffer(), 0, (int)rec.Length);
            rec.SetLength(0);
            // After the first flush, every later record is a CONTINUE.
            recId = XlsRecordId.RECORD_CONTINUE;
        }

        /// <summary>
        /// SST と CONTINUE のデータを続けて読みます。文字が CONTINUE をまたぐときは、
        /// 新しい CONTINUE の先頭のオプションバイトで文字の幅が変わります。
        /// </summary>
        private class Reader
        {
            private List<byte[]> chunks;
            private int chunk;
            private int pos;

            internal Reader(List<byte[]> chunks)
            {
                this.chunks = chunks;
            }

            internal bool End
            {
                get
                {
                    // Empty or used-up chunks are stepped over, so End is true only when no bytes
                    // remain in any chunk.
                    while (chunk < chunks.Count && pos >= chunks[chunk].Length) { chunk++; pos = 0; }
                    return chunk >= chunks.Count;
                }
            }

            private byte Byte()
            {
                if (End) throw new EndOfStreamException();
                return chunks[chunk][pos++];
            }

            internal ushort UInt16()
            {
                // C# evaluates operands left to right, so the low byte is read first, matching
                // little-endian order.
                return (ushort)(Byte() | (Byte() << 8));
            }

            internal uint UInt32()
            {
                return (uint)(UInt16() | (UInt16() << 16));
            }

            private void Skip(int count)
            {
                for (int i = 0; i < count; i++) Byte();
            }

            internal string String()
            {
                int cch = UInt16();
                byte grbit = Byte();
                // Rich-text runs (flag 0x08) and extended data (flag 0x04) are read only so they
                // can be skipped after the characters: 2 runs and no extension skip 8 bytes.
                int runs = (grbit & 0x08) != 0 ? UInt16() : 0;
                int ext = (grbit & 0x04) != 0 ? (int)UInt32() : 0;
                bool high = (grbit & 0x01) != 0;
                StringBuilder sb = new StringBuilder(cch);
                for (int i = 0; i < cch; i++)
                {
                    // When a chunk ends mid-string, the next chunk begins with an option byte
                    // whose bit 0 sets the width for the rest; with no chunk left, the string
                    // stops short.
                    if (pos >= chunks[chunk].Length)
                    {
                        chunk++;
                        pos = 0;
                        if (chunk >= chunks.Count) break;
                        high = (Byte() & 0x01) != 0;
                    }
                    sb.Append(high ? (char)UInt16() : (char)Byte());
                }
                Skip(runs * 4 + ext);
                return sb.ToString();
            }
        }
    }
}
