/*
 * Locates defined-name ranges for the current sheet, edits the parsed name table, and writes cell
 * formats and values (text, integers, doubles, formulas) into the sheet's record data, all through
 * the shared xlsBookData. The two GetNameArea methods parse raw NAME records from the book's name
 * list. GetAreaAddress, SetAreaAddress, DeleteAreaAddress, DeleteName and GetAllNames work on the
 * already parsed nameInfo.nameAreas table, and the lookups keep only entries that resolve to
 * xlsBookData.currentSheetNo. The value writers refuse a row of 65536 or more with -32, and a
 * negative format number is negated and switches the write mode (writeOption 0, or onlyLeft false
 * for SetAttr). Every overload taking a varName asks GetVarNameInfo for a position, writes at that
 * position plus the given offsets, and repeats while further calls keep succeeding; only then does
 * it set xlsBookData.isOverlay, which WriteString later checks for keyword cells.
 */
namespace JalvoRia.Xls
{
    using System;
    using System.Drawing;
    using System.Collections.Generic;
    using System.Text;

    internal partial class XlsSheetData : XlsDisposable
    {
        #region GetNameArea

        /*---------------------------------------------------------------------*/
        /* Function : GetNameArea                                              */
        /*---------------------------------------------------------------------*/
        /*! \brief returns the address of the defined name.
         *  \return GetNameArea(Rectangle area) 
         *  \exception None.
         *  */

        internal int GetNameArea(String cellName, bool isGlobalCheck, ref Rectangle area)
        {
            // Scans every NAME record from the top of the list and keeps going after a match, so
            // when several records fit, the last one read decides the contents of area. When none
            // fits, area keeps the caller's values and the method returns -32.
            bool flag = false;									// State variable
            XlsList list = xlsBookData.name;						// Record list of the block member of the list name
            Int16 recType = -1;									// Record type same as the file format
            Int16 recLen = -1;
            Byte[] record = null;

            // Print_Area and Print_Titles are matched case-sensitively here. They select records
            // by the code byte at record[15] rather than by the decoded name text, while any other
            // cellName is compared to the decoded name ignoring case.
            bool isPrintArea = string.Compare(cellName, "Print_Area", false) == 0;
            bool isTitles = string.Compare(cellName, "Print_Titles", false) == 0;

            // Candidate selection
            list.Top();			// Default reference location is the beggning of the list
            while (list.Read(ref recType, ref recLen, ref record) == 0)
            {
                if (recType == (Int16)FileFormat.RecName.NAME)
                {
                    // The usable length is the smaller of the declared record length and the
                    // buffer length, so every bounds check below guards both. Records under 16
                    // bytes cannot hold the code byte at offset 15 and are skipped.
                    int recSize = Math.Min((int)recLen, record.Length);
                    if (recSize < 16)
                    {
                        continue;
                    }

                    // record[8] holds a 1-based sheet number, with 0 for a book-level name. For
                    // example, sheetNo 3 passes only when currentSheetNo is 2, while 0 passes here
                    // and is tested against the sheet later through the reference token.
                    byte sheetNo = record[8];
                    if (sheetNo != 0 && sheetNo - 1 != xlsBookData.currentSheetNo)
                    {
                        continue;
                    }

                    // record[3] counts the name's characters and bit 0 of record[14] marks two
                    // bytes per character. A 5-character name therefore takes 5 bytes, or 10 when
                    // that bit is set, and the text starting at offset 15 must end inside the
                    // record.
                    Byte nameLen = record[3];
                    int nameBytes = ((record[14] & 0x01) != 0) ? 2 * nameLen : nameLen;
                    if (15 + nameBytes > recSize)
                    {
                        continue;
                    }
                    String defName = XlsShared.GetUniString(record, 14, 1, nameBytes);
                    // The formula tokens begin right after the name text.
                    int addrStart = 15 + nameBytes;
                    if (isPrintArea)
                    {
                        if (record[15] != 0x06)
                        {
                            continue;
                        }
                    }
                    else if (isTitles)
                    {
                        if (record[15] != 0x07)
                        {
                            continue;
                        }
                    }
                    else if (string.Compare(cellName, defName, true) != 0)
                    {
                        continue;
                    }

                    if (addrStart >= recSize)
                    {
                        continue;
                    }
                    // A leading 0x29 token is stepped over as three bytes, so the reference token
                    // after it is the one read. The record is skipped if nothing follows.
                    if (record[addrStart] == 0x29)
                    {
                        addrStart += 3;
                        if (addrStart >= recSize)
                        {
                            continue;
                        }
                    }
                    // Only the first token after the optional 0x29 is examined. A 0x3a token gives
                    // one cell, a 0x3b token gives a range, and any other token skips the record.
                    switch (record[addrStart])
                    {
                        case 0x3a:
                            // ptgRef
                            if (addrStart + 7 > recSize)
                            {
                                continue;
                            }
                            // A book-level name (sheetNo 0) carries its sheet only inside the
                            // reference. The two-byte extern-sheet index at addrStart + 1 must
                            // therefore resolve to the current sheet through nameInfo.
                            if (sheetNo == 0)
                            {
                                // Global check
                                int externalSheetIndex = XlsBitConverter.ToUInt16(record, addrStart + 1);
                                if (!xlsBookData.nameInfo.CheckSheetNoFromIndex(externalSheetIndex, xlsBookData.currentSheetNo))
                                {
                                    continue;
                                }
                            }

                            // The value at +3 goes to Y and the one at +5 to X. Width and Height
                            // of -1 mark a single cell rather than a range.
                            area.Y = (Int32)XlsBitConverter.ToUInt16(record, addrStart + 3);
                            area.X = (Int32)XlsBitConverter.ToUInt16(record, addrStart + 5);
                            area.Width = -1;
                            area.Height = -1;
                            flag = true;
                            break;

                        case 0x3b:
                            // ptgArea
                            if (addrStart + 11 > recSize)
                            {
                                continue;
                            }
                            if (sheetNo == 0)
                            {
                                // Global check
                                int externalSheetIndex = XlsBitConverter.ToUInt16(record, addrStart + 1);
                                if (!xlsBookData.nameInfo.CheckSheetNoFromIndex(externalSheetIndex, xlsBookData.currentSheetNo))
                                {
                                    continue;
                                }
                            }

                            // The bytes at +3, +5, +7 and +9 go to Y, Height, X and Width, so
                            // Height and Width hold end positions, not sizes. Token values 0, 4,
                            // 0, 2 give Y 0, Height 4, X 0, Width 2.
                            area.Y = (Int32)XlsBitConverter.ToUInt16(record, addrStart + 3);
                            area.Height = (Int32)XlsBitConverter.ToUInt16(record, addrStart + 5);
                            area.X = (Int32)XlsBitConverter.ToUInt16(record, addrStart + 7);
                            area.Width = (Int32)XlsBitConverter.ToUInt16(record, addrStart + 9);
                            flag = true;
                            break;

                        // Any other token type drops the whole record, not just this token.
                        default:
                            continue;
                    }
                }
            }
            if (!flag)
            {
                return -32;
            }

            return (int)Constants.ReturnCode.XLSGLOBAL_SUCCESS;
        }

        /// <summary>
        /// Collects every reference in the NAME records that pass the sheet test and carry the code
        /// byte opt at record[15]. It walks all tokens of each record rather than only the first,
        /// and returns null when nothing was collected.
        /// </summary>
        internal Rectangle[] GetNameArea(byte opt,bool isGlobalCheck)
        {
            bool flag = false;									// State variable
            XlsList list = xlsBookData.name;						// Record list of the block member of the list name
            Int16 recType = -1;									// Record type same as the file format
            Int16 recLen = -1;
            Byte[] record = null;

            List<Rectangle> areaList = new List<Rectangle>();
            // One Rectangle is reused for every token. Rectangle is a struct, so Add stores a
            // copy, and later tokens do not change entries already in the list.
            Rectangle area = new Rectangle();

            // Candidate selection
            list.Top();			// Default reference location is the beggning of the list
            while (list.Read(ref recType, ref recLen, ref record) == 0)
            {
                if (recType == (Int16)FileFormat.RecName.NAME)
                {
                    // Uses the same length bound and sheet test as the single-name lookup above: a
                    // nonzero record[8] must equal currentSheetNo + 1.
                    int recSize = Math.Min((int)recLen, record.Length);
                    if (recSize < 16)
                    {
                        continue;
                    }

                    byte sheetNo = record[8];
                    if (sheetNo != 0 && sheetNo - 1 != xlsBookData.currentSheetNo)
                    {
                        continue;
                    }

                    // record[0] must equal 0x20 exactly, so any other flag bit in that byte
                    // excludes the record. Token parsing then starts at offset 16.
                    if (record[0] == 0x20 && record[15]==opt)
                    {
                        int addrStart = 16;
                        // The 0x29 step checks addrStart < recSize first, because offset 16 lies
                        // beyond a record of exactly 16 bytes.
                        if (addrStart < recSize && record[addrStart] == 0x29)
                        {
                            addrStart += 3;
                        }
                        // Each pass consumes one token and sets flag, so the walk ends only when
                        // addrStart reaches recSize. A record holding two valid 0x3a tokens, for
                        // example, yields two rectangles.
                        while (addrStart < recSize)
                        {
                            switch (record[addrStart])
                            {
                                case 0x3a:
                                    // ptgRef
                                    if (addrStart + 7 > recSize)
                                    {
                                        // A truncated token ends the walk for this record without
                                        // adding anything.
                                        addrStart = recSize;
                                        flag = false;
                                        break;
                                    }
                                    if (sheetNo == 0)
                                    {
                                        // Global check
                                        int externalSheetIndex = XlsBitConverter.ToUInt16(record, addrStart + 1);
                                        if (!xlsBookData.nameInfo.CheckSheetNoFromIndex(externalSheetIndex, xlsBookData.currentSheetNo))
                                        {
                                            // A reference to another sheet is stepped over by its
                                            // full 7-byte size, so the tokens after it are still
                                            // examined.
                                            addrStart += 7;
                                            flag = false;
                                            break;
                                        }
                                    }


                                    area.Y = (Int32)XlsBitConverter.ToUInt16(record, addrStart + 3);
                                    area.X = (Int32)XlsBitConverter.ToUInt16(record, addrStart + 5);
                                    area.Width = -1;
                                    area.Height = -1;
                                    addrStart += 7;
                                    flag = true;
                                    break;

                                case 0x3b:
                                    // ptgArea
                                    if (addrStart + 11 > recSize)
                                    {
                                        addrStart = recSize;
                                        flag = false;
                                        break;
                                    }
                                    if (sheetNo == 0)
                                    {
                                        // Global check
                                        int externalSheetIndex = XlsBitConverter.ToUInt16(record, addrStart + 1);
                                        if (!xlsBookData.nameInfo.CheckSheetNoFromIndex(externalSheetIndex, xlsBookData.currentSheetNo))
                                        {
                                            // As with the single-cell token, a range on another
                                            // sheet is skipped by its 11-byte size and the walk
                                            // continues.
                                            addrStart += 11;
                                            flag = false;
                                            break;
                                        }
                                    }

                                    area.Y = (Int32)XlsBitConverter.ToUInt16(record, addrStart + 3);
                                    area.Height = (Int32)XlsBitConverter.ToUInt16(record, addrStart + 5);
                                    area.X = (Int32)XlsBitConverter.ToUInt16(record, addrStart + 7);
                                    area.Width = (Int32)XlsBitConverter.ToUInt16(record, addrStart + 9);
                                    addrStart += 11;
                                    flag = true;
                                    break;

                                default:
                                    // Any other byte advances the position by one, so unrecognised
                                    // content is scanned byte by byte instead of by token length.
                                    addrStart++;
                                    flag = false;
                                    break;
                            }
                            // flag reflects only the token just handled, so exactly one rectangle
                            // is added per accepted token.
                            if (flag)
                            {
                                areaList.Add(area);
                            }
                        }
                    }
                }
            }
            // Callers get null, not an empty array, when nothing matched.
            if (areaList.Count == 0)
            {
                return null;
            }

            return areaList.ToArray();
        }
        #endregion


        #region GetNames

        /*---------------------------------------------------------------------*/
        /* Function : GetNameCount                                            */
        /*---------------------------------------------------------------------*/
        /*! \brief returns the number of defined names.
         *  \return GetNameCount
         *  \exception None.
         *  */

        internal int GetNameCount()
        {
            // Returns XLS_NULL_BOOK when no book or storage is loaded. Otherwise the count covers
            // every parsed name, whatever sheet it refers to.
            if (xlsBookData == null || xlsBookData.baseXlsStorage == null)
            {
                return (int)Constants.ReturnCode.XLS_NULL_BOOK;
            }
            return xlsBookData.nameInfo.nameAreas.Count;
        }


        /*---------------------------------------------------------------------*/
        /* Function : GetAreaAddress                                           */
        /*---------------------------------------------------------------------*/
        /*! \brief The cell address reference area is acquired.
         *  \return GetAreaAddress.
         *  \exception None.
         *  */

        internal Rectangle[] GetAreaAddress(string name)
        {
            // Works on the parsed name table instead of raw records and returns every area of the
            // matching names that lies on the current sheet. The result is an empty array when
            // none does.
            List<Rectangle> areas = new List<Rectangle>();

            // Here the two built-in names are recognised ignoring case, while an ordinary name
            // must equal nameArea.name exactly; GetNameArea above treats case the other way round.
            bool isPrintArea = string.Compare(name, "Print_Area", true) == 0;
            bool isTitles = string.Compare(name, "Print_Titles", true) == 0;

            for (int k = 0, num = xlsBookData.nameInfo.nameAreas.Count; k < num; k++)
            {
                NameArea nameArea = xlsBookData.nameInfo.nameAreas[k];
                if (isPrintArea)
                {
                    // record[15] holds the code (record[14] is the name's character flag). A record
                    // of 15 bytes or fewer is not excluded by this code check.
                    if (nameArea.recordLength > 15 && nameArea.record[15] != 0x06)
                    {
                        continue;
                    }
                }
                else if (isTitles)
                {
                    if (nameArea.recordLength > 15 && nameArea.record[15] != 0x07)
                    {
                        continue;
                    }
                }
                else if (string.Compare(name, nameArea.name, false) != 0)
                {
                    continue;
                }

                // A name can hold several areas, and each is tested on its own.
                for (int i = 0, areaCount = nameArea.oneAreaList.Count; i < areaCount; i++)
                {
                    OneArea nameOneArea = nameArea.oneAreaList[i];

                    // An area's sheetNo is passed to IndexToSheetNo. When that gives a negative
                    // result, the stored value is used directly as the sheet number.
                    int areaSheetNo = xlsBookData.nameInfo.IndexToSheetNo(nameOneArea.sheetNo);
                    if (areaSheetNo < 0)
                    {
                        areaSheetNo = nameOneArea.sheetNo;
                    }

                    // Areas of type 0x3c and 0x3d are left out even when they lie on the current
                    // sheet.
                    if (areaSheetNo == xlsBookData.currentSheetNo && nameOneArea.nameType != 0x3c && nameOneArea.nameType != 0x3d)
                    {
                        int x = (int)nameOneArea.sx;
                        int y = (int)nameOneArea.sy;
                        // Only type 0x3b carries an end corner; other types get -1 for both,
                        // matching GetNameArea's single-cell convention. An area from sx 1, sy 2
                        // to ex 3, ey 8 comes back as Rectangle(1, 2, 3, 8), with end positions in
                        // Width and Height.
                        int ex = (nameOneArea.nameType == 0x3b) ? nameOneArea.ex : -1;
                        int ey = (nameOneArea.nameType == 0x3b) ? nameOneArea.ey : -1;

                        Rectangle rect = new Rectangle(x, y, ex, ey);
                        areas.Add(rect);
                    }
                }
            }
            return areas.ToArray();
        }

        /*---------------------------------------------------------------------*/
        /* Function : SetAreaAddress                                               */
        /*---------------------------------------------------------------------*/
        /*! \brief The cell address reference area is changed.
         *  \return SetAreaAddress.
         *  \exception None.
         *  */

        internal int SetAreaAddress(String name, Rectangle oldArea, Rectangle newArea)
        {
            // Returns XLS_NULL_BOOK when no book is loaded. Every name equal to name
            // (case-sensitive) is updated, and a name not found is created from newArea.
            if (xlsBookData == null || xlsBookData.baseXlsStorage == null)
            {
                return (int)Constants.ReturnCode.XLS_NULL_BOOK;
            }
            bool isWrite = false;

            for (int k = 0, num = xlsBookData.nameInfo.nameAreas.Count; k < num; k++)
            {
                NameArea nameArea = xlsBookData.nameInfo.nameAreas[k];
                if (string.Compare(name, nameArea.name, false) == 0)
                {
                    isWrite = true;
                    // An oldArea of all -1 means there is no existing area to replace. SetOneArea
                    // then gets index -1 instead of a matched position, with the current sheet's
                    // extern index and newArea.
                    if (oldArea.X == -1 && oldArea.Y == -1 && oldArea.Width == -1 && oldArea.Height == -1)
                    {
                        nameArea.SetOneArea(-1, (short)xlsBookData.nameInfo.SheetNoToIndex(xlsBookData.currentSheetNo), (short)newArea.X, (short)newArea.Y, (short)newArea.Width, (short)newArea.Height);
                    }
                    else
                    {
                        // Otherwise every area on the current sheet whose four values equal
                        // oldArea is replaced, so duplicate matches are all rewritten.
                        // oldArea.Width and Height are compared with the stored end values ex and
                        // ey, not with sizes.
                        for (int i = 0, areaCount = nameArea.oneAreaList.Count; i < areaCount; i++)
                        {
                            OneArea nameOneArea = nameArea.oneAreaList[i];

                            int areaSheetNo = xlsBookData.nameInfo.IndexToSheetNo(nameOneArea.sheetNo);
                            if (areaSheetNo < 0)
                            {
                                areaSheetNo = nameOneArea.sheetNo;
                            }

                            if (areaSheetNo == xlsBookData.currentSheetNo && oldArea.X == nameOneArea.sx && oldArea.Y == nameOneArea.sy && oldArea.Width == nameOneArea.ex && oldArea.Height == nameOneArea.ey)
                            {
                                nameArea.SetOneArea(i, (short)xlsBookData.nameInfo.SheetNoToIndex(xlsBookData.currentSheetNo), (short)newArea.X, (short)newArea.Y, (short)newArea.Width, (short)newArea.Height);
                            }
                        }
                    }
                }
            }

            // Reached only when no name matched at all. SetName creates the name from newArea, and
            // nameInfo.Attach is then called with the book's name and nameXTI lists.
            if (!isWrite)
            {
                // Not defined name, but generated
                SetName(newArea.X, newArea.Y, newArea.Width, newArea.Height, 0, name, -1, -1, -1, -1);
                xlsBookData.nameInfo.Attach(xlsBookData.name, xlsBookData.nameXTI);
            }

            return (int)Constants.ReturnCode.XLSGLOBAL_SUCCESS;
        }

        /*---------------------------------------------------------------------*/
        /* Function : DeleteAreaAddress                                        */
        /*---------------------------------------------------------------------*/
        /*! \brief The cell address reference area is deleted.
         *  \return DeleteAreaAddress.
         *  \exception None.
         *  */
        internal int DeleteAreaAddress(String name, Rectangle rect)
        {
            if (xlsBookData == null || xlsBookData.baseXlsStorage == null)
            {
                return (int)Constants.ReturnCode.XLS_NULL_BOOK;
            }
            // Both loops run backward, so removing an entry leaves the indexes still to be visited
            // unchanged.
            for (int k = xlsBookData.nameInfo.nameAreas.Count - 1; k >= 0; k--)
            {
                NameArea nameArea = xlsBookData.nameInfo.nameAreas[k];
                if (string.Compare(name, nameArea.name, false) == 0)
                {
                    // areaCount is read before any removal. A name that started with one area is
                    // removed as a whole through DeleteArea(k); otherwise only the matching area
                    // goes through DeleteOneArea. Matching uses the same exact four-value test as
                    // SetAreaAddress, and the method returns success even when nothing matched.
                    int areaCount = nameArea.oneAreaList.Count;
                    for (int i = areaCount - 1; i >= 0; i--)
                    {
                        OneArea nameOneArea = nameArea.oneAreaList[i];

                        int areaSheetNo = xlsBookData.nameInfo.IndexToSheetNo(nameOneArea.sheetNo);
                        if (areaSheetNo < 0)
                        {
                            areaSheetNo = nameOneArea.sheetNo;
                        }

                        if (areaSheetNo == xlsBookData.currentSheetNo && rect.X == nameOneArea.sx && rect.Y == nameOneArea.sy && rect.Width == nameOneArea.ex && rect.Height == nameOneArea.ey)
                        {
                            if (areaCount == 1)
                            {
                                xlsBookData.nameInfo.DeleteArea(k);
                            }
                            else
                            {
                                nameArea.DeleteOneArea(i);
                            }
                        }
                    }
                }
            }
            return (int)Constants.ReturnCode.XLSGLOBAL_SUCCESS;
        }

        /*---------------------------------------------------------------------*/
        /* Function : DeleteName                                               */
        /*---------------------------------------------------------------------*/
        /*! \brief The cell address reference area is deleted.
         *  \return DeleteName.
         *  \exception None.
         *  */
        internal int DeleteName(int sheetNo, String name)
        {
            if (xlsBookData == null || xlsBookData.baseXlsStorage == null)
            {
                return (int)Constants.ReturnCode.XLS_NULL_BOOK;
            }

            // Runs backward so that DeleteArea(k) does not shift names not yet visited. Names are
            // compared case-sensitively.
            for (int k = xlsBookData.nameInfo.nameAreas.Count - 1; k >= 0; k--)
            {

                NameArea nameArea = xlsBookData.nameInfo.nameAreas[k];
                if (string.Compare(name, nameArea.name, false) == 0)
                {
                    NAME nameData = null;
                    // sheetNo sets the scope. -2 removes every name with this text, -1 only
                    // book-level ones (itab 0), and any other value only names whose 1-based itab
                    // equals sheetNo + 1; for example, sheetNo 2 removes a name with itab 3.
                    // Success is returned whether or not anything was removed.
                    switch (sheetNo)
                    {
                        case -2:
                            xlsBookData.nameInfo.DeleteArea(k);
                            break;

                        // The continue inside this case leaves the switch and moves straight on to
                        // the next name in the for loop.
                        case -1:
                            nameData = new NAME(nameArea.record);
                            if (nameData.itab != 0)
                            {
                                continue;
                            }
                            xlsBookData.nameInfo.DeleteArea(k);
                            break;

                        default:
                            nameData = new NAME(nameArea.record);
                            if (nameData.itab > 0 && sheetNo == nameData.itab - 1)
                            {
                                xlsBookData.nameInfo.DeleteArea(k);
                            }
                            break;
                    }
                }
            }
            return (int)Constants.ReturnCode.XLSGLOBAL_SUCCESS;
        }

        /*---------------------------------------------------------------------*/
        /* Function : GetNames                                                              */
        /*---------------------------------------------------------------------*/
        /*! \brief returns the reference range name of the sheet.
         *  \return GetNames.
         *  \exception None.
         *  */
        internal string[] GetAllNames()
        {
            // Lists each name that has at least one area on the current sheet, once, and shows the
            // two print built-ins under readable names.
            List<string> nameList = new List<string>();

            int num = 0;
            // A null nameAreas list yields an empty array instead of an exception.
            if (xlsBookData.nameInfo.nameAreas != null)
            {
                num = xlsBookData.nameInfo.nameAreas.Count;
            }

            // One NAME object is reused and refilled by SetBytes for each record.
            NAME name = new NAME();
            for (int k = 0; k < num; k++)
            {
                NameArea nameArea = xlsBookData.nameInfo.nameAreas[k];
                String nameStr = nameArea.name;
                name.SetBytes(nameArea.record);
                // A one-character name whose first rgch byte is 0 and whose next byte is 13 or
                // less is treated as a built-in code. With grbit bit 0 set it is skipped, codes 6
                // and 7 are shown as Print_Area and Print_Titles, and other codes keep
                // nameArea.name.
                if (name.cch == 1 && name.rgch[0] == 0 && name.rgch[1] <= 13)
                {
                    if ((name.grbit & 0x01) == 1)
                    {
                        continue;
                    }
                    if (name.rgch[1] == 6)
                    {
                        nameStr = "Print_Area";
                    }
                    if (name.rgch[1] == 7)
                    {
                        nameStr = "Print_Titles";
                    }

                }

                // The break stops after the first area on the current sheet, so a name with
                // several such areas is listed only once.
                for (int i = 0, areaCount = nameArea.oneAreaList.Count; i < areaCount; i++)
                {
                    OneArea nameOneArea = nameArea.oneAreaList[i];
                    int areaSheetNo = xlsBookData.nameInfo.IndexToSheetNo(nameOneArea.sheetNo);
                    if (areaSheetNo < 0)
                    {
                        areaSheetNo = nameOneArea.sheetNo;
                    }

                    if (areaSheetNo == xlsBookData.currentSheetNo)
                    {
                        nameList.Add(nameStr);
                        break;
                    }
                }
            }
            return nameList.ToArray();
        }
        #endregion


        #region SetAttr

        /*---------------------------------------------------------------------*/
        /* Function : SetAttr                                                  */
        /*---------------------------------------------------------------------*/
        /*! \brief A cell is changed into the specified form.
         *  \return SetAttr.
         *  \exception None.
         *  */

        internal int SetAttr(int x, int y, int xfno)
        {
            if (xlsBookData == null || xlsBookData.baseXlsStorage == null)
            {
                return (int)Constants.ReturnCode.XLS_NULL_BOOK;
            }
            // A negative xfno selects the format by its absolute value and passes onlyLeft false
            // to SetXf. For example, -20 applies format 20 with onlyLeft false.
            bool onlyLeft = true;

            if (xfno < 0)
            {
                xfno = -xfno;
                onlyLeft = false;
            }

            // GetXfPtr turns the format number into the CELLATTR that SetXf applies. The method
            // reports success regardless of SetXf's result.
            CELLATTR cellAttr = xlsBookData.GetXfPtr(xfno);
            this.SetXf(x, y, cellAttr, onlyLeft);

            return (int)Constants.ReturnCode.XLSGLOBAL_SUCCESS;
        }

        /*---------------------------------------------------------------------*/
        /* Function : SetAttr                                                  */
        /*---------------------------------------------------------------------*/
        /*! \brief A cell is changed into the specified form.
         *  \return SetAttr.
         *  \exception None.
         *  */

        internal int SetAttr(int sx, int sy, int ex, int ey, int xfno)
        {
            if (xlsBookData == null || xlsBookData.baseXlsStorage == null)
            {
                return (int)Constants.ReturnCode.XLS_NULL_BOOK;
            }
            bool onlyLeft = true;

            if (xfno < 0)
            {
                xfno = -xfno;
                onlyLeft = false;
            }

            // This is the range form of the call above: the four corners go to SetXfExt, with the
            // same negative-number rule, and the result again does not depend on SetXfExt's
            // return.
            CELLATTR cellAttr = xlsBookData.GetXfPtr(xfno);
            SetXfExt(sx, sy, ex, ey, cellAttr, onlyLeft);

            return (int)Constants.ReturnCode.XLSGLOBAL_SUCCESS;
        }



        /*---------------------------------------------------------------------*/
        /* Function : SetAttr                                                  */
        /*---------------------------------------------------------------------*/
        /*! \brief The contents of a cell are changed.
         *  \return SetAttr.
         *  \exception None.
         *  */

        internal int SetAttr(int x, int y, CELLATTR cellAttr)
        {
            if (xlsBookData == null || xlsBookData.baseXlsStorage == null)
            {
                return (int)Constants.ReturnCode.XLS_NULL_BOOK;
            }

            // The CELLATTR forms always pass onlyLeft true and return SetXf's own result.
            return SetXf(x, y, cellAttr, true);
        }

        /*---------------------------------------------------------------------*/
        /* Function : SetAttr                                                  */
        /*---------------------------------------------------------------------*/
        /*! \brief The contents of a cell are changed.
         *  \return SetAttr.
         *  \exception None.
         *  */

        internal int SetAttr(int sx, int sy, int ex, int ey, CELLATTR cellAttr)
        {
            if (xlsBookData == null || xlsBookData.baseXlsStorage == null)
            {
                return (int)Constants.ReturnCode.XLS_NULL_BOOK;
            }

            // Same as the single-cell CELLATTR form, but SetXfExt's result is returned for the
            // range.
            return SetXfExt(sx, sy, ex, ey, cellAttr, true);
        }


        /*---------------------------------------------------------------------*/
        /* Function : SetAttr                                                  */
        /*---------------------------------------------------------------------*/
        /*! \brief The contents of a cell are changed.
         *  \return SetAttr.
         *  \exception None.
         *  */

        internal int SetAttr(String varName, int x, int y, int xfno)
        {
            if (xlsBookData == null || xlsBookData.baseXlsStorage == null)
            {
                return (int)Constants.ReturnCode.XLS_NULL_BOOK;
            }

            // The -1 starting values are overwritten by GetVarNameInfo when it succeeds.
            Int32 sx = -1;
            Int32 sy = -1;
            Int32 ex = -1;
            Int32 ey = -1;
            Int32 ret;
            // If the variable is not found, the lookup's own code is returned and isOverlay is
            // left unchanged.
            if ((ret = GetVarNameInfo(varName, ref sx, ref sy, ref ex, ref ey)) != (Int32)Constants.ReturnCode.XLSGLOBAL_SUCCESS)
            {
                return ret;
            }

            // Each found occurrence gets the format at its position shifted by x and y; an
            // occurrence at (4, 10) with x 1 and y 0 formats cell (5, 10). The loop stops at the
            // first failing write or when GetVarNameInfo stops succeeding.
            do
            {
                if ((ret = SetAttr(sx + x, sy + y, xfno)) != (Int32)Constants.ReturnCode.XLSGLOBAL_SUCCESS)
                {
                    return ret;
                }
            } while (GetVarNameInfo(varName, ref sx, ref sy, ref ex, ref ey) == (Int32)Constants.ReturnCode.XLSGLOBAL_SUCCESS);
            // isOverlay is set only after every occurrence was written without error.
            xlsBookData.isOverlay = true;
            return (int)Constants.ReturnCode.XLSGLOBAL_SUCCESS;
        }

        /*---------------------------------------------------------------------*/
        /* Function : SetAttr                                                  */
        /*---------------------------------------------------------------------*/
        /*! \brief The contents of a cell are changed.
         *  \return SetAttr.
         *  \exception None.
         *  */
        internal int SetAttr(String varName, int sx, int sy, int ex, int ey, int xfno)
        {
            if (xlsBookData == null || xlsBookData.baseXlsStorage == null)
            {
                return (int)Constants.ReturnCode.XLS_NULL_BOOK;
            }

            Int32 px1 = -1;
            Int32 py1 = -1;
            Int32 px2 = -1;
            Int32 py2 = -1;
            Int32 ret;
            // The range is placed relative to the occurrence's start px1, py1, and both corners
            // are added to it. With px1 4, py1 10 and offsets sx 0, sy 1, ex 2, ey 1, the range
            // runs from (4, 11) to (6, 11).
            if ((ret = GetVarNameInfo(varName, ref px1, ref py1, ref px2, ref py2)) != (Int32)Constants.ReturnCode.XLSGLOBAL_SUCCESS)
            {
                return ret;
            }

            do
            {
                if ((ret = SetAttr(px1 + sx, py1 + sy, px1 + ex, py1 + ey, xfno)) != (Int32)Constants.ReturnCode.XLSGLOBAL_SUCCESS)
                {
                    return ret;
                }
            } while (GetVarNameInfo(varName, ref px1, ref py1, ref px2, ref py2) == (Int32)Constants.ReturnCode.XLSGLOBAL_SUCCESS);
            xlsBookData.isOverlay = true;
            return (int)Constants.ReturnCode.XLSGLOBAL_SUCCESS;
        }

        /*---------------------------------------------------------------------*/
        /* Function : SetAttr                                                  */
        /*---------------------------------------------------------------------*/
        /*! \brief The contents of a cell are changed.
         *  \return SetAttr.
         *  \exception None.
         *  */

        internal int SetAttr(String varName, int x, int y, CELLATTR cellAttr)
        {
            if (xlsBookData == null || xlsBookData.baseXlsStorage == null)
            {
                return (int)Constants.ReturnCode.XLS_NULL_BOOK;
            }

            Int32 sx = -1;
            Int32 sy = -1;
            Int32 ex = -1;
            Int32 ey = -1;
            Int32 ret;
            // Same occurrence loop as the numbered-format version, applying the given CELLATTR
            // through SetAttr(x, y, cellAttr) with onlyLeft true.
            if ((ret = GetVarNameInfo(varName, ref sx, ref sy, ref ex, ref ey)) != (Int32)Constants.ReturnCode.XLSGLOBAL_SUCCESS)
            {
                return ret;
            }

            do
            {
                if ((ret = SetAttr(sx + x, sy + y, cellAttr)) != (Int32)Constants.ReturnCode.XLSGLOBAL_SUCCESS)
                {
                    return ret;
                }
            } while (GetVarNameInfo(varName, ref sx, ref sy, ref ex, ref ey) == (Int32)Constants.ReturnCode.XLSGLOBAL_SUCCESS);
            xlsBookData.isOverlay = true;
            return (int)Constants.ReturnCode.XLSGLOBAL_SUCCESS;
        }

        /*---------------------------------------------------------------------*/
        /* Function : SetAttr                                                  */
        /*---------------------------------------------------------------------*/
        /*! \brief The contents of a cell are changed.
         *  \return SetAttr.
         *  \exception None.
         *  */
        internal int SetAttr(String varName, int sx, int sy, int ex, int ey, CELLATTR cellAttr)
        {
            if (xlsBookData == null || xlsBookData.baseXlsStorage == null)
            {
                return (int)Constants.ReturnCode.XLS_NULL_BOOK;
            }

            Int32 px1 = -1;
            Int32 py1 = -1;
            Int32 px2 = -1;
            Int32 py2 = -1;
            Int32 ret;
            // Same relative-range loop as the numbered-format version, with both corners offset
            // from the occurrence's start and the CELLATTR applied through SetXfExt.
            if ((ret = GetVarNameInfo(varName, ref px1, ref py1, ref px2, ref py2)) != (Int32)Constants.ReturnCode.XLSGLOBAL_SUCCESS)
            {
                return ret;
            }

            do
            {
                if ((ret = SetAttr(px1 + sx, py1 + sy, px1 + ex, py1 + ey, cellAttr)) != (Int32)Constants.ReturnCode.XLSGLOBAL_SUCCESS)
                {
                    return ret;
                }
            } while (GetVarNameInfo(varName, ref px1, ref py1, ref px2, ref py2) == (Int32)Constants.ReturnCode.XLSGLOBAL_SUCCESS);
            xlsBookData.isOverlay = true;
            return (int)Constants.ReturnCode.XLSGLOBAL_SUCCESS;
        }

        #endregion

        #region GetAttr

        /*---------------------------------------------------------------------*/
        /* Function : GetAttr                                                  */
        /*---------------------------------------------------------------------*/
        /*! \brief The cell gets a form.
         *  \return GetAttr.
         *  \exception None.
         *  */

        internal CELLATTR GetAttr(int xfno)
        {
            // Returns null when no book is loaded. In write mode formats come from a cache; in
            // read mode the stream is read again on every call.
            if (xlsBookData == null || xlsBookData.baseXlsStorage == null)
            {
                return null;
            }

            Int32 pos = 0;
            Int32 cellNo = 0;
            bool isFind = false;

            // A negative number falls back to format 0x0f, the same default the cell writers use.
            if (xfno < 0)
            {
                xfno = 0x0f;
            }
            Int16 recType = -1;
            Int16 recLen = -1;

            if (xlsBookData.isReadMode == false)
            {
                // The cache is filled from every record in the xf list the first time it is found
                // empty, and later calls index it directly. A number at or past the cache size
                // gives null.
                if (xlsBookData.cellAttrs.Count == 0)
                {
                    XlsList list = xlsBookData.xf;
                    Byte[] record = null;
                    list.Top();
                    while (list.Read(ref recType, ref recLen, ref record) == 0)
                    {
                        xlsBookData.cellAttrs.Add(SetXfToAttr(record));
                    }
                }
                if (xfno < xlsBookData.cellAttrs.Count)
                {
                    return xlsBookData.cellAttrs[xfno];
                }
                else
                {
                    return null;
                }
            }
            // Read mode rewinds the stream to position 0 on every call and counts XF records until
            // the wanted one.
            XlsStorage storage = xlsBookData.baseXlsStorage;
            storage.Seek(0, 0);

            // Only a full 4-byte header continues the scan, and a body shorter than recLen also
            // ends it, giving null.
            while (storage.ReadHeader(ref recType, ref recLen) == 4)
            {
                if (storage.ReadStream(xlsBookData.buffer, recLen) != recLen)
                {
                    break;
                }

                // When decryption is active, each body is decrypted using its stream offset. The
                // body was just read, so that offset is the current position minus recLen.
                if (storage.crypt.IsDecryptDone())
                {
                    storage.crypt.BiffRecDecrypt((uint)(storage.Seek(0, 1) - recLen), (ushort)recType, (ushort)recLen, xlsBookData.buffer);
                }

                if (recType != (Int16)FileFormat.RecName.XF)
                {
                    pos += recLen + 4;
                }
                // STYLE or EOF ends the search. A number beyond the XF records read before either
                // of them therefore gives null.
                if (recType == (Int16)FileFormat.RecName.STYLE || recType == (Int16)FileFormat.RecName.EOF)
                {
                    isFind = false;
                    break;
                }
                else if (recType == (Int16)FileFormat.RecName.XF)
                {
                    // cellNo counts XF records only, so xfno 0 is the first XF record in the
                    // stream.
                    if (cellNo == xfno)
                    {
                        isFind = true;
                        return SetXfToAttr(xlsBookData.buffer);
                    }
                    cellNo++;
                }
            }
            return null;
        }
        #endregion

        #region WriteString

        /*---------------------------------------------------------------------*/
        /* Function : WriteString                                              */
        /*---------------------------------------------------------------------*/
        /*! \brief Processing of character strings is written.
         *  \return WriteString.
         *  \exception None.
         *  */

        internal int WriteString(int x, int y, String s)
        {
            // Uses format 0x0f when no format is given.
            return this.WriteString(x, y, s, 0x0f);
        }

        /*---------------------------------------------------------------------*/
        /* Function : WriteString                                              */
        /*---------------------------------------------------------------------*/
        /*! \brief Processing of character strings is written.
         *  \return WriteString.
         *  \exception None.
         *  */

        internal int WriteString(int x, int y, String s, int xfno)
        {
            if (xlsBookData == null || xlsBookData.baseXlsStorage == null)
            {
                return (int)Constants.ReturnCode.XLS_NULL_BOOK;
            }
            // Rows are 0-based and limited to 0 to 65535. Row 65536 or higher returns -32 before
            // anything is written.
            if (y >= 65536)
            {
                return -32;
            }

            // Text containing a line feed first gets a freshly initialised format with only wrap
            // switched on, applied through SetXf before the text record is written.
            if ((s != null) && (s.Contains("\n")))
            {

                CELLATTR cellAttr = new CELLATTR();
                cellAttr.Initialize();
                cellAttr.fWrap = 1;
                SetXf(x, y, cellAttr, true);
            }

            int writeOption = 1;

            // A null string writes a BLANK with the absolute format number. This check runs before
            // the negative-number handling, so a blank always uses write option 1.
            if (s == null)
            {
                // Blank cell
                BLANK data = new BLANK((UInt16)y, (UInt16)x, (Int16)(xfno < 0 ? -xfno : xfno));
                return this.RecordWrite(x, y, (int)FileFormat.RecName.BLANK, 6, data.GetBytes(), 1);
            }

            if (xfno < 0)
            {
                xfno = -xfno;
                writeOption = 0;
            }

            // Once a varName write has set isOverlay, a keyword string is not stored as text and
            // the cell becomes a BLANK instead. The BLANK keeps the cell's existing format when
            // the caller gave the default 0x0f, and it is appended straight to the sorted data
            // without going through RecordWrite.
            if (xlsBookData.isOverlay && XlsVarName.IsKeyword(s))
            {
                Int32 pos = -1;
                Byte[] record = this.GetXfAddr(x, y, ref pos);
                // GetXfAddr returns the cell's current record and puts the offset of its format
                // number in pos. When no record exists, the given xfno is kept.
                if (record != null && xfno == 0x0f)
                {
                    xfno = XlsBitConverter.ToInt16(record, pos);
                }
                BLANK blankData = new BLANK((UInt16)y, (UInt16)x, (Int16)xfno);
                return this.data.SortedAppend((Int16)FileFormat.RecName.BLANK, 6, blankData.GetBytes(), (UInt16)y, (Int16)x, (Int16)x, 0, 0);
            }
            // Only one leading apostrophe is dropped, so "'0123" is stored as "0123", while "''x"
            // keeps its second apostrophe.
            if (s.Length > 0 && s[0] == '\'')
            {
                s = s.Substring(1);
            }
            // The text goes into the shared string table first; stringNo then gives the index that
            // the 10-byte LABELSST record refers to.
            xlsBookData.baseXlsStorage.sharedString.WriteString(s);
            LABELSST labelSst = new LABELSST((UInt16)y, (UInt16)x, (Int16)xfno, xlsBookData.baseXlsStorage.sharedString.stringNo);
            return RecordWrite(x, y, (int)FileFormat.RecName.LABELSST, 10, labelSst.GetBytes(), writeOption);
        }

        /*---------------------------------------------------------------------*/
        /* Function : WriteString                                              */
        /*---------------------------------------------------------------------*/
        /*! \brief Processing of character strings is written.
         *  \return WriteString.
         *  \exception None.
         *  */

        internal int WriteString(String varName, int x, int y, String s)
        {
            if (xlsBookData == null || xlsBookData.baseXlsStorage == null)
            {
                return (int)Constants.ReturnCode.XLS_NULL_BOOK;
            }
            Int32 sx = -1;
            Int32 sy = -1;
            Int32 ex = -1;
            Int32 ey = -1;
            Int32 ret;
            // The occurrence loop writes with the default format through the four-argument
            // WriteString.
            if ((ret = GetVarNameInfo(varName, ref sx, ref sy, ref ex, ref ey)) != (Int32)Constants.ReturnCode.XLSGLOBAL_SUCCESS)
            {
                return ret;
            }

            do
            {
                if ((ret = WriteString(sx + x, sy + y, s)) != (Int32)Constants.ReturnCode.XLSGLOBAL_SUCCESS)
                {
                    // Because the processing suspended

                    return ret;
                }
            } while (GetVarNameInfo(varName, ref sx, ref sy, ref ex, ref ey) == (Int32)Constants.ReturnCode.XLSGLOBAL_SUCCESS);
            // isOverlay is set after the last occurrence, so later keyword strings on this book
            // are written as blanks.
            xlsBookData.isOverlay = true;
            return (int)Constants.ReturnCode.XLSGLOBAL_SUCCESS;
        }

        /*---------------------------------------------------------------------*/
        /* Function : WriteString                                              */
        /*---------------------------------------------------------------------*/
        /*! \brief Processing of character strings is written.
         *  \return WriteString.
         *  \exception None.
         *  */

        internal int WriteString(String varName, int x, int y, String s, int xfno)
        {
            if (xlsBookData == null || xlsBookData.baseXlsStorage == null)
            {
                return (int)Constants.ReturnCode.XLS_NULL_BOOK;
            }
            Int32 sx = -1;
            Int32 sy = -1;
            Int32 ex = -1;
            Int32 ey = -1;
            Int32 ret;
            // Same occurrence loop as above, passing xfno on so its sign still selects the write
            // option for each cell.
            if ((ret = GetVarNameInfo(varName, ref sx, ref sy, ref ex, ref ey)) != (Int32)Constants.ReturnCode.XLSGLOBAL_SUCCESS)
            {
                return ret;
            }

            do
            {
                if ((ret = WriteString(sx + x, sy + y, s, xfno)) != (Int32)Constants.ReturnCode.XLSGLOBAL_SUCCESS)
                {
                    // Because the processing suspended

                    return ret;
                }
            } while (GetVarNameInfo(varName, ref sx, ref sy, ref ex, ref ey) == (Int32)Constants.ReturnCode.XLSGLOBAL_SUCCESS);
            xlsBookData.isOverlay = true;
            return (int)Constants.ReturnCode.XLSGLOBAL_SUCCESS;
        }
        #endregion

        #region WriteNumber
        /*---------------------------------------------------------------------*/
        /* Function : WriteNumber                                              */
        /*---------------------------------------------------------------------*/
        /*! \brief Integer processing is written.
         *  \return WriteNumber.
         *  \exception None.
         *  */

        internal int WriteNumber(int x, int y, int num)
        {
            // Uses format 0x0f when no format is given.
            return WriteNumber(x, y, num, 0x0f);
        }

        /*---------------------------------------------------------------------*/
        /* Function : WriteNumber                                              */
        /*---------------------------------------------------------------------*/
        /*! \brief Integer processing is written.
         *  \return WriteNumber.
         *  \exception None.
         *  */

        internal int WriteNumber(Int32 x, Int32 y, Int32 num, Int32 xfno)
        {
            if (xlsBookData == null || xlsBookData.baseXlsStorage == null)
            {
                return (int)Constants.ReturnCode.XLS_NULL_BOOK;
            }
            // Rows of 65536 and above are refused with -32, as in WriteString.
            if (y >= 65536)
            {
                return -32;
            }

            int writeOption = 1;

            if (xfno < 0)
            {
                xfno = -xfno;
                writeOption = 0;
            }

            // An RK value holds a 30-bit signed integer, from -0x20000000 to 0x1fffffff. Anything
            // outside that range is written as a NUMBER through WriteDouble.
            if (num > 0x1fffffff || num < -0x20000000)
            {
                return WriteDouble(x, y, num, xfno);
            }
            else
            {
                // The integer is shifted left two bits; bit 1 (0x02) marks it as an integer, and
                // bit 0 stays clear so it is not divided by 100. For example, num 5 becomes 5 << 2
                // | 2 = 22 (0x16).
                RK data = new RK((UInt16)y, (UInt16)x, (Int16)xfno, (num << 2) | 0x02);
                return RecordWrite(x, y, (int)FileFormat.RecName.RK, 10, data.GetBytes(), writeOption);
            }
        }


        /*---------------------------------------------------------------------*/
        /* Function : WriteNumber                                              */
        /*---------------------------------------------------------------------*/
        /*! \brief Integer processing is written.
         *  \return WriteNumber.
         *  \exception None.
         *  */

        internal int WriteNumber(String varName, Int32 x, Int32 y, Int32 num)
        {
            if (xlsBookData == null || xlsBookData.baseXlsStorage == null)
            {
                return (int)Constants.ReturnCode.XLS_NULL_BOOK;
            }
            Int32 sx = -1;
            Int32 sy = -1;
            Int32 ex = -1;
            Int32 ey = -1;
            Int32 ret;
            // Each occurrence gets the integer at its position plus x and y, using the default
            // format.
            if ((ret = GetVarNameInfo(varName, ref sx, ref sy, ref ex, ref ey)) != (Int32)Constants.ReturnCode.XLSGLOBAL_SUCCESS)
            {
                return ret;
            }

            do
            {
                if ((ret = WriteNumber(sx + x, sy + y, num)) != (Int32)Constants.ReturnCode.XLSGLOBAL_SUCCESS)
                {
                    return ret;
                }
            } while (GetVarNameInfo(varName, ref sx, ref sy, ref ex, ref ey) == (Int32)Constants.ReturnCode.XLSGLOBAL_SUCCESS);

            xlsBookData.isOverlay = true;
            return (int)Constants.ReturnCode.XLSGLOBAL_SUCCESS;
        }

        /*---------------------------------------------------------------------*/
        /* Function : WriteNumber                                              */
        /*---------------------------------------------------------------------*/
        /*! \brief Integer processing is written.
         *  \return WriteNumber.
         *  \exception None.
         *  */

        internal int WriteNumber(String varName, int x, int y, int num, int xfno)
        {
            if (xlsBookData == null || xlsBookData.baseXlsStorage == null)
            {
                return (int)Constants.ReturnCode.XLS_NULL_BOOK;
            }
            Int32 sx = -1;
            Int32 sy = -1;
            Int32 ex = -1;
            Int32 ey = -1;
            Int32 ret;
            // Same loop as above, passing xfno through so RK or NUMBER and the write option are
            // chosen per cell.
            if ((ret = GetVarNameInfo(varName, ref sx, ref sy, ref ex, ref ey)) != (Int32)Constants.ReturnCode.XLSGLOBAL_SUCCESS)
            {
                return ret;
            }

            do
            {
                if ((ret = WriteNumber(sx + x, sy + y, num, xfno)) != (Int32)Constants.ReturnCode.XLSGLOBAL_SUCCESS)
                {
                    return ret;
                }
            } while (GetVarNameInfo(varName, ref sx, ref sy, ref ex, ref ey) == (Int32)Constants.ReturnCode.XLSGLOBAL_SUCCESS);

            xlsBookData.isOverlay = true;
            return (int)Constants.ReturnCode.XLSGLOBAL_SUCCESS;
        }




        /*---------------------------------------------------------------------*/
        /* Function : WriteDouble                                              */
        /*---------------------------------------------------------------------*/
        /*! \brief Real number processing is written.
         *  \return WriteDouble.
         *  \exception None.
         *  */

        internal int WriteDouble(int x, int y, double num)
        {
            // Uses format 0x0f when no format is given.
            return this.WriteDouble(x, y, num, 0x0f);
        }

        /*---------------------------------------------------------------------*/
        /* Function : WriteDouble                                              */
        /*---------------------------------------------------------------------*/
        /*! \brief Real number processing is written.
         *  \return WriteDouble.
         *  \exception None.
         *  */

        internal int WriteDouble(int x, int y, double num, int xfno)
        {
            if (xlsBookData == null || xlsBookData.baseXlsStorage == null)
            {
                return (int)Constants.ReturnCode.XLS_NULL_BOOK;
            }
            if (y >= 65536)
            {
                return -32;
            }

            int writeOption = 1;

            // -0.0 compares equal to 0, so this assignment replaces negative zero with positive
            // zero before encoding.
            if (num == 0)
            {
                num = 0;
            }

            if (xfno < 0)
            {
                xfno = -xfno;
                writeOption = 0;
            }
            // The NUMBER body is row, column and format (6 bytes) plus the 8-byte double, 14 bytes
            // in all.
            NUMBER data = new NUMBER((UInt16)y, (UInt16)x, (Int16)xfno, num);
            return RecordWrite(x, y, (int)FileFormat.RecName.NUMBER, 14, data.GetBytes(), writeOption);
        }

        /*---------------------------------------------------------------------*/
        /* Function : WriteDouble                                              */
        /*---------------------------------------------------------------------*/
        /*! \brief Real number processing is written.
         *  \return WriteDouble.
         *  \exception None.
         *  */

        internal int WriteDouble(String varName, int x, int y, double num)
        {
            if (xlsBookData == null || xlsBookData.baseXlsStorage == null)
            {
                return (int)Constants.ReturnCode.XLS_NULL_BOOK;
            }
            Int32 sx = -1;
            Int32 sy = -1;
            Int32 ex = -1;
            Int32 ey = -1;
            Int32 ret;
            // Each occurrence gets the double at its position plus x and y, using the default
            // format.
            if ((ret = GetVarNameInfo(varName, ref sx, ref sy, ref ex, ref ey)) != (Int32)Constants.ReturnCode.XLSGLOBAL_SUCCESS)
            {
                return ret;
            }

            do
            {
                if ((ret = WriteDouble(sx + x, sy + y, num)) != (Int32)Constants.ReturnCode.XLSGLOBAL_SUCCESS)
                {
                    return ret;
                }
            } while (GetVarNameInfo(varName, ref sx, ref sy, ref ex, ref ey) == (Int32)Constants.ReturnCode.XLSGLOBAL_SUCCESS);
            xlsBookData.isOverlay = true;
            return (int)Constants.ReturnCode.XLSGLOBAL_SUCCESS;
        }

        /*---------------------------------------------------------------------*/
        /* Function : WriteDouble                                              */
        /*---------------------------------------------------------------------*/
        /*! \brief Real number processing is written.
         *  \return WriteDouble.
         *  \exception None.
         *  */

        internal int WriteDouble(String varName, int x, int y, double num, int xfno)
        {
            if (xlsBookData == null || xlsBookData.baseXlsStorage == null)
            {
                return (int)Constants.ReturnCode.XLS_NULL_BOOK;
            }
            Int32 sx = -1;
            Int32 sy = -1;
            Int32 ex = -1;
            Int32 ey = -1;
            Int32 ret;
            // Same loop, passing xfno through to every cell.
            if ((ret = GetVarNameInfo(varName, ref sx, ref sy, ref ex, ref ey)) != (Int32)Constants.ReturnCode.XLSGLOBAL_SUCCESS)
            {
                return ret;
            }

            do
            {
                if ((ret = WriteDouble(sx + x, sy + y, num, xfno)) != (Int32)Constants.ReturnCode.XLSGLOBAL_SUCCESS)
                {
                    // Because the processing suspended

                    return ret;
                }
            } while (GetVarNameInfo(varName, ref sx, ref sy, ref ex, ref ey) == (Int32)Constants.ReturnCode.XLSGLOBAL_SUCCESS);

            xlsBookData.isOverlay = true;
            return (int)Constants.ReturnCode.XLSGLOBAL_SUCCESS;
        }
        #endregion

        #region WriteFormula

        /*---------------------------------------------------------------------*/
        /* Function : WriteFormula                                             */
        /*---------------------------------------------------------------------*/
        /*! \brief Equation processing is written.
 *  \return WriteFormula.
 *  \exception None.
 *  */

        internal int WriteFormula(int x, int y, String s)
        {
            // Uses format 0x0f and no cached answer.
            return WriteFormula(x, y, s, 0x0f, null);
        }

        /*---------------------------------------------------------------------*/
        /* Function : WriteFormula                                             */
        /*---------------------------------------------------------------------*/
        /*! \brief Equation processing is written.
         *  \return WriteFormula.
         *  \exception None.
         *  */

        internal int WriteFormula(int x, int y, String s, int xfno)
        {
            // Same as the call above, but with a caller-supplied format and still no cached
            // answer.
            return WriteFormula(x, y, s, xfno, null);
        }

        /*---------------------------------------------------------------------*/
        /* Function : WriteFormula                                             */
        /*---------------------------------------------------------------------*/
        /*! \brief Equation processing is written.
         *  \return WriteFormula.
         *  \exception None.
         *  */
        internal int WriteFormula(int x, int y, String s, int xfno, FormulaAnswer formulaAnswer)
        {

            if (xlsBookData == null || xlsBookData.baseXlsStorage == null)
            {
                return (int)Constants.ReturnCode.XLS_NULL_BOOK;
            }
            if (y >= 65536)
            {
                return -32;
            }
            // A negative xfno is negated and selects write option 0, as in the other writers.
            int writeOption = 1;

            if (xfno < 0)
            {
                xfno = -xfno;
                writeOption = 0;
            }
            int i;
            // This limit bounds the shared buffer, which holds the parsed tokens and, for a text
            // answer, the STRING record that follows the FORMULA body.
            const int MAXFORMULASIZE = 0x2020;

            // The parser may add extern-sheet entries, so sheet and links get room for every sheet
            // plus the existing entries. refSheetLen comes back holding the new entry count.
            int refSheetLen = xlsBookData.nameXTI.dataCount;
            int[] sheet = new int[(xlsBookData.maxSheet + 1 + refSheetLen)];
            int[] links = new int[(xlsBookData.maxSheet + 1 + refSheetLen)];
            string[] sheetName = null;
            // Sheet names are decoded when reference sheets are set (RefSheet), because a sheet
            // reference must name a sheet of the book that is also a reference sheet. grbit 1
            // marks UTF-16 names; any other value decodes as Latin-1.
            if (refSheets != null)
            {
                sheetName = new string[xlsBookData.maxSheet];

                for (i = 0; i < xlsBookData.maxSheet; i++)
                {
                    if (xlsBookData.xlsSheetData[i].sheetName.grbit == 1)
                    {
                        sheetName[i] = Encoding.Unicode.GetString(xlsBookData.xlsSheetData[i].sheetName.rgb);
                    }
                    else
                    {
                        sheetName[i] = XlsShared.Latin1.GetString(xlsBookData.xlsSheetData[i].sheetName.rgb);
                    }
                }
            }


            ParseFormula conv = new ParseFormula();
            // Tokens are built at buffer offset 22, leaving the first 22 bytes for the fixed
            // FORMULA fields, so the finished record can later be assembled in the same buffer.
            // count is the number of bytes written, and a parser result of -1 becomes -100.
            int count = conv.StringToFormula(s, xlsBookData.buffer, 22, MAXFORMULASIZE, refSheets, sheetName, ref sheet, ref links, ref refSheetLen, xlsBookData.nameXTI, refSheetTable);
            if (count == -1)
            {
                return -100;
            }

            // Entries the parser added beyond the existing count are appended as EXTERNSHEET
            // records built from sheet[i] and links[i], so the new indexes used by the tokens
            // exist in nameXTI.
            if (xlsBookData.nameXTI.dataCount < refSheetLen)
            {
                for (i = xlsBookData.nameXTI.dataCount; i < refSheetLen; i++)
                {
                    XTI xti = new XTI(0, (UInt16)sheet[i], (UInt16)links[i]);
                    xlsBookData.nameXTI.Append((Int16)FileFormat.RecName.EXTERNSHEET, 6, xti.GetBytes());
                }
            }

            // These fixed fields fill the 22 bytes that precede rgce in the record body.
            FORMULA data = new FORMULA();
            data.rw = (UInt16)y;
            data.col = (UInt16)x;
            data.ixfe = (Int16)xfno;
            data.num = 0;
            data.grbit = 0x03;
            data.chn = 0;
            data.cce = (Int16)conv.formulaSize;
            // rgce also takes the array constant values that follow the tokens; cce counts the
            // tokens alone.
            data.rgce = new Byte[count];
            Array.Copy(xlsBookData.buffer, 22, data.rgce, 0, count);

            // count now covers the whole FORMULA body, the 22 fixed bytes plus the tokens and
            // their array constant values. A STRING record for a cached text answer is placed in
            // the buffer starting at this offset.
            count += 22;
            // With no cached answer, the record is written from data.GetBytes() with num 0 and
            // grbit 0x03.
            if (formulaAnswer == null)
            {
                return RecordWrite(x, y, (int)FileFormat.RecName.FORMULA, count, data.GetBytes(), writeOption);
            }

            // With an answer, grbit is cleared and num starts as eight bytes whose last two are
            // 0xFF. In the BIFF8 format those bytes mark a non-numeric result, with its kind in
            // byte 0 and its value in byte 2.
            data.grbit = 0;
            Byte[] number = new Byte[8];
            number[6] = 0xff;
            number[7] = 0xff;

            data.num = BitConverter.ToDouble(number, 0);

            int len = 0;
            // Type 0 stores the number directly, and types 1 and 2 write the kind byte and the low
            // byte of num. For example, type 1 with num 1 gives bytes 01 00 01 00 00 00 FF FF.
            // Type 3 leaves byte 0 at 0 and adds a STRING record.
            switch (formulaAnswer.type)
            {
                case 0:
                    data.num = formulaAnswer.num;
                    break;

                case 1:
                    number[0] = 0x01;
                    number[2] = (Byte)formulaAnswer.num;
                    data.num = BitConverter.ToDouble(number, 0);
                    break;

                case 2:
                    number[0] = 0x02;
                    number[2] = (Byte)formulaAnswer.num;
                    data.num = BitConverter.ToDouble(number, 0);
                    break;

                case 3:
                    // formulaAnswer.len must lie between 0 and the string's length; otherwise
                    // XLS_STRING_OVER is returned without writing anything.
                    if (formulaAnswer.len < 0 || (formulaAnswer.len > formulaAnswer.s.Length))
                    {
                        return (Int32)Constants.ReturnCode.XLS_STRING_OVER;
                    }

                    // The STRING record starts at offset count, right after the FORMULA body, and
                    // together with len and 6 must stay below MAXFORMULASIZE.
                    if (count + formulaAnswer.len + 6 >= MAXFORMULASIZE)
                    {
                        return (Int32)Constants.ReturnCode.XLS_STRING_OVER;
                    }
                    len = count;

                    BiffString xlsString = new BiffString();
                    Byte[] bstr = XlsShared.SetString(formulaAnswer.s, ref xlsString);
                    // STRING record layout: a 2-byte type, a 2-byte length of sLen + 3, a 2-byte
                    // character count, a 1-byte flag, then the text bytes.
                    Array.Copy(BitConverter.GetBytes((Int16)FileFormat.RecName.STRING), 0, xlsBookData.buffer, len, 2);
                    len += 2;

                    // UTF-16 text takes two bytes per character; otherwise formulaAnswer.len bytes
                    // are copied. For "abc" in single-byte form with len 3, the length field is 6
                    // and len ends at count + 10.
                    int sLen = (xlsString.grbit == 0x01) ? xlsString.cch * 2 : formulaAnswer.len;
                    Array.Copy(BitConverter.GetBytes((Int16)(sLen + 3)), 0, xlsBookData.buffer, len, 2);
                    len += 2;

                    Array.Copy(BitConverter.GetBytes((Int16)xlsString.cch), 0, xlsBookData.buffer, len, 2);
                    len += 2;

                    // Two bytes are copied but len advances by only one, so the flag's second byte
                    // is overwritten by the text that follows.
                    Array.Copy(BitConverter.GetBytes((Int16)xlsString.grbit), 0, xlsBookData.buffer, len, 2);
                    len += 1;

                    Array.Copy(bstr, 0, xlsBookData.buffer, len, sLen);
                    len += sLen;
                    break;

                // Any other answer type returns XLS_OTHER_FORMAT without writing.
                default:
                    return (Int32)Constants.ReturnCode.XLS_OTHER_FORMAT;
            }
            // data.GetBytes() holds count bytes (22 fixed bytes plus rgce) and is copied to the
            // buffer start, ahead of any STRING record, so one buffer holds both records.
            Byte[] record = data.GetBytes();
            Array.Copy(record, xlsBookData.buffer, record.Length);
            // len stays 0 except for a text answer, where it is the end offset of the STRING
            // record in the buffer.
            return RecordWrite(x, y, (int)FileFormat.RecName.FORMULA, count, xlsBookData.buffer, writeOption, len);
        }

        /*---------------------------------------------------------------------*/
        /* Function : WriteFormula                                             */
        /*---------------------------------------------------------------------*/
        /*! \brief Equation processing is written.
         *  \return WriteFormula.
         *  \exception None.
         *  */


        internal int WriteFormula(String varName, int x, int y, String s)
        {
            if (xlsBookData == null || xlsBookData.baseXlsStorage == null)
            {
                return (int)Constants.ReturnCode.XLS_NULL_BOOK;
            }
            Int32 sx = -1;
            Int32 sy = -1;
            Int32 ex = -1;
            Int32 ey = -1;
            Int32 ret;
            // Each occurrence gets the formula at its position plus x and y, with the default
            // format and no cached answer.
            if ((ret = GetVarNameInfo(varName, ref sx, ref sy, ref ex, ref ey)) != (Int32)Constants.ReturnCode.XLSGLOBAL_SUCCESS)
            {
                return ret;
            }

            do
            {
                if ((ret = WriteFormula(sx + x, sy + y, s)) != (Int32)Constants.ReturnCode.XLSGLOBAL_SUCCESS)
                {
                    // Because the processing suspended

                    return ret;
                }
            } while (GetVarNameInfo(varName, ref sx, ref sy, ref ex, ref ey) == (Int32)Constants.ReturnCode.XLSGLOBAL_SUCCESS);

            xlsBookData.isOverlay = true;
            return (int)Constants.ReturnCode.XLSGLOBAL_SUCCESS;
        }



        /*---------------------------------------------------------------------*/
        /* Function : WriteFormula                                             */
        /*---------------------------------------------------------------------*/
        /*! \brief Equation processing is written.
         *  \return WriteFormula.
         *  \exception None.
         *  */


        internal int WriteFormula(String varName, int x, int y, String s, int xfno)
        {
            if (xlsBookData == null || xlsBookData.baseXlsStorage == null)
            {
                return (int)Constants.ReturnCode.XLS_NULL_BOOK;
            }
            Int32 sx = -1;
            Int32 sy = -1;
            Int32 ex = -1;
            Int32 ey = -1;
            Int32 ret;
            // Same loop, passing xfno to every cell.
            if ((ret = GetVarNameInfo(varName, ref sx, ref sy, ref ex, ref ey)) != (Int32)Constants.ReturnCode.XLSGLOBAL_SUCCESS)
            {
                return ret;
            }

            do
            {
                if ((ret = WriteFormula(sx + x, sy + y, s, xfno)) != (Int32)Constants.ReturnCode.XLSGLOBAL_SUCCESS)
                {
                    // Because the processing suspended

                    return ret;
                }
            } while (GetVarNameInfo(varName, ref sx, ref sy, ref ex, ref ey) == (Int32)Constants.ReturnCode.XLSGLOBAL_SUCCESS);

            xlsBookData.isOverlay = true;
            return (int)Constants.ReturnCode.XLSGLOBAL_SUCCESS;
        }


        /*---------------------------------------------------------------------*/
        /* Function : WriteFormula                                             */
        /*---------------------------------------------------------------------*/
        /*! \brief Equation processing is written.
         *  \return WriteFormula.
         *  \exception None.
         *  */

        internal int WriteFormula(String varName, int x, int y, String s, int xfno, FormulaAnswer formulaAnswer)
        {
            if (xlsBookData == null || xlsBookData.baseXlsStorage == null)
            {
                return (int)Constants.ReturnCode.XLS_NULL_BOOK;
            }
            Int32 sx = -1;
            Int32 sy = -1;
            Int32 ex = -1;
            Int32 ey = -1;
            Int32 ret;
            // Same loop; the same formulaAnswer is reused for every occurrence.
            if ((ret = GetVarNameInfo(varName, ref sx, ref sy, ref ex, ref ey)) != (Int32)Constants.ReturnCode.XLSGLOBAL_SUCCESS)
            {
                return ret;
            }

            do
            {
                if ((ret = WriteFormula(sx + x, sy + y, s, xfno, formulaAnswer)) != (Int32)Constants.ReturnCode.XLSGLOBAL_SUCCESS)
                {
                    // Because the processing suspended

                    return ret;
                }
            } while (GetVarNameInfo(varName, ref sx, ref sy, ref ex, ref ey) == (Int32)Constants.ReturnCode.XLSGLOBAL_SUCCESS);

            // isOverlay is set only after every occurrence was written.
            xlsBookData.isOverlay = true;
            return (int)Constants.ReturnCode.XLSGLOBAL_SUCCESS;
        }
        #endregion

        #region GetLastPos

        /*---------------------------------------------------------------------*/
        /* Function : GetLastPos                                               */
        /*---------------------------------------------------------------------*/
        /*! \brief The end cell is requested.
         *  \return GetLastPos.
         *  \exception None.
         *  */

        internal int GetLastPos(ref Int32 x, ref Int32 y, bool isDataOnly)
        {
            // Passes false as the fourth argument of the four-parameter GetLastPos.
            return this.GetLastPos(ref x, ref y, isDataOnly, false);
        }
        #endregion
    }
}
