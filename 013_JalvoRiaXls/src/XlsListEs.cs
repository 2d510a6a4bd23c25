/*
 * Keeps records in a List ordered by a uint key, with an index cursor for reading. SortedAppend
 * finds a key's slot through BinarySearch and replaces an existing record with the same key or
 * inserts at the point that keeps keys ascending; a nonzero last flag appends without searching.
 * dataCount and dataSize follow every insert and delete, with dataSize summing each node's bytes
 * value rather than its data length.
 */
namespace JalvoRia.Xls
{
    using System;
    using System.Collections.Generic;
    using System.Text;
    using System.IO;

    /// <summary>
    /// Xlsファイル情報リスト・配列ノード。VBReport独自規約
    /// </summary>
    internal class XlsListEsNode
    {
        /// <summary>
        /// 検索キー
        /// </summary>
        internal uint key;
        /// <summary>
        /// 全体バイト数
        /// </summary>
        internal uint bytes;
        /// <summary>
        /// 識別ID
        /// </summary>
        internal short id;
        /// <summary>
        /// データ領域長
        /// </summary>
        internal short len;
        /// <summary>
        /// データ
        /// </summary>
        internal byte[] data;

        /// <summary>
        /// ヘッダ領域の12 bytes
        /// </summary>
        internal const byte RECORD_SIZE = 12;

        #region [ コンストラクタ ]
        /// <summary>
        /// デフォルトコンストラクタ
        /// </summary>
        public XlsListEsNode()
        {
        }
        /// <summary>
        /// データ初期化付コンストラクタ
        /// </summary>
        /// <param name="bytes">データ</param>
        public XlsListEsNode(byte[] bytes)
        {
            if (bytes != null)
            {
                this.data = new byte[bytes.Length];
                bytes.CopyTo(this.data, 0);
            }
        }
        /// <summary>
        /// データ初期化付コンストラクタ
        /// </summary>
        /// <param name="bytes">データ</param>
        /// <param name="index">基準開始位置</param>
        public XlsListEsNode(byte[] bytes, int index)
        {
            if (bytes != null)
            {
                this.data = new byte[bytes.Length - index];
                Array.Copy(bytes, index, this.data, 0, bytes.Length - index);
            }
        }
        /// <summary>
        /// データ初期化付コンストラクタ
        /// </summary>
        /// <param name="bytes">データ</param>
        /// <param name="index">基準開始位置</param>
        /// <param name="len">データサイズ</param>
        public XlsListEsNode(byte[] bytes, int index, int len)
        {
            // Copies exactly len bytes from index, so index + len must not run past the end of
            // bytes; no clipping is done here, unlike XlsListNode.
            if (bytes != null)
            {
                this.data = new byte[len];
                Array.Copy(bytes, index, this.data, 0, len);
            }
        }
        #endregion

        /// <summary>
        /// VBReport制定フォーマット化
        /// </summary>
        /// <returns>バイナリデータ</returns>
        internal byte[] GetBytes()
        {
            // Writes the 12-byte header (key, bytes, id and len, each in the platform's byte
            // order) followed by len bytes of data; if data holds fewer than len bytes the write
            // fails and null is returned.
            using (MemoryStream list = new MemoryStream(12 + this.data.Length))
            {
                try
                {
                    list.Write(BitConverter.GetBytes(this.key), 0, 4);
                    list.Write(BitConverter.GetBytes(this.bytes), 0, 4);

                    list.Write(BitConverter.GetBytes(this.id), 0, 2);
                    list.Write(BitConverter.GetBytes(this.len), 0, 2);

                    list.Write(this.data, 0, this.len);//data
                    return list.ToArray();
                }
                catch
                {
                    return null;
                }
            }
        }

        /// <summary>
        /// コピーを行います。
        /// </summary>
        /// <param name="destination">コピー先。</param>
        internal void CopyTo(ref XlsListEsNode destination)
        {
            if (destination == null)
                return;

            destination.key = this.key;
            destination.bytes = this.bytes;

            destination.id = this.id;
            destination.len = this.len;
            // An existing destination array is reused and must be at least as long as this node's
            // data; a null one is sized to match.
            if (destination.data == null)
                destination.data = new byte[this.data.Length];

            this.data.CopyTo(destination.data, 0);
        }
    }

    /// <summary>
    /// Xlsファイル情報リスト・配列。VBReport独自規約
    /// </summary>
    internal class XlsListEs :XlsDisposable
    {
        /// <summary>
        /// The node last created by SortedAppend or returned by SortedRead.
        /// </summary>
        internal XlsListEsNode nowNode;
        /// <summary>
        /// Sum of the bytes values of the nodes held, not of their data lengths.
        /// </summary>
        internal int dataSize;
        internal int dataCount;
        internal int nowIndex;
        /// <summary>
        /// Index that SortedRead returns next; nowIndex keeps the one it returned last.
        /// </summary>
        internal int nextIndex;

        internal List<XlsListEsNode> nodeList = new List<XlsListEsNode>();

        #region Constract & Destract
        /// <summary>
        /// デフォルトコンストラクタ
        /// </summary>
        public XlsListEs()
        {
        }
        /// <summary>
        /// デストラクタ
        /// </summary>
        ///
        protected override void Dispose(bool disposing)
        {
            if (!this.disposed)
            {
                if (disposing)
                {
                    this.nodeList.Clear();
                    // After disposal the list is null, so any later call that touches nodeList
                    // fails.
                    this.nodeList = null;
                }
            }
            this.disposed = true;
        }
        #endregion

        /// <summary>
        /// コピーを行います。
        /// </summary>
        /// <param name="destination">コピー先。</param>
        internal void CopyTo(ref XlsListEs destination)
        {
            // Appends deep copies of every node after whatever destination already holds, then
            // sets destination's dataSize and dataCount to this list's totals rather than adding
            // to them.
            if (destination == null)
                return;
            if (destination.nodeList == null)
                destination.nodeList = new List<XlsListEsNode>();

            for (int i = 0; i < this.nodeList.Count; i++)
            {
                XlsListEsNode node = new XlsListEsNode();
                this.nodeList[i].CopyTo(ref node);
                destination.nodeList.Add(node);
            }

            destination.dataSize = this.dataSize;
            destination.dataCount = this.dataCount;
        }

        /// <summary>
        /// Node data is a copy of len bytes from index; datalen goes into bytes, the size counted
        /// by dataSize and reported by SortedRead.
        /// </summary>
        internal XlsListEsNode CreateAddress(uint key, short id, short len, byte[] data, int index, short datalen)
        {
            XlsListEsNode newNode = new XlsListEsNode(data, index, len);

            newNode.key = key;
            newNode.bytes = (uint)datalen;
            newNode.id = id;
            newNode.len = len;

            return newNode;
        }

        internal void AppendRecord(XlsListEsNode newNode)
        {
            InsertRecord(nodeList.Count, newNode);
        }

        internal void InsertRecord(int index, XlsListEsNode newNode)
        {
            nodeList.Insert(index, newNode);

            // A null node adds nothing to dataSize but still counts toward dataCount.
            if(newNode != null)
                dataSize += (int)newNode.bytes;

            dataCount++;
        }

        internal void DeleteRecord()
        {
            // Removes the node most recently returned by SortedRead and steps the cursor back, so
            // the next read returns the node that shifted into its place.
            DeleteRecord(--nextIndex);
        }
        internal void DeleteRecord(int index)
        {
            // An index at or past the end is ignored.
            if (index >= nodeList.Count)
                return;

            dataSize -= (int)nodeList[index].bytes;
            dataCount--;
            nodeList.RemoveAt(index);
        }

        internal void Top()
        {
            nextIndex = 0;
        }

        /// <summary>
        /// Moves the cursor to the node with this key or, when it is absent, to the first node with
        /// a larger key, or to the end if there is none.
        /// </summary>
        internal void Top(uint key)
        {
            uint index = 0;
            BinarySearch(key, ref index);
            nextIndex = (int)index;
        }

        internal int SortedAppend(short id, short len, byte[] data, uint key, int last, short datalen)
        {
            return SortedAppend(id, len, data, 0, key, last, datalen);
        }
        internal int SortedAppend(short id, short len, byte[] data, int index, uint key, int last, short datalen)
        {
            // datalen is raised to at least len, so the counted size never falls below the copied
            // data length.
            if (datalen < len)
                datalen = len;

            XlsListEsNode newNode = null;
            newNode = CreateAddress(key, id, len, data, index, datalen);
            nowNode = newNode;

            if (last != 0)
            {
                AppendRecord(newNode);
                return 0;
            }

            // BinarySearch leaves rkey at the matching index or at the insertion point, so
            // deleting and inserting at rkey swaps a same-key record in place and otherwise slots
            // the new one into order.
            uint rkey = 0;
            //既存で存在したら置換する。
            if (BinarySearch(key, ref rkey))
                DeleteRecord((int)rkey);
            InsertRecord((int)rkey, newNode);
            return 0;
        }

        internal int SortedRead(ref short id, ref short len, ref byte[] data, int direct)
        {
            if (nextIndex >= nodeList.Count)
            {
                return -1;
            }
            nowIndex = nextIndex++;
            nowNode = nodeList[nowIndex];
            id = nowNode.id;
            // The length reported is bytes, the datalen given at insertion, not the node's len.
            len = (short)nowNode.bytes;
            data = nowNode.data;

            return 0;
        }

        /// <summary>
        /// Searches the half-open range min to max of a list sorted ascending by key; returns true
        /// with index at a match, or false with index at the insertion point. The loop stops when
        /// the midpoint equals min, and the final check compares that entry and steps past it if
        /// its key is smaller. Example with keys 10, 20, 30 and key 25: index 1 sets min 1, index 2
        /// sets max 2, index 1 equals min, 20 &lt; 25 so index becomes 2. An empty list returns
        /// false and leaves index unchanged.
        /// </summary>
        private bool BinarySearch(uint key, ref uint index)
        {
            if (nodeList.Count == 0)
                return false;

            int minIndex;

            minIndex = 0;
            int maxIndex = nodeList.Count;

            uint readKey;
            index = (uint)((maxIndex + minIndex) / 2);

            while (index != minIndex)
            {
                readKey = nodeList[(int)index].key;
                if (readKey < key)
                    minIndex = (int)index;
                else if (readKey > key)
                    maxIndex = (int)index;
                else
                    return true;

                index = (uint)((maxIndex + minIndex) / 2);
            }

            readKey = nodeList[(int)index].key;
            if (readKey == key)
                return true;

            if (readKey < key)
                index++;
            return false;
        }
    }
}
