/*
 * Holds shared-string building state and converts it to and from a fixed 8252-byte block. GetBytes
 * writes the four counters, the whole blockBuffer, the position and size fields and two flags in
 * order through BitConverter. SetBytes reads them back with the same widths, so the two round-trip
 * as long as they change together.
 */
using System;
using System.Text;
using System.IO;

namespace JalvoRia.Xls
{
    #region SharedStringRecord
    internal class SharedStringRecord {
        /// <summary>
        /// 16 bytes of counters, 8224 buffer bytes, blockPos 4, sstBucketSize 2, absPos 4 and two
        /// one-byte flags add to 8252. It only presizes the stream.
        /// </summary>
        internal const ushort RECORD_SIZE = 8252;
        internal uint cellCount;
        internal uint stringCount;
        internal uint stringNo;
        internal uint orgStringCount;
        /// <summary>
        /// Copied at full length both ways, so its size fixes 8224 bytes of the layout; another
        /// length would shift every later field.
        /// </summary>
        internal byte[] blockBuffer = new byte[8224];
        internal int blockPos;
        internal short sstBucketSize = 8;
        internal uint absPos;
        internal bool isHeader = true;
        internal bool isMemorySharedStringChange = true;

        public SharedStringRecord() {
        }
        /// <summary>
        /// Field initializers run first, so fields SetBytes does not reach keep their defaults; its
        /// bool result is discarded.
        /// </summary>
        public SharedStringRecord(byte[] bytes) {
            SetBytes(bytes, 0);
        }
        internal byte[] GetBytes() {
            using (MemoryStream st = new MemoryStream(RECORD_SIZE)) {
                try {
                    st.Write(BitConverter.GetBytes(this.cellCount), 0, 4);
                    st.Write(BitConverter.GetBytes(this.stringCount), 0, 4);
                    st.Write(BitConverter.GetBytes(this.stringNo), 0, 4);
                    st.Write(BitConverter.GetBytes(this.orgStringCount), 0, 4);
                    st.Write(this.blockBuffer, 0, this.blockBuffer.Length);
                    st.Write(BitConverter.GetBytes(this.blockPos), 0, 4);
                    st.Write(BitConverter.GetBytes(this.sstBucketSize), 0, 2);
                    st.Write(BitConverter.GetBytes(this.absPos), 0, 4);
                    st.Write(BitConverter.GetBytes(this.isHeader), 0, 1);
                    st.Write(BitConverter.GetBytes(this.isMemorySharedStringChange), 0, 1);
                    return st.ToArray();
                }
                catch {
                    return null;
                }
            }
        }
        /// <summary>
        /// Reads from index in GetBytes order, needing index + 8252 bytes. Any exception gives
        /// false, with fields read before it already changed.
        /// </summary>
        internal bool SetBytes(byte[] bytes, int index) {
            try {
                this.cellCount = BitConverter.ToUInt32(bytes, index);
                index += 4;
                this.stringCount = BitConverter.ToUInt32(bytes, index);
                index += 4;
                this.stringNo = BitConverter.ToUInt32(bytes, index);
                index += 4;
                this.orgStringCount = BitConverter.ToUInt32(bytes, index);
                index += 4;
                Array.Copy(bytes, index, this.blockBuffer, 0, this.blockBuffer.Length);
                index += this.blockBuffer.Length;
                this.blockPos = BitConverter.ToInt32(bytes, index);
                index += 4;
                this.sstBucketSize = BitConverter.ToInt16(bytes, index);
                index += 2;
                this.absPos = BitConverter.ToUInt32(bytes, index);
                index += 4;
                this.isHeader = BitConverter.ToBoolean(bytes, index);
                index += 1;
                // Last field, so index is not advanced.
                this.isMemorySharedStringChange = BitConverter.ToBoolean(bytes, index);
                return true;
            }
            catch {
                return false;
            }
        }
    }
    #endregion SharedStringRecord
}
