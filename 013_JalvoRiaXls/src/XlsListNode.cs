/*
 * Represents one record held by XlsList: an id, a length and a data buffer, plus a packed
 * position, sort id, sort length and coordinates used for ordering, and a link to the next node.
 * The constructors copy the caller's bytes into a buffer of the node's own, GetBytes serializes
 * the record with a 4-byte or, in sort mode, 12-byte header, and CopyTo duplicates a node's fields
 * into another node.
 */
namespace JalvoRia.Xls
{
    using System;
    using System.Collections.Generic;
    using System.Text;
    using System.IO;
    /// <summary>
    /// Xlsファイル情報リストノード。VBReport独自規約
    /// </summary>
    internal class XlsListNode
    {
        /// <summary>
        /// VBReport用
        /// </summary>
        internal XlsListNode nextNode;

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
        /// 位置情報
        /// </summary>
        internal uint pos;
        /// <summary>
        /// ソートID
        /// </summary>
        internal short sid;
        /// <summary>
        /// ソート用データ長
        /// </summary>
        internal short slen;
        /// <summary>
        /// Y座標(上位16bit)
        /// </summary>
        internal ushort sy;
        /// <summary>
        /// X座標(下位16bit)
        /// </summary>
        internal ushort sx;

        /// <summary>
        /// BIFF4W ファイルサイズ短縮予約
        /// </summary>
        internal XlsListNode xlsNode;
        #region [ コンストラクタ ]
        /// <summary>
        /// デフォルトコンストラクタ
        /// </summary>
        public XlsListNode()
        {
        }
        /// <summary>
        /// データ初期化付コンストラクタ
        /// </summary>
        /// <param name="bytes">データ</param>
        public XlsListNode(byte[] bytes)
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
        public XlsListNode(byte[] bytes, int index)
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
        public XlsListNode(byte[] bytes, int index, int len)
        {
            // When bytes is given the buffer is len bytes, but only the bytes available from index
            // are copied and the rest stays zero. Example: a 6-byte array, index 2 and len 10 give
            // a 10-byte buffer whose first 4 bytes are copied.
            if (bytes != null)
            {
                this.data = new byte[len];
                len = Math.Min(len, bytes.Length - index);
                Array.Copy(bytes, index, this.data, 0, len);
            }
        }
        #endregion

        /// <summary>
        /// VBReport制定フォーマット化
        /// </summary>
        /// <param name="sortMode">ソートモード</param>
        /// <returns>データ</returns>
        internal byte[] GetBytes(bool sortMode)
        {
            // The header is id and len (4 bytes); sort mode adds pos, sid and slen for 12. Then
            // len bytes of data follow; with data shorter than len the write fails and null is
            // returned, and with no data only the header is written.
            using (MemoryStream list = new MemoryStream(this.len + (sortMode ? 12 : 4)))
            {
                try
                {
                    list.Write(BitConverter.GetBytes(this.id), 0, 2);
                    list.Write(BitConverter.GetBytes(this.len), 0, 2);

                    if (sortMode)
                    {
                        list.Write(BitConverter.GetBytes(this.pos), 0, 4);
                        list.Write(BitConverter.GetBytes(this.sid), 0, 2);
                        list.Write(BitConverter.GetBytes(this.slen), 0, 2);
                    }

                    if (this.data != null)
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
        /// <param name="node">コピー先。</param>
        public void CopyTo(ref XlsListNode node)
        {
            // The link and the xlsNode value are copied as references, so both nodes point to the
            // same successor until one is relinked; XlsList.Copy relinks its copies through
            // AddRecord.
            node.nextNode = this.nextNode;
            node.id = this.id;
            node.len = this.len;
            if (this.data != null)
            {
                // A destination array is reused when present and must be at least as long as this
                // data; when this node has no data the destination's array is left as it was.
                if (node.data == null)
                    node.data = new byte[this.data.Length];

                this.data.CopyTo(node.data, 0);
            }

            node.pos = this.pos;
            node.sid = this.sid;
            node.slen = this.slen;
            node.sy = this.sy;
            node.sx = this.sx;
            node.xlsNode = this.xlsNode;
        }
    }
}
