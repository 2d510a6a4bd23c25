using System;
using System.Drawing;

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

        internal byte[] GetBytes()
        {
            throw new NotImplementedException();
        }
    }
}
