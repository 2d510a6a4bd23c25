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
            throw new NotImplementedException();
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
            throw new NotImplementedException();
        }

        /// <summary>
        /// 図形のプロパティ (OfficeArtFOPTE) をひとつ書き込みます
        /// </summary>
        internal void DrawShapeFmtWrite(ushort pid, bool fBid, bool fComplex, uint op)
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// バイト列をそのまま書き込みます
        /// </summary>
        internal void DrawBlockWrite(uint length, byte[] bytes)
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// 全レコードをつないだバイト列を返します
        /// </summary>
        internal byte[] GetBlockData()
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// 全レコードのバイト数を返します
        /// </summary>
        internal int GetDataLength()
        {
            throw new NotImplementedException();
        }

        internal override void Clear()
        {
            throw new NotImplementedException();
        }
    }
}
