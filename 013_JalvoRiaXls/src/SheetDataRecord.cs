/*
 * Holds per-sheet state, plain counters plus thirteen fixed-size sub-records, and converts it to
 * and from a fixed 238-byte block. GetBytes writes the scalars, then a fixed number of bytes from
 * each sub-record's GetBytes, then the print settings and tab flag. SetBytes reads the same
 * sequence, handing each sub-record its slice through its own SetBytes and stepping index by the
 * same widths. The sub-record widths appear as literals in both methods, so a size change must be
 * made in both.
 */
using System;
using System.IO;
using System.Text;

namespace JalvoRia.Xls
{
    #region SheetDataRecord
    internal class SheetDataRecord {
        /// <summary>
        /// 39 bytes of leading scalars, 190 across the sub-records and 9 bytes of print settings
        /// and tab flag add to 238. It only presizes the stream.
        /// </summary>
        internal const ushort RECORD_SIZE = 238;

        internal int currentX = 0;
        internal int currentY = 0;
        internal short sx = 0;
        internal short ex = 0;
        internal int dataSize = 0;
        internal int rowCount = 0;
        internal int blockCount = 0;
        internal short isDispGrid = 1;
        internal short standWidth;
        internal short sheetState;
        internal bool isFit = false;

        /// <summary>
        /// Wrapped values; GetBytes and SetBytes read and write their value field as 4-byte ints.
        /// </summary>
        internal RefValue<int> sPoint = new RefValue<int>();
        internal RefValue<int> ePoint = new RefValue<int>();
        internal ushort printGridLines;
        internal ushort printHeadNo;
        internal ushort printHCenter;
        internal ushort printVCenter;
        internal bool isTabSelected;

        internal MERGECELL MERGECELL = new MERGECELL();
        internal WINDOW2 WINDOW2 = new WINDOW2();
        internal SETUP SETUP = new SETUP();
        internal SETUP2 SETUP2 = new SETUP2();
        internal WINDOW WINDOW = new WINDOW();
        internal GCW GCW = new GCW();
        internal MARGIN MARGIN = new MARGIN();
        internal WSBOOL WSBOOL = new WSBOOL();
        internal INDEX INDEX = new INDEX();
        internal DEFAULTROWHEIGHT DEFAULTROWHEIGHT = new DEFAULTROWHEIGHT();
        internal DEFCOLWIDTH DEFCOLWIDTH = new DEFCOLWIDTH();
        internal SCL SCL = new SCL();
        internal GUTS GUTS = new GUTS();

        /// <summary>
        /// Only this constructor sets sPoint to 16777216 and ePoint to -1. The byte[] constructor
        /// does not chain here, so there both come from the block alone.
        /// </summary>
        public SheetDataRecord() {
            sPoint.value = 16777216;
            ePoint.value = -1;
        }
        public SheetDataRecord(byte[] bytes) {
            // The SetBytes result is ignored; on a null or short array, fields not yet reached
            // keep their initializer values.
            this.SetBytes(bytes, 0);
        }
        internal byte[] GetBytes() {
            using (MemoryStream st = new MemoryStream(RECORD_SIZE)) {
                try {
                    st.Write(BitConverter.GetBytes(this.sPoint.value), 0, 4);
                    st.Write(BitConverter.GetBytes(this.ePoint.value), 0, 4);
                    st.Write(BitConverter.GetBytes(this.currentX), 0, 4);
                    st.Write(BitConverter.GetBytes(this.currentY), 0, 4);
                    st.Write(BitConverter.GetBytes(this.sx), 0, 2);
                    st.Write(BitConverter.GetBytes(this.ex), 0, 2);
                    st.Write(BitConverter.GetBytes(this.dataSize), 0, 4);
                    st.Write(BitConverter.GetBytes(this.rowCount), 0, 4);
                    st.Write(BitConverter.GetBytes(this.blockCount), 0, 4);
                    st.Write(BitConverter.GetBytes(this.isDispGrid), 0, 2);
                    st.Write(BitConverter.GetBytes(this.standWidth), 0, 2);
                    st.Write(BitConverter.GetBytes(this.sheetState), 0, 2);
                    st.Write(BitConverter.GetBytes(this.isFit), 0, 1);
                    // Each sub-record must return at least its fixed width, 8 here, or Write
                    // throws and GetBytes returns null. Bytes past that width are dropped.
                    st.Write(this.MERGECELL.GetBytes(), 0, 8);
                    st.Write(this.WINDOW2.GetBytes(), 0, 18);
                    st.Write(this.SETUP.GetBytes(), 0, 34);
                    st.Write(this.SETUP2.GetBytes(), 0, 18);
                    st.Write(this.WINDOW.GetBytes(), 0, 10);
                    st.Write(this.GCW.GetBytes(), 0, 34);
                    st.Write(this.MARGIN.GetBytes(), 0, 32);
                    st.Write(this.WSBOOL.GetBytes(), 0, 2);
                    st.Write(this.INDEX.GetBytes(), 0, 16);
                    st.Write(this.DEFAULTROWHEIGHT.GetBytes(), 0, 4);
                    st.Write(this.DEFCOLWIDTH.GetBytes(), 0, 2);
                    st.Write(this.SCL.GetBytes(), 0, 4);
                    st.Write(this.GUTS.GetBytes(), 0, 8);
                    st.Write(BitConverter.GetBytes(this.printGridLines), 0, 2);
                    st.Write(BitConverter.GetBytes(this.printHeadNo), 0, 2);
                    st.Write(BitConverter.GetBytes(this.printHCenter), 0, 2);
                    st.Write(BitConverter.GetBytes(this.printVCenter), 0, 2);
                    st.Write(BitConverter.GetBytes(this.isTabSelected), 0, 1);
                    return st.ToArray();
                }
                catch {
                    return null;
                }
            }
        }
        /// <summary>
        /// Reads in GetBytes order from index, needing index + 238 bytes. Sub-record SetBytes
        /// results are not checked, and index advances by the fixed widths regardless. Only an
        /// exception, here or inside a sub-record, ends the read with false.
        /// </summary>
        internal bool SetBytes(byte[] bytes, int index) {
            try {
                this.sPoint.value = BitConverter.ToInt32(bytes, index);
                index += 4;
                this.ePoint.value = BitConverter.ToInt32(bytes, index);
                index += 4;
                this.currentX = BitConverter.ToInt32(bytes, index);
                index += 4;
                this.currentY = BitConverter.ToInt32(bytes, index);
                index += 4;
                this.sx = BitConverter.ToInt16(bytes, index);
                index += 2;
                this.ex = BitConverter.ToInt16(bytes, index);
                index += 2;
                this.dataSize = BitConverter.ToInt32(bytes, index);
                index += 4;
                this.rowCount = BitConverter.ToInt32(bytes, index);
                index += 4;
                this.blockCount = BitConverter.ToInt32(bytes, index);
                index += 4;
                this.isDispGrid = BitConverter.ToInt16(bytes, index);
                index += 2;
                this.standWidth = BitConverter.ToInt16(bytes, index);
                index += 2;
                this.sheetState = BitConverter.ToInt16(bytes, index);
                index += 2;
                this.isFit = BitConverter.ToBoolean(bytes, index);
                index += 1;
                // The sub-record reads straight from the shared array at this offset; the width
                // added next must equal what its GetBytes contributes.
                this.MERGECELL.SetBytes(bytes, index);
                index += 8;
                this.WINDOW2.SetBytes(bytes, index);
                index += 18;
                this.SETUP.SetBytes(bytes, index);
                index += 34;
                this.SETUP2.SetBytes(bytes, index);
                index += 18;
                this.WINDOW.SetBytes(bytes, index);
                index += 10;
                this.GCW.SetBytes(bytes, index);
                index += 34;
                this.MARGIN.SetBytes(bytes, index);
                index += 32;
                this.WSBOOL.SetBytes(bytes, index);
                index += 2;
                this.INDEX.SetBytes(bytes, index);
                index += 16;
                this.DEFAULTROWHEIGHT.SetBytes(bytes, index);
                index += 4;
                this.DEFCOLWIDTH.SetBytes(bytes, index);
                index += 2;
                this.SCL.SetBytes(bytes, index);
                index += 4;
                this.GUTS.SetBytes(bytes, index);
                index += 8;
                // Read as signed and cast to ushort; in the default unchecked context the bit
                // pattern is kept, so a stored 0xFFFF reads as -1 and becomes 65535.
                this.printGridLines = (ushort)BitConverter.ToInt16(bytes, index);
                index += 2;
                this.printHeadNo = (ushort)BitConverter.ToInt16(bytes, index);
                index += 2;
                this.printHCenter = (ushort)BitConverter.ToInt16(bytes, index);
                index += 2;
                this.printVCenter = (ushort)BitConverter.ToInt16(bytes, index);
                index += 2;
                // Last field, so index is not advanced.
                this.isTabSelected = BitConverter.ToBoolean(bytes, index);
                return true;
            }
            catch {
                return false;
            }
        }
    }
    #endregion SheetDataRecord
}
