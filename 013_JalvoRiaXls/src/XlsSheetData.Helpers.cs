/*
 * Keeps a worksheet's in-memory cell records and attribute (XF) indexes consistent while values,
 * blanks and formats are written, and decodes stored attribute and drawing-shape bytes. Cell
 * lookups start from data.Top and walk the XlsListNode chain, which is read as ascending by row.
 * Writes go through data.SortedAppend and widen the shared sPoint/ePoint bounds, packed as (row <<
 * 8) | column. SetXf, SetXfExt and RecordWrite find an existing attribute with GetXfAddr, fall
 * back to row or column defaults with GetXfno, and merge through xlsBookData.GetXfor. Shape
 * parsing first scans for a marker value and then walks 6-byte property entries.
 */
using System;
using System.Text;
using System.Data;
using System.Diagnostics;
using System.Linq;


namespace JalvoRia.Xls
{
    partial class XlsSheetData : XlsDisposable
    {
#region Cell record lookup
        // Specified cell and obtains the address cell attribute information
        internal byte[] GetXfAddr(int x, int y, ref int index)
        {
            short chk;
            short id;
            byte[] bytes = null;
            byte[] odat = null;
            // -1 means "not found"; callers test pos >= 0 before they read the returned array, and
            // the array stays null in that case.
            index = -1;

            ushort row;
            ushort col;

            // Positions the shared list cursor at or near row y, so the walk below starts close to
            // the target instead of at the first record.
            data.Top(0, y);
            XlsListNode pNode;

            pNode = data.GetNode();

            while (pNode != null)
            {
                // chk receives the record id, and the field copied into id is the record length,
                // which the multi-cell cases use to count columns.
                chk = pNode.id;
                id = pNode.len;
                bytes = pNode.data;

                // Every cell record begins with its 16-bit row, which is all the code needs to
                // decide whether to skip, stop or inspect.
                row = XlsBitConverter.ToUInt16(bytes, 0);

                if (row < y)
                {
                    pNode = pNode.nextNode;
                    continue;
                }

                // Stops at the first row past y; this depends on the list being ordered by row,
                // otherwise later matches would be missed.
                if (row > y)
                {
                    break;
                }

                // Data here will be specified cell
                switch (chk)
                {
                    case XlsRecordId.RECORD_BLANK:
                    case XlsRecordId.RECORD_NUMBER:
                    case XlsRecordId.RECORD_LABELSST:
                    case XlsRecordId.RECORD_RK:
                    case XlsRecordId.RECORD_FORMULA:
                    case 0x0205:
                        // Single-cell records hold the column at offset 2 and the attribute index
                        // at offset 4, which is why index is set to 4.
                        col = XlsBitConverter.ToUInt16(bytes, 2);
                        if ((row == y) && (col == x))
                        {
                            odat = bytes;
                            index = 4;
                        }
                        break;
                    case XlsRecordId.RECORD_MULBLANK:
                        if (row == y)
                        {
                            // Data here will be specified cell
                            col = XlsBitConverter.ToUInt16(bytes, 2);
                            int firstcell = (int)col;
                            // The 6 bytes subtracted are the row, the first column and the
                            // trailing last column; the rest is one 16-bit attribute per column,
                            // so a 12-byte record covers 3 columns.
                            int mulcols = (id - 6) / sizeof(Int16);

                            if ((x >= firstcell) && (x < firstcell + mulcols))
                            {
                                int width = x - firstcell;
                                // The attribute for column x sits after the 4-byte row/column
                                // header, 2 bytes per column: first column 3, x = 5 gives 4 + 2 *
                                // 2 = 8.
                                index = (sizeof(UInt16) + sizeof(UInt16)) + width * sizeof(Int16);
                                odat = bytes;
                            }
                        }
                        break;
                    case XlsRecordId.RECORD_MULRK:
                        if (row == y)
                        {
                            // Data here will be specified cell
                            col = XlsBitConverter.ToUInt16(bytes, 2);
                            int firstcell = (int)col;
                            // Each MULRK entry is 6 bytes (2-byte attribute plus 4-byte value), so
                            // a 24-byte record gives (24 - 6) / 2 / 3 = 3 columns.
                            int mulcols = (id - 6) / sizeof(Int16) / 3;

                            if ((x >= firstcell) && (x < firstcell + mulcols))
                            {
                                int width = x - firstcell;
                                // With 6 bytes per entry the attribute for x is at 4 + 6 * (x -
                                // first); first 3, x = 5 gives 16.
                                index = 3 * sizeof(Int16) * width + (sizeof(UInt16) + sizeof(UInt16));
                                odat = bytes;
                            }
                        }
                        break;
                    default:
                        break;
                }

                // The walk continues after a match, so when several records in row y cover x, the
                // last one found is the one returned.
                pNode = pNode.nextNode;
            }

            // Returns the whole record array, not a copy of the attribute, so callers can
            // overwrite the index in place at the returned offset.
            return odat;
        }
#endregion

#region Determine the default attribute number of columns (when input)
        // Xfno details
        // Attributes of specified cells to be determined
        internal int GetXfno(int xfno, int sx, int sy)
        {

            // chk, id and bytes only receive the output of SortedRead; their starting values are
            // never read.
            short chk = -1;
            short id = -1;
            byte[] bytes = null;

            // Check row height settings

            ROW row = new ROW();

            // Moves the row list to row sy; SortedRead returns 0 for each record it delivers and
            // nonzero once the list is exhausted.
            rowHeight.Top((uint)sy);
            while (rowHeight.SortedRead(ref chk, ref id, ref bytes, 1) == 0)
            {
                row.SetBytes(bytes, 0);
                // Row records are read in order, so the first row past sy ends the search.
                if (row.rw > sy)
                {
                    break;
                }

                if (row.rw == sy)
                {
                    // Only rows with bit 7 of grbit set carry a row default, and it replaces the
                    // attribute only when the caller passed the default index 15.
                    if (((row.grbit >> 7) & 1) == 1)
                    {
                        if (xfno == 15)
                        {
                            if ((row.ixfe & 0x00ff) != 15)
                            {
                                // Only the low byte of ixfe is used: an ixfe of 0x0120 yields
                                // 0x20. A row default is returned before columns are checked, so
                                // rows win over columns.
                                return row.ixfe & 0x00ff;
                            }
                        }
                    }
                }
            }

            // A negative sx skips the column check, leaving only the row lookup.
            if (sx >= 0)
            {
                COLINFO colInfo = new COLINFO();
                // Column ranges are scanned from the start of the list; the first COLINFO covering
                // sx with an attribute other than 15 decides the result.
                colWidth.Top();
                while (colWidth.SortedRead(ref chk, ref id, ref bytes, 1) == 0)
                {
                    colInfo.SetBytes(bytes, 0);
                    if (colInfo.colFirst <= sx && colInfo.colLast >= sx)
                    {
                        if (xfno == 15)
                        {
                            if (colInfo.ixfe != 15)
                            {
                                return colInfo.ixfe;
                            }
                        }
                    }
                }
            }

            // Reached when xfno was not 15 or no row or column default applies; the input comes
            // back unchanged.
            return xfno;
        }
#endregion

#region Standard column width

        /// <summary>
        /// Reads the sheet's stored standard column width from the raw book stream, starting at
        /// this sheet's position and falling back to the book default width when none is found.
        /// </summary>
        internal int GetStandWidth()
        {
            short chk = -1;
            short id = -1;

            int pos;
            short width;

            pos = xlsBookData.GetStartPos(xlsBookData.currentSheetNo);
            width = (short)xlsBookData.defaultColWidth;

            // The outer loop restarts from a new stream position each time an index record
            // supplies one.
            for (; ; )
            {
                int lastPos = pos;
                xlsBookData.baseXlsStorage.Seek(pos);
                // ReadRecord returns 0 while it reads a record, leaving the record id in chk, its
                // length in id and its body in baseXlsStorage.buffer.
                while (xlsBookData.baseXlsStorage.ReadRecord(ref chk, ref id) == 0)
                {
                    if (chk == XlsRecordId.RECORD_EOF)
                    {
                        return width;
                    }
                    else if (chk == 0x020b)
                    {									// INDEX
                        // The next position is taken from the last 4 bytes of the record body
                        // (offset length - 4), then the inner loop is left to reseek there.
                        pos = XlsBitConverter.ToInt32(xlsBookData.baseXlsStorage.buffer, id - 4);
                        break;
                    }
                    else if (chk == 0x99)
                    {											// STANDARDWIDTH
                        width = XlsBitConverter.ToInt16(xlsBookData.baseXlsStorage.buffer, 0);
                        return width;
                    }
                }
                // If the position did not change (no index record, or one pointing at the same
                // place), returning here keeps the outer loop from repeating forever.
                if (pos == lastPos)
                {
                    return width;
                }
            }
        }

#endregion

#region Header and footer position (determined when the Print output)

        /// <summary>
        /// Adds to left, center and right the number of characters in each section of a
        /// header/footer string delimited by &amp;L, &amp;C and &amp;R; the counts build on the
        /// caller's values.
        /// </summary>
        private void GetCharPos(string s, ref int left, ref int center, ref int right)
        {
            int i;
            bool l = false;
            bool c = false;
            bool r = false;

            int slen = s.Length;
            for (i = 0; i < slen; i++)
            {
                // Each marker switches the active section and counts once; the marker letter
                // itself is then counted on the next pass, so "&Lab" adds 4 to left. Text before
                // the first marker is not counted.
                if (s[i] == '&' && s[i + 1] == 'L')
                {
                    l = true;
                    c = false;
                    r = false;
                    left++;
                    continue;
                }
                else if (s[i] == '&' && s[i + 1] == 'C')
                {
                    l = false;
                    c = true;
                    r = false;
                    center++;
                    continue;
                }
                else if (s[i] == '&' && s[i + 1] == 'R')
                {
                    l = false;
                    c = false;
                    r = true;
                    right++;
                    continue;
                }

                if (l)
                {
                    left++;
                }
                if (c)
                {
                    center++;
                }
                if (r)
                {
                    right++;
                }
            }
        }
#endregion

#region Specifies the column width

        // When you can extend the column width, the range must be one specified by the SetGrColumn
        private int SetColWidth(int sx, int ex, int width, COLINFO colInfo)
        {
            // Width 0 sets flag value 3 and clears each column's bit in GCW; any other width
            // computes coldx from the default font size and sets the bits. Bits are touched only
            // when GCW.cb is positive.
            if (width == 0)
            {
                colInfo.grbit = 3;
                if (GCW.cb > 0)
                {
                    for (int i = sx; i <= ex; i++)
                    {
                        BitClear(ref GCW.grbitGCW, i);
                    }
                }
            }
            else
            {
                colInfo.coldx = GetColVal(xlsBookData.defaultFontPoint, width);
                colInfo.grbit = 2;
                if (GCW.cb > 0)
                {
                    for (int i = sx; i <= ex; i++)
                    {
                        BitSet(ref GCW.grbitGCW, i);
                    }
                }
            }
            // Writes the changed fields back into the colInfo record; the method returns 0 in
            // every case.
            colInfo.Update();

            return 0;					// Normal
        }

#endregion

#region Related to cell attribute set-up function

        // Border strings Control

        // Internal Functions

        // Whether the coordinates are within the normal range verification.

        private int CheckPoint(int sx, int sy)
        {
			// Returns -32 for a column outside 0..255 or a row outside 0..65535, the same code
			// SetXfExt uses for its range check.
			if (sx >= 256 )	{ return -32; }		// 0<=Sx<=255
			if (sy >= 65536)	{ return -32; }		// 0<=Sy<=65535
			if (sx < 0)	{ return -32; }
			if (sy < 0)	{ return -32; }
			return 0;
        }


        // Setting the value of a cell attribute
        // sx, sy:     coordinates of the start cell
        // cell:       setting value of the cell attribute
        // isOr:       Processing type
        //             0:If it is overwritten by the designated cell attribute, the property of the cell has been designated to be 1.
        //             The logical sum and attribute of the current cell attribute in the previous cell attribute ※
        private int SetXf(int sx, int sy, CELLATTR cell, bool isOr)
        {
            int	rcode;
            int	xfno;
            int	pos = -1;
            byte[] bytes = null;
			CELLATTR xfptr;
			CELLATTR cptr;

            // Out-of-range coordinates end the call before the bounds or the record list are
            // touched.
            rcode = CheckPoint(sx, sy);
            if (rcode != 0)
            {
                return rcode;
            }


            // Set to 0 when this cell widens the sheet's bounds; such a cell cannot exist yet, so
            // the lookup below is skipped and pos stays -1.
            int update = 1;	// Update the flag (0: update, 1: not updated)

            int cordPoint;
            // Packs row and column into one ordered value: row 2, column 5 gives (2 << 8) | 5 =
            // 517.
            cordPoint = ((sy << 8) | (sx));
            if (cordPoint < sPoint.value)
            {
                sPoint.value = cordPoint;
                update = 0;
            }
            if (cordPoint > ePoint.value)
            {
                ePoint.value = cordPoint;
                update = 0;
            }

            // Address of the cell attribute is set to the cell exists
            if (update != 0)
            {
                // Only a cell inside the current bounds can already hold a record, so only then is
                // its attribute slot looked up.
                bytes = GetXfAddr(sx, sy, ref pos);
            }

            if (pos >= 0)
            {

                // Cell attributes and is updated

                if (isOr == true && attrReset == 0)
                {
                    // Or-mode without a reset merges the requested attribute into the cell's
                    // current one; a negative result from GetXfor is passed back as the error
                    // code.
                    xfptr = xlsBookData.GetXfPtr(XlsBitConverter.ToInt16(bytes, pos));
                    xfno = xlsBookData.GetXfor(ref xfptr, ref cell, isOr);
                    if (xfno < 0)
                    {
                        return xfno;
                    }
                }
                else
                {
                    // Otherwise the requested attribute is applied on top of the default attribute
                    // 15, replacing whatever the cell had.
                    cptr = xlsBookData.GetXfPtr(15);
                    xfno = xlsBookData.GetXfor(ref cptr, ref cell, false);
                }

                // Writes the new index straight into the record array found by GetXfAddr, so no
                // new record is appended for an existing cell.
                if (bytes != null)
                    Array.Copy(BitConverter.GetBytes((Int16)xfno), 0, bytes, pos, sizeof(Int16));

            }
            else
            {
                // New creation
                xfno = GetXfno(15, sx, sy);			// Default value in the line or column

                // With no row or column default there is nothing to combine with, so the request
                // is applied as a plain overwrite.
                if (xfno == 15)
                {
                    isOr = false;
                }

                // The new cell starts from the row or column default and receives the requested
                // attribute on top.
                cptr = xlsBookData.GetXfPtr(xfno);
                int xf = xlsBookData.GetXfor(ref cptr, ref cell, isOr);				// The attribute with the specified cell default property number set

                // BLANK structure config

                BLANK blank = new BLANK((UInt16)sy, (UInt16)sx, (Int16)xf);

                // A new cell gets a 6-byte BLANK (row, column, attribute) added in sorted
                // position; SortedAppend's result is returned as is.
                rcode = data.SortedAppend(XlsRecordId.RECORD_BLANK, (short)6, blank.GetBytes(), (ushort)sy, (short)sx, (short)sx, 0, 0);

                return rcode;
            }

            // Reached only when an existing cell was updated in place.
            return 0;
        }

        /// <summary>
        /// Applies an attribute to every cell in a rectangle: existing cells are updated in place
        /// and empty runs are filled with BLANK or MULBLANK records, row by row. Returns -32 for
        /// out-of-range columns or rows, -5 when a row could not be finished, 0 otherwise.
        /// </summary>
        private int SetXfExt(int sx, int sy, int ex, int ey, CELLATTR cell, bool isOr)
        {

            int rcode;
			int startPoint;
			int endPoint;
			CELLATTR cptr;

            int c;


            // Check the size of the cell range
            if (sx < 0 || sx >= 256 || ex < 0 || ex >= 256)
            {
                return -32;
            }
            if (sy >= 65536 || ey >= 65536)
            {
                return -32;
            }
            // I Switch the if the anti coordinates
            if (ex < sx)
            {
                int work = sx;
                sx = ex;
                ex = work;
            }
            if (ey < sy)
            {
                int work = sy;
                sy = ey;
                ey = work;
            }

            // Same packing as elsewhere, (row << 8) | column; the values are only applied to
            // sPoint/ePoint after every row succeeds.
            startPoint = (sy << 8) | sx;
            endPoint = (ey << 8) | ex;


            short recordId = -1;
            short recordLen = -1;
            byte[] recordData = null;
            // 0x2000 bytes give 65536 bits, one per possible row, marking which rows already hold
            // records.
            byte[] buffer = new byte[0x2000];
            ushort row = 0;

            data.Top();
            XlsListNode pNode;

            // Mark the rows that already hold cell data
            pNode = data.GetNode();
            while (pNode != null)
            {
                row = XlsBitConverter.ToUInt16(pNode.data, 0);
                // Row 10 sets bit 2 (10 & 7) of byte 1 (10 >> 3).
                buffer[row >> 3] |= (byte)(1 << (row & 0x07));

                pNode = pNode.nextNode;
            }


            // Number of columns in the range, also the number of attribute slots a MULBLANK for
            // the full width needs.
            int max_col = ex - sx + 1;					// Effective XF Number of
            int blanksize = (max_col) * sizeof(Int16);		// BLANK Record block size

            cptr = xlsBookData.GetXfPtr(15);
            // The merge flag is cleared before blankXf is computed so it is not built into the
            // cell attribute; merging is recorded separately below, and tmpMergeCell keeps the
            // requested value.
            short tmpMergeCell = cell.fMergeCell;
            cell.fMergeCell = 0;
            // blankXf is the requested attribute on top of default 15, used for existing cells
            // when not in or-mode.
            short	blankXf = (short)xlsBookData.GetXfor(ref cptr, ref cell, isOr);	// Cell attributes to be rewritten spaces

            if (tmpMergeCell == 1)
            {
                // Setting merge cell
                // ※ is the responsibility of the upper row write data which performs nothing if the same merge cell already exists.
                if (sx != ex || sy != ey)
                {
                    // A merge range is appended only for a range larger than one cell and only
                    // when it differs from the last range stored in MERGECELL, so repeating the
                    // same call does not add it twice.
                    if (MERGECELL.sx != sx ||
                        MERGECELL.sy != sy ||
                        MERGECELL.ex != ex ||
                        MERGECELL.ey != ey)
                    {

                        MERGECELL.sx = (ushort)sx;
                        MERGECELL.sy = (ushort)sy;
                        MERGECELL.ex = (ushort)ex;
                        MERGECELL.ey = (ushort)ey;

                        mergeCell.Append((short)229, (short)8, MERGECELL.GetBytes());
                    }
                }
            }

            MULBLANK mulblank = new MULBLANK();
            // One extra slot beyond the columns holds the trailing last-column value that ends a
            // MULBLANK.
            mulblank.rgixfe = new short[max_col + 1];

            // The loop advances sy itself; on success it leaves sy greater than ey, which the
            // check after the loop relies on.
            for (; sy <= ey; sy++)
            {						//Grid repeat

                // Create a graph of xfno
                // ※ only column case of the array: MULBLANK correspond to the cells arranged in a straight line
                // ※ when a specific attribute set in the size of the cell x, y is an attribute set in the end column row
                for (c = 0; c < max_col; c++)
                {
                    short	cellNo;
                    // Each column gets its own start point from the row or column default before
                    // the requested attribute is applied, so different column defaults give
                    // different indexes in one row.
                    cellNo = (short)GetXfno(15, sx + c, sy);
                    CELLATTR currentAttr = xlsBookData.GetXfPtr(cellNo);
                    int xf = xlsBookData.GetXfor(ref currentAttr, ref cell, isOr);		// Default attributes

                    mulblank.rgixfe[c] = (Int16)xf;
                }

                mulblank.rw = (ushort)sy;
                mulblank.colFirst = (ushort)sx;
                // The slot after the last attribute holds ex, the last column of the full-width
                // record.
                mulblank.rgixfe[max_col] = (Int16)ex;

                // Looks up this row's bit in the map built above to choose between patching
                // existing records and writing the whole range fresh.
                int rowByte = sy >> 3;
			    int bit  = 1 << (sy & 0x07);

                // Whether the row already holds cell data
                if ((buffer[rowByte] & bit) != 0)
                {

                    // The row already holds data
                    // .. searching for the beginning of the cell of each

                    byte[][] cellRecords = new byte[256][];			// Address management array 
                    // index holds, per column, the offset of its attribute slot counted from just
                    // after the 4-byte row/column header; it stays 0 for single-cell records.
                    int[] index = new int[256];					// Address cell management array
                    BLANK	blank = new BLANK();

                    data.Top(0, sy);
                    pNode = data.GetNode();
                    while (pNode != null)
                    {
                        recordId = pNode.id;
                        recordLen = pNode.len;
                        recordData = pNode.data;

                        // BLANK is used only to read the row and column shared by the first 4
                        // bytes of all these cell records.
                        blank.SetBytes(recordData);
                        if (blank.rw == sy)
                        {
                            switch (recordId)
                            {

                                case XlsRecordId.RECORD_BLANK:
                                case XlsRecordId.RECORD_NUMBER:
                                case XlsRecordId.RECORD_LABELSST:
                                case XlsRecordId.RECORD_RK:
                                case XlsRecordId.RECORD_FORMULA:
                                case 0x0205:
                                    cellRecords[blank.col] = recordData;
                                    break;
                                case XlsRecordId.RECORD_MULBLANK:
                                    // Same slot count as in GetXfAddr: a 10-byte MULBLANK gives
                                    // (10 - 6) / 2 = 2 columns, each pointing at the same record
                                    // array.
                                    int height = (recordLen - 6) / sizeof(Int16);

                                    for (c = 0; c < height; c++)
                                    {
                                        cellRecords[blank.col + c] = recordData;
                                        index[blank.col + c] = (c) * sizeof(Int16);
                                    }
                                    break;
                                case XlsRecordId.RECORD_MULRK:
                                    height = (recordLen - 6) / sizeof(Int16) / 3;

                                    for (c = 0; c < height; c++)
                                    {
                                        cellRecords[blank.col + c] = recordData;
                                        // MULRK slots are 6 bytes apart, so column first + 2 gets
                                        // offset 12.
                                        index[blank.col + c] = (c) * sizeof(Int16) * 3;
                                    }
                                    break;
                                default:
                                    break;
                            }
                        }

                        pNode = pNode.nextNode;
                    }

                    // Writing the record

                    for (c = sx; c <= ex; c++)
                    {

                        // Address of the same cell there attributes do not perform simultaneous input, a single data set here

                        if (cellRecords[c] != null)
                        {
                            short xf;
                            xf = blankXf;
                            // In or-mode each existing cell's own attribute is merged with the
                            // request; otherwise the precomputed blankXf is written.
                            if (isOr)
                            {
                                CELLATTR currentAttr = xlsBookData.GetXfPtr(XlsBitConverter.ToInt16(cellRecords[c], sizeof(UInt16) + sizeof(UInt16) + index[c]));
                                xf = (Int16)xlsBookData.GetXfor(ref currentAttr, ref cell, isOr);
                                if (xf < 0)
                                {
                                    // ey = -2 marks a failed merge; after the break, the outer
                                    // loop condition fails and the final check returns -5.
                                    ey = -2;
                                    break;
                                }
                            }

                            // Overwrites the 2-byte attribute at 4 + index[c] inside the record
                            // array, updating the cell without appending a record.
                            Array.Copy(BitConverter.GetBytes(xf), 0, cellRecords[c], (sizeof(UInt16) + sizeof(UInt16) + index[c]), sizeof(Int16));

                            continue;
                        }

                        // If the address does not exist
                        // Continuous for each cell of attribute value .. Numbers of cell attribute co Enough traverse to its evening
                        int tmpc = c;
                        // Counts the run of consecutive empty columns starting at c, so each run
                        // is written as one record instead of one per cell.
                        int xfCnt = 0;
                        while (tmpc <= ex && cellRecords[tmpc] == null)
                        {
                            ++tmpc;
                            ++xfCnt;
                        }

                        // If only one cell attributes
                        if (xfCnt == 1)
                        {
                            mulblank.colFirst = (ushort)c;
                            // A single empty column gets a plain BLANK with the attribute computed
                            // for that column (slot c - sx).
                            rcode = data.SortedAppend((short)513, (short)(6), new BLANK((UInt16)sy, (UInt16)c, mulblank.rgixfe[c - sx]).GetBytes(), (ushort)sy, (short)c, (short)c, 0, 0);
                            if (rcode != 0)
                            {
                                // A failed append sets ey = -1 so the row loop ends and the method
                                // returns -5.
                                ey = -1;
                                break;
                            }
                            mulblank.colFirst = (ushort)blankXf;
                        }
                        else
                        {
                            // If the same property to create a MULBLANK with the number of pieces
                            int addlen = xfCnt * sizeof(Int16);
                            // For a run, the run's slice of attributes is copied to a fresh array
                            // and ends with its own last column: sx 3, run columns 5..7 copies
                            // slots 2..4, puts 7 in slot 3 and writes 3 * 2 + 6 = 12 bytes.
                            short[] allXf = mulblank.rgixfe;
                            mulblank.rgixfe = new short[allXf.Length];
                            Array.Copy(allXf, c - sx, mulblank.rgixfe, 0, xfCnt);
                            mulblank.colFirst = (ushort)c;
                            mulblank.rgixfe[xfCnt] = (Int16)(c + xfCnt - 1);

                            rcode = data.SortedAppend(XlsRecordId.RECORD_MULBLANK, (short)(addlen + 6), mulblank.GetBytes(), (ushort)sy, (short)c, (short)(c + xfCnt - 1), 0, 0);
                            if (rcode != 0)
                            {
                                ey = -1;
                                break;
                            }
                            mulblank.colFirst = (ushort)blankXf;
                            // Restores the full-width attribute array so later runs and rows slice
                            // from the right data.
                            mulblank.rgixfe = allXf;

                            // Skips the rest of the run; the for loop's increment then moves to
                            // the column after it.
                            c = c + xfCnt - 1;
                        }
                    }
                }
                else
                {
                    // The row holds no data yet: write the whole range as one record
                    if (sx == ex)
                    {
                        // A one-column range is written with the 6-byte BLANK length; wider ranges
                        // use the full MULBLANK length of 2 bytes per column plus 6.
                        rcode = data.SortedAppend(XlsRecordId.RECORD_BLANK, (short)6, mulblank.GetBytes(), (ushort)sy, (short)sx, (short)ex, 0, 0);
                    }
                    else
                    {
                        rcode = data.SortedAppend(XlsRecordId.RECORD_MULBLANK, (short)(blanksize + 6), mulblank.GetBytes(), (ushort)sy, (short)sx, (short)ex, 0, 0);
                    }
                    if (rcode != 0)
                    {
                        // Leaving here keeps sy <= ey, so the check below reports -5.
                        break;
                    }
                }

            }
            // Either the loop stopped before passing ey or ey was set negative as a failure
            // marker; in both cases the bounds are not widened.
            if (sy <= ey || ey < 0)
            {
                return -5;
            }

            // Both corners are tested against both bounds so the bounds cover the whole rectangle
            // whatever its position.
            if (startPoint < sPoint.value)
                sPoint.value = startPoint;
            if (startPoint > ePoint.value)
                ePoint.value = startPoint;
            if (endPoint < sPoint.value)
                sPoint.value = endPoint;
            if (endPoint > ePoint.value)
                ePoint.value = endPoint;


            return 0;
        }
#endregion

#region Assistant function

        // XF node and acquires attributes
        internal static CELLATTR SetXfToAttr(byte[] bytes)
        {
            // The attribute bytes are read at fixed offsets, 2 bytes at a time except one 4-byte
            // field, 20 bytes in all.
            short work;
            int work2;
            CELLATTR cell = new CELLATTR();

            int pos = 0;

            // Any read past the end of bytes is caught and reported by returning null instead of a
            // partly filled attribute.
            try
            {
                // Offsets 0 and 2 hold the font and number-format indexes.
                cell.ifnt = XlsBitConverter.ToInt16(bytes, pos);
				pos += sizeof(UInt16);
				cell.ifmt = XlsBitConverter.ToInt16(bytes, pos);
				pos += sizeof(UInt16);
				// Offset 4: bit 0 is locked, bit 1 is hidden.
				work = XlsBitConverter.ToInt16(bytes, pos);
				cell.fLocked =	(short)(work & 0x01);
				cell.fHidden =	(short)((work >> 1) &0x01);
				pos += sizeof(UInt16);

				// Offset 6: bits 0-2 horizontal alignment, bit 3 wrap, bits 4-6 vertical
				// alignment, bits 8-15 rotation.
				work = XlsBitConverter.ToInt16(bytes, pos);
				cell.alc = (short)(work & 0x0007);
				// An alignment value of 7 takes bit 7 as an extra step, so the result is 7 or 8.
				if (cell.alc == 7)
				{
					cell.alc += (short)((work >> 7) & 0x0001);
				}
				cell.fWrap =		(short)((work >> 3) &0x0001);
				cell.alcV =		(short)((work >> 4) &0x0007);
				cell.trot =		(short)((work >> 8)& 0x00ff);
				pos += sizeof(UInt16);

				// Offset 8: bits 0-3 indent, bit 4 shrink-to-fit, bit 5 merge flag.
				work = XlsBitConverter.ToInt16(bytes, pos);
				cell.cIndent =			(short)(work & 0x000f);
				cell.fShrinkToFit =	(short)((work >> 4) & 0x0001);
				cell.fMergeCell =		(short)((work >> 5) & 0x0001);
				pos += sizeof(UInt16);
				// Offset 10 packs four 4-bit border styles: left in bits 0-3, right 4-7, top 8-11,
				// bottom 12-15.
				work = XlsBitConverter.ToInt16(bytes, pos);
				cell.dgTop =			(short)((work >> 8) & 0x000f);
				cell.dgBottom =		(short)((work >> 12) & 0x000f);
				cell.dgLeft =			(short)(work & 0x000f);
				cell.dgRight =		(short)((work >> 4) & 0x000f);

				pos += sizeof(UInt16);

				// Offset 12: left and right border colors are 7 bits each, and bits 14-15 hold the
				// diagonal flags.
				work = XlsBitConverter.ToInt16(bytes, pos);
				cell.icvLeft  =(short)(work & 0x007f);
				cell.icvRight =		(short)((work >> 7) & 0x007f);
				cell.grbitDiag =	(short)((work >> 14) & 0x0003);

				pos += sizeof(UInt16);

				// Offset 14 is a 32-bit field: top color bits 0-6, bottom 7-13, diagonal color
				// 14-20, diagonal style 21-24, fill pattern 26-31.
				work2 = XlsBitConverter.ToInt32(bytes, pos);
				cell.icvTop =		(short)(work2 & 0x007f);
				cell.icvBottom =(short)((work2 >> 7) & 0x007f);
				cell.fls = (short)((work2 >> 26) & 0x003f);
				cell.icvDiag =		(short)((work2 >> 14) & 0x007f);
				cell.dgDiag =		(short)((work2 >> 21) & 0x000f);
				pos += sizeof(UInt32);				

				// Offset 18: foreground color bits 0-6, background color bits 7-13.
				work = XlsBitConverter.ToInt16(bytes, pos);
				cell.icvFore =		(short)(work & 0x007f);
				cell.icvBack =		(short)((work >> 7) & 0x007f);

                // Rotation is the black and white patterns

                if (cell.fls == 0x01)
                {
                    // For fill pattern 1 the two colors are swapped, so callers see them in the
                    // reverse order from the stored bytes.
                    work = cell.icvFore;
                    cell.icvFore = cell.icvBack;
                    cell.icvBack = work;
                }

            }
            catch
            {
                return null;
            }

            return cell;
        }

#endregion

#region Internal numeric data writing

        private int RecordWrite(int x, int y, int id, int len, byte[] bytes, int isOr)
        {
            // Same as the full overload with a dlen of 0.
            return RecordWrite(x, y, id, len, bytes, isOr, 0);
        }

        private int RecordWrite(int x, int y, int id, int len, byte[] bytes, int isOr, int dlen)
        {

            int rcode;
            int comp;
            byte[] odat;
			int pos = -1;
			int attr;

            // Rejects out-of-range coordinates before the write cursor or the bounds are changed.
            rcode = CheckPoint(x, y);
            if (rcode != 0)
            {
                return rcode;
            }

            // Leaves the write cursor on the next cell, wrapping to column 0 of the next row: x =
            // 255, y = 4 gives 0, 5.
            currentX = x;
            currentY = y;

            if (++currentX >= 256)
            {
                currentX = 0;
                currentY++;
            }


            int cordPoint;
            attr = 0;
            // Packs the target cell as (row << 8) | column to compare with the sheet bounds.
            cordPoint = ((y << 8) | (x));
            // A cell that widens either bound cannot exist yet, so or-mode is turned off; widening
            // the end also sets attr to 1, which is passed to SortedAppend.
            if (cordPoint < sPoint.value)
            {
                sPoint.value = cordPoint;
                isOr = 0;
            }
            if (cordPoint > ePoint.value)
            {
                ePoint.value = cordPoint;
                isOr = 0;
                attr = 1;
            }

            // Obtaining an attribute of the cell
            BLANK blank = new BLANK(bytes);

            // With no existing cell to combine with, or when a reset is active, only a row or
            // column default is applied and the record is appended.
            if (isOr == 0 || attrReset != 0)
            {
                // GetXfno replaces the index only when it is the default 15; blank.Update is
                // called before the append so the bytes handed over are written with the resolved
                // index.
                blank.ixfe = (short)GetXfno(blank.ixfe, x, y);
                blank.Update();
                rcode = data.SortedAppend((short)id, (short)len, bytes, (ushort)y, (short)x, (short)x, attr, (short)dlen);
                if (rcode == 0)
                {
                    return 0;
                }

                // Any nonzero SortedAppend result is reported as -40.
                return -40;
            }

            odat = GetXfAddr(x, y, ref pos);						// Address of the attribute of the cell

			CELLATTR	cptr;
			CELLATTR	nptr;

            // When the new record carries its own non-default attribute that differs from the
            // stored one, the two are merged; a negative merge result is returned as the error.
            if (blank.ixfe != 15 && pos >= 0 && blank.ixfe != XlsBitConverter.ToInt16(odat, pos))
            {
                short xf = blank.ixfe;
                cptr = xlsBookData.GetXfPtr(xf);
                nptr = xlsBookData.GetXfPtr(XlsBitConverter.ToInt16(odat, pos));
                xf = (short)xlsBookData.GetXfor(ref nptr, ref cptr, (isOr == 0 ? false : true));

                if (xf < 0)
                {
                    return xf;
                }

                blank.ixfe = xf;
            }
            else if (pos >= 0)
            {
                // When the new attribute is the default or equal to the stored one, the stored
                // attribute is kept so writing a value does not lose existing formatting.
                blank.ixfe = XlsBitConverter.ToInt16(odat, pos);
            }



            // Row or column defaults still apply when the result is 15, such as a new cell with no
            // stored attribute.
            blank.ixfe = (short)GetXfno(blank.ixfe, x, y);
            blank.Update();
            // 単純追加
            comp = data.SortedAppend((short)id, (short)len, bytes, (ushort)y, (short)x, (short)x, attr, (short)dlen);
            // Same result mapping as above: 0 on success, -40 otherwise.
            if (comp == 0)
            {
                return 0;
            }

            return -40;
        }
#endregion

#region Support for additional variable names

        // To confirm whether the string to be entered in the variable name
        private bool IsTxoVarName(byte[] bytes, int len)
        {
            // When bit value 2 of insertMode is set, no text is treated as a variable name;
            // otherwise the trimmed text is checked with XlsVarName.IsKeyword.
            if ((XlsVarName.insertMode & 2) != 0)
            {
                return false;
            }

            BiffString str = new BiffString();

            // String X detection
			return (XlsVarName.IsKeyword(XlsShared.GetUniString(bytes, 0, 1).Trim() ));
        }

        // Same as above
        private void GetGroupData(byte[] bytes, int len, ref SHAPEGROUP shapeGroup)
        {
            int i = 0;
            int shift = 0;

            // When the 16-bit value 30 bytes before the end equals this marker, the data is marked
            // as not a group and nothing else is read.
            if (XlsBitConverter.ToUInt16(bytes, len - 30) == 0xF00F)
            {		// Working around
                shapeGroup.isGroup = false;
                return;
            }

            shapeGroup.Init();

            // When byte 2 equals 2, the first 80 bytes are skipped before scanning, the same rule
            // GetShapeData uses.
            if (bytes[2] == 0x02)
            {
                i += 80;
            }
            // Scans one byte at a time up to len - 24; the last matching container marker gives
            // groupLength and shift, and the other marker ends the scan with isCopy set.
            do
            {
                UInt32 rec = XlsBitConverter.ToUInt32(bytes, i);
                if (rec == 0xf003000f)
                {
                    shapeGroup.groupLength = XlsBitConverter.ToInt32(bytes, i + 4);
                    shift = i;
                }
                if (rec == 0x0388u)
                {
                    shapeGroup.isCopy = true;
                    break;
                }
                i++;
            } while (i != (len - 24));

            shapeGroup.isGroup = true;
            shapeGroup.isGroupFirst = true;

            // groupLength is made relative to the start of the data by adding the offset where its
            // marker was found.
            shapeGroup.groupLength += shift;
            // Four 32-bit coordinates sit at 24, 28, 32 and 36 bytes past the marker.
            shapeGroup.sx = XlsBitConverter.ToUInt32(bytes, shift + 24);
            shapeGroup.sy = XlsBitConverter.ToUInt32(bytes, shift + 28);
            shapeGroup.ex = XlsBitConverter.ToUInt32(bytes, shift + 32);
            shapeGroup.ey = XlsBitConverter.ToUInt32(bytes, shift + 36);

            // A positive start turns the end into a size: sx 100, ex 350 gives ex 250. A zero
            // start leaves the end as read.
            if (shapeGroup.sx > 0)
            {
                shapeGroup.ex -= shapeGroup.sx;
            }
            if (shapeGroup.sy > 0)
            {
                shapeGroup.ey -= shapeGroup.sy;
            }
        }

        /// <summary>
        /// Fills shapeData from drawing bytes: finds the shape marker for the figure number, then
        /// reads property entries in ascending id order and maps raw fill, gradient and arrow
        /// values to the codes used elsewhere.
        /// </summary>
        private void GetShapeData(byte[] bytes, int len, ref SHAPEDATA shapeData)
        {
            byte id1 = 0;
            byte work = 0;
            int i = 0;
            int fileNameLength = 0;
            ushort id;
            ushort dd;
            short tmp;
            UInt32 tmpu32;

            // Arrow width and length factors start at 1, so an arrow without size entries gets a
            // size of 1 * 3 + 1 = 4.
            int w_arrow_w = 1;
            int w_arrow_l = 1;
            int h_arrow_w = 1;
            int h_arrow_l = 1;

            int blipType = 0;

            // Set by the MS28 entry to end the property loop after that entry.
            bool stopFlag = false;

            id1 = bytes[2];

            if (id1 == 2)
            {
                i += 80;
            }

            // Scans byte by byte for the marker; when byte 2 is 2, entries whose value at marker +
            // 8 is 1 are skipped whole by their stored length plus 8.
            while (true)
            {												// Figure Search Number [F004]

                tmpu32 = XlsBitConverter.ToUInt32(bytes, i);
                if (tmpu32 == 0xf004000f)
                {
                    if (id1 == 0x02)
                    {
                        blipType = XlsBitConverter.ToUInt16(bytes, i + 8);
                        if (blipType == 1)
                        {
                            tmpu32 = XlsBitConverter.ToUInt32(bytes, i + 4);
                            i += (int)tmpu32 + 8;
                            continue;
                        }
                    }

                    // The figure number sits 8 bytes past the marker and sets default adjust
                    // values through SetYellowPoint; later MS1/MS2 entries can override them.
                    shapeData.figureNo = XlsBitConverter.ToInt16(bytes, i + 8);
                    SetYellowPoint((short)shapeData.figureNo, ref shapeData.yellowPoint1, ref shapeData.yellowPoint2);
                    break;
                }
                i++;
                // If no marker is found before len - 8, the method returns and shapeData stays as
                // it was.
                if (i > (len - 8))
                {
                    return;
                }
            }

            i += 16;

            // The top two bits of this header byte give the arrow direction, 0 to 3.
            id1 = bytes[i + 4];	// Attributes Figure header
            shapeData.arrowDirect = (ushort)((id1 >> 6) & 3);

            bool isLine = true;
            bool lineFlag = false;

            ushort opIdBack = 0;
            ushort opId = 0;
            // Properties start 16 bytes further on; each entry is a 2-byte id and a 4-byte value,
            // read until 34 bytes before the end.
            i += 16;
            for (; i < (len - 34); i += 6)
            {
                // Tested before reading so the entry that set stopFlag is fully handled first.
                if (stopFlag) { break; }
                opIdBack = (ushort)(opId & 0x3fff);
                opId = XlsBitConverter.ToUInt16(bytes, i);


                // Ids must rise in their low 14 bits; an id not above the previous one ends the
                // table. Later cases such as MS20 and MS28 depend on this order to see values set
                // by earlier entries.
                if ((opId & 0x3fff) <= opIdBack)
                {
                    break;
                }


                // Cases match the full 16-bit id, so flag bits above bit 13 must match too.
                switch (opId)
                {
                    case 0x4104: //MS0
                        shapeData.blipNo =XlsBitConverter.ToInt32(bytes, i + 2);
                        continue;
                    case 0x0147: //MS1
                        tmpu32 = XlsBitConverter.ToUInt32(bytes, i + 2);
                        // Values with the top bit set are ignored, leaving the defaults from
                        // SetYellowPoint in place.
                        if ((tmpu32 & 0x80000000) != 0)
                        {
                            continue;
                        }
                        shapeData.yellowPoint1 = (int)tmpu32;
                        continue;
                    case 0x0148: //MS2
                        tmpu32 = XlsBitConverter.ToUInt32(bytes, i + 2);
                        if ((tmpu32 & 0x80000000) != 0)
                        {
                            continue;
                        }
                        shapeData.yellowPoint2 = (int)tmpu32;
                        continue;
                    case 0x0004: //MS3
                        dd = XlsBitConverter.ToUInt16(bytes, i + 2);
                        tmp = XlsBitConverter.ToInt16(bytes, i + 4);
                        // The angle is taken from the upper half unless either half equals 8; a
                        // lower half of 32767 or more adds one to it.
                        if (dd != 8 && tmp != 8)
                        {
                            shapeData.angle = tmp;
                        }
                        if (dd >= 32767)
                        {
                            shapeData.angle++;
                        }
                        continue;
                    case 0x01C0: //MS4
                        tmpu32 = XlsBitConverter.ToUInt32(bytes, i + 2);
                        // Sets both line colors; bit 27 clear sets lineFlag, which makes a later
                        // MS36 entry skip.
                        shapeData.lineColor = shapeData.lineForeColor = XlsShared.GetPaletteRGB(tmpu32);

                        if ((tmpu32 & 0x08000000) == 0)
                        {
                            lineFlag = true;
                        }
                        continue;
                    case 0x01C2: //MS5
                        tmpu32 = XlsBitConverter.ToUInt32(bytes, i + 2);
                        shapeData.lineBackColor = XlsShared.GetPaletteRGB(tmpu32);
                        continue;
                    case 0x01ce: //MS6
                        shapeData.lineDash = XlsBitConverter.ToUInt16(bytes, i + 2);

                        continue;
                    case 0x01d7: //MS7
                        shapeData.lineDash = 3;	// Thick solid lines
                        continue;
                    case 0x01cd: //MS8
                        shapeData.lineStyle = XlsBitConverter.ToUInt16(bytes, i + 2);
                        continue;
                    case 0x01cb: //MS9
                        shapeData.lineWidth = XlsBitConverter.ToInt32(bytes, i + 2);
                        continue;
                    case 0x41C5: //MS10
                        id = XlsBitConverter.ToUInt16(bytes, i + 2);
                        // The stored value is a 1-based index into the book's pattern list; 0 or
                        // out-of-range values leave linePattern unchanged.
                        if (id >= 1 && id <= xlsBookData.msoDrawingGroup.pattern.Count())
                        {
                            shapeData.linePattern = xlsBookData.msoDrawingGroup.pattern[id - 1];
                        }
                        continue;
                    case 0x01D0: //MS11
                        shapeData.arrowStyleS = XlsBitConverter.ToUInt16(bytes, i + 2);
                        continue;
                    case 0x01D1: //MS12
                        shapeData.arrowStyleE = XlsBitConverter.ToUInt16(bytes, i + 2);
                        continue;
                    case 0x01D2: //MS13
                        w_arrow_w = XlsBitConverter.ToUInt16(bytes, i + 2);
                        continue;
                    case 0x01D3: //MS14
                        w_arrow_l = XlsBitConverter.ToUInt16(bytes, i + 2);
                        continue;
                    case 0x01D4: //MS15
                        h_arrow_w = XlsBitConverter.ToUInt16(bytes, i + 2);
                        continue;
                    case 0x01D5: //MS16
                        h_arrow_l = XlsBitConverter.ToUInt16(bytes, i + 2);
                        continue;

                    case 0x01BF: //MS17
                        // Only the first MS17 entry is evaluated; isLine is cleared so later ones
                        // are ignored.
                        if (!isLine)
                        {
                            continue;
                        }

                        isLine = false;
                        // If the byte at +2 is 0, bit 4 of the byte at +4 being set marks no fill;
                        // otherwise bit 4 of the byte at +2 being clear marks no fill.
                        id1 = bytes[i + 2];
                        // Border line
                        if (id1 == 0)
                        {
                            id1 = bytes[i + 4];
                            if (((id1 >> 4) & 1) != 1)
                            {
                                continue;
                            }
                            {
                                shapeData.isNoFill = true;
                            }
                        }
                        else
                        {
                            if (((id1 >> 4) & 1) != 0)
                            {
                                continue;
                            }
                            shapeData.isNoFill = true;
                        }
                        continue;
                    case 0x0182: //MS18
                        dd = XlsBitConverter.ToUInt16(bytes, i + 2);

                        // Only bit 15 of the value matters here.
                        if ((dd >> 15 & 1) != 1)
                        {
                            continue;
                        }
                        shapeData.isHalfCls = true;
                        continue;
                    case 0x0180: //MS19
                        shapeData.fillEffect = XlsBitConverter.ToUInt16(bytes, i + 2);

                        // Values of 5 or more are clamped to 4 and set colorType 2; gradation
                        // keeps the raw value so the mapping after the loop can decode it.
                        if (shapeData.fillEffect >= 5)
                        {
                            shapeData.fillEffect = 4;
                            shapeData.colorType = 2;
                        }
                        shapeData.gradation = XlsBitConverter.ToUInt16(bytes, i + 2);
                        continue;
                    case 0x0181: //MS20
                        tmpu32 = XlsBitConverter.ToUInt32(bytes, i + 2);

                        // The color goes to a field chosen by the fillEffect read from MS19; types
                        // 2 and 3 ignore it, and types other than 1 to 4 store it as fillColor.
                        switch (shapeData.fillEffect)
                        {
                            case 2:
                                break;
                            case 3:
                                break;
                            case 1:
                                shapeData.foreColor = XlsShared.GetPaletteRGB(tmpu32);
                                break;
                            case 4:
                                shapeData.gradForeColor = XlsShared.GetPaletteRGB(tmpu32);
                                // Unless the gradient foreground is one of these three values, the
                                // gradient background is set to the fixed palette entry; a later
                                // MS21 can still replace it.
                                if (shapeData.gradForeColor != 0x01000041
                                    && shapeData.gradForeColor != 0x01000009
                                    && shapeData.gradForeColor != 0x00ffffff)
                                {
                                    shapeData.gradBackColor = XlsShared.GetPaletteRGB(0x08000041);
                                }
                                break;
                            default:
                                shapeData.fillColor = XlsShared.GetPaletteRGB(tmpu32);
                                break;
                        }
                        continue;
                    case 0x0183: //MS21
                        tmpu32 = XlsBitConverter.ToUInt32(bytes, i + 2);
                        switch (shapeData.fillEffect)
                        {
                            case 1:
                                shapeData.backColor = XlsShared.GetPaletteRGB(tmpu32);
                                break;
                            case 4:
                                shapeData.gradBackColor = XlsShared.GetPaletteRGB(tmpu32);
                                // When the upper half of the value is 0x800, colorType becomes 2.
                                if (XlsBitConverter.ToUInt16(bytes, i + 4) == 0x800)
                                {
                                    shapeData.colorType = 2;
                                }
                                break;
                            default:
                                break;
                        }
                        continue;
                    case 0x018B: //MS22
                        // Only a raw gradation of 7 is replaced, with the upper half of this
                        // entry, before the final mapping.
                        if (shapeData.gradation != 7)
                        {
                            continue;
                        }
                        shapeData.gradation = XlsBitConverter.ToUInt16(bytes, i + 4);
                        continue;
                    case 0x018C: //MS23
                        shapeData.variation = XlsBitConverter.ToUInt16(bytes, i + 2);
                        continue;
                    case 0x0196: //MS24
                        shapeData.fixedType = XlsBitConverter.ToUInt16(bytes, i + 2);
                        continue;
                    case 0xC197: //MS25
                        shapeData.colorType = 3;
                        continue;
                    case 0x019C: //MS26
                        tmpu32 = XlsBitConverter.ToUInt32(bytes, i + 2);
                        if (tmpu32 == 0)
                        {
                            continue;
                        }
                        shapeData.colorType = 1;
                        continue;
                    case 0xC187: //MS27
                        fileNameLength = XlsBitConverter.ToUInt16(bytes, i + 2);
                        continue;
                    case 0x03bf: //MS28
                        // A file name is read only for fill type 3 and only when it fits inside
                        // the data; the entry also ends the property loop.
                        if (shapeData.fillEffect == 3 && (i + 6 + fileNameLength) <= bytes.Length)
                        {
                            shapeData.fileName = Encoding.Default.GetString(bytes, i + 6, fileNameLength);
                            i += fileNameLength;
                        }
                        stopFlag = true;
                        continue;
                    case 0x4186: //MS29
                        id = XlsBitConverter.ToUInt16(bytes, i + 2);
                        switch (shapeData.fillEffect)
                        {
                            case 1:
                                // Fill type 1 takes the 1-based id from the pattern list, type 2
                                // from the texture list; out-of-range ids are ignored.
                                if (id >= 1 && id <= xlsBookData.msoDrawingGroup.pattern.Count())
                                {
                                    shapeData.patternNo = xlsBookData.msoDrawingGroup.pattern[id - 1];
                                }
                                break;
                            case 2:
                                if (id >= 1 && id <= xlsBookData.msoDrawingGroup.txture.Count())
                                {
                                    shapeData.textureNo = xlsBookData.msoDrawingGroup.txture[id - 1];
                                }
                                break;
                            default:
                                break;
                        }
                        continue;
                    case 0x0080: //MS30
                        shapeData.isTextBox = true;
                        continue;
                    case 0x0081: //MS31
                        tmpu32 = XlsBitConverter.ToUInt32(bytes, i + 2);
                        // Scales the raw margin by 100 / 360000 with integer division: 91440 gives
                        // 25.
                        shapeData.textMargin.X = (int)(tmpu32 * 100 / 360000);
                        continue;
                    case 0x0082: //MS32
                        tmpu32 = XlsBitConverter.ToUInt32(bytes, i + 2);
                        shapeData.textMargin.Y = (int)(tmpu32 * 100 / 360000);
                        continue;
                    case 0x0083: //MS33
                        tmpu32 = XlsBitConverter.ToUInt32(bytes, i + 2);
                        shapeData.textMargin.Width = (int)(tmpu32 * 100 / 360000);
                        continue;
                    case 0x0084: //MS34
                        tmpu32 = XlsBitConverter.ToUInt32(bytes, i + 2);
                        shapeData.textMargin.Height = (int)(tmpu32 * 100 / 360000);
                        continue;
                    case 0x010b: //MS35
                        shapeData.isOle = true;
                        continue;
                    case 0x01ff: //MS36
                        // Skipped when MS4 already set the line color with bit 27 clear.
                        if (lineFlag)
                        {
                            continue;
                        }

                        dd = XlsBitConverter.ToUInt16(bytes, i + 2);
                        tmp = XlsBitConverter.ToInt16(bytes, i + 4);
                        // Halves of 8 and 24 select the fixed line colors; equal halves keep the
                        // current color; anything else sets lineColor to UInt32.MaxValue.
                        if (dd == 8 && (ushort)tmp == 24)
                        {
                            shapeData.lineColor = XlsShared.GetPaletteRGB(0x08000041);
                            shapeData.lineForeColor = XlsShared.GetPaletteRGB(0x08000040);
                            continue;
                        }
                        if (dd == (ushort)tmp)
                            continue;

                        shapeData.lineColor = UInt32.MaxValue;
                        continue;

                    case 0x018D: //MS37
                        dd = XlsBitConverter.ToUInt16(bytes, i + 4);
                        // These four entries each OR bits from their upper half into work, which
                        // selects the variation when gradation maps to 5.
                        work |= (byte)dd;
                        continue;
                    case 0x018E: //MS38
                        dd = XlsBitConverter.ToUInt16(bytes, i + 4);
                        work |= (byte)((dd << 1) & 0x3);
                        continue;
                    case 0x018F: //MS39
                        dd = XlsBitConverter.ToUInt16(bytes, i + 4);
                        work |= (byte)((dd << 2) & 0x7);
                        continue;
                    case 0x0190: //MS40
                        dd = XlsBitConverter.ToUInt16(bytes, i + 4);
                        work |= (byte)((dd << 3) & 0xf);
                        continue;
	             }


                // Entries with the high bit set that no case handled carry extra data of length
                // dd; i moves past it in addition to the loop's 6 bytes, and lengths of 2 or less
                // are skipped.
                if ((opId & 0x8000) != 0)
                {
                    dd = XlsBitConverter.ToUInt16(bytes, i + 2);
                    if (dd <= 2)
                    {
                        i += dd;
                        continue;
                    }
                    // When the id after the entry is 0x3bf, the name starts 6 bytes later; either
                    // way the name is read as UTF-16 text of dd - 2 bytes, and only when it fits.
                    if (XlsBitConverter.ToUInt16(bytes, i + 6) == 0x3bf)
                    {             // Unicode string

                        if ((i + 6 + (dd - 2) + 6) > bytes.Length)
                        {
                            i += dd;
                            continue;
                        }

                        shapeData.name = Encoding.Unicode.GetString(bytes, i + 6 + 6, dd - 2);
                    }
                    else
                    {

                        if ((i + 6 + (dd - 2)) > bytes.Length)
                        {
                            i += dd;
                            continue;
                        }

                        shapeData.name = Encoding.Unicode.GetString(bytes, i + 6, dd - 2);
                    }
                    i += dd;
                }
            }

            // Maps the raw gradation to 0 through 6; a raw 7, 5 or 6 keeps its number as 1, 5 or
            // 6, listed values map to 2 to 4, and anything else becomes 0.
            switch (shapeData.gradation)
            {
                case 7:
                    shapeData.gradation = 1;
                    break;
                case 0xFFA6:
                    shapeData.gradation = 2;
                    break;
                case 0xFF79:
                    shapeData.gradation = 3;
                    break;
                case 0xFFD3:
                    shapeData.gradation = 4;
                    break;
                case 5:
                    shapeData.gradation = 5;
                    // Example: work 10 gives variation 50; values other than 5, 10 and 15 give
                    // 100.
                    switch (work)
                    {
                        case 5:
                            shapeData.variation = 0;
                            break;
                        case 10:
                            shapeData.variation = 50;
                            break;
                        case 15:
                            shapeData.variation = -50;
                            break;
                        default:
                            shapeData.variation = 100;
                            break;
                    }
                    break;
                case 6:
                    shapeData.gradation = 6;
                    break;
                default:
                    shapeData.gradation = 0;
                    break;
            }
            // Arrow size is width * 3 + length: width 2, length 0 gives 6. Sizes are set only for
            // arrows with a nonzero style.
            if (shapeData.arrowStyleS > 0)
            {
                // The length of the arrow head 1
                shapeData.arrowSizeS = w_arrow_w * 3 + w_arrow_l;
            }
            if (shapeData.arrowStyleE > 0)
            {
                // The length of the arrow head 2
                shapeData.arrowSizeE = h_arrow_w * 3 + h_arrow_l;
            }

        }
        // Yellow dot handling
        private void SetYellowPoint(short id, ref int yellowPoint1, ref int yellowPoint2)
        {
            // Sets default adjust values by figure number; figure numbers not listed leave both
            // values unchanged, and single-value cases leave yellowPoint2 as it was.
            switch (id)
            {
                case 0x0072:
                case 0x0082:
                case 0x0092:
                case 0x00B2:
                case 0x0102:
                case 0x0162:
                case 0x0172:
                case 0x0b72:
                    yellowPoint1 = 5400;
                    break;

                case 0x0022:
                case 0x0152:
                case 0x0b92:
                    yellowPoint1 = 3600;
                    break;

                case 0x00a2:
                    yellowPoint1 = 6326;
                    break;

                case 0x0052:
                case 0x0b82:
                    yellowPoint1 = 10800;
                    break;

                case 0x0412:
                    yellowPoint1 = 18900;
                    break;
                case 0x0602:
                    yellowPoint1 = 17520;
                    break;
                case 0x0392:
                case 0x0542:
                    yellowPoint1 = 2700;
                    break;
                case 0x0552:
                case 0x0562:
                case 0x0ba2:
                    yellowPoint1 = 1800;
                    break;

                case 0x0572:
                case 0x0582:
                    yellowPoint1 = 1800;
                    yellowPoint2 = 10800;
                    break;

                case 0x00d2:
                    yellowPoint1 = 16200;
                    yellowPoint2 = 5400;
                    break;

                case 0x0422:
                case 0x0442:
                    yellowPoint1 = 5400;
                    yellowPoint2 = 5400;
                    break;

                case 0x0432:
                    yellowPoint1 = 18495;
                    yellowPoint2 = 5400;
                    break;
            }
        }
#endregion
    }
}
