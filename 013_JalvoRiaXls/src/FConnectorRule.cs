/*
 * Reads and writes a fixed 24-byte record of six UInt32 values: ruid, spidA, spidB, spidC, cptiA
 * and cptiB. SetBytes parses them from a byte array and GetBytes serialises them into a new array.
 * Update writes the current values back in place into the inherited data buffer, starting at the
 * inherited index. SetBytes here does not set that index, so the position Update writes to must
 * already have been set elsewhere.
 */
using System;
using System.IO;
using System.Text;

namespace JalvoRia.Xls
{
    /// <summary>
    /// FConnectorRule クラス (0x0087)
    /// </summary>
    internal class FConnectorRule : XlsBase
    {
        #region  [Dim]
        internal UInt32 ruid;
        internal UInt32 spidA;
        internal UInt32 spidB;
        internal UInt32 spidC;
        internal UInt32 cptiA;
        internal UInt32 cptiB;

        internal const byte RECORD_SIZE = 4 * 6;
        #endregion

        #region  [Constructor/Destructor]
        /// <summary>
        /// デフォルトコンストラクタ
        /// </summary>
        public FConnectorRule() : base()
        {
        }

        /// <summary>
        /// コンストラクタ
        /// </summary>
        /// <param name="bytes">読み込んだバイト配列型データ</param>
        public FConnectorRule(byte[] bytes) : base()
        {
            SetBytes(bytes);
        }

        /// <summary>
        /// コンストラクタ
        /// </summary>
        /// <param name="bytes">読み込んだバイト配列型データ</param>
        /// <param name="index">読み込んだデータの取得を開始する位置</param>
        public FConnectorRule(byte[] bytes, Int32 index) : base()
        {
            SetBytes(bytes, index);
        }
        #endregion

        #region  [XlsBase 関数]
        internal override byte[] GetBytes()
        {
            // An expandable stream with a 24-byte starting capacity. ToArray returns only the
            // bytes written, so the result is exactly 24 bytes, each value in host byte order from
            // BitConverter.
            using (MemoryStream ms = new MemoryStream(FConnectorRule.RECORD_SIZE))
            {
                try
                {
                    ms.Write(BitConverter.GetBytes(this.ruid), 0, BitConverter.GetBytes(this.ruid).Length);
                    ms.Write(BitConverter.GetBytes(this.spidA), 0, BitConverter.GetBytes(this.spidA).Length);
                    ms.Write(BitConverter.GetBytes(this.spidB), 0, BitConverter.GetBytes(this.spidB).Length);
                    ms.Write(BitConverter.GetBytes(this.spidC), 0, BitConverter.GetBytes(this.spidC).Length);
                    ms.Write(BitConverter.GetBytes(this.cptiA), 0, BitConverter.GetBytes(this.cptiA).Length);
                    ms.Write(BitConverter.GetBytes(this.cptiB), 0, BitConverter.GetBytes(this.cptiB).Length);

                    return ms.ToArray();
                }
                catch
                {
                    return null;
                }
            }
        }

        internal void Update()
        {
            // Nothing to patch when no backing buffer is attached.
            if (data == null) return;

            // Fields are copied in the same order and widths as in GetBytes, each advancing
            // wPosition by 4. Values land at index, index+4, and so on up to index+20, overwriting
            // exactly 24 bytes of data.
            Int32 wPosition = index;
            Array.Copy(BitConverter.GetBytes(this.ruid), 0, data, wPosition, BitConverter.GetBytes(this.ruid).Length);
            wPosition += BitConverter.GetBytes(this.ruid).Length;
            Array.Copy(BitConverter.GetBytes(this.spidA), 0, data, wPosition, BitConverter.GetBytes(this.spidA).Length);
            wPosition += BitConverter.GetBytes(this.spidA).Length;
            Array.Copy(BitConverter.GetBytes(this.spidB), 0, data, wPosition, BitConverter.GetBytes(this.spidB).Length);
            wPosition += BitConverter.GetBytes(this.spidB).Length;
            Array.Copy(BitConverter.GetBytes(this.spidC), 0, data, wPosition, BitConverter.GetBytes(this.spidC).Length);
            wPosition += BitConverter.GetBytes(this.spidC).Length;
            Array.Copy(BitConverter.GetBytes(this.cptiA), 0, data, wPosition, BitConverter.GetBytes(this.cptiA).Length);
            wPosition += BitConverter.GetBytes(this.cptiA).Length;
            Array.Copy(BitConverter.GetBytes(this.cptiB), 0, data, wPosition, BitConverter.GetBytes(this.cptiB).Length);
        }

        internal override bool SetBytes(byte[] bytes)
        {
            return SetBytes(bytes, 0);
        }

        internal override bool SetBytes(byte[] bytes, Int32 index)
        {
            // A null buffer is rejected before any field is touched. A buffer too short for all
            // six values fails inside the try block, after the earlier fields have already been
            // overwritten.
            if (bytes == null) return (false);

            try
            {
                // index here is the parameter, not the stored field, so parsing leaves the
                // object's recorded position unchanged.
                ruid = XlsBitConverter.ToUInt32(bytes, index);
                index += 4;
                spidA = XlsBitConverter.ToUInt32(bytes, index);
                index += 4;
                spidB = XlsBitConverter.ToUInt32(bytes, index);
                index += 4;
                spidC = XlsBitConverter.ToUInt32(bytes, index);
                index += 4;
                cptiA = XlsBitConverter.ToUInt32(bytes, index);
                index += 4;
                cptiB = XlsBitConverter.ToUInt32(bytes, index);

                return (true);
            }
            catch
            {
                return false;
            }
        }
        #endregion
    }
}
