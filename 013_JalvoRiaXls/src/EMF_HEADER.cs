using System;
using System.Drawing;
using System.IO;

namespace JalvoRia.Xls
{
    /// <summary>
    /// メタファイル BLIP のヘッダー (OfficeArtMetafileHeader、34 バイト) と圧縮データ
    /// </summary>
    internal class EMF_HEADER
    {
        /// <summary>展開後のバイト数</summary>
        internal int cb;
        internal Rectangle rcBounds;
        internal Point ptSize;
        /// <summary>圧縮データのバイト数</summary>
        internal int cbSave;
        internal byte fCompression;
        internal byte fFilter;
        /// <summary>圧縮データ</summary>
        internal byte[] pvBits;

        internal const int RECORD_SIZE = 34;

        /// <summary>
        /// 34 バイトのヘッダー (rcBounds は left, top, right, bottom) を返します。pvBits は含みません
        /// </summary>
        internal byte[] GetBytes()
        {
            MemoryStream ms = new MemoryStream(RECORD_SIZE);
            BinaryWriter w = new BinaryWriter(ms);
            w.Write(cb);
            w.Write(rcBounds.Left); w.Write(rcBounds.Top); w.Write(rcBounds.Right); w.Write(rcBounds.Bottom);
            w.Write(ptSize.X); w.Write(ptSize.Y);
            w.Write(cbSave); w.Write(fCompression); w.Write(fFilter);
            return ms.ToArray();
        }
    }
}
