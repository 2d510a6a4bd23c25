/*
 * Reads and writes a sheet's print settings: margins, paper size and scale, orientation,
 * fit-to-page counts, sheet print flags, centering, the printer DEVMODE copy, and header and
 * footer text. Every method first returns -3 when there is no book or base storage. Setters write
 * only into in-memory fields (MARGIN, SETUP, SETUP2, printerEnv, printerEnv3c, header, footer and
 * the print flags). Most getters answer from those fields when the book is not in read mode. In
 * read mode they seek to the current sheet's start position and scan records with ReadRecord,
 * which leaves each record body in xlsStorage.buffer.
 */
namespace JalvoRia.Xls
{
    using System;
    using System.Collections.Generic;
    using System.Runtime.InteropServices;
    using System.Drawing;
    using System.Drawing.Printing;
    using System.Data;
    using System.Text;

    internal partial class XlsSheetData : XlsDisposable
    {
        /// <summary>
        /// Takes margins in millimetres and stores them in MARGIN as inches. Returns 0 on success
        /// and -34 when any value is above 1000.
        /// </summary>
        internal int SetMargin(Int16 left, Int16 right, Int16 top, Int16 bottom)
        {
            if (this.xlsBookData == null || this.xlsBookData.baseXlsStorage == null)
                return -3;

            // A negative argument takes the default of 20 mm for the sides or 25 mm for top and
            // bottom, so callers can pass -1 to keep a default.
            if (left < 0) left = 20;
            if (right < 0) right = 20;
            if (top < 0) top = 25;
            if (bottom < 0) bottom = 25;

            // The range check runs before any write, so a rejected call leaves every margin
            // unchanged.
            if (left > 1000 || right > 1000 || top > 1000 || bottom > 1000)
                return -34;

            // Dividing by 25.4 turns millimetres into inches. For example, 20 mm gives about
            // 0.787, and GetMargin turns that back into 20 by multiplying by 25.4, adding 0.5 and
            // truncating.
            if (left >= 0)
                MARGIN.Left.num = (double)left / 25.4;

            if (right >= 0)
                MARGIN.Right.num = (double)right / 25.4;

            if (top >= 0)
                MARGIN.Top.num = (double)top / 25.4;

            if (bottom >= 0)
                MARGIN.Bottom.num = (double)bottom / 25.4;

          return 0;
        }

        /// <summary>
        /// Same as the four-argument overload, but it also stores the header and footer distances
        /// in SETUP. Those two are not range-checked.
        /// </summary>
        internal int SetMargin(Int16 left, Int16 right, Int16 top, Int16 bottom, Int16 header, Int16 footer)
        {
            if (this.xlsBookData == null || this.xlsBookData.baseXlsStorage == null)
                return -3;

            if (left < 0) left = 20;
            if (right < 0) right = 20;
            if (top < 0) top = 25;
            if (bottom < 0) bottom = 25;
            // The header and footer default to 13 mm when negative, which is about 0.512 inches
            // once stored.
            if (header < 0) header = 13;
            if (footer < 0) footer = 13;

            if (left > 1000 || right > 1000 || top > 1000 || bottom > 1000)
                return -34;

            if (left >= 0)
                MARGIN.Left.num = (double)left / 25.4;

            if (right >= 0)
                MARGIN.Right.num = (double)right / 25.4;

            if (top >= 0)
                MARGIN.Top.num = (double)top / 25.4;

            if (bottom >= 0)
                MARGIN.Bottom.num = (double)bottom / 25.4;

            if (header >= 0)
                SETUP.numHdr = (double)header / 25.4;

            if (footer >= 0)
                SETUP.numFtr = (double)footer / 25.4;

          return 0;
        }

        /// <summary>
        /// Fills rect with four margins in whole millimetres rather than a geometric rectangle. X
        /// is left, Y is top, Width is right and Height is bottom. Returns 0 when values were found
        /// or taken from memory, and -1 when read mode finds no 0xA1 record.
        /// </summary>
        internal int GetMargin(ref Rectangle rect, ref Int16 header, ref Int16 footer)
        {
            if (this.xlsBookData == null || this.xlsBookData.baseXlsStorage == null)
                return -3;

            // Outside read mode, the values come from what the setters stored, so no records are
            // scanned.
            if (this.xlsBookData.isReadMode == false)
            {
                // Inches back to millimetres with rounding: 0.512 * 25.4 + 0.5 = 13.5, which
                // truncates to 13.
                header = (Int16)(SETUP.numHdr * 25.4 + 0.5);
                footer = (Int16)(SETUP.numFtr * 25.4 + 0.5);

                // A stored value of -1 marks a margin that was never set, and it is reported as
                // the 20 mm or 25 mm default.
                rect.X = MARGIN.Left.num == -1 ? 20 : (int)(MARGIN.Left.num * 25.4 + 0.5);
                rect.Y = MARGIN.Top.num == -1 ? 25 : (int)(MARGIN.Top.num * 25.4 + 0.5);
                rect.Width = MARGIN.Right.num == -1 ? 20 : (int)(MARGIN.Right.num * 25.4 + 0.5);
                rect.Height = MARGIN.Bottom.num == -1 ? 25 : (int)(MARGIN.Bottom.num * 25.4 + 0.5);

                return 0;
            }

            Int16 recordID = -1;
            Int16 recordSize = -1;
            bool foundLeft = false;
            bool foundTop = false;
            bool foundRight = false;
            bool foundBottom = false;

            // Read mode scans the current sheet from its first record. This depends on
            // currentSheetNo already pointing at the wanted sheet.
            int startPos = this.xlsBookData.GetStartPos(this.xlsBookData.currentSheetNo);
            
            // 位置調整
            XlsStorage xlsStorage = this.xlsBookData.baseXlsStorage;
            xlsStorage.Seek(startPos);

            // ReadRecord returns 0 while records remain. The loop ends at the sheet's 0xA1 record
            // or when reading stops.
            while (xlsStorage.ReadRecord(ref recordID, ref recordSize) == 0)
            {
                // Only records 0x26 to 0x29 (one margin each) and 0xA1 are looked at. Each margin
                // record starts with a double in inches at offset 0.
                if (recordID >= 0x26 && recordID <= 0x29 || recordID == 0xA1)
                {
                    if (recordID == 0x55 || recordID == (short)RecordID.COLINFO)
                        break;

                    if (recordID == 0x26)
                    {
                        rect.X = (int)(BitConverter.ToDouble(xlsStorage.buffer, 0) * 25.4 + 0.5);
                        foundLeft = true;
                    }

                    if (recordID == 0x27)
                    {
                        rect.Width = (int)(BitConverter.ToDouble(xlsStorage.buffer, 0) * 25.4 + 0.5);
                        foundRight = true;
                    }

                    if (recordID == 0x28)
                    {
                        rect.Y = (int)(BitConverter.ToDouble(xlsStorage.buffer, 0) * 25.4 + 0.5);
                        foundTop = true;
                    }

                    if (recordID == 0x29)
                    {
                        rect.Height = (int)(BitConverter.ToDouble(xlsStorage.buffer, 0) * 25.4 + 0.5);
                        foundBottom = true;
                    }

                    if (recordID == 0xA1)
                    {
                        // In the 0xA1 record, the header and footer distances are doubles at
                        // offsets 16 and 24, also in inches.
                        header = (Int16)(BitConverter.ToDouble(xlsStorage.buffer, 16) * 25.4 + 0.5);
                        footer = (Int16)(BitConverter.ToDouble(xlsStorage.buffer, 24) * 25.4 + 0.5);

                        // Margins that have no record before the 0xA1 record fall back to the
                        // 20/25 mm defaults. Margin records after it are never read, because the
                        // method returns here.
                        if (foundLeft == false)
                            rect.X = 20;

                        if (foundRight == false)
                            rect.Width = 20;

                        if (foundTop == false)
                            rect.Y = 25;

                        if (foundBottom == false)
                            rect.Height = 25;

                        
                        return 0;
                    }
                }
            }

            
            // PageSetup 情報が存在しない時 
            return -1;
        }

        /// <summary>
        /// Validates and stores paper size, scale, orientation and header/footer distances in SETUP
        /// and SETUP2. Invalid values are replaced rather than rejected, so it always returns 0
        /// once the book check passes.
        /// </summary>
        internal int SetPageMode(int paperSize, int scale, int orientation, double headerMargin, double footerMargin)
        {
            if (this.xlsBookData == null || this.xlsBookData.baseXlsStorage == null)
                return -3;

            // Paper numbers outside 1 to 13 become 9. Numbers 2, 4, 6 and 10 are also mapped to 9
            // by the switch below.
            if (paperSize < 1 || paperSize > 13)
                paperSize = 9;

            switch (paperSize)
            {
                case 2:
                case 4:
                case 6:
                case 10:
                    paperSize = 9;
                    break;
            }

            // Scale must be a percentage from 10 to 400; anything else becomes 100.
            if (scale < 10 || scale > 400)
                scale = 100;

            // Only orientation values 0 and 2 are kept. Any other value becomes 2, and 2 is the
            // bit that GetPageMode reports.
            switch (orientation)
            {
                case 0:
                case 2:
                    break;
                default:
                    orientation = 2;
                    break;
            }

            if (headerMargin < 0)
                headerMargin = 13;

            if (footerMargin < 0)
                footerMargin = 13;

            // When bit 0x04 is set, the start page, resolutions and copy count are also reset.
            // Paper size and scale are written again below in every case.
            if ((SETUP.grbit & 0x04) != 0)
            {
                SETUP.iPaperSize = (Int16)paperSize;
                SETUP.iScale = (Int16)scale;

                // このデータは無効なので適当な値をセットしておく
                SETUP.iPageStart = 1;
                SETUP.iRes = 0;
                SETUP.iVRes = 0;
                SETUP.iCopies = 1;
            }

            SETUP.iPaperSize = (Int16)paperSize;
            SETUP.iScale = (Int16)scale;
            // The fit counts are always reset to one page wide by one page high by this overload.
            SETUP.iFitWidth = 1;
            SETUP.iFitHeight = 1;
            // grbit is replaced by the orientation value alone. This clears bit 0x04 and every
            // other flag bit, so later reads return the stored paper size and scale instead of the
            // 9/100 defaults.
            SETUP.grbit = (Int16)orientation;
            // Header and footer distances arrive in millimetres as doubles and are stored in
            // inches, like SetMargin's.
            SETUP.numHdr = headerMargin / 25.4;
            SETUP.numFtr = footerMargin / 25.4;

            SETUP2.fLandscape = (Int16)orientation;

            return 0;
        }

        /// <summary>
        /// Stores page settings field by field. An argument of -2 leaves that field untouched;
        /// other out-of-range values are replaced with defaults.
        /// </summary>
        internal int SetPageMode(int orientation, int scale, int fitWidth, int fitHeight, int paperSize, int resolution, int start)
        {
            if (this.xlsBookData == null || this.xlsBookData.baseXlsStorage == null)
                return -3;

            Int16 result;
            byte start_need = 0;

            // Scale outside 10 to 400 becomes 100, and fit counts outside 1 to 32767 become 1. In
            // each case the -2 sentinel is exempt.
            if (scale != -2 && (scale < 10 || scale > 400))
                scale = 100;

            if (fitWidth != -2 && (fitWidth < 1 || fitWidth > 32767))
                fitWidth = 1;

            if (fitHeight != -2 && (fitHeight < 1 || fitHeight > 32767))
                fitHeight = 1;

            if (orientation != -2 && orientation != 0 && orientation != 2)
                orientation = 2;

            // A negative start page becomes 1.
            if (start != -2 && start < 0)
                start = 1;

            // Any start page other than 1 turns on fUsePage. For example, start 5 stores
            // iPageStart 5 and fUsePage 1, while start 1 stores fUsePage 0.
            if (start != -2 && start != 1)
                start_need = 1;
 
            if (resolution != -2 && (resolution < 0 || resolution > 3))
                resolution = 0;

            // The resolution choice is mapped 0→0, 1→3, 2→2 and 3→1. The default branch only
            // catches -2, which then passes through and skips the write below.
            switch (resolution)
            {
                case 0:
                    result = 0;
                    break;
                case 1:
                    result = 3;
                    break;
                case 2:
                    result = 2;
                    break;
                case 3:
                    result = 1;
                    break;
                default:
                    result = (Int16)resolution;
                    break;
            }

            // paperSize is not validated in this overload and is stored as given unless it is -2.
            if (paperSize != -2)
                SETUP.iPaperSize = (Int16)paperSize;

            if (scale != -2)
                SETUP.iScale = (Int16)scale;

            if (start != -2)
                SETUP.iPageStart = (Int16)start;

            if (fitWidth != -2)
                SETUP.iFitWidth = (Int16)fitWidth;

            if (fitHeight != -2)
                SETUP.iFitHeight = (Int16)fitHeight;

            if (orientation != -2)
                SETUP2.fLandscape = (Int16)orientation;

            if (start != -2)
                SETUP2.fUsePage = start_need;


            // The mapped value is stored negated. For example, resolution 1 maps to 3 and is
            // stored as iRes -3.
            if (result != -2)
                SETUP.iRes = (Int16)(result * (-1));

            // Clearing bit 0x04 makes GetPageMode report the stored paper size, scale and
            // resolution instead of the fixed defaults.
            if ((SETUP.grbit & 0x04) != 0)
                SETUP.grbit ^= 0x04;

            return 0;
        }

        /// <summary>
        /// Reads paper size, scale, orientation and margins from the sheet's records. It always
        /// scans, even outside read mode. Returns -1 when no 0xA1 record is found.
        /// </summary>
        internal int GetPageMode(ref int paperSize, ref int scale, ref int orientation, ref Rectangle rect)
        {
            if (this.xlsBookData == null || this.xlsBookData.baseXlsStorage == null)
                return -3;

            Int16 recordID = -1;
            Int16 recordSize = -1;
            bool foundLeft = false;
            bool foundTop = false;
            bool foundRight = false;
            bool foundBottom = false;

            int startPos = this.xlsBookData.GetStartPos(this.xlsBookData.currentSheetNo);
            
            // 位置調整
            XlsStorage xlsStorage = this.xlsBookData.baseXlsStorage;
            xlsStorage.Seek(startPos);

            while (xlsStorage.ReadRecord(ref recordID, ref recordSize) == 0)
            {
                // Margin records are collected until the 0xA1 record. Margins are converted to
                // millimetres the same way as in GetMargin.
                if (recordID >= 0x26 && recordID <= 0x29 || recordID == 0xa1)
                {
                    if (recordID == 0x55 || recordID == (short)RecordID.COLINFO)
                        break;

                    if (recordID == 0x26)
                    {
                        rect.X = (int)(BitConverter.ToDouble(xlsStorage.buffer, 0) * 25.4 + 0.5);
                        foundLeft = true;
                    }

                    if (recordID == 0x27)
                    {
                        rect.Width = (int)(BitConverter.ToDouble(xlsStorage.buffer, 0) * 25.4 + 0.5);
                        foundRight = true;
                    }

                    if (recordID == 0x28)
                    {
                        rect.Y = (int)(BitConverter.ToDouble(xlsStorage.buffer, 0) * 25.4 + 0.5);
                        foundTop = true;
                    }

                    if (recordID == 0x29)
                    {
                        rect.Height = (int)(BitConverter.ToDouble(xlsStorage.buffer, 0) * 25.4 + 0.5);
                        foundBottom = true;
                    }

                    if (recordID == 0xa1)
                    {
                        // The 16-bit flag word of the 0xA1 record sits at offset 10. Bit 0x04
                        // there means the record's paper size and scale are not used.
                        orientation = (Int16)XlsBitConverter.ToUInt16(xlsStorage.buffer, 10);

                        if ((orientation & 0x04) != 0)
                        {
                            paperSize = 9;
                            scale = 100;
                        }
                        else
                        {
                            // Paper size and scale are read as 16-bit values from offsets 0 and 2.
                            paperSize = XlsBitConverter.ToInt16(xlsStorage.buffer, 0);
                            scale = XlsBitConverter.ToInt16(xlsStorage.buffer, 2);
                        }

                        // Orientation is reduced to bit 0x02, so the result is 0 or 2, matching
                        // what the setters store.
                        orientation = (Int16)(orientation & 0x02);

                        // Any margin not found before the 0xA1 record is reported as its default.
                        if (foundLeft == false)
                            rect.X = 20;

                        if (foundRight == false)
                            rect.Width = 20;

                        if (foundTop == false)
                            rect.Y = 25;

                        if (foundBottom == false)
                            rect.Height = 25;

                        return 0;
                      
                    }
                }
            }

            // PageSetup 情報が存在しない時
            return -1;
        }

        /// <summary>
        /// Returns orientation, scale, fit counts, paper size, resolution, start page and the fit
        /// flag. Values come from memory outside read mode, or from the 0x81 and 0xA1 records in
        /// read mode.
        /// </summary>
        internal int GetPageMode(ref int orientation, ref int scale, 
            ref int fitWidth, ref int fitHeight, ref int paperSize, ref int resolution, ref int start, ref int fit)
        {
            if (this.xlsBookData == null || this.xlsBookData.baseXlsStorage == null)
                return -3;

            if (this.xlsBookData.isReadMode == false)
            {
                // The fit flag is bit 8 of WSBOOL.grbit.
                fit = (Int16)((this.WSBOOL.grbit >> 8 & 0x01));

                // When SETUP.grbit has bit 0x04, fixed defaults are returned instead of the stored
                // values: paper 9, scale 100, resolution 0, orientation 2.
                if ((this.SETUP.grbit & 0x04) != 0)
                {
                    paperSize = 9;
                    scale = 100;
                    resolution = 0;
                    orientation = 2;
                }
                else
                {
                    paperSize = this.SETUP.iPaperSize;
                    scale = this.SETUP.iScale;
                    // Resolution is returned as stored, so after SetPageMode it carries the
                    // negated mapped value.
                    resolution = this.SETUP.iRes;
                    orientation = this.SETUP2.fLandscape;
                }

                start = this.SETUP.iPageStart;
                fitWidth = this.SETUP.iFitWidth;
                fitHeight = this.SETUP.iFitHeight;

                return 0;
            }

            Int16 recordID = -1;
            Int16 recordSize = -1;
            Int16 temp;

            int startPos = this.xlsBookData.GetStartPos(this.xlsBookData.currentSheetNo);

            // 位置調整
            XlsStorage xlsStorage = this.xlsBookData.baseXlsStorage;
            xlsStorage.Seek(startPos);

            // The scan stops at record 0x55, and the method returns -1 if no 0xA1 record appeared
            // before that point.
            while (xlsStorage.ReadRecord(ref recordID, ref recordSize) == 0)
            {
                if (recordID == 0x55)
                    break;

                if (recordID == 0x81 || recordID == 0xA1)
                {
                    if (recordID == 0x81)
                    {
                        // Record 0x81 carries the fit flag in bit 8 of its first 16-bit word, just
                        // as WSBOOL.grbit does in memory.
                        temp = XlsBitConverter.ToInt16(xlsStorage.buffer, 0);
                        fit = (Int16)((temp >> 8) & 0x01);
                        temp = (Int16)0;
                    }

                    if (recordID == 0xA1)
                    {
                        // Flag word at offset 10; bit 0x04 selects the fixed defaults, as in the
                        // in-memory branch above.
                        temp = XlsBitConverter.ToInt16(xlsStorage.buffer, 10);

                        if ((temp & 0x04) != 0)
                        {
                            paperSize = 9;
                            scale = 100;
                            resolution = 0;
                            orientation = 2;
                        }
                        else
                        {
                            paperSize = XlsBitConverter.ToInt16(xlsStorage.buffer, 0);
                            scale = XlsBitConverter.ToInt16(xlsStorage.buffer, 2);
                            // Read mode returns the raw resolution word at offset 12 and
                            // orientation from bit 0x02 of the flags.
                            resolution = XlsBitConverter.ToInt16(xlsStorage.buffer, 12);
                            orientation = (Int16)(temp & 0x02);
                        }

                        // Start page and fit width and height are read from offsets 4, 6 and 8
                        // whatever the bit 0x04 setting.
                        start = XlsBitConverter.ToInt16(xlsStorage.buffer, 4);
                        fitWidth = XlsBitConverter.ToInt16(xlsStorage.buffer, 6);
                        fitHeight = XlsBitConverter.ToInt16(xlsStorage.buffer, 8);

                        return 0;
                    }
                }
            }

            // PageSetup 情報が存在しない時
            return -1;
        }

        /// <summary>
        /// Stores the grid-line, black-and-white, draft, row/column-heading, comment and page-order
        /// options. -2 leaves a value alone and -1 means 0.
        /// </summary>
        internal int SetSheetMode(Int16 gridLine, Int16 blackWhite, Int16 draft, Int16 headNo, int comment, int order)
        {
            if (this.xlsBookData == null || this.xlsBookData.baseXlsStorage == null)
                return -3;

            Int16 result = 0;

            // Comment mode is limited to 0 to 2 and order to 0 or 1; other values become 0.
            if (comment != -2 && (comment < 0 || comment > 2))
                comment = 0;

            if (order != -2 && (order < 0 || order > 1))
                order = 0;

            // fNotes is 1 whenever a comment mode above 0 is chosen, while fComment keeps the mode
            // itself.
            if (comment > 0)
                result = 1;

            // -1 is turned into 0 here, before the -2 checks below, so -1 writes an explicit off.
            if (gridLine == -1)
                gridLine = 0;

            if (blackWhite == -1)
                blackWhite = 0;

            if (draft == -1)
                draft = 0;

            if (headNo == -1)
                headNo = 0;

            if (order != -2)
                SETUP2.fLeftToRight = (Int16)order;

            if (blackWhite != -2)
                SETUP2.fNoColor = blackWhite;

            if (draft != -2)
                SETUP2.fDraft = draft;

            if (comment != -2)
                SETUP2.fNotes = result;

            if (comment != -2)
                SETUP2.fComment = (Int16)comment;

            // Only 1 turns grid-line printing on and only 0 turns it off. Any other value, such as
            // 5, leaves printGridLines as it was. Headings below follow the same rule.
            if (gridLine != -2 && gridLine == 1)
                printGridLines = 1;
            else if (gridLine == 0)
                printGridLines = 0;

            if (headNo != -2 && headNo == 1)
                printHeadNo = 1;
            else if (headNo == 0)
                printHeadNo = 0;

            return 0;
        }

        /// <summary>
        /// Returns the sheet print options and a center code whose bit 0 is horizontal and bit 1 is
        /// vertical centering. Always returns 0 once the book check passes.
        /// </summary>
        internal int GetSheetMode(ref Int16 gridLine, ref Int16 blackWhite, ref Int16 draft, ref Int16 headNo, ref int comment, ref int order, ref int center)
        {
            if (this.xlsBookData == null || this.xlsBookData.baseXlsStorage == null)
                return -3;

            if (this.xlsBookData.isReadMode == false)
            {
                // Outside read mode, the heading, grid-line and centering values come from the
                // fields set by SetSheetMode and PrintCenter.
                headNo = (Int16)printHeadNo;
                gridLine = (Int16)printGridLines;
                center = (Int16)printHCenter;
               
                // For example, both centering flags set gives center 1 | 2 = 3.
                if(printVCenter != 0)
                    center |= 0x02;

                Int16 grbit = SETUP.grbit;

                // In SETUP.grbit, bit 0 is page order, bit 3 is black-and-white and bit 4 is
                // draft.
                order = (Int16)(grbit & 0x01);
                blackWhite = (Int16)((grbit >> 3) & 0x01);
                draft = (Int16)((grbit >> 4) & 0x01);

                // Bit 0x20 marks that comments are printed, and bit 0x200 then chooses mode 1 over
                // mode 2. When 0x20 is clear, comment is left as passed in.
                if ((grbit & 0x20) != 0)
                {
                    if ((grbit & 0x200) != 0)
                        comment = 1;
                    else
                        comment = 2;
                }

                return 0;
            } 
         
            Int16 recordID = -1;
            Int16 recordSize = -1;
            Int16 temp;
            // Centering is built up from its own records and copied to center only when the 0xA1
            // record is reached.
            Int16 centerValue = 0;

            int startPos = this.xlsBookData.GetStartPos(this.xlsBookData.currentSheetNo);

            // 位置調整
            XlsStorage xlsStorage = this.xlsBookData.baseXlsStorage;
            xlsStorage.Seek(startPos);

            // The scan continues to record 0x55 or the end. Later records of the same kind
            // overwrite earlier values.
            while (xlsStorage.ReadRecord(ref recordID, ref recordSize) == 0)
            {
                if (recordID == 0x55)
                    break;

                if (recordID == 0x81 || recordID == 0xA1 || 
                    recordID == 0x83 || recordID == 0x84 ||
                    recordID == 0x2A || recordID == 0x2B)
                {
                    // Records 0x2A and 0x2B hold the heading and grid-line flags as their first
                    // 16-bit word.
                    if (recordID == 0x2A)
                        headNo = XlsBitConverter.ToInt16(xlsStorage.buffer, 0);

                    if (recordID == 0x2B)
                        gridLine = XlsBitConverter.ToInt16(xlsStorage.buffer, 0);

                    // Record 0x83 adds its raw value as the horizontal bit. Record 0x84 adds 2
                    // when nonzero, giving 3 when both are on.
                    if (recordID == 0x83)
                        centerValue += XlsBitConverter.ToInt16(xlsStorage.buffer, 0);

                    if (recordID == 0x84 && XlsBitConverter.ToInt16(xlsStorage.buffer, 0) != 0)
                        centerValue += (Int16)2;

                    if (recordID == 0xA1)
                    {
                        // The flag word at offset 10 is decoded with the same bits as SETUP.grbit
                        // above. Here comment is set to 0 when bit 5 is clear.
                        temp = XlsBitConverter.ToInt16(xlsStorage.buffer, 10);
                        order = (Int16)(temp & 0x01);
                        blackWhite = (Int16)((temp >> 3) & 0x01);
                        draft = (Int16)((temp >> 4) & 0x01);

                        if (((temp >> 5) & 0x01) != 0)
                        {
                            if (((temp >> 9) & 0x01) == 1)
                                comment = 1;
                            else
                                comment = 2;
                        }
                        else
                            comment = 0;

                        // Centering records that come after the 0xA1 record are counted but never
                        // copied out.
                        center = centerValue;
                    }
                }
            }

            return 0;
        }

        /// <summary>
        /// Builds printerEnv, a two-byte prefix followed by a copy of the printer's DEVMODE, with
        /// paper orientation, number, length, width and optional form name patched in. DEVMODE
        /// bytes beyond the first record go into printerEnv3c. Returns -35 for an empty DEVMODE and
        /// -34 when there is no usable printerEnv to patch.
        /// </summary>
        internal int SetPaperSize(UInt16 height, UInt16 width, string paperName, string printerName)
        {
            if (this.xlsBookData == null || this.xlsBookData.baseXlsStorage == null)
                return -3;

            // 32767 is the paper number stored when no name is given or the name is not found.
            int paperSize = 32767;
            int tempSize;
            IntPtr unmanagedDevMode = IntPtr.Zero;
            IntPtr dm = IntPtr.Zero;
            bool noDevMode = false;
            DEVMODE devMode = new DEVMODE();

            PrintDocument prtDoc = new PrintDocument();

            // With no printer name, the default printer's settings are used.
            if (!string.IsNullOrEmpty(printerName))
                prtDoc.PrinterSettings.PrinterName = printerName;

            // devmode
            try
            {
                // GetHdevmode returns a global memory handle that this method must unlock and
                // free. Every exit that holds one therefore calls GlobalUnlock and GlobalFree.
                unmanagedDevMode = prtDoc.PrinterSettings.GetHdevmode();
                dm = GlobalLock(unmanagedDevMode);
                // The structure copy is used only to read dmSize and dmDriverExtra; the raw bytes
                // are copied separately below.
                devMode = (DEVMODE)Marshal.PtrToStructure(dm, typeof(DEVMODE));
            }
            catch (Exception e)
            {
                // Mono implements no GetHdevmode: the platform has no printer DEVMODE at all.
                noDevMode = e is NotImplementedException;
                if (unmanagedDevMode != IntPtr.Zero)
                {
                    GlobalUnlock(unmanagedDevMode);
                    GlobalFree(unmanagedDevMode);
                }

                unmanagedDevMode = IntPtr.Zero;
                dm = IntPtr.Zero;
            }

            if (unmanagedDevMode != IntPtr.Zero)
            {
                if (!string.IsNullOrEmpty(paperName))
                {
                    // GetPaperNumber returns -1 for an unknown name, which falls back to 32767.
                    paperSize = GetPaperNumber(paperName, prtDoc.PrinterSettings.PrinterName);

                    if(paperSize == -1)
                        paperSize = 32767;
                }

                // The full DEVMODE length is the public part plus the driver's private bytes.
                tempSize = devMode.dmSize + devMode.dmDriverExtra;

                if (tempSize == 0)
                {
                    GlobalUnlock(unmanagedDevMode);
                    GlobalFree(unmanagedDevMode);

                    return -35;
                }

                // At most 0x203E bytes go into printerEnv after the two-byte prefix. For example,
                // a 0x2100-byte DEVMODE puts 0x203E bytes here and 194 bytes into one CONTINUE
                // record.
                int issize = tempSize >= 0x203E  ? 0x203E : tempSize;
                printerEnv = new byte[issize + 2];

                byte[] dmbyte = new byte[tempSize];

                Marshal.Copy(dm, dmbyte, 0, tempSize);
                Array.Copy(dmbyte, 0, printerEnv, 2, issize);

                byte[] temphead = new byte[4];
                // Offsets into printerEnv are DEVMODE offsets plus 2 for the prefix. The word at
                // 74 is the DEVMODE field-presence mask.
                Array.Copy(printerEnv, 74, temphead, 0, 4);

                uint usf = XlsBitConverter.ToUInt32(temphead, 0);
                // The low four bits are cleared and then set again by adding 15. Bit 0x00010000 is
                // added only when a name is written. For example, 0x00000013 becomes 0x0000001F,
                // or 0x0001001F with a name.
                usf = usf & 0xFFFFFFF0;

                if (!string.IsNullOrEmpty(paperName))
                    usf = usf | 0x00010000;

                Array.Copy(BitConverter.GetBytes(usf + 15), 0, printerEnv, 74, 4);
                // Orientation is derived from the sizes: 1 when height is at least width,
                // otherwise 2. Then come the paper number, height and width as 16-bit values.
                Array.Copy(BitConverter.GetBytes(height >= width ? (Int16)1 : (Int16)2), 0, printerEnv, 78, 2);
                Array.Copy(BitConverter.GetBytes(paperSize), 0, printerEnv, 80, 2);
                Array.Copy(BitConverter.GetBytes(height), 0, printerEnv, 82, 2);
                Array.Copy(BitConverter.GetBytes(width), 0, printerEnv, 84, 2);

                if (!string.IsNullOrEmpty(paperName))
                {
                    char[] tempChars = new char[64];
                    paperName.CopyTo(0, tempChars, 0, Math.Min(paperName.Length, 64));

                    string tmp = new string(tempChars);
                    // The name is padded to 64 characters and encoded as UTF-16, but only the
                    // first 64 bytes are copied. The field therefore holds at most 32 characters.
                    Array.Copy(Encoding.Unicode.GetBytes(tmp), 0, printerEnv, 104, 64);
                }

                // tempSize now counts the bytes that did not fit into printerEnv.
                tempSize -= issize;

                // Old continuation data is cleared so bytes from an earlier printer are never
                // appended to.
                if (printerEnv3c.dataCount > 0)
                    printerEnv3c.Clear();

                if (tempSize > 0)
                {
                    int srcOffset = 0;
                    do
                    {
                        srcOffset += issize;
                        // Each further chunk of up to 0x2040 bytes becomes one CONTINUE record,
                        // read from dmbyte at the running srcOffset.
                        issize = tempSize < 0x2040 ? tempSize : 0x2040;
                        tempSize -= issize;
                        byte[] bytes = new byte[issize];

                        Array.Copy(dmbyte, srcOffset, bytes, 0, issize);
                        printerEnv3c.Append(XlsRecordId.RECORD_CONTINUE, (Int16)issize, bytes);
                    }
                    while (tempSize > 0);
                }
            }
            else
            {
                // Without a printer DEVMODE, an existing printerEnv of at least 168 bytes is
                // patched in place. The name field ends at 104 + 64. Where the platform has none
                // (Mono), a book without one starts from a blank 220-byte DEVMODE.
                if (printerEnv == null && noDevMode)
                {
                    printerEnv = new byte[2 + 220];
                    // Byte 70 is the low byte of the DEVMODE size field at offset 68 once the
                    // prefix is counted, so the blank copy declares its own 220-byte size.
                    printerEnv[70] = 220;
                }
                if(printerEnv == null || printerEnv.Length < 104+64)
                {
                    if (unmanagedDevMode != IntPtr.Zero)
                    {
                        GlobalUnlock(unmanagedDevMode);
                        GlobalFree(unmanagedDevMode);
                    }
                    return -34;
                }

                // Without a DEVMODE to consult, the paper number stays 32767 unless the no-DEVMODE
                // platform path finds a number for the name.
                paperSize = 32767;
                // Where the platform has no DEVMODE, a named paper takes the number for that name.
                int namedPaper = noDevMode && !string.IsNullOrEmpty(paperName) ? GetPaperNumber(paperName, prtDoc.PrinterSettings.PrinterName) : -1;
                if (namedPaper != -1)
                    paperSize = namedPaper;

                // The mask is rebuilt from zero here rather than from the stored bytes, so only 15
                // or 0x0001000F is written.
                uint usf = XlsBitConverter.ToUInt32(new byte[4], 0);
                usf = usf & 0xFFFFFFF0;

                if (!string.IsNullOrEmpty(paperName))
                    usf = usf | 0x00010000;

                Array.Copy(BitConverter.GetBytes(usf + 15), 0, printerEnv, 74, 4);
                Array.Copy(BitConverter.GetBytes(height >= width ? (Int16)1 : (Int16)2), 0, printerEnv, 78, 2);
                Array.Copy(BitConverter.GetBytes(paperSize), 0, printerEnv, 80, 2);
                Array.Copy(BitConverter.GetBytes(height), 0, printerEnv, 82, 2);
                Array.Copy(BitConverter.GetBytes(width), 0, printerEnv, 84, 2);

                if (!string.IsNullOrEmpty(paperName))
                {
                    char[] tempChars = new char[64];
                    paperName.CopyTo(0, tempChars, 0, Math.Min(paperName.Length, 64));

                    string tmp = new string(tempChars);
                    Array.Copy(Encoding.Unicode.GetBytes(tmp), 0, printerEnv, 104, 64);
                }
            }
                        
            // SETUP gets the same paper number, and bit 0x04 is cleared so GetPageMode reports it.
            SETUP.iPaperSize = (Int16)paperSize;
               
            if ((SETUP.grbit & 0x04) != 0)
                SETUP.grbit ^= 0x04;

            // The DEVMODE handle is released on this success path as on the error exits.
            if (unmanagedDevMode != IntPtr.Zero)
            {
                GlobalUnlock(unmanagedDevMode);
                GlobalFree(unmanagedDevMode);
            }

            return 0;
        }

        /// <summary>
        /// Returns the paper height, width and, when the name bit is set, the form name from the
        /// DEVMODE copy. Sizes are in the units the DEVMODE holds.
        /// </summary>
        internal int GetPaperSize(ref int  height, ref int width, ref string paperName) 
        {
            if (this.xlsBookData == null || this.xlsBookData.baseXlsStorage == null)
                return -3;

            if (this.xlsBookData.isReadMode == false)
            {
                // Returns -6 when printerEnv is missing or shorter than 104 bytes, which is too
                // short to hold the size fields.
                if (printerEnv == null || printerEnv.Length < 104)
                    return -6;

                height = width = 0;

                // The field mask at offset 74 is tested for bit 0x00010000, and only then is a
                // name read. Trailing NUL padding is trimmed.
                uint temp = XlsBitConverter.ToUInt32(printerEnv, 74);
                height = (int)XlsBitConverter.ToUInt16(printerEnv, 82);
                width = (int)XlsBitConverter.ToUInt16(printerEnv, 84);

                if ((temp &= 0x00010000) != 0)
                {
                    if(printerEnv.Length >= 104+64)
                        paperName = System.Text.Encoding.Unicode.GetString(printerEnv, 104, 64).TrimEnd('\0');
                }

                return 0;
            }

            Int16 recordID = -1;
            Int16 recordSize = -1;

            int startPos = this.xlsBookData.GetStartPos(this.xlsBookData.currentSheetNo);

            // 位置調整
            XlsStorage xlsStorage = this.xlsBookData.baseXlsStorage;
            xlsStorage.Seek(startPos);

            // Read mode scans until the 0xA1 record. If no 0x4D record comes first, the refs are
            // left untouched and 0 is still returned.
            while (xlsStorage.ReadRecord(ref recordID, ref recordSize) == 0)
            {
                if (recordID == 0xA1)
                    break;

                // The 0x4D record body is laid out like printerEnv, so the same offsets apply.
                if (recordID == 0x4D)
                {
                    height = width = 0;

                    uint temp = XlsBitConverter.ToUInt32(xlsStorage.buffer, 74);
                    height = (int)XlsBitConverter.ToUInt16(xlsStorage.buffer, 82);
                    width = (int)XlsBitConverter.ToUInt16(xlsStorage.buffer, 84);

                    if ((temp &= 0x00010000) != 0)
                    {
                        if(xlsStorage.buffer.Length >= 104+64)
                            paperName = System.Text.Encoding.Unicode.GetString(xlsStorage.buffer, 104, 64).TrimEnd('\0');
                    }

                    return 0;
                }
            }

            return 0;
        }

        /// <summary>
        /// Replaces the left, center or right section of the header (mode 1) or footer (any other
        /// mode). A null argument keeps that section and an empty string removes it. Returns -34
        /// when the text is too long.
        /// </summary>
        internal int SetHeaderFooter(string left, string center, string right, int mode)
        {
            if (this.xlsBookData == null || this.xlsBookData.baseXlsStorage == null)
                return -3;

            int leftcnt = 0;
            int centercnt = 0;
            int rightcnt = 0;
            string newleft = null;
            string newcenter = null;
            string newright = null;
            // The existing header or footer bytes are decoded from offset 2 so untouched sections
            // can be kept.
            byte[] orgheader = (mode == 1) ? header : footer;
            
            string tmphf = null;

            if (orgheader != null && orgheader.Length != 0)
                tmphf = XlsShared.GetUniString(orgheader, 2, (byte)1);
            
            if (!String.IsNullOrEmpty(tmphf))
            {
                // GetCharPos gives each section's length in the old text, and the substrings are
                // cut in left, center, right order.
                GetCharPos(tmphf, ref leftcnt, ref centercnt, ref rightcnt);

                if (leftcnt > 0)
                    newleft = tmphf.Substring(0, leftcnt);

                if (centercnt > 0)
                    newcenter = tmphf.Substring(leftcnt, centercnt);

                if (rightcnt > 0)
                    newright = tmphf.Substring(leftcnt+centercnt, rightcnt);

                // When GetCharPos reports -1 for all three sections, the whole old text is treated
                // as the center section.
                if (leftcnt == -1 && centercnt == -1 && rightcnt == -1)
                {
                    newcenter = "&C" + tmphf;
                    centercnt = newcenter.Length;
                }
            }

            if (left != null)
            {
                // The section code is added only when the text lacks it. For example, "Page"
                // becomes "&LPage" with leftcnt 6, while "" gives an empty section with count 0.
                if (!left.Contains("&L") && string.Empty != left)
                    newleft = "&L";
                else
                    newleft = "";

                newleft += left;
                leftcnt = newleft.Length;
            }

            if (center != null)
            {
                if (!center.Contains("&C") && string.Empty != center)
                    newcenter = "&C";
                else
                    newcenter = "";

                newcenter += center;
                centercnt = newcenter.Length;
            }

            if (right != null)
            {
                if (!right.Contains("&R") && string.Empty != right)
                    newright = "&R";
                else
                    newright = "";

                newright += right;
                rightcnt = newright.Length;
            }

            // Section lengths are counted in characters. More than 510 in total is rejected before
            // encoding.
            int rawcnt = leftcnt + centercnt + rightcnt;

            if (rawcnt > 255*2)
                return -34;
            
            // When every section ends up empty, nothing is written and the old header or footer
            // stays.
            if (rawcnt == 0)
                return 0; 

            tmphf = ""; 
            
            if (leftcnt > 0)
                tmphf += newleft;

            if (centercnt > 0)
                tmphf += newcenter;

            if (rightcnt > 0)
                tmphf += newright;

            BiffString bs = new BiffString();
            bs.rgb = XlsShared.SetString(tmphf, ref bs);

            // After encoding, single-byte text must be under 256 bytes and two-byte text under 512
            // bytes.
            if(bs.grbit == 1 && bs.rgb.Length >= 512)
                return -34;
            else if (bs.grbit == 0 && bs.rgb.Length >= 256)
                return -34;

            if (mode == 1)
                header = bs.GetBytes();
            else
                footer = bs.GetBytes();

            return 0;
        }

        /// <summary>
        /// Returns the header and footer text. A ref stays unchanged when there is no text to
        /// report.
        /// </summary>
        internal int GetHeaderFooter(ref string header, ref string footer)
        {
            if (this.xlsBookData == null || this.xlsBookData.baseXlsStorage == null)
                return -3;

            if (this.xlsBookData.isReadMode == false)
            {
                // Outside read mode, the stored byte arrays are decoded from offset 2, as in
                // SetHeaderFooter.
                if (this.header != null && this.header.Length != 0)
                    header = XlsShared.GetUniString(this.header, 2, (byte)1);

                if (this.footer != null && this.footer.Length != 0)
                    footer = XlsShared.GetUniString(this.footer, 2, (byte)1);

                return 0;
            }

            Int16 recordID = -1;
            Int16 recordSize = -1;

            int startPos = this.xlsBookData.GetStartPos(this.xlsBookData.currentSheetNo);

            // 位置調整
            XlsStorage xlsStorage = this.xlsBookData.baseXlsStorage;
            xlsStorage.Seek(startPos);

            // Only records before the 0xA1 record are read; record 0x14 is the header and 0x15 the
            // footer.
            while (xlsStorage.ReadRecord(ref recordID, ref recordSize) == 0)
            {
                if (recordID == 0xA1)
                    break;

                if (recordID == 0x14)
                {
                    if (recordSize == 0)
                        continue;

                    // Decodes from offset 2 of the record body, passing recordSize - 3 as the
                    // length argument. Empty records are skipped.
                    header = XlsShared.GetUniString(xlsStorage.buffer, 2, (byte)1, recordSize - 3);
                }

                if (recordID == 0x15 && recordSize != 0)
                    footer = XlsShared.GetUniString(xlsStorage.buffer, 2, (byte)1, recordSize - 3);
            }

            return 0;
        }

        /// <summary>
        /// Sets centering flags read back by GetSheetMode: 1 horizontal, 2 vertical, 3 both. Other
        /// values change nothing, and no value clears a flag.
        /// </summary>
        internal int PrintCenter(Int16 center)
        {
            if (this.xlsBookData == null || this.xlsBookData.baseXlsStorage == null)
                return -3;

            switch (center)
            {
                case 1:
                    printHCenter = 1;
                    break;

                case 2:
                    printVCenter = 1;
                    break;

                case 3:
                    printHCenter = 1;
                    printVCenter = 1;
                    break;
            }

            return 0;
        }

        /// <summary>
        /// Stores the fit choice in isFit; nothing else in these methods reads it.
        /// </summary>
        internal int SetFit(bool isFit)
        {
            if (this.xlsBookData == null || this.xlsBookData.baseXlsStorage == null)
                return -3;

            this.isFit = isFit;

            return 0;
        }
    }
}
