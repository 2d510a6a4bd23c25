/*
 * Keeps file records in a singly linked chain of XlsListNode, with firstNode as head, appendNode
 * as tail and nextNode as the read cursor moved by Top and Read. Append and FontAppend add at the
 * tail with no ordering, while SortedAppend and ImageAppend walk from the head and place a record
 * by its packed pos value (row in the high 16 bits, start and end column in the low bytes),
 * replacing or splitting records at the same spot. Every linked insertion and removal goes through
 * AddRecord and DeleteRecord, which keep dataCount and dataSize (data length plus a 4-byte header
 * per record) in step.
 */
namespace JalvoRia.Xls
{
    using System;
    using System.Collections.Generic;
    using System.Text;

    /// <summary>
    /// Xlsファイル情報リスト。VBReport独自規約
    /// </summary>
    internal class XlsList : XlsDisposable
    {
        /// <summary>
        /// Head of the chain; null when the list is empty.
        /// </summary>
        internal XlsListNode firstNode;
        /// <summary>
        /// Tail of the chain, where Append, FontAppend and the last-flag paths attach new nodes.
        /// </summary>
        internal XlsListNode appendNode;
        /// <summary>
        /// Read cursor: the node Read returns next. Top resets it to the head; Append and
        /// FontAppend also set it when they add the first node.
        /// </summary>
        internal XlsListNode nextNode;
        /// <summary>
        /// Last node read or added; DeleteRecord moves it back to the removed node's predecessor.
        /// </summary>
        internal XlsListNode nowNode;
        /// <summary>
        /// Node that was current before the latest read.
        /// </summary>
        internal XlsListNode prevNode;
        internal int dataCount;
        /// <summary>
        /// Sum of len + 4 over all nodes, matching the byte count of an unsorted serialization
        /// (2-byte id, 2-byte length, then data).
        /// </summary>
        internal int dataSize;

        /// <summary>
        /// 識別ID長
        /// </summary>
        internal const int ID_LEN = 4;
        /// <summary>
        /// ソートレコード長
        /// </summary>
        internal const int SORT_S = 8;

        #region Constract & Destract
        /// <summary>
        /// デフォルトコンストラクタ
        /// </summary>
        public XlsList()
        {
        }
        /// <summary>
        /// デストラクタ
        /// </summary>
        ///
        protected override void Dispose(bool disposing)
        {
            // Only a disposing call clears the chain; the flag is set in both cases, so a second
            // call does nothing.
            if (!this.disposed)
            {
                if (disposing)
                    Clear();
            }
            this.disposed = true;
        }
        #endregion

        /// <summary>
        /// リスト追加
        /// </summary>
        /// <param name="id">追加ID</param>
        /// <returns>異常：-1</returns>
        internal int Append(short id)
        {
            return Append(id, 0, null);
        }
        /// <summary>
        /// リスト追加(データが2byte)
        /// </summary>
        /// <param name="id">追加ID</param>
        /// <param name="data">追加データ</param>
        /// <returns>異常：-1</returns>
        internal int Append(short id, short data)
        {
            // The short is stored as two bytes in the platform's byte order.
            return Append(id, 2, BitConverter.GetBytes(data));
        }
        /// <summary>
        /// リスト追加
        /// </summary>
        /// <param name="id">追加ID</param>
        /// <param name="len">追加データ長</param>
        /// <param name="data">追加データ</param>
        /// <returns>異常：-1</returns>
        internal int Append(short id, short len, byte[] data)
        {
            return Append(id, len, data, 0);
        }
        /// <summary>
        /// リスト追加
        /// </summary>
        /// <param name="id">追加ID</param>
        /// <param name="len">追加データ長</param>
        /// <param name="data">追加データ</param>
        /// <param name="index">基準開始位置</param>
        /// <returns>異常：-1</returns>
        internal int Append(short id, short len, byte[] data, int index)
        {
            // The node copies len bytes from data at index, so the caller's array can be reused
            // afterwards; with null data the node has no data array.
            nowNode = new XlsListNode(data, index, len);
            nowNode.id = id;
            nowNode.len = len;
            nowNode.nextNode = null;
            // The first node also becomes the read cursor, so a later Read starts from it without
            // a call to Top.
            if (firstNode == null)
                firstNode = nextNode = nowNode;
            if (appendNode != null)
                appendNode.nextNode = nowNode;
            // Four bytes per record cover the id and length header. The method returns 0 in every
            // case.
            dataSize += len + 4;
            dataCount++;
            appendNode = nowNode;

            return 0;
        }
        #region Add, Top, Read

        /// <summary>
        /// Builds a node from the first len bytes of data and links it after prev, or at the head
        /// when prev is null.
        /// </summary>
        internal int Add(XlsListNode prev, short id, short len, byte[] data)
        {
            nowNode = new XlsListNode(data, 0, len);
            nowNode.id = id;
            nowNode.len = len;

            return AddRecord(prev, nowNode);
        }

        /// <summary>
        /// リスト先頭出力
        /// </summary>
        internal virtual void Top()
        {
            nextNode = firstNode;
        }
        /// <summary>
        /// In this class the coordinates and prev are ignored and the call just rewinds the cursor.
        /// </summary>
        internal virtual void Top(int sx, int sy)
        {
            Top();
        }
        internal virtual void Top(int sx, int sy, ref XlsListNode prev)
        {
            Top();
        }

        /// <summary>
        /// Returns null once the cursor has passed the tail; otherwise shifts prevNode, nowNode and
        /// nextNode one step and returns the node read.
        /// </summary>
        internal XlsListNode Read()
        {
            //終了
            if (nextNode == null)
                return null;

            prevNode = nowNode;
            nowNode = nextNode;
            nextNode = nextNode.nextNode;

            return nowNode;
        }
        internal int Read(ref short id, ref short len, ref byte[] data)
        {
            //終了
            if (nextNode == null)
                return -1;
            id = nextNode.id;
            len = nextNode.len;
            // The caller gets the node's own array, not a copy, so writes to it change the stored
            // record.
            data = nextNode.data;

            prevNode = nowNode;
            nowNode = nextNode;
            nextNode = nextNode.nextNode;

            return 0;
        }

        #endregion

        #region AddRecord, InsertRecord, DeleteRecord, SortedAppend


        /// <summary>
        /// Links newNode after prev, or makes it the head when prev is null, and updates both
        /// counters. The tail moves only when newNode follows the old tail or the list was empty,
        /// and the read cursor is left where it was.
        /// </summary>
        internal virtual int AddRecord(XlsListNode prev, XlsListNode newNode)
        {
            dataSize += newNode.len + 4;
            dataCount++;
            if (prev != null)
            {
                newNode.nextNode = prev.nextNode;
                prev.nextNode = newNode;
                if (prev == appendNode)
                    appendNode = newNode;
            }
            else
            {
                newNode.nextNode = firstNode;
                firstNode = newNode;
            }
            if (appendNode == null)
                appendNode = newNode;
            nowNode = newNode;

            return 0;
        }
        /// <summary>
        /// newNode is placed after prev; callers pass readNode as prev's current successor, so the
        /// new node ends up directly in front of readNode.
        /// </summary>
        internal virtual int InsertRecord(XlsListNode prev, XlsListNode readNode, XlsListNode newNode)
        {
            newNode.nextNode = readNode;

            return AddRecord(prev, newNode);
        }
        /// <summary>
        /// prev must be the node directly before deleteNode, or null when deleteNode is the head;
        /// removing the tail makes prev the tail, and nowNode steps back to prev.
        /// </summary>
        internal virtual int DeleteRecord(XlsListNode deleteNode, XlsListNode prev)
        {
            dataSize -= deleteNode.len + 4;
            dataCount--;
            if (prev != null)
                prev.nextNode = deleteNode.nextNode;
            else
                firstNode = deleteNode.nextNode;
            if (deleteNode == appendNode)
                appendNode = prev;
            nowNode = prev;

            return 0;
        }

        internal XlsListNode CreateRecord(short id, short len, byte[] data, ushort sy, short sx, short ex, short dataLength)
        {
            return this.CreateRecord(id, len, data, 0, sy, sx, ex, dataLength);
        }
        /// <summary>
        /// Creates an unlinked node whose buffer is dataLength bytes, or len when dataLength is not
        /// positive. pos packs the row into the high 16 bits, sx into bits 8 to 15 and the low byte
        /// of ex into bits 0 to 7; for sy = 3, sx = 2, ex = 5 it is 0x00030205, so comparing pos
        /// orders by row, then start column, then end column while sx fits in one byte. len records
        /// dataLength and slen the original len.
        /// </summary>
        internal XlsListNode CreateRecord(short id, short len, byte[] data, int index, ushort sy, short sx, short ex, short dataLength)
        {
            XlsListNode newNode = new XlsListNode(data, index, dataLength > 0 ? dataLength : len);
            uint pos = (uint)(sy << 16) | (uint)(sx << 8) | (uint)(ex & 0x00FF);

            newNode.nextNode = null;
            newNode.id = id;
            newNode.len = dataLength;
            newNode.pos = pos;
            newNode.sid = id;
            newNode.slen = len;
            newNode.sx = (ushort)sx;
            newNode.sy = sy;

            return newNode;
        }

        internal virtual int SortedAppend(short id, short len, byte[] data, ushort sy, short sx, short ex, int last, short dataLength)
        {
            return SortedAppend(id, len, data, 0, sy, sx, ex, last, dataLength);
        }
        /// <summary>
        /// Keeps the list ascending by pos. A nonzero last skips the search and appends at the
        /// tail; otherwise the walk calls Top, which also resets the read cursor to the head.
        /// </summary>
        internal virtual int SortedAppend(short id, short len, byte[] data, int index, ushort sy, short sx, short ex, int last, short dataLength)
        {
            if (dataLength < len)
                dataLength = len;

            XlsListNode newNode = CreateRecord(id, len, data, index, sy, sx, ex, dataLength);
            if (newNode == null)
                return -1;
            uint newpos = newNode.pos;

            if (last != 0)
                return AddRecord(appendNode, newNode);

            //処理中
            XlsListNode prev = null;
            XlsListNode readNode = null;
            Top();
            readNode = firstNode;
            while (readNode != null)
            {
                uint readpos = readNode.pos;
                // A MULRK or MULBLANK node in the same row whose column range, taken back out of
                // its pos, contains sx is split so that the new record takes that column.
                if (sy == readNode.sy)
                {
                    if (readNode.id == (short)RecordID.MULRK || readNode.id == (short)RecordID.MULBLANK)
                    {
                        short wsx = (short)((readpos & 0x0000FF00) >> 8);
                        short wex = (short)(readpos & 0x000000FF);
                        if (sx >= wsx && sx <= wex)
                            return SeparateRecord(readNode.id, prev, readNode, newNode, sx, sy, wsx, wex);
                    }
                }
                //座標重なり(上書き)
                if (sy == readNode.sy && readNode.id == (short)RecordID.ROW)
                {
                    // A ROW node in the same row is replaced by the new record wherever that node
                    // lies in the order.
                    DeleteRecord(readNode, prev);
                    AddRecord(prev, newNode);
                    return 0;
                }

                // The first node whose pos is not below the new one marks the place: an equal pos
                // replaces that node, except that a COLINFO node with sx of 256 or more is kept
                // and the new node goes in front of it. Example: with nodes at 0x00030100 and
                // 0x00030500, a new pos 0x00030205 goes between them.
                if (newpos <= readpos)
                {//同という事はない
                    if (newpos == readpos)
                    {//等しい
                        if (readNode.id != (short)RecordID.COLINFO || readNode.sx < 256)
                        {
                            DeleteRecord(readNode, prev);
                            AddRecord(prev, newNode);
                            return 0;
                        }
                    }
                    return InsertRecord(prev, readNode, newNode);//途中挿入
                }
                prev = readNode;
                readNode = readNode.nextNode;
            }

            // No node had a larger or equal pos, so the record goes at the tail.
            return AddRecord(appendNode, newNode);
        }

        /// <summary>
        /// Returns the node the next Read would return, without moving the cursor.
        /// </summary>
        internal XlsListNode GetNode()
        {
            return nextNode;
        }
        #endregion

        #region SortedRead, SeparateRecord

        /// <summary>
        /// Advances the cursor one step and returns the node after the one just passed, not the
        /// node passed; nextNode must not be null on entry.
        /// </summary>
        internal XlsListNode SortedRead()
        {
            prevNode = nowNode;
            nowNode = nextNode;
            nextNode = nextNode.nextNode;

            return nextNode;
        }

        /// <summary>
        /// Gives the same results as Read(ref id, ref len, ref data): -1 at the end, otherwise the
        /// next node's fields and 0.
        /// </summary>
        internal int SortedRead(ref short id, ref short len, ref byte[] data, int direct)
        {
            //終了
            if (nextNode == null)
                return -1;

            {
                id = nextNode.id;
                len = nextNode.len;
                data = nextNode.data;

                prevNode = nowNode;
                nowNode = nextNode;
                nextNode = nextNode.nextNode;
            }

            return 0;
        }
        /// <summary>
        /// Also hands back the sort id and the original length that CreateRecord stored.
        /// </summary>
        internal int SortedRead(ref short id, ref short len, ref short sid, ref short slen, ref byte[] data, int direct)
        {
            //終了
            if (nextNode == null)
                return -1;

            {
                id = nextNode.id;
                len = nextNode.len;
                data = nextNode.data;
                sid = nextNode.sid;
                slen = nextNode.slen;

                prevNode = nowNode;
                nowNode = nextNode;
                nextNode = nextNode.nextNode;
            }

            return 0;
        }

        /// <summary>
        /// Splits the multi-cell record read, covering columns dsx to dex, at column sx: cells left
        /// of sx become one record, newNode takes sx, cells right of sx become another, and read is
        /// removed. Example: a MULBLANK for columns 2 to 6 with sx = 4 gives a MULBLANK for 2 to 3,
        /// newNode, and a MULBLANK for 5 to 6; a piece of a single cell becomes a BLANK or RK.
        /// </summary>
        internal int SeparateRecord(short id, XlsListNode prev, XlsListNode read, XlsListNode newNode, short sx, ushort sy, short dsx, short dex)
        {
            XlsListNode separateNode = null;
            short wcount, wsx, wex;
            int index = 0;

            // The left piece starts at the first cell entry of read's data, so its source offset
            // is 0.
            wcount = (short)(sx - dsx);
            wsx = dsx;
            wex = (short)(dsx + wcount - 1);
            if (wcount > 0)
            {
                if (id == (short)RecordID.MULBLANK)
                    separateNode = CreateMULBLANK(wcount, read, index, sy, wsx, wex);
                else
                    separateNode = CreateMULRK(wcount, read, index, sy, wsx, wex);
                if (separateNode == null)
                    return -1;
                InsertRecord(prev, read, separateNode);
                prev = separateNode;
            }

            // Each insertion goes after prev and in front of read, so the pieces keep their column
            // order ahead of read.
            InsertRecord(prev, read, newNode);
            prev = newNode;

            wcount = (short)(dex - sx);
            wsx = (short)(sx + 1);
            wex = dex;
            // Byte offset of column wsx among read's cell entries: 2 bytes per MULBLANK cell, and
            // the MULRK call multiplies by 3 for 6 bytes per cell. In the example above, wsx = 5
            // and dsx = 2 give 6 for MULBLANK and 18 for MULRK.
            index = ((wsx - dsx) * 2);
            if (wcount > 0)
            {
                if (id == (short)RecordID.MULBLANK)
                    separateNode = CreateMULBLANK(wcount, read, index, sy, wsx, wex);
                else
                    separateNode = CreateMULRK(wcount, read, index * 3, sy, wsx, wex);
                if (separateNode == null)
                    return -1;
                InsertRecord(prev, read, separateNode);
                prev = separateNode;
            }
            // prev is now the last inserted piece, which sits directly before read.
            return DeleteRecord(read, prev);
        }

        /// <summary>
        /// Builds a blank-cell record for count columns from read's 2-byte cell entries starting at
        /// byte offset index. One column gives a 6-byte BLANK (row, column, entry); more give a
        /// MULBLANK of 6 + 2*count bytes with the last column after the entries. Example: count 2
        /// gives 10 bytes, entries at offsets 4 to 7 and the last column at 8.
        /// </summary>
        internal XlsListNode CreateMULBLANK(short count, XlsListNode readNode, int index, ushort sy, short wsx, short wex)
        {
            /*
                 * [0201h]BLANK
                 * [00BEh]MULBLANK
                 */
            short newid = (short)RecordID.BLANK;
            short newlen = 6;
            if (count > 1)
            {
                newid = (short)RecordID.MULBLANK;
                newlen = (short)(6 + (count * 2));
            }
            // The buffer starts as a copy of read's leading bytes and is then overwritten: row at
            // 0, first column at 2, entries from 4.
            XlsListNode newNode = CreateRecord(newid, newlen, readNode.data, sy, wsx, wex, newlen);
            if (newNode == null)
                return null;
            Array.Copy(BitConverter.GetBytes(sy), 0, newNode.data, 0, 2);
            Array.Copy(BitConverter.GetBytes(wsx), 0, newNode.data, 2, 2);
            for (int n = 0; n < (count * 2); n += 2)
                Array.Copy(readNode.data, n + 4 + index, newNode.data, n + 4, 2);
            if (count > 1)
                Array.Copy(BitConverter.GetBytes(wex), 0, newNode.data, 4 + (count * 2), 2);

            return newNode;
        }
        /// <summary>
        /// Same construction with 6-byte entries: one column gives a 10-byte RK, more give a MULRK
        /// of 6 + 6*count bytes whose last column sits at 4 + 6*count; the index passed in is
        /// already a byte offset.
        /// </summary>
        internal XlsListNode CreateMULRK(short count, XlsListNode readNode, int index, ushort sy, short wsx, short wex)
        {
            /*
                 * [027Eh]RK
                 * [00BDh]MULRK
                 */
            short newid = (short)RecordID.RK;
            short newlen = 10;
            if (count > 1)
            {
                newid = (short)RecordID.MULRK;
                newlen = (short)(6 + (count * 6));
            }
            XlsListNode newNode = CreateRecord(newid, newlen, readNode.data, sy, wsx, wex, newlen);
            if (newNode == null)
                return null;
            Array.Copy(BitConverter.GetBytes(sy), 0, newNode.data, 0, 2);
            Array.Copy(BitConverter.GetBytes(wsx), 0, newNode.data, 2, 2);
            for (int n = 0; n < (count * 6); n += 6)
                Array.Copy(readNode.data, n + 4 + index, newNode.data, n + 4, 6);
            if (count > 1)
                Array.Copy(BitConverter.GetBytes(wex), 0, newNode.data, 4 + ((count * 3) * 2), 2);

            return newNode;
        }
        #endregion

        /// <summary>
        /// Appends a copy of the first len bytes of data at the tail with no pos value, updating
        /// the counters as Append does, and returns 0.
        /// </summary>
        internal int FontAppend(short id, short len, byte[] data, short max)
        {
            nowNode = new XlsListNode(data, 0, len);
            if (appendNode != null)
                appendNode.nextNode = nowNode;
            nowNode.id = id;
            nowNode.len = len;
            if (firstNode == null)
                firstNode = nextNode = nowNode;
            dataSize += len + 4;
            dataCount++;
            appendNode = nowNode;

            return 0;
        }

        /// <summary>
        /// count carries the row in its low 16 bits and the end column in its high 16 bits, while
        /// no gives the start column. Example: count = 0x00050003 and no = 2 give sy = 3, ex = 5,
        /// sx = 2 and pos 0x00030205.
        /// </summary>
        internal int ImageAppend(short id, short len, byte[] data, uint count, int no, int last, short dataLength)
        {
            ushort sy = (ushort)(count & 0x0000FFFF);
            short sx = (short)no;
            short ex = (short)(count >> 16);
            if (dataLength < len)
                dataLength = len;

            XlsListNode newNode = CreateRecord(id, len, data, sy, sx, ex, dataLength);
            if (newNode == null)
                return -1;
            uint newpos = newNode.pos;

            if (last != 0)
                return AddRecord(appendNode, newNode);

            XlsListNode prev = null;
            XlsListNode readNode = null;
            // Unlike SortedAppend this walk starts at the head without calling Top, so the read
            // cursor is not touched.
            readNode = firstNode;
            while (readNode != null)
            {
                uint readpos = readNode.pos;
                ushort rsx = (ushort)((readpos & 0x0000FF00) >> 8);
                // The top 16 bits of pos are compared as the row here.
                ushort ry = (ushort)((readpos & 0xFFFF0000) >> 16);
                if (sy == ry && sx == rsx)
                {
                    // A TXO or CONTINUE node at the same row and start column is replaced whatever
                    // its full pos.
                    if (readNode.id == (short)RecordID.TXO || readNode.id == (short)RecordID.CONTINUE)
                    {
                        DeleteRecord(readNode, prev);
                        AddRecord(prev, newNode);
                        return 0;
                    }
                }
                // Otherwise plain ordering applies: an equal pos replaces, the first larger pos
                // gets the new node in front of it, and reaching the end appends.
                if (newpos <= readpos)
                {//同という事はない
                    if (newpos == readpos)
                    {//等しい
                        DeleteRecord(readNode, prev);
                        AddRecord(prev, newNode);
                        return 0;
                    }
                    return InsertRecord(prev, readNode, newNode);//途中挿入
                }
                prev = readNode;
                readNode = readNode.nextNode;
            }

            return AddRecord(appendNode, newNode);
        }

        /// <summary>
        /// Copies the records of list into this one, clearing this list first unless appendMode is
        /// set.
        /// </summary>
        internal void Copy(XlsList list, bool sortMode, bool appendMode)
        {
            if (appendMode == false)
                Clear();
            short id = 0;
            short len = 0;
            byte[] data = null;
            if (sortMode)
            {
                // Sort mode moves list's own read cursor through the chain, leaving it null
                // afterwards, and appends a full copy of each node, keeping pos, sid, slen and
                // coordinates. AddRecord relinks each copy but does not set nextNode, so when this
                // list started empty, reading the result needs Top first.
                list.nextNode = list.firstNode;
                while (list.nextNode != null)
                {
                    XlsListNode rd = list.nextNode;
                    list.nextNode = list.nextNode.nextNode;
                    XlsListNode nd = new XlsListNode();
                    rd.CopyTo(ref nd);
                    AddRecord(appendNode, nd);
                }
                return;
            }
            // Otherwise only id, length and data pass through Read and Append, so position fields
            // are not carried over and list's cursor ends past its tail.
            list.Top();
            while (list.Read(ref id, ref len, ref data) == 0)
                Append(id, len, data);
        }

        /// <summary>
        /// Drops every node reference at once and zeroes the counters.
        /// </summary>
        internal virtual void Clear()
        {
            dataSize = 0;
            dataCount = 0;
            firstNode = appendNode = nextNode = nowNode = prevNode = null;
        }
    }
}
