/*
 * Holds an 18-byte anchor made of nine UInt16 values: a reserved word, then the start X cell and
 * offset, start Y cell and offset, end X cell and offset, and end Y cell and offset. SetBytes
 * reads the nine values in that order, GetBytes writes them in the same order, and CopyTo copies
 * them to another instance. A new instance has every value at zero except the end offsets, which
 * start at 1023 and 255, the top of the 1/1024 and 1/256 ranges. With no base class, these methods
 * are not overrides and no read position is kept.
 */
using System;
using System.IO;

namespace JalvoRia.Xls
{
    /// <summary>
    /// IMAGEPOSITION クラス (0x00EC MsoDefault(ClientAnchor))
    /// </summary>
    public class IMAGEPOSITION
    {
        #region [Dim]
        /// <summary>
        /// RESERVED(0x0000)
        /// </summary>
        public UInt16 wRsv1 = 0;
        /// <summary>
        /// X座標の始点位置(セルNo.)
        /// </summary>
        public UInt16 sx_cellno = 0;
        /// <summary>
        /// X座標の始点位置(X-Offset/1024)
        /// </summary>
        public UInt16 sx_ofs_per1024 = 0;
        /// <summary>
        /// Y座標の始点位置(セルNo.)
        /// </summary>
        public UInt16 sy_cellno = 0;
        /// <summary>
        /// Y座標の始点位置(Y-Offset/256)
        /// </summary>
        public UInt16 sy_ofs_per256 = 0;
        /// <summary>
        /// X座標の終点位置(セルNo.)
        /// </summary>
        public UInt16 ex_cellno = 0;
        /// <summary>
        /// X座標の終点位置(X-Offset/1024)
        /// </summary>
        public UInt16 ex_ofs_per1024 = 1023;
        /// <summary>
        /// Y座標の終点位置(セルNo.)
        /// </summary>
        public UInt16 ey_cellno = 0;
        /// <summary>
        /// Y座標の終点位置(Y-Offset/256)
        /// </summary>
        public UInt16 ey_ofs_per256 = 255;

        /// <summary>
        /// Nine 2-byte fields: 9 * 2 = 18.
        /// </summary>
        internal const byte RECORD_SIZE = 18;
        #endregion

        #region [Constructor/Destructor]
        /// <summary>
        /// デフォルトコンストラクタ
        /// </summary>
        public IMAGEPOSITION()
            : base()
        {
        }

        /// <summary>
        /// コンストラクタ
        /// </summary>
        /// <param name="bytes">読み込んだバイト配列型データ</param>
        public IMAGEPOSITION(byte[] bytes)
            : base()
        {
            SetBytes(bytes);
        }

        /// <summary>
        /// コンストラクタ
        /// </summary>
        /// <param name="bytes">読み込んだバイト配列型データ</param>
        /// <param name="index">読み込んだデータの取得を開始する位置</param>
        public IMAGEPOSITION(byte[] bytes, Int32 index)
            : base()
        {
            SetBytes(bytes, index);
        }
        #endregion

        #region [XlsBase 関数]
        internal byte[] GetBytes()
        {
            // The array is exactly 18 bytes, and GetBuffer returns this same array once the nine
            // writes have filled it.
            byte[] wData = new byte[IMAGEPOSITION.RECORD_SIZE];
            using (MemoryStream ms = new MemoryStream(wData, 0, wData.Length, true, true))
            {
                try
                {
                    // BitConverter writes each value as two bytes in host byte order.
                    ms.Write(BitConverter.GetBytes(this.wRsv1), 0, BitConverter.GetBytes(this.wRsv1).Length);
                    ms.Write(BitConverter.GetBytes(this.sx_cellno), 0, BitConverter.GetBytes(this.sx_cellno).Length);
                    ms.Write(BitConverter.GetBytes(this.sx_ofs_per1024), 0, BitConverter.GetBytes(this.sx_ofs_per1024).Length);
                    ms.Write(BitConverter.GetBytes(this.sy_cellno), 0, BitConverter.GetBytes(this.sy_cellno).Length);
                    ms.Write(BitConverter.GetBytes(this.sy_ofs_per256), 0, BitConverter.GetBytes(this.sy_ofs_per256).Length);
                    ms.Write(BitConverter.GetBytes(this.ex_cellno), 0, BitConverter.GetBytes(this.ex_cellno).Length);
                    ms.Write(BitConverter.GetBytes(this.ex_ofs_per1024), 0, BitConverter.GetBytes(this.ex_ofs_per1024).Length);
                    ms.Write(BitConverter.GetBytes(this.ey_cellno), 0, BitConverter.GetBytes(this.ey_cellno).Length);
                    ms.Write(BitConverter.GetBytes(this.ey_ofs_per256), 0, BitConverter.GetBytes(this.ey_ofs_per256).Length);
                    return ms.GetBuffer();
                }
                catch
                {
                    return null;
                }
            }
        }

        internal bool SetBytes(byte[] bytes)
        {
            return SetBytes(bytes, 0);
        }

        internal bool SetBytes(byte[] bytes, Int32 index)
        {
            // Null input is rejected before any field changes.
            if (bytes == null)
            {
                return false;
            }
            try
            {
                // Reading stops at the first field that runs past the buffer, and false is
                // returned. Fields read before it keep their new values, and later ones keep their
                // old values. For example, a 10-byte buffer at offset 0 updates wRsv1 through
                // sy_ofs_per256 and leaves all four end values untouched.
                wRsv1 = XlsBitConverter.ToUInt16(bytes, index);
                index += 2;
                sx_cellno = XlsBitConverter.ToUInt16(bytes, index);
                index += 2;
                sx_ofs_per1024 = XlsBitConverter.ToUInt16(bytes, index);
                index += 2;
                sy_cellno = XlsBitConverter.ToUInt16(bytes, index);
                index += 2;
                sy_ofs_per256 = XlsBitConverter.ToUInt16(bytes, index);
                index += 2;
                ex_cellno = XlsBitConverter.ToUInt16(bytes, index);
                index += 2;
                ex_ofs_per1024 = XlsBitConverter.ToUInt16(bytes, index);
                index += 2;
                ey_cellno = XlsBitConverter.ToUInt16(bytes, index);
                index += 2;
                ey_ofs_per256 = XlsBitConverter.ToUInt16(bytes, index);
                return true;
            }
            catch
            {
                return false;
            }
        }
        #endregion

        #region [Public  メソッド]

        /// <summary>
        /// Copies all nine values field by field. destination must be non-null.
        /// </summary>
        internal void CopyTo(ref JalvoRia.Xls.IMAGEPOSITION destination)
        {
            destination.wRsv1 = this.wRsv1;
            destination.sx_cellno = this.sx_cellno;
            destination.sx_ofs_per1024 = this.sx_ofs_per1024;
            destination.sy_cellno = this.sy_cellno;
            destination.sy_ofs_per256 = this.sy_ofs_per256;
            destination.ex_cellno = this.ex_cellno;
            destination.ex_ofs_per1024 = this.ex_ofs_per1024;
            destination.ey_cellno = this.ey_cellno;
            destination.ey_ofs_per256 = this.ey_ofs_per256;
        }
        #endregion
    }
}
