/*
 * Keeps an in-memory list of tagged records, each a header (id, ext, length, type) plus a data
 * buffer, and converts several structures to and from such records. The Backup overloads flatten a
 * value under a type code and append it: 97 raw bytes or string, 98/99 unsorted or sorted XlsList,
 * 100 XlsListEs, 101 page breaks, 103 bit table, 104 variable names, 105 string array. The Restore
 * overloads take a given record or find one by id and that code, then rebuild the target. SaveFile
 * writes each record as its 12-byte header followed by its data. LoadFile parses that layout back,
 * re-adding each record through Backup.
 */
using System;
using System.IO;
using System.Collections.Generic;
using JalvoRia.VBReport8;

namespace JalvoRia.Xls
{
    #region Serializer
    internal class Serializer : IDisposable {
        /// <summary>
        /// Records are kept in insertion order; SaveFile writes them in this order and SearchRecord
        /// returns the earliest match.
        /// </summary>
        internal List<SerializeRecord> serializeTable = new List<SerializeRecord>();
        /// <summary>
        /// Running total of hdr.len + 12 for every added record, so GetSize matches what SaveFile
        /// writes. Only Init and Release reset it.
        /// </summary>
        internal int dataSize;
        protected bool disposed = false;

        public Serializer() {
        }
        public void Dispose() {
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }
        /// <summary>
        /// After disposal the table is null, so any later call that touches it throws.
        /// </summary>
        protected virtual void Dispose(bool disposing) {
            if (!this.disposed) {
                if (disposing) {
                    if (this.serializeTable != null) {
                        this.serializeTable.Clear();
                        this.serializeTable = null;
                    }
                }
                disposed = true;
            }
        }
        /// <summary>
        /// Resets only the size counter and leaves the table as is; Release empties both.
        /// </summary>
        internal void Init() {
            this.dataSize = 0;
        }
        internal void Release() {
            this.serializeTable.Clear();
            this.Init();
        }
        internal int AddRecord(SerializeRecord rec) {
            // The 12 counts the header that SaveFile writes before each data block, so a 10-byte
            // record adds 22. Always returns 0.
            this.dataSize += rec.hdr.len + 12;
            this.serializeTable.Add(rec);
            return 0;
        }
        internal int GetSize() {
            return this.dataSize;
        }
        /// <summary>
        /// Copies len bytes into a new buffer, so later changes to the caller's array do not reach
        /// the stored record; data must hold at least len bytes. A null data leaves the buffer
        /// zero-filled, and a negative type falls back to 97, the raw-bytes code.
        /// </summary>
        internal int Backup(short id, short ext, int len, byte[] data, short type) {
            SerializeRecord rec = new SerializeRecord();
            rec.data = new byte[len];
            rec.hdr.id = id;
            rec.hdr.ext = ext;
            rec.hdr.len = len;
            if (type < 0) {
                type = 97;
            }
            rec.hdr.type = type;
            if (data != null) {
                Array.Copy(data, rec.data, len);
            }
            return this.AddRecord(rec);
        }
        internal int Backup(short id, short ext, string s, short type) {
            if (s == null) {
                s = "";
            }
            // Encoding.Unicode is UTF-16 little-endian, two bytes per code unit, so "AB" becomes a
            // 4-byte record under the caller's type. Restoring the raw form returns those bytes,
            // not a string.
            byte[] bytes = System.Text.Encoding.Unicode.GetBytes(s);
            return this.Backup(id, ext, bytes.Length, bytes, type);
        }
        /// <summary>
        /// Sort mode uses type 99 and gives each node 8 more header bytes. Otherwise type 98 with a
        /// 4-byte header is used. The record length comes from list.dataSize plus 8 per node in
        /// sort mode.
        /// </summary>
        internal int Backup(short id, short ext, XlsList list, bool sortMode) {
            SerializeRecord rec = new SerializeRecord();
            int size = list.dataSize;
            int hdrSize = 4;
            rec.hdr.type = 98;
            if (sortMode) {
                size += list.dataCount * 8;
                hdrSize += 8;
                rec.hdr.type = 99;
            }
            rec.hdr.id = id;
            rec.hdr.ext = ext;
            rec.hdr.len = size;
            rec.data = new byte[size];
            int pos = 0;
            short x = -1, y = -1;
            byte[] b = null;
            // Top rewinds the list, and the loop runs while Read returns 0. The x, y and b it
            // fills go unused; the current node is taken from nowNode.
            list.Top();
            while (list.Read(ref x, ref y, ref b) == 0) {
                XlsListNode node = list.nowNode;
                // Each entry is node.len data bytes plus the header size chosen above, copied from
                // node.GetBytes(sortMode).
                int wkSize = node.len + hdrSize;
                Array.Copy(node.GetBytes(sortMode), 0, rec.data, pos, wkSize);
                pos += wkSize;
            }
            return this.AddRecord(rec);
        }
        internal int Backup(short id, short ext, XlsListEs list) {
            SerializeRecord rec = new SerializeRecord();
            int nodeCount = list.nodeList.Count;
            // Every node takes a 12-byte prefix plus its data. Restore reads a 32-bit value at
            // offset 0 of that prefix, a count at 8 and the data length at 10.
            int bufSize = list.dataSize + (nodeCount * 12);
            rec.data = new byte[bufSize];
            rec.hdr.id = id;
            rec.hdr.ext = ext;
            rec.hdr.len = bufSize;
            rec.hdr.type = 100;
            int pos = 0;
            for (int cnt = 0; cnt < nodeCount; cnt++) {
                XlsListEsNode node = list.nodeList[cnt];
                int sz = node.len + 12;
                Array.Copy(node.GetBytes(), 0, rec.data, pos, sz);
                pos += sz;
            }
            return this.AddRecord(rec);
        }
        internal int Backup(short id, short ext, PageBreak pageBreak) {
            SerializeRecord rec = new SerializeRecord();
            int cnt = pageBreak.Count;
            // Two bytes per break, so 3 breaks give a 6-byte record of type 101. Only the low two
            // bytes of each BitConverter result are copied.
            int bufSize = cnt * 2;
            rec.data = new byte[bufSize];
            rec.hdr.id = id;
            rec.hdr.ext = ext;
            rec.hdr.len = bufSize;
            rec.hdr.type = 101;
            int pos = 0;
            for (int l = 0; l < cnt; l++) {
                Array.Copy(BitConverter.GetBytes(pageBreak.pageBreakList[l]), 0, rec.data, pos, 2);
                pos += 2;
            }
            return this.AddRecord(rec);
        }
        internal int Backup(short id, short ext, BitTable bitTable) {
            SerializeRecord rec = new SerializeRecord();
            // Stores byteCount bytes as type 103; with no data array the record is that many zero
            // bytes.
            int bufSize = bitTable.byteCount;
            rec.data = new byte[bufSize];
            rec.hdr.id = id;
            rec.hdr.ext = ext;
            rec.hdr.len = bufSize;
            rec.hdr.type = 103;
            if (bitTable.data != null) {
                Array.Copy(bitTable.data, 0, rec.data, 0, bufSize);
            }
            return this.AddRecord(rec);
        }
        /// <summary>
        /// Each string is stored as a 4-byte byte count followed by its UTF-16 bytes, so ["AB", ""]
        /// gives 4+4 + 4+0 = 12 bytes of type 105.
        /// </summary>
        internal int Backup(short id, short ext, string[] s) {
            SerializeRecord rec = new SerializeRecord();
            int cnt = s.Length;
            int bufSize = 0;
            for (int l = 0; l < cnt; l++) {
                bufSize += System.Text.Encoding.Unicode.GetByteCount(s[l]) + 4;
            }
            rec.data = new byte[bufSize];
            rec.hdr.id = id;
            rec.hdr.ext = ext;
            rec.hdr.len = bufSize;
            rec.hdr.type = 105;
            int pos = 0;
            for (int l = 0; l < cnt; l++) {
                byte[] wkBytes = System.Text.Encoding.Unicode.GetBytes(s[l]);
                Array.Copy(BitConverter.GetBytes(wkBytes.Length), 0, rec.data, pos, 4);
                pos += 4;
                Array.Copy(wkBytes, 0, rec.data, pos, wkBytes.Length);
                pos += wkBytes.Length;
            }
            return this.AddRecord(rec);
        }
        internal int Backup(short id, short ext, XlsVarName xlsVarName) {
            SerializeRecord rec = new SerializeRecord();
            int cnt = xlsVarName.varNameList.Count;
            int bufSize = 0;
            for (int l = 0; l < cnt; l++) {
                VarName varName = xlsVarName.varNameList[l];
                // Each name entry is len*2 + 8 bytes, for example 14 for len 3, the same step
                // Restore uses to walk the record.
                bufSize += varName.len * 2 + 8;
            }
            rec.data = new byte[bufSize];
            rec.hdr.id = id;
            rec.hdr.ext = ext;
            rec.hdr.len = bufSize;
            rec.hdr.type = 104;
            int pos = 0;
            for (int l = 0; l < cnt; l++) {
                VarName varName = xlsVarName.varNameList[l];
                byte[] wkBytes = varName.GetBytes();
                // bufSize is reused as the per-entry size; the total was already used to allocate
                // rec.data.
                bufSize = (varName.len * 2) + 8;
                Array.Copy(wkBytes, 0, rec.data, pos, bufSize);
                pos += bufSize;
            }
            return this.AddRecord(rec);
        }
        /// <summary>
        /// Linear search returning the first record whose id and type both match, or null; ext is
        /// not compared.
        /// </summary>
        internal SerializeRecord SearchRecord(short id, short type) {
            int len = this.serializeTable.Count;
            for (int l = 0; l < len; l++) {
                SerializeRecord rec = this.serializeTable[l];
                if (rec.hdr.id == id && rec.hdr.type == type) {
                    return rec;
                }
            }
            return null;
        }
        /// <summary>
        /// Uses rec if given, else the first type-97 record with this id, and returns -1 only when
        /// none exists. A negative len, or one past the record's length, means the whole record:
        /// len -1 on a 10-byte record copies 10. bytes is allocated only when null, so a caller's
        /// array must hold len bytes.
        /// </summary>
        internal int Restore(SerializeRecord rec, short id, int len, ref byte[] bytes) {
            if (rec == null) {
                rec = this.SearchRecord(id, 97);
                if (rec == null) {
                    return -1;
                }
            }
            if (len > rec.hdr.len || len < 0) {
                len = rec.hdr.len;
            }
            if (len > 0) {
                if (bytes == null) {
                    bytes = new byte[len];
                }
                Array.Copy(rec.data, bytes, len);
            }
            return 0;
        }
        /// <summary>
        /// The lookup type follows sortMode, but the parsing branch follows the record's own type,
        /// so a record passed in directly decides the layout. The list is cleared before any entry
        /// is appended.
        /// </summary>
        internal int Restore(SerializeRecord rec, short id, ref XlsList list, bool sortMode) {
            if (rec == null) {
                rec = this.SearchRecord(id, (sortMode == true) ? (short)99 : (short)98);
                if (rec == null) {
                    return -1;
                }
            }
            list.Clear();
            int len = rec.hdr.len;
            int pos = 0;
            while (pos < len) {
                // In both layouts the first two shorts are x and y, and y is the entry's data
                // length.
                short x = BitConverter.ToInt16(rec.data, pos);
                short y = BitConverter.ToInt16(rec.data, pos + 2);
                // Sorted entries carry 8 more header bytes after x and y: two single bytes and a
                // ushort passed to SortedAppend, with the data 8 bytes later. With y = 5, pos
                // moves by 4 + 5 + 8 = 17.
                if (rec.hdr.type == 99) {
                    pos = pos + 4;
                    list.SortedAppend(x, y, rec.data, pos + 8, BitConverter.ToUInt16(rec.data, pos + 2),
                        rec.data[pos + 1], rec.data[pos], 1, 0);
                    pos = pos + y + 8;
                }
                else {
                    pos = pos + 4;
                    list.Append(x, y, rec.data, pos);
                    pos = pos + y;
                }
            }
            return 0;
        }
        /// <summary>
        /// Reads the type-99 layout into an XlsListEx. y is still the data length and is also
        /// passed as the last argument. The short at offset 10, inside the extra header, is passed
        /// as the count.
        /// </summary>
        internal int Restore(SerializeRecord rec, short id, ref XlsListEx list) {
            if (rec == null) {
                rec = this.SearchRecord(id, 99);
                if (rec == null) { 
                    return -1;
                }
            }
            list.Clear();
            int len = rec.hdr.len;
            int pos = 0;
            while (pos < len) {
                short x = BitConverter.ToInt16(rec.data, pos);
                short y = BitConverter.ToInt16(rec.data, pos + 2);
                short cnt = BitConverter.ToInt16(rec.data, pos + 10);
                if (rec.hdr.type == 99) {
                    pos = pos + 4;
                    list.SortedAppend(x, cnt, rec.data, pos + 8, BitConverter.ToUInt16(rec.data, pos + 2),
                        rec.data[pos + 1], rec.data[pos], 0, y);
                    pos = pos + y + 8;
                }
            }
            return 0;
        }
        internal int Restore(SerializeRecord rec, short id, ref XlsListEs list) {
            if (rec == null) {
                rec = this.SearchRecord(id, 100);
                if (rec == null) {
                    return -1;
                }
            }
            list.nodeList.Clear();
            int len = rec.hdr.len;
            int pos = 0;
            while (pos < len) {
                // Entry layout matches Backup(XlsListEs): a 32-bit value at 0, cocCount at 8, the
                // data length at 10 and data from 12. An entry with addSize 20 advances pos by 32.
                short cocCount = BitConverter.ToInt16(rec.data, pos + 8);
                short addSize = BitConverter.ToInt16(rec.data, pos + 10);
                list.SortedAppend(cocCount, addSize, rec.data, pos + 12, BitConverter.ToUInt32(rec.data, pos), 1, 0);
                pos = pos + addSize + 12;
            }
            return 0;
        }
        internal int Restore(SerializeRecord rec, short id, ref PageBreak pageBreak) {
            if (rec == null) {
                rec = this.SearchRecord(id, 101);
                if (rec == null) {
                    return -1;
                }
            }
            // Breaks are restored by index from 0, one per two-byte value, so a 6-byte record sets
            // indices 0, 1 and 2.
            pageBreak.pageBreakList.Clear();
            int cnt = 0;
            int len = rec.hdr.len;
            for (int pos = 0; pos < len; pos = pos + 2) {
                pageBreak.SetData(cnt++, BitConverter.ToUInt16(rec.data, pos));
            }
            return 0;
        }
        internal int Restore(SerializeRecord rec, short id, ref XlsVarName xlsVarName) {
            if (rec == null) {
                rec = this.SearchRecord(id, 104);
                if (rec == null) {
                    return -1;
                }
            }
            xlsVarName.varNameList.Clear();
            int len = rec.hdr.len;
            int pos = 0;
            while (pos < len) {
                // VarName parses one entry at pos; the step len*2 + 8 must match what
                // Backup(XlsVarName) wrote.
                VarName varName = new VarName(rec.data, pos);
                xlsVarName.Append(varName.sx, varName.sy, varName.ixfe, varName.str, varName.len);
                pos = pos + varName.len * 2 + 8;
            }
            return 0;
        }
        internal int Restore(SerializeRecord rec, short id, ref String[] refSheet) {
            if (rec == null) {
                rec = this.SearchRecord(id, 105);
                if (rec == null) {
                    return -1;
                }
            }
            // refSheet is replaced by a new array rather than filled in, so previous contents are
            // dropped. An empty record yields an empty array.
            List<string> list = new List<string>();
            int len = rec.hdr.len;
            int pos = 0;
            while (pos < len) {
                int sLen = BitConverter.ToInt32(rec.data, pos);
                pos = pos + 4;
                string s = System.Text.Encoding.Unicode.GetString(rec.data, pos, sLen);
                pos = pos + sLen;
                list.Add(s);
            }
            refSheet = list.ToArray();
            return 0;
        }
        internal int Restore(SerializeRecord rec, short id, ref BitTable bitTable) {
            if (rec == null) {
                rec = this.SearchRecord(id, 103);
                if (rec == null) {
                    return -1;
                }
            }
            // Sizes follow the record: a 4-byte record gives byteCount 4 and bitCount 32 in a
            // freshly allocated array.
            bitTable.byteCount = rec.hdr.len;
            bitTable.bitCount = rec.hdr.len * 8;
            bitTable.data = new byte[rec.hdr.len];
            Array.Copy(rec.data, bitTable.data, rec.hdr.len);
            return 0;
        }
        /// <summary>
        /// Clears existing records, then parses records from the stream's current position until at
        /// least size bytes of headers and data are consumed. The last record may end past size.
        /// Returns 0, or -1 for a header type outside 97..107, or -2 when a record's data read
        /// returns nothing. Records added before an error stay in the table.
        /// </summary>
        internal int LoadFile(FileStream fileStream, int size) {
            this.Release();
            int ret = 0;
            int len, pos = 0, tot = 0;
            int fileSize = (int)fileStream.Length;
            byte[] winData = new byte[fileSize];
            // The stream is read into one buffer and parsed from there. Each record is rebuilt
            // through Backup, which copies the data and updates dataSize.
            fileStream.Read(winData, 0, fileSize);
            using (MemoryStream st = new MemoryStream(winData)) {
                byte[] hdrBytes = new byte[12];
                while ((pos = st.Read(hdrBytes, 0, 12)) != 0) {
                    tot += pos;
                    SerializeRecord rec = new SerializeRecord();
                    rec.hdr.SetBytes(hdrBytes);
                    if (rec.hdr.type < 97 || rec.hdr.type > 107) {
                        ret = -1;
                        break;
                    }
                    rec.data = null;
                    if (rec.hdr.len > 0) {
                        rec.data = new byte[rec.hdr.len];
                        // Only a read of zero bytes counts as failure; a shorter read still yields
                        // a record whose unread tail stays zero.
                        if ((len = st.Read(rec.data, 0, rec.hdr.len)) == 0) {
                            ret = -2;
                            break;
                        }
                        tot += len;
                    }
                    this.Backup(rec.hdr.id, (short)rec.hdr.ext, rec.hdr.len, rec.data, rec.hdr.type);
                    // tot counts headers too: records with 10 and 20 data bytes bring it to 22,
                    // then 54, so a size of 40 stops after the second.
                    if (tot >= size) {
                        break;
                    }
                }
            }
            winData = null;
            return ret;
        }
        /// <summary>
        /// Same parsing as the stream overload, but over the whole named file with no size limit.
        /// It stops only at end of data or on an invalid record.
        /// </summary>
        internal int LoadFile(string fileName) {
            this.Release();
            int ret = 0;
            using (FileStream strm = new FileStream(fileName, FileMode.Open, FileAccess.Read)) {
                int fileSize = (int)strm.Length;
                byte[] winData = new byte[fileSize];
                strm.Read(winData, 0, fileSize);
                using (MemoryStream st = new MemoryStream(winData)) {
                    byte[] hdrBytes = new byte[12];
                    int len, pos = 0;
                    while ((pos = st.Read(hdrBytes, 0, 12)) != 0) {
                        SerializeRecord rec = new SerializeRecord();
                        rec.hdr.SetBytes(hdrBytes);
                        if (rec.hdr.type < 97 || rec.hdr.type > 107) {
                            ret = -1;
                            break;
                        }
                        rec.data = null;
                        if (rec.hdr.len > 0) {
                            rec.data = new byte[rec.hdr.len];
                            if ((len = st.Read(rec.data, 0, rec.hdr.len)) == 0) {
                                ret = -2;
                                break;
                            }
                        }
                        this.Backup(rec.hdr.id, (short)rec.hdr.ext, rec.hdr.len, rec.data, rec.hdr.type);
                    }
                }
                winData = null;
                strm.Close();
            }
            return ret;
        }
        /// <summary>
        /// Builds every header and data block in memory, then writes once; the caller owns the
        /// stream, which is neither flushed nor closed here. Returns -1 for a null stream or when
        /// building throws, in which case whatever was buffered so far is still written.
        /// </summary>
        internal int SaveFile(FileStream fileStream) {
            int ret = 0;
            if (fileStream == null) {
                return -1;
            }
            using (MemoryStream mem = new MemoryStream()) {
                try {
                    int len = this.serializeTable.Count;
                    for (int l = 0; l < len; l++) {
                        SerializeRecord rec = this.serializeTable[l];
                        // hdr.GetBytes supplies the 12 header bytes LoadFile expects. A zero
                        // length writes only the header, and LoadFile skips the data read for it.
                        mem.Write(rec.hdr.GetBytes(), 0, 12);
                        if (rec.hdr.len != 0) {
                            mem.Write(rec.data, 0, rec.hdr.len);
                        }
                    }
                }
                catch {
                    ret = -1;
                }
                // GetBuffer can return a backing array larger than the content, so only mem.Length
                // bytes are written.
                fileStream.Write(mem.GetBuffer(), 0, (int)mem.Length);
            }
            return ret;
        }
        /// <summary>
        /// Writes the same layout to a named file, creating or replacing it. Any exception,
        /// including one from opening the file, gives -1.
        /// </summary>
        internal int SaveFile(string fileName) {
            int ret = 0;
            try {
                using (MemoryStream mem = new MemoryStream()) {
                    // Create truncates an existing file, so no old tail bytes remain after the
                    // new content.
                    using (FileStream strm = new FileStream(fileName, FileMode.Create, FileAccess.ReadWrite)) {
                        int len = this.serializeTable.Count;
                        for (int l = 0; l < len; l++) {
                            SerializeRecord rec = this.serializeTable[l];
                            mem.Write(rec.hdr.GetBytes(), 0, 12);
                            if (rec.hdr.len != 0) {
                                mem.Write(rec.data, 0, rec.hdr.len);
                            }
                        }
                        strm.Write(mem.GetBuffer(), 0, (int)mem.Length);
                        strm.Close();
                    }
                }
            }
            catch {
                ret = -1;
            }
            return ret;
        }
    }
    #endregion
}
