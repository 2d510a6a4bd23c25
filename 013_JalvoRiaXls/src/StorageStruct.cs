/*
 * Defines two fixed-size binary records that are turned into byte arrays and read back field by
 * field with BitConverter, so the layout follows the machine's byte order. SheetListRecord packs
 * 76 bytes per sheet entry. XlsStorageRecord packs 8820 bytes of workbook-wide state, with an XF
 * record and a SharedStringRecord embedded at fixed offsets. Each GetBytes writes fields in the
 * order its SetBytes reads them, so the two must change together, and each RECORD_SIZE must equal
 * the summed field widths.
 */
using System;
using System.Text;

namespace JalvoRia.Xls
{
    internal class SheetListRecord
    {
        internal int lbPlyPos;
        internal UInt16 grbit;
        internal byte len;
        /// <summary>
        /// Always written in full at 64 bytes whatever len says, and SetBytes copies exactly this
        /// array's length back.
        /// </summary>
        internal byte[] sheetName = new byte[64];
        internal bool isValidData;
        internal uint offsetPos;
        /// <summary>
        /// Field widths add up as 4+2+1+64+1+4 = 76, which puts sheetName at offset 7, isValidData
        /// at 71 and offsetPos at 72.
        /// </summary>
        internal const byte RECORD_SIZE = 76;

        public SheetListRecord()
        {
        }
        public SheetListRecord(byte[] bytes)
        {
            // The flag returned by SetBytes is dropped here, so a too-short array leaves a partly
            // filled record and raises no error.
            SetBytes(bytes, 0);
        }
        public SheetListRecord(byte[] bytes, int index)
        {
            SetBytes(bytes, index);
        }

        internal byte[] GetBytes()
        {
            using (System.IO.MemoryStream ms = new System.IO.MemoryStream(76))
            {
                try
                {
                    ms.Write(BitConverter.GetBytes(this.lbPlyPos), 0, 4);
                    ms.Write(BitConverter.GetBytes(this.grbit), 0, 2);
                    ms.WriteByte(this.len);
                    ms.Write(this.sheetName, 0, this.sheetName.Length);
                    // BitConverter.GetBytes(bool) yields a single byte, 1 or 0.
                    ms.Write(BitConverter.GetBytes(this.isValidData), 0, 1);
                    ms.Write(BitConverter.GetBytes(this.offsetPos), 0, 4);
                    return ms.ToArray();
                }
                catch
                {
                    // A failed write yields null rather than a short array, so callers must check
                    // for null.
                    return null;
                }
            }
        }

        /// <summary>
        /// Reads the 76-byte layout starting at index and returns false on an exception, such as
        /// fewer than 76 bytes remaining; fields assigned before the failure keep their new values.
        /// </summary>
        internal bool SetBytes(byte[] bytes, int index)
        {
            try
            {
                this.lbPlyPos = BitConverter.ToInt32(bytes, index); index += 4;
                this.grbit = BitConverter.ToUInt16(bytes, index); index += 2;
                this.len = bytes[index++];
                Array.Copy(bytes, index, this.sheetName, 0, this.sheetName.Length); index += this.sheetName.Length;
                this.isValidData = BitConverter.ToBoolean(bytes, index); index++;
                this.offsetPos = BitConverter.ToUInt32(bytes, index);
                return true;
            }
            catch { return false; }
        }

    }

    internal class XlsStorageRecord
    {
        internal int excelVersion;
        internal int sheetCount;
        internal bool isCompressionMode;
        internal bool isLinkFilesMode;
        internal bool versionIsvalid;
        internal byte[] version;
        internal XF sysXf = new XF();
        internal Int16[] xfno = new Int16[256];
        internal bool isBlank;
        internal int readLength;
        internal int readOffset;
        internal int readSheetNo;
        internal UInt16 X;
        internal UInt16 Y;
        internal SharedStringRecord sharedStringRecord = new SharedStringRecord();

        /// <summary>
        /// 4+4+1+1+1+8+20+512+1+4+4+4+2+2+8252 = 8820; for example, xfno fills offsets 39 to 550
        /// (256 entries of 2 bytes), and the shared string block starts at 568.
        /// </summary>
        internal const UInt16 RECORD_SIZE = 8820;

        public XlsStorageRecord()
        {
        }
        public XlsStorageRecord(byte[] bytes)
        {
            SetBytes(bytes, 0);
        }

        internal byte[] GetBytes()
        {
            using (System.IO.MemoryStream ms = new System.IO.MemoryStream(8820))
            {
                try
                {
                    ms.Write(BitConverter.GetBytes(this.excelVersion), 0, 4);
                    ms.Write(BitConverter.GetBytes(this.sheetCount), 0, 4);
                    ms.Write(BitConverter.GetBytes(this.isCompressionMode), 0, 1);
                    ms.Write(BitConverter.GetBytes(this.isLinkFilesMode), 0, 1);
                    ms.Write(BitConverter.GetBytes(this.versionIsvalid), 0, 1);

                    // The 8-byte version slot is filled with zeros when the version is invalid, so
                    // every later offset stays fixed.
                    if (this.versionIsvalid) ms.Write(this.version, 0, this.version.Length);
                    else ms.Write(new byte[8] { 0, 0, 0, 0, 0, 0, 0, 0 }, 0, 8);

                    // Only the first 20 bytes of the XF serialization and 8252 of the shared
                    // string serialization are taken, matching the widths SetBytes skips.
                    ms.Write(this.sysXf.GetBytes(), 0, 20);
                    foreach (Int16 xfContent in this.xfno)
                        ms.Write(BitConverter.GetBytes(xfContent), 0, 2);

                    ms.Write(BitConverter.GetBytes(this.isBlank), 0, 1);
                    ms.Write(BitConverter.GetBytes(this.readLength), 0, 4);
                    ms.Write(BitConverter.GetBytes(this.readOffset), 0, 4);
                    ms.Write(BitConverter.GetBytes(this.readSheetNo), 0, 4);
                    ms.Write(BitConverter.GetBytes(this.X), 0, 2);
                    ms.Write(BitConverter.GetBytes(this.Y), 0, 2);

                    ms.Write(this.sharedStringRecord.GetBytes(), 0, 8252);

                    return ms.ToArray();
                }
                catch
                {
                    return null;
                }
            }
        }

        internal bool SetBytes(byte[] bytes, int index)
        {
            try
            {
                this.excelVersion = BitConverter.ToInt32(bytes, index); index += 4;
                this.sheetCount = BitConverter.ToInt32(bytes, index); index += 4;
                this.isCompressionMode = BitConverter.ToBoolean(bytes, index); index++;
                this.isLinkFilesMode = BitConverter.ToBoolean(bytes, index); index++;
                this.versionIsvalid = BitConverter.ToBoolean(bytes, index); index++;
                // When the flag is false, version keeps whatever it held before, but the slot is
                // still skipped below.
                if (this.versionIsvalid)
                {
                    this.version = new byte[8];
                    Array.Copy(bytes, index, this.version, 0, 8);
                }
                index += 8;
                this.sysXf = new XF(bytes, index); index += 20;
                for (int i = 0, n = this.xfno.Length; i < n; i++)
                { this.xfno[i] = BitConverter.ToInt16(bytes, index); index += 2; }
                this.isBlank = BitConverter.ToBoolean(bytes, index); index++;
                this.readLength = BitConverter.ToInt32(bytes, index); index += 4;
                this.readOffset = BitConverter.ToInt32(bytes, index); index += 4;
                this.readSheetNo = BitConverter.ToInt32(bytes, index); index += 4;
                this.X = BitConverter.ToUInt16(bytes, index); index += 2;
                this.Y = BitConverter.ToUInt16(bytes, index); index += 2;
                // Read last; this method returns true unless a read throws, and it does not
                // inspect any result from this call.
                this.sharedStringRecord.SetBytes(bytes, index);

                return true;
            }
            catch { return false; }
        }
    }
}
