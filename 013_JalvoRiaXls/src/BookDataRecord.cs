/*
 * Holds book-wide state as flat fields and converts it to and from one fixed 2650-byte block.
 * GetBytes writes each field in order through BitConverter, so numbers are in the platform's byte
 * order. SetBytes reads the same fields back in the same order and widths, so the two round-trip
 * as long as both change together. The overlay part is written through OverlayInfo.GetBytes but
 * read back inline as two 512-byte UTF-16 names and a flag.
 */
using System;
using System.IO;
using System.Text;

namespace JalvoRia.Xls
{
    #region BookDataRecord
    internal class BookDataRecord {
        /// <summary>
        /// Equals the sum of every width written in GetBytes: 14 bytes of leading scalars, the
        /// 1538-byte externSheet block, 1025 overlay bytes and the remaining scalars. It only
        /// presizes the stream, which still grows if more is written.
        /// </summary>
        internal const ushort RECORD_SIZE = 2650;
        internal int maxSheet = 0;
        internal int baseFmtNo = 176;
        internal int currentSheetNo;
        /// <summary>
        /// Copied whole in both directions, so its length fixes 1538 bytes of the layout. An array
        /// of another length would shift every later field.
        /// </summary>
        internal byte[] externSheet = new byte[1538];
        internal int xtiCount = 0;
        internal double defaultFontPoint = 11.0;
        internal bool isNormalEnd;
        internal bool isReadMode;

        internal int colOffset;
        internal int colOffset2;
        internal int rowOffset;
        internal ushort selectSheetNo;
        internal uint macro;
        internal short colSheetNo;
        internal short colSheetNo2;
        internal short rowSheetNo;
        internal short groupSheetNo;
        internal int version;

        internal double rowHeight;
        /// <summary>
        /// Starts at -1; SetBytes overwrites it, like the other defaults, with whatever the block
        /// holds.
        /// </summary>
        internal int posCount = -1;
        internal int rowCount;
        internal int rowMax;
        internal bool isProtect;
        /// <summary>
        /// Serialized as exactly 1025 bytes, the span SetBytes reads as 512 bytes for fileName, 512
        /// for templateFileName and 1 for isOverWrite.
        /// </summary>
        internal OverlayInfo overlayInfo = new OverlayInfo();
        internal int isContinue;
        internal bool isOverWrite;
        internal bool isOverlay;
        internal int defaultColWidth = 2304;

        public BookDataRecord() {
        }
        /// <summary>
        /// Field initializers run first, so if SetBytes fails part-way the fields it has not
        /// reached keep their defaults. Its bool result is discarded here.
        /// </summary>
        public BookDataRecord(byte[] bytes) {
            this.SetBytes(bytes, 0);
        }
        /// <summary>
        /// Returns the 2650-byte image, or null if any write throws, for example when
        /// overlayInfo.GetBytes returns fewer than 1025 bytes.
        /// </summary>
        internal byte[] GetBytes() {
            using (MemoryStream st = new MemoryStream(RECORD_SIZE)) {
                try {
                    // BitConverter.GetBytes(bool) yields one byte, so each flag takes one byte.
                    // Other values use their full size: 4 for int and uint, 2 for short and
                    // ushort, 8 for double.
                    st.Write(BitConverter.GetBytes(this.isNormalEnd), 0, 1);
                    st.Write(BitConverter.GetBytes(this.isReadMode), 0, 1);
                    st.Write(BitConverter.GetBytes(this.maxSheet), 0, 4);
                    st.Write(BitConverter.GetBytes(this.baseFmtNo), 0, 4);
                    st.Write(BitConverter.GetBytes(this.currentSheetNo), 0, 4);
                    st.Write(this.externSheet, 0, this.externSheet.Length);
                    st.Write(BitConverter.GetBytes(this.xtiCount), 0, 4);
                    st.Write(BitConverter.GetBytes(this.defaultFontPoint), 0, 8);
                    st.Write(BitConverter.GetBytes(this.colOffset), 0, 4);
                    st.Write(BitConverter.GetBytes(this.colOffset2), 0, 4);
                    st.Write(BitConverter.GetBytes(this.rowOffset), 0, 4);
                    st.Write(BitConverter.GetBytes(this.selectSheetNo), 0, 2);
                    st.Write(BitConverter.GetBytes(this.macro), 0, 4);
                    st.Write(BitConverter.GetBytes(this.colSheetNo), 0, 2);
                    st.Write(BitConverter.GetBytes(this.colSheetNo2), 0, 2);
                    st.Write(BitConverter.GetBytes(this.rowSheetNo), 0, 2);
                    st.Write(BitConverter.GetBytes(this.groupSheetNo), 0, 2);
                    st.Write(BitConverter.GetBytes(this.version), 0, 4);
                    st.Write(BitConverter.GetBytes(this.rowHeight), 0, 8);
                    st.Write(BitConverter.GetBytes(this.posCount), 0, 4);
                    st.Write(BitConverter.GetBytes(this.rowCount), 0, 4);
                    st.Write(BitConverter.GetBytes(this.rowMax), 0, 4);
                    st.Write(BitConverter.GetBytes(this.isProtect), 0, 1);
                    // Only the first 1025 bytes of the overlay image are taken; SetBytes decodes
                    // that same span field by field.
                    st.Write(this.overlayInfo.GetBytes(), 0, 1025);
                    st.Write(BitConverter.GetBytes(this.isContinue), 0, 4);
                    st.Write(BitConverter.GetBytes(this.isOverWrite), 0, 1);
                    st.Write(BitConverter.GetBytes(this.isOverlay), 0, 1);
                    st.Write(BitConverter.GetBytes(this.defaultColWidth), 0, 4);
                    return st.ToArray();
                }
                catch {
                    return null;
                }
            }
        }
        /// <summary>
        /// Reads fields from index in the same order and widths as GetBytes, advancing index after
        /// each, so it needs index + 2650 bytes. Any exception, such as from a null or too-short
        /// array, gives false, and fields read before the failure are already updated.
        /// </summary>
        internal bool SetBytes(byte[] bytes, int index) {
            try {
                this.isNormalEnd = BitConverter.ToBoolean(bytes, index);
                index += 1;
                this.isReadMode = BitConverter.ToBoolean(bytes, index);
                index += 1;
                this.maxSheet = BitConverter.ToInt32(bytes, index);
                index += 4;
                this.baseFmtNo = BitConverter.ToInt32(bytes, index);
                index += 4;
                this.currentSheetNo = BitConverter.ToInt32(bytes, index);
                index += 4;
                Array.Copy(bytes, index, this.externSheet, 0, this.externSheet.Length);
                index += this.externSheet.Length;
                this.xtiCount = BitConverter.ToInt32(bytes, index);
                index += 4;
                this.defaultFontPoint = BitConverter.ToDouble(bytes, index);
                index += 8;
                this.colOffset = BitConverter.ToInt32(bytes, index);
                index += 4;
                this.colOffset2 = BitConverter.ToInt32(bytes, index);
                index += 4;
                this.rowOffset = BitConverter.ToInt32(bytes, index);
                index += 4;
                this.selectSheetNo = BitConverter.ToUInt16(bytes, index);
                index += 2;
                this.macro = BitConverter.ToUInt32(bytes, index);
                index += 4;
                this.colSheetNo = BitConverter.ToInt16(bytes, index);
                index += 2;
                this.colSheetNo2 = BitConverter.ToInt16(bytes, index);
                index += 2;
                this.rowSheetNo = BitConverter.ToInt16(bytes, index);
                index += 2;
                this.groupSheetNo = BitConverter.ToInt16(bytes, index);
                index += 2;
                this.version = BitConverter.ToInt32(bytes, index);
                index += 4;
                this.rowHeight = BitConverter.ToDouble(bytes, index);
                index += 8;
                this.posCount = BitConverter.ToInt32(bytes, index);
                index += 4;
                this.rowCount = BitConverter.ToInt32(bytes, index);
                index += 4;
                this.rowMax = BitConverter.ToInt32(bytes, index);
                index += 4;
                this.isProtect = BitConverter.ToBoolean(bytes, index);
                index += 1;
                // A fresh OverlayInfo drops every value of the previous one. Each name is 256
                // UTF-16 code units with trailing NUL characters removed, so a name with no
                // padding comes back unchanged.
                this.overlayInfo = new OverlayInfo();
                this.overlayInfo.fileName = Encoding.Unicode.GetString(bytes, index, 512).TrimEnd(new char[] { (char)0 });
                index += 512;
                this.overlayInfo.templateFileName = Encoding.Unicode.GetString(bytes, index, 512).TrimEnd(new char[] { (char)0 });
                index += 512;
                this.overlayInfo.isOverWrite = BitConverter.ToBoolean(bytes, index);
                index += 1;
                this.isContinue = BitConverter.ToInt32(bytes, index);
                index += 4;
                this.isOverWrite = BitConverter.ToBoolean(bytes, index);
                index += 1;
                this.isOverlay = BitConverter.ToBoolean(bytes, index);
                index += 1;
                // Last field, so index is not advanced.
                this.defaultColWidth = BitConverter.ToInt32(bytes, index);
                return true;
            }
            catch {
                return false;
            }
        }
    }
    #endregion BookDataRecord
}
