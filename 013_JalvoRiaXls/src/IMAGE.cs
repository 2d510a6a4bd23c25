using System;
using System.IO;

namespace JalvoRia.Xls
{
    /// <summary>
    /// BLIP ストアの画像 (FBSE と BLIP)
    /// </summary>
    /// <remarks>
    /// GetBytes: FBSE (36), BLIP header (8), rgbUid (16), then for a metafile the 34-byte
    /// OfficeArtMetafileHeader and the compressed data, else the tag byte and the image bytes.
    /// </remarks>
    internal class IMAGE : XlsBase
    {
        /// <summary>
        /// BLIP の識別情報
        /// </summary>
        internal class BlipId
        {
            internal byte[] rgbUid = new byte[16];
            internal byte xtag;
        }

        internal FBSE fbse;
        internal MSOFBH blipHdr;
        internal BlipId blipID;
        /// <summary>メタファイルの場合のヘッダーと圧縮データ</summary>
        internal EMF_HEADER emfHeader;
        /// <summary>画像データ (PNG, JPEG など)</summary>
        internal byte[] img;

        public IMAGE()
        {
            fbse = new FBSE();
            blipHdr = new MSOFBH();
            blipID = new BlipId();
        }

        public IMAGE(byte[] bytes, int index)
        {
            blipID = new BlipId();
            SetBytes(bytes, index);
        }

        internal override byte[] GetBytes()
        {
            MemoryStream ms = new MemoryStream();
            BinaryWriter w = new BinaryWriter(ms);
            w.Write(fbse.GetBytes());
            w.Write(blipHdr.GetBytes(), blipHdr.index, MSOFBH.RECORD_SIZE);
            w.Write(blipID.rgbUid);
            if (emfHeader != null)
            {
                w.Write(emfHeader.GetBytes());
                w.Write(emfHeader.pvBits);
            }
            else
            {
                w.Write(blipID.xtag);
                w.Write(img);
            }
            return ms.ToArray();
        }

        /// <summary>
        /// BSE の本体 (FBSE) の位置から FBSE と BLIP のヘッダー、UID、tag を読み込みます
        /// </summary>
        internal override bool SetBytes(byte[] bytes, int index)
        {
            base.SetBytes(bytes, index);
            fbse = new FBSE(bytes, index);
            blipHdr = new MSOFBH(bytes, index + FBSE.RECORD_SIZE);
            int uid = index + FBSE.RECORD_SIZE + MSOFBH.RECORD_SIZE;
            if (bytes == null || bytes.Length - uid < 17)
                return false;
            Array.Copy(bytes, uid, blipID.rgbUid, 0, 16);
            blipID.xtag = bytes[uid + 16];
            return true;
        }

        /// <summary>
        /// FBSE (参照数など) を読み込み元のデータに書き戻します
        /// </summary>
        internal void Update()
        {
            if (data == null || data.Length - index < FBSE.RECORD_SIZE)
                return;
            Array.Copy(fbse.GetBytes(), 0, data, index, FBSE.RECORD_SIZE);
        }
    }
}
