/*
 * Holds fixed-layout sheet records (page setup, pane, window, sheet flags, zoom, index and
 * margins), each a class that turns its fields into record bytes and back. GetBytes writes the
 * fields in record order with a BinaryWriter. SetBytes reads them at fixed offsets with
 * XlsBitConverter, after the base call has kept the source array and start position. CopyTo sends
 * the GetBytes output through the destination's SetBytes at offset 0, or assigns the fields
 * directly. The destination instance must already exist.
 */
using System;
using System.IO;

namespace JalvoRia.Xls
{
    /// <summary>
    /// SETUP クラス (0x00A1): ページ設定
    /// </summary>
    /// <remarks>grbit bit 0 fLeftToRight, 1 fPortrait, 2 fNoPls, 3 fNoColor, 4 fDraft, 5 fNotes, 6 fNoOrient, 7 fUsePage, 9 fEndNotes.</remarks>
    internal class SETUP : XlsBase
    {
        internal short iPaperSize = 9;
        internal short iScale = 100;
        internal short iPageStart = 1;
        internal short iFitWidth = 1;
        internal short iFitHeight = 1;
        /// <summary>
        /// Per the remarks, 0x0004 sets only bit 2 (fNoPls), so a new SETUP is portrait-off, colour
        /// and draft flags clear.
        /// </summary>
        internal short grbit = 0x0004;
        internal short iRes;
        internal short iVRes;
        /// <summary>
        /// The header and footer margins are 8-byte doubles, so they sit at offsets 16 and 24
        /// between the 16-bit fields.
        /// </summary>
        internal double numHdr = 0.5;
        internal double numFtr = 0.5;
        internal short iCopies = 1;
        /// <summary>
        /// The size is eight shorts (16 bytes), two doubles (16) and iCopies (2), for 34 bytes.
        /// </summary>
        internal const byte RECORD_SIZE = 34;

        internal override byte[] GetBytes()
        {
            // The MemoryStream capacity only presizes the buffer. ToArray returns exactly the
            // bytes written, which is 34 here.
            MemoryStream ms = new MemoryStream(RECORD_SIZE);
            BinaryWriter w = new BinaryWriter(ms);
            w.Write(iPaperSize); w.Write(iScale); w.Write(iPageStart); w.Write(iFitWidth);
            w.Write(iFitHeight); w.Write(grbit); w.Write(iRes); w.Write(iVRes);
            w.Write(numHdr); w.Write(numFtr); w.Write(iCopies);
            return ms.ToArray();
        }

        internal override bool SetBytes(byte[] bytes, int index)
        {
            // The base call keeps bytes and index so WriteBack can later copy the current fields
            // over these same source bytes.
            base.SetBytes(bytes, index);
            iPaperSize = XlsBitConverter.ToInt16(bytes, index);
            iScale = XlsBitConverter.ToInt16(bytes, index + 2);
            iPageStart = XlsBitConverter.ToInt16(bytes, index + 4);
            iFitWidth = XlsBitConverter.ToInt16(bytes, index + 6);
            iFitHeight = XlsBitConverter.ToInt16(bytes, index + 8);
            grbit = XlsBitConverter.ToInt16(bytes, index + 10);
            iRes = XlsBitConverter.ToInt16(bytes, index + 12);
            iVRes = XlsBitConverter.ToInt16(bytes, index + 14);
            numHdr = BitConverter.ToDouble(bytes, index + 16);
            numFtr = BitConverter.ToDouble(bytes, index + 24);
            iCopies = XlsBitConverter.ToInt16(bytes, index + 32);
            return true;
        }

        internal void CopyTo(ref SETUP destination)
        {
            // After the round trip, destination.data is a fresh array at index 0. A later
            // WriteBack on the destination therefore never touches this record's source bytes.
            destination.SetBytes(GetBytes(), 0);
        }
    }

    /// <summary>
    /// SETUP の grbit の各ビットを個別に保持するクラス (書込み時に SETUP.grbit に反映します)
    /// </summary>
    internal class SETUP2 : XlsBase
    {
        /// <summary>
        /// Each flag takes a whole 16-bit value rather than a single bit, so the nine flags sit at
        /// offsets 0 to 16.
        /// </summary>
        internal short fLeftToRight;
        internal short fLandscape;
        internal short fNoPls;
        internal short fNoColor;
        internal short fDraft;
        internal short fNotes;
        internal short fNoOrient;
        internal short fUsePage;
        internal short fComment;
        internal const byte RECORD_SIZE = 18;

        internal override byte[] GetBytes()
        {
            MemoryStream ms = new MemoryStream(RECORD_SIZE);
            BinaryWriter w = new BinaryWriter(ms);
            w.Write(fLeftToRight); w.Write(fLandscape); w.Write(fNoPls); w.Write(fNoColor); w.Write(fDraft);
            w.Write(fNotes); w.Write(fNoOrient); w.Write(fUsePage); w.Write(fComment);
            return ms.ToArray();
        }

        internal override bool SetBytes(byte[] bytes, int index)
        {
            base.SetBytes(bytes, index);
            fLeftToRight = XlsBitConverter.ToInt16(bytes, index);
            fLandscape = XlsBitConverter.ToInt16(bytes, index + 2);
            fNoPls = XlsBitConverter.ToInt16(bytes, index + 4);
            fNoColor = XlsBitConverter.ToInt16(bytes, index + 6);
            fDraft = XlsBitConverter.ToInt16(bytes, index + 8);
            fNotes = XlsBitConverter.ToInt16(bytes, index + 10);
            fNoOrient = XlsBitConverter.ToInt16(bytes, index + 12);
            fUsePage = XlsBitConverter.ToInt16(bytes, index + 14);
            fComment = XlsBitConverter.ToInt16(bytes, index + 16);
            return true;
        }

        internal void CopyTo(ref SETUP2 destination)
        {
            destination.SetBytes(GetBytes(), 0);
        }
    }

    /// <summary>
    /// シートのウィンドウ分割 (PANE 0x0041 の内容)
    /// </summary>
    internal class WINDOW : XlsBase
    {
        /// <summary>
        /// Five unsigned 16-bit values, at offsets 0, 2, 4, 6 and 8, give the 10-byte size below.
        /// </summary>
        internal ushort x;
        internal ushort y;
        internal ushort rwTop;
        internal ushort colLeft;
        internal ushort pnnAcct;
        internal const byte RECORD_SIZE = 10;

        internal override byte[] GetBytes()
        {
            MemoryStream ms = new MemoryStream(RECORD_SIZE);
            BinaryWriter w = new BinaryWriter(ms);
            w.Write(x); w.Write(y); w.Write(rwTop); w.Write(colLeft); w.Write(pnnAcct);
            return ms.ToArray();
        }

        internal override bool SetBytes(byte[] bytes, int index)
        {
            base.SetBytes(bytes, index);
            x = XlsBitConverter.ToUInt16(bytes, index);
            y = XlsBitConverter.ToUInt16(bytes, index + 2);
            rwTop = XlsBitConverter.ToUInt16(bytes, index + 4);
            colLeft = XlsBitConverter.ToUInt16(bytes, index + 6);
            pnnAcct = XlsBitConverter.ToUInt16(bytes, index + 8);
            return true;
        }

        internal void CopyTo(ref WINDOW destination)
        {
            destination.SetBytes(GetBytes(), 0);
        }
    }

    /// <summary>
    /// WINDOW2 クラス (0x023E): シートの表示設定
    /// </summary>
    /// <remarks>grbit bit 0 fDspFmla, 1 fDspGrid, 2 fDspRwCol, 3 fFrozen, 4 fDspZeros, 5 fDefaultHdr, 7 fDspGuts, 9 fSelected, 10 fPaged.</remarks>
    internal class WINDOW2 : XlsBase
    {
        /// <summary>
        /// 0x06B6 has bits 1, 2, 4, 5, 7, 9 and 10 set. By the remarks, that turns on grid, row and
        /// column headers, zeros, default header colour, outline symbols, selected and paged.
        /// </summary>
        internal ushort grbit = 0x06B6;
        internal ushort rwTop;
        internal ushort colLeft;
        /// <summary>
        /// icvHdr is 32 bits wide, so wScaleSLV starts at offset 10 and not 8.
        /// </summary>
        internal uint icvHdr = 0x40;
        internal ushort wScaleSLV;
        internal ushort wScaleNormal;
        internal uint reserved;
        internal const byte RECORD_SIZE = 18;

        public WINDOW2() { }
        /// <summary>
        /// SetBytes(bytes) forwards to the overridden SetBytes(bytes, 0), so the record is read
        /// from the start of the array.
        /// </summary>
        public WINDOW2(byte[] bytes) { SetBytes(bytes); }

        internal override byte[] GetBytes()
        {
            MemoryStream ms = new MemoryStream(RECORD_SIZE);
            BinaryWriter w = new BinaryWriter(ms);
            w.Write(grbit); w.Write(rwTop); w.Write(colLeft); w.Write(icvHdr);
            w.Write(wScaleSLV); w.Write(wScaleNormal); w.Write(reserved);
            return ms.ToArray();
        }

        internal override bool SetBytes(byte[] bytes, int index)
        {
            base.SetBytes(bytes, index);
            grbit = XlsBitConverter.ToUInt16(bytes, index);
            rwTop = XlsBitConverter.ToUInt16(bytes, index + 2);
            colLeft = XlsBitConverter.ToUInt16(bytes, index + 4);
            icvHdr = XlsBitConverter.ToUInt32(bytes, index + 6);
            wScaleSLV = XlsBitConverter.ToUInt16(bytes, index + 10);
            wScaleNormal = XlsBitConverter.ToUInt16(bytes, index + 12);
            reserved = XlsBitConverter.ToUInt32(bytes, index + 14);
            return true;
        }

        internal void CopyTo(ref WINDOW2 destination)
        {
            destination.SetBytes(GetBytes(), 0);
        }
    }

    /// <summary>
    /// WSBOOL クラス (0x0081)
    /// </summary>
    /// <remarks>grbit bit 8 fFitToPage.</remarks>
    internal class WSBOOL : XlsBase
    {
        /// <summary>
        /// In 0x04C1, bit 8 (fFitToPage) is clear, so a new WSBOOL does not fit printing to the
        /// page.
        /// </summary>
        internal ushort grbit = 0x04C1;
        internal const byte RECORD_SIZE = 2;

        internal override byte[] GetBytes()
        {
            return BitConverter.GetBytes(grbit);
        }

        internal override bool SetBytes(byte[] bytes, int index)
        {
            base.SetBytes(bytes, index);
            grbit = XlsBitConverter.ToUInt16(bytes, index);
            return true;
        }

        internal void CopyTo(ref WSBOOL destination)
        {
            // Only grbit is copied. The destination keeps its own data and index, so its WriteBack
            // target is unchanged.
            destination.grbit = grbit;
        }
    }

    /// <summary>
    /// SCL クラス (0x00A0): 表示倍率 nscl / dscl
    /// </summary>
    internal class SCL : XlsBase
    {
        /// <summary>
        /// The zoom is the fraction nscl / dscl. For example, nscl 3 and dscl 4 give 75 percent.
        /// </summary>
        internal ushort nscl;
        internal ushort dscl;
        internal const byte RECORD_SIZE = 4;

        internal override byte[] GetBytes()
        {
            MemoryStream ms = new MemoryStream(RECORD_SIZE);
            BinaryWriter w = new BinaryWriter(ms);
            w.Write(nscl); w.Write(dscl);
            return ms.ToArray();
        }

        internal override bool SetBytes(byte[] bytes, int index)
        {
            base.SetBytes(bytes, index);
            nscl = XlsBitConverter.ToUInt16(bytes, index);
            dscl = XlsBitConverter.ToUInt16(bytes, index + 2);
            return true;
        }

        internal void CopyTo(ref SCL destination)
        {
            // Copies the two fields directly, leaving the destination's source bytes and index as
            // they were.
            destination.nscl = nscl;
            destination.dscl = dscl;
        }
    }

    /// <summary>
    /// INDEX クラス (0x020B) の固定部分
    /// </summary>
    /// <remarks>The DBCELL offsets that follow the fixed part are written with the sheet.</remarks>
    internal class INDEX : XlsBase
    {
        internal uint reserved;
        /// <summary>
        /// rwMic and rwMac are signed 32-bit values at offsets 4 and 8, and ibXF is at offset 12.
        /// </summary>
        internal int rwMic;
        internal int rwMac;
        internal uint ibXF;
        internal const byte RECORD_SIZE = 16;

        internal override byte[] GetBytes()
        {
            MemoryStream ms = new MemoryStream(RECORD_SIZE);
            BinaryWriter w = new BinaryWriter(ms);
            w.Write(reserved); w.Write(rwMic); w.Write(rwMac); w.Write(ibXF);
            return ms.ToArray();
        }

        internal override bool SetBytes(byte[] bytes, int index)
        {
            base.SetBytes(bytes, index);
            reserved = XlsBitConverter.ToUInt32(bytes, index);
            rwMic = XlsBitConverter.ToInt32(bytes, index + 4);
            rwMac = XlsBitConverter.ToInt32(bytes, index + 8);
            ibXF = XlsBitConverter.ToUInt32(bytes, index + 12);
            return true;
        }
    }

    /// <summary>
    /// 印刷余白 (LEFTMARGIN 0x26, RIGHTMARGIN 0x27, TOPMARGIN 0x28, BOTTOMMARGIN 0x29)
    /// </summary>
    /// <remarks>Each value is in inches; -1 means the record is absent.</remarks>
    internal class MARGIN : XlsBase
    {
        /// <summary>
        /// 余白ひとつ分の値
        /// </summary>
        internal class Value
        {
            /// <summary>
            /// A new Value starts at -1, so every margin of a new MARGIN counts as absent until it
            /// is set or read.
            /// </summary>
            internal double num = -1;
        }

        /// <summary>
        /// SetBytes changes num inside these objects instead of replacing them, so any code holding
        /// one of these Value references sees the loaded number.
        /// </summary>
        internal Value Left = new Value();
        internal Value Right = new Value();
        internal Value Top = new Value();
        internal Value Bottom = new Value();
        internal const byte RECORD_SIZE = 32;

        internal override byte[] GetBytes()
        {
            MemoryStream ms = new MemoryStream(RECORD_SIZE);
            BinaryWriter w = new BinaryWriter(ms);
            // The four doubles are written in the same order as the record numbers 0x26 to 0x29,
            // at offsets 0, 8, 16 and 24.
            w.Write(Left.num); w.Write(Right.num); w.Write(Top.num); w.Write(Bottom.num);
            return ms.ToArray();
        }

        internal override bool SetBytes(byte[] bytes, int index)
        {
            base.SetBytes(bytes, index);
            Left.num = BitConverter.ToDouble(bytes, index);
            Right.num = BitConverter.ToDouble(bytes, index + 8);
            Top.num = BitConverter.ToDouble(bytes, index + 16);
            Bottom.num = BitConverter.ToDouble(bytes, index + 24);
            return true;
        }

        internal void CopyTo(ref MARGIN destination)
        {
            destination.SetBytes(GetBytes(), 0);
        }
    }
}
