/*
 * Serialises two file names and a flag into a fixed 1025-byte block. Each name is stored as UTF-16
 * in its own zero-padded 512-byte slot, followed by one byte for isOverWrite. A null name leaves
 * its slot all zeros.
 */
using System;
using System.Text;
using System.IO;

namespace JalvoRia.Xls
{
    /// <summary>
    /// OverlayInfo クラス
    /// </summary>
    internal class OverlayInfo
    {
        #region  [Dim]
        internal string fileName;
        internal string templateFileName;   //<=自動展開用
        internal bool isOverWrite;

        internal const ushort MAX_PATH = 512;
        #endregion

        #region [Public  メソッド]
        internal byte[] GetBytes()
        {
            using (MemoryStream ms = new MemoryStream(RECORD_SIZE))
            {
                try
                {
                    byte[] pathSlot = new byte[MAX_PATH];
                    byte[] wStr = null;
                    if (fileName != null)
                    {
                        wStr = Encoding.Unicode.GetBytes(fileName);
                        // A 5-character name fills 10 bytes and the rest of the slot stays zero. A
                        // name longer than 256 characters does not fit, so the copy throws and
                        // GetBytes returns null.
                        Array.Copy(wStr, pathSlot, wStr.Length);
                        wStr = null;
                    }
                    ms.Write(pathSlot, 0, pathSlot.Length);
                    pathSlot = null;

                    pathSlot = new byte[MAX_PATH];
                    if (templateFileName != null)
                    {
                        wStr = Encoding.Unicode.GetBytes(templateFileName);
                        Array.Copy(wStr, pathSlot, wStr.Length);
                        wStr = null;
                    }
                    ms.Write(pathSlot, 0, pathSlot.Length);
                    ms.Write(BitConverter.GetBytes(this.isOverWrite), 0, BitConverter.GetBytes(this.isOverWrite).Length);
                    return ms.ToArray();
                }
                catch
                {
                    return null;
                }
            }
        }
        #endregion

        /// <summary>
        /// 512 + 512 + 1 = 1025, the length of the array GetBytes returns.
        /// </summary>
        internal const UInt16 RECORD_SIZE = (OverlayInfo.MAX_PATH + OverlayInfo.MAX_PATH + sizeof(bool));
    }
}
