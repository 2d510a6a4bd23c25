using System;
using System.Collections.Generic;

namespace JalvoRia.Xls
{
    /// <summary>
    /// Office 描画 ([MS-ODRAW]) のレコードを扱うリスト
    /// </summary>
    /// <remarks>
    /// Each node holds one OfficeArt record: a container (ver 0xF) as its 8-byte header alone, an
    /// atom as header and body, or for DrawShapeFmtWrite one 6-byte property. GetBlockData joins
    /// the nodes into one byte array.
    /// </remarks>
    internal class XlsListImage : XlsList
    {
        internal const ushort SHAPE_PID_pib = 0x0104;
        internal const ushort SHAPE_PID_pibName = 0x0105;
        internal const ushort SHAPE_PID_fillColor = 0x0181;
        internal const ushort SHAPE_PID_NoFill = 0x01BF;
        internal const ushort SHAPE_PID_lineColor = 0x01C0;
        internal const ushort SHAPE_PID_lineWidth = 0x01CB;
        internal const ushort SHAPE_PID_lineStyle = 0x01CD;
        internal const ushort SHAPE_PID_lineDashing = 0x01CE;
        internal const ushort SHAPE_PID_lineStartArrowhead = 0x01D0;
        internal const ushort SHAPE_PID_lineEndArrowhead = 0x01D1;
        internal const ushort SHAPE_PID_lineStartArrowWidth = 0x01D2;
        internal const ushort SHAPE_PID_lineStartArrowLength = 0x01D3;
        internal const ushort SHAPE_PID_lineEndArrowWidth = 0x01D4;
        internal const ushort SHAPE_PID_lineEndArrowLength = 0x01D5;
        internal const ushort SHAPE_PID_lineEndCapStyle = 0x01D7;

        /// <summary>全レコードのバイト数</summary>
        internal int blockSize;
        /// <summary>GetBlockData が返すバイト列</summary>
        internal byte[] blockBuffer;
        /// <summary>BLIP ストアの各 BSE レコード (ヘッダーから)</summary>
        internal List<byte[]> blip = new List<byte[]>();
        /// <summary>blockBuffer が現在のノードと一致しているか (書き込みで false)</summary>
        private bool isBlockValid;

        private const ushort FBT_BSTORECONTAINER = 0xF001;
        private const ushort FBT_BSE = 0xF007;

        /// <summary>
        /// レコードを書き込みます
        /// </summary>
        /// <param name="fbt">レコードの種類</param>
        /// <param name="verInst">ver (下位 4 ビット) と inst (上位 12 ビット)</param>
        /// <param name="cbLength">レコードの長さ (ヘッダーを除く)</param>
        /// <param name="bytes">本体 (コンテナの場合は null)</param>
        /// <param name="isInsert">true: 現在位置の前に挿入します</param>
        internal void DrawFmtWrite(ushort fbt, ushort verInst, uint cbLength, byte[] bytes, bool isInsert)
        {
            DrawRecordWrite(fbt, verInst, cbLength, bytes, 0, isInsert);
        }

        /// <summary>
        /// 読み込んだヘッダーのレコードを書き込みます
        /// </summary>
        /// <param name="msofbh">ヘッダー</param>
        /// <param name="buffer">データ</param>
        /// <param name="index">本体の位置</param>
        /// <param name="isInsert">true: 現在位置の前に挿入します</param>
        internal void DrawFmtWrite(MSOFBH msofbh, byte[] buffer, int index, bool isInsert)
        {
            DrawRecordWrite((ushort)msofbh.fbt, (ushort)((msofbh.ver & 0x000F) | (msofbh.inst << 4)), msofbh.cbLength, buffer, index, isInsert);
        }

        /// <summary>
        /// 図形のプロパティ (OfficeArtFOPTE) をひとつ書き込みます
        /// </summary>
        internal void DrawShapeFmtWrite(ushort pid, bool fBid, bool fComplex, uint op)
        {
            byte[] bytes = new byte[6];
            Array.Copy(BitConverter.GetBytes((ushort)(pid | (fBid ? 0x4000 : 0) | (fComplex ? 0x8000 : 0))), 0, bytes, 0, 2);
            Array.Copy(BitConverter.GetBytes(op), 0, bytes, 2, 4);
            // The property table is kept in pid order, and a pid written again replaces its
            // earlier value (GetShapeData reads the table up to the first pid out of order).
            XlsListNode prev = null;
            for (XlsListNode node = firstNode; node != null && node.id > 0 && node.id <= pid; node = node.nextNode)
            {
                if (node.id == pid)
                {
                    node.data = bytes;
                    isBlockValid = false;
                    return;
                }
                prev = node;
            }
            AddNode((short)pid, bytes, prev);
        }

        /// <summary>
        /// バイト列をそのまま書き込みます
        /// </summary>
        internal void DrawBlockWrite(uint length, byte[] bytes)
        {
            byte[] block = new byte[length];
            if (bytes != null)
                Array.Copy(bytes, block, Math.Min(bytes.Length, block.Length));
            AddNode(0, block, appendNode);
        }

        /// <summary>
        /// 全レコードをつないだバイト列を返します
        /// </summary>
        internal byte[] GetBlockData()
        {
            if (blockBuffer != null && isBlockValid)
                return blockBuffer;
            blockBuffer = new byte[blockSize];
            int pos = 0;
            for (XlsListNode node = firstNode; node != null; node = node.nextNode)
            {
                Array.Copy(node.data, 0, blockBuffer, pos, node.data.Length);
                pos += node.data.Length;
            }
            isBlockValid = true;
            return blockBuffer;
        }

        /// <summary>
        /// 全レコードのバイト数を返します
        /// </summary>
        internal int GetDataLength()
        {
            return blockSize;
        }

        /// <summary>
        /// ヘッダー (8 バイト) とアトムの本体をひとつのノードとして書き込みます
        /// </summary>
        /// <remarks>
        /// A BSE goes to the end of the BLIP store (after its container and the BSEs already in
        /// it) when one exists, else to the end; isInsert puts the record before the node just read.
        /// </remarks>
        private void DrawRecordWrite(ushort fbt, ushort verInst, uint cbLength, byte[] body, int bodyIndex, bool isInsert)
        {
            bool isContainer = (verInst & 0x000F) == 0x000F;
            byte[] bytes = new byte[8 + (isContainer ? 0 : cbLength)];
            Array.Copy(BitConverter.GetBytes(verInst), 0, bytes, 0, 2);
            Array.Copy(BitConverter.GetBytes(fbt), 0, bytes, 2, 2);
            Array.Copy(BitConverter.GetBytes(cbLength), 0, bytes, 4, 4);
            if (!isContainer && body != null && bodyIndex < body.Length)
                Array.Copy(body, bodyIndex, bytes, 8, Math.Min(cbLength, body.Length - bodyIndex));

            XlsListNode prev = appendNode;
            if (isInsert)
            {
                prev = PreviousNode(nowNode);
            }
            else if (fbt == FBT_BSE)
            {
                for (XlsListNode node = firstNode; node != null; node = node.nextNode)
                {
                    if ((ushort)node.id == FBT_BSTORECONTAINER)
                    {
                        prev = node;
                        while (prev.nextNode != null && (ushort)prev.nextNode.id == FBT_BSE)
                            prev = prev.nextNode;
                        break;
                    }
                }
            }
            AddNode((short)fbt, bytes, prev);
            if (fbt == FBT_BSE)
                blip.Add(bytes);
        }

        /// <summary>
        /// target の直前のノード (先頭なら null) を返します
        /// </summary>
        private XlsListNode PreviousNode(XlsListNode target)
        {
            XlsListNode prev = null;
            for (XlsListNode node = firstNode; node != null && node != target; node = node.nextNode)
                prev = node;
            return prev;
        }

        /// <summary>
        /// prev の後 (null なら先頭) にノードを加えます。len は short に収まる範囲で持ちます
        /// </summary>
        private void AddNode(short id, byte[] bytes, XlsListNode prev)
        {
            XlsListNode node = new XlsListNode();
            node.id = id;
            node.len = (short)Math.Min(bytes.Length, short.MaxValue);
            node.data = bytes;
            if (firstNode == null)
                nextNode = node;
            AddRecord(prev, node);
            blockSize += bytes.Length;
            isBlockValid = false;
        }

        internal override void Clear()
        {
            base.Clear();
            blockSize = 0;
            blockBuffer = null;
            isBlockValid = false;
            blip.Clear();
        }
    }
}
