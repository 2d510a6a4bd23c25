/*
 * Builds a spreadsheet report through a CellReport from a tree of CellInfo nodes and the rows of
 * the first DataTable in their DataSet. A ReportInfo root gives one page per record; any other
 * root gives repeated detail blocks inside one sheet section. Run validates input, opens the
 * workbook named by fileName or creates one for excelVersion, and walks the records. Both walkers
 * recurse through CellInfoes and call SetCellValue and SetCellAttr for leaf cells. The loop
 * counter is passed by ref down to SetCellValue, which raises it to the highest row read, so rows
 * consumed by repeats are skipped.
 */
using System;
using System.Collections.Generic;
using System.Collections;
using System.IO;
using System.Threading;
using System.Drawing;
using System.Data;
using JalvoRia.VBReport8.Design;

namespace JalvoRia.VBReport8
{
    /// <summary>
    /// セルレポートを管理するクラスです。
    /// </summary>
    class ReportManager
    {
        /// <summary>
        /// この <see cref="ReportManager"/> 内には、Excelファイル名を保持しています。
        /// </summary>
        string fileName = null;

        /// <summary>
        /// この <see cref="ReportManager"/> 内には、シート名を保持しています。
        /// </summary>
        string sheetName;

        /// <summary>
        /// この <see cref="ReportManager"/> 内には、ページＩＤを保持しています。
        /// </summary>
        string pageInfo;

        /// <summary>
        /// この <see cref="ReportManager"/> 内には、ページインデックスを保持しています。
        /// </summary>
        int pageIndex;

        /// <summary>
        /// この <see cref="ReportManager"/> 内には、エクセルバージョンを保持しています。
        /// </summary>
        ExcelVersion excelVersion;

        /// <summary>
        /// この <see cref="ReportManager"/> 内には、セクションヘッダー情報を保持しています。
        /// </summary>
        CellInfo headerInfo;

        /// <summary>
        /// この <see cref="ReportManager"/> 内には、セクションフッター情報を保持しています。
        /// </summary>
        CellInfo footerInfo;

        /// <summary>
        /// True while the header and footer cells still have to be written around the next
        /// range-cell detail block. It is set back to true when cellReport.SectionDetailIndex is
        /// -1, and it is cleared only after a footer has been written. Because it is a field, its
        /// value carries over from one record, and one Run, to the next.
        /// </summary>
        bool initPage = true;

        /// <summary>
        /// この <see cref="ReportManager"/> 内には、セルレポートを保持しています。
        /// </summary>
        CellReport cellReport;

        #region <<コンストラクタ>>
        /// <summary>
        /// 初期化して、新しいインスタンスを生成します。
        /// </summary>
        /// <param name="cellReport">セルレポート</param>
        public ReportManager(CellReport cellReport)
        {
            // Every workbook, section, page and cell operation in this class goes through this
            // instance, and its ErrorNo is read after each stage to decide whether to stop.
            this.cellReport = cellReport;
        }
        #endregion

        #region <<Excelバージョン設定，ファイル名設定，シート名設定，情報設定>>
        /// <summary>
        /// Excelバージョン設定
        /// </summary>
        /// <value>Excelバージョン</value>
        internal ExcelVersion ExcelVersion
        {
            // Only used when fileName is null or empty, in which case Report.Create builds a new
            // workbook of this version.
            set { excelVersion = value; }
        }

        /// <summary>
        /// ファイル名設定
        /// </summary>
        /// <value>ファイル名</value>
        internal string FileName
        {
            // A non-empty name makes both run paths open this file through Report.File; a null or
            // empty name makes them create a new workbook instead.
            set { fileName = value; }
        }

        /// <summary>
        /// シート名設定
        /// </summary>
        /// <value>シート名</value>
        internal string SheetName
        {
            // Passed to Section.Start on the section path and to Page.Start for every page on the
            // page path.
            set { sheetName = value; }
        }

        /// <summary>
        /// 情報設定
        /// </summary>
        /// <value>情報</value>
        internal string PageInfo
        {
            // Used only on the page path, as the second argument of each Page.Start call.
            set { pageInfo = value; }
        }
        #endregion

        /// <summary>
        /// ページ番号取得
        /// </summary>
        internal int PageNo
        {
            // Zero-based and only meaningful during or after RunPageReport. Because the field is
            // passed by ref into SetCellValue, it can jump ahead when one page reads several rows.
            get { return pageIndex; }
        }

        /// <summary>
        /// セル情報を吐き出します。
        /// </summary>
        /// <param name="cellInfo">セル情報</param>
        internal ErrorNo Run(CellInfo cellInfo)
        {
            // Both checks return the same code, so a caller cannot tell a missing CellInfo from a
            // missing data source.
            if (null == cellInfo)
                return ErrorNo.NullReferenceException;

            if (null == cellInfo.CellValue.DataSource)
                return ErrorNo.NullReferenceException;

            // The kind of the root node alone chooses the output mode: ReportInfo writes a page
            // per record, and every other kind writes section detail blocks.
            if (cellInfo.InfoKind == InfoKind.ReportInfo) // レポート情報の場合
                return RunPageReport(cellInfo);

            return this.RunSectionReport(cellInfo);
        }

        /// <summary>
        /// シートレポートを吐き出します。
        /// </summary>
        /// <param name="cellInfo">セル情報</param>
        /// <returns>エラー番号</returns>
        private ErrorNo RunSectionReport(CellInfo cellInfo)
        {
            ErrorNo errorNo = ErrorNo.OK;
             

            // Opens the named template when one was set. Otherwise Start and then Create build a
            // new workbook, so in both cases Start is called first.
            if (!String.IsNullOrEmpty(fileName))  // ファイル名が入力されている場合
            {
                cellReport.FileName = fileName;
                cellReport.Report.Start(); // レポート開始
                cellReport.Report.File(); // ファイルを開く
            }
            else // ファイル名が入力されていない場合、新規作成
            {

                cellReport.Report.Start();  // レポート開始
                cellReport.Report.Create(excelVersion);  // コンテンツ作成
            }

            // The start event fires after the workbook is open, and any error it or the open step
            // leaves in cellReport.ErrorNo ends the run here with that code.
            cellReport.OnRunReportStart();

            if ((errorNo = cellReport.ErrorNo) != ErrorNo.OK)  // エラー処理(セクションレポート開始)
                return errorNo;



            DataSet dataSet = cellInfo.CellValue.DataSource;
            // Only the first table sets the record range. Three rows give a maxIndex of 2, and an
            // empty table gives -1, so the loop below never runs but the section is still started
            // and ended.
            int maxIndex = dataSet.Tables[0].Rows.Count - 1;//データ数とってるだけ
            int breakPoint = maxIndex;

            // The section is started once for the whole run, and every record's detail blocks are
            // written into it.
            cellReport.Section.Start(sheetName, false);  // シート開始(申告)

            if ((errorNo = cellReport.ErrorNo) != ErrorNo.OK)  // エラー処理(シート開始)
            {
                // On a start failure the section and the report are still ended before the code
                // from cellReport is returned.
                cellReport.Section.End(); // 一応セーブして終了する
                cellReport.Report.End(); // レポート終了
                return errorNo;
            }

            string header = "";
            string detail = "";
            string footer = "";

            // Collects the range strings of the last header, detail and footer nodes found in the
            // tree. Any part that is absent stays an empty string.
            GetReportSectionArea(cellInfo, ref header, ref detail, ref footer);  // 各セクションの領域を取得

            cellReport.Section.Header(header);  // とりあえずセクションのヘッダー設定
            cellReport.Section.Footer(footer);  // とりあえずセクションのフッター設定


            // recordIndex is also handed over by ref as the maxIndex argument. With a repeat count
            // of 3 at record 0, SetCellValue reads rows 0 to 2 and raises recordIndex to 2, and
            // the loop's increment then moves on to record 3.
            for (int recordIndex = 0; recordIndex <= maxIndex; recordIndex++)
            {
                try
                {
                    errorNo = SetSectionCellInfo(cellInfo, recordIndex, dataSet, detail, maxIndex, ref recordIndex); // セルの描画を繰り返す
                }
                catch
                {
                    // Any exception thrown while writing a record ends the section and the report
                    // and is reported as InvalidData. The exception itself is discarded.
                    cellReport.Section.End();  // セーブして終了
                    cellReport.Report.End(); // レポート終了
                    return ErrorNo.InvalidData;
                }

            }

            // The result comes from cellReport.ErrorNo after the section has been ended, not from
            // the error codes returned inside the loop.
            cellReport.Section.End(); // セーブして終了する

            if((errorNo = cellReport.ErrorNo) != ErrorNo.OK)
            {
                cellReport.Report.End();
                return errorNo;
            }

            cellReport.Report.End();

            return cellReport.ErrorNo;
        }

        /// <summary>
        /// ページレポートを吐き出します。
        /// </summary>
        /// <param name="cellInfo">セル情報</param>
        /// <returns>エラー番号</returns>
        private ErrorNo RunPageReport(CellInfo cellInfo)
        {
            ErrorNo errorNo = ErrorNo.OK;
            
            // Excelファイル吐き出し準備

            if (!String.IsNullOrEmpty(fileName))  // ファイル名が入力されている場合
            {
                cellReport.FileName = fileName;
                cellReport.Report.Start(); // レポート開始
                cellReport.Report.File(); // ファイルを開く
            }
            else
            {
                
                cellReport.Report.Start();  // レポート開始
                cellReport.Report.Create(excelVersion);  // コンテンツ作成
            }

            // As on the section path, the error check happens after the event, and an error at
            // this point returns without calling Report.End.
            cellReport.OnRunReportStart();

            if ((errorNo = cellReport.ErrorNo) != ErrorNo.OK)  // エラー処理(ページレポート開始)
                return errorNo;



            DataSet dataSet = cellInfo.CellValue.DataSource;
            // One page is written per row of the first table, unless a page's cells read ahead and
            // advance pageIndex.
            int maxIndex = dataSet.Tables[0].Rows.Count - 1;//出力する回数をdataSetからとる
            int breakPoint = maxIndex;

            // The field pageIndex is the loop counter and is passed by ref into SetCellInfo, so
            // PageNo follows the run. After a page ends, the thread sleeps 1 ms unless pageIndex
            // is a multiple of 100; for example, pages 1 to 99 sleep and pages 0 and 100 do not.
            for (pageIndex = 0; pageIndex <= maxIndex; pageIndex++)
            {
                // Each page opens from sheetName with pageInfo. OnRunPageStart then fires, and its
                // error code is checked before any cell is written.
                cellReport.Page.Start(sheetName, pageInfo);  // ページ開始(sheetName, 番号)
                cellReport.OnRunPageStart();
                if ((errorNo = cellReport.ErrorNo) != ErrorNo.OK)  // エラー処理(ページ)
                {
                    cellReport.Page.End();  // セーブして終了
                    cellReport.Report.End(); // レポート終了
                    return errorNo;
                }

                // The whole data range is the break point, so a repeat can read up to the last row
                // but no further.
                breakPoint = maxIndex;

                try
                {
                    // The cell tree starts with a zero offset on every page, so offsets built up
                    // by repeats never carry over from one page to the next.
                    errorNo = SetCellInfo(cellInfo, pageIndex, dataSet, new Point(0, 0), breakPoint, ref pageIndex); // セル情報セット
                }
                catch
                {
                    // An exception during a page still ends the page and the report, and the run
                    // returns InvalidData.
                    cellReport.Page.End();  // セーブして終了する
                    cellReport.Report.End(); // レポート終了
                    return ErrorNo.InvalidData;
                }

                // The page is ended before its error code is checked, so a page is always closed
                // even when its cells failed.
                cellReport.Page.End();  // セーブして終了する

                if ((errorNo = cellReport.ErrorNo) != ErrorNo.OK)  // エラー処理（セルに対する処理）
                {
                    cellReport.Report.End(); // レポート終了
                    return errorNo;
                }

                // レポートを吐き出した後，少し時間をおく
                if ((pageIndex % 100) != 0)
                    Thread.Sleep(1);


            }

            

            // Reached only when every page succeeded. The returned code is whatever cellReport
            // holds after Report.End.
            cellReport.Report.End();  // レポート終了

            return cellReport.ErrorNo;
        }


        /// <summary>
        /// セル情報を吐き出します．
        /// </summary>
        /// <param name="cellInfo">セル情報</param>
        /// <param name="index">レコードインデックス</param>
        /// <returns>エラー番号</returns>
        public ErrorNo SetCellInfo(CellInfo cellInfo, ref int index)
        {
            // Public entry that writes a single record into an output that is already open,
            // without Start or End calls. The caller's index may be advanced by ref.
            if (null == cellInfo)
                return ErrorNo.NullReferenceException;

            if (null == cellInfo.CellValue.DataSource)
                return ErrorNo.NullReferenceException;

            DataSet dataSet = cellInfo.CellValue.DataSource;
            // One row less than the row count of the first table; an index past it returns
            // NullReferenceException before anything is written.
            int breakPoint = dataSet.Tables[0].Rows.Count - 1;

            if (breakPoint < index)
                return ErrorNo.NullReferenceException;

            // The page path uses a zero offset, and index is passed both by value and by ref, so
            // the caller sees the highest row read.
            if (cellInfo.InfoKind == InfoKind.ReportInfo) // InfoKindがレポート情報
                return this.SetCellInfo(cellInfo, index, dataSet, new Point(0, 0), breakPoint, ref index);

            string header = "";
            string detail = "";
            string footer = "";

            // Header and footer ranges are set again on every call, since no section setup from
            // RunSectionReport is assumed here.
            this.GetReportSectionArea(cellInfo, ref header, ref detail, ref footer);
            cellReport.Section.Header(header); // ヘッダーを設定
            cellReport.Section.Footer(footer); // フッターを設定

            return this.SetSectionCellInfo(cellInfo, index, dataSet, detail, breakPoint, ref index);
        }

        /// <summary>
        /// セル情報を吐き出します．
        /// シートレポートの場合
        /// </summary>
        /// <param name="cellInfo">セル情報</param>
        /// <param name="recordIndex">レコードインデックス</param>
        /// <returns>エラー番号</returns>
        private ErrorNo SetSectionCellInfo(CellInfo cellInfo, int recordIndex, DataSet dataSet, string detail, int breakPoint, ref int maxIndex)
        {
            // Recursive walker for the section path. recordIndex is the row for this node, and
            // maxIndex is the caller's loop counter, raised by ref to the highest row read.
            ErrorNo errorNo = ErrorNo.OK;
            int index = recordIndex;

            // ソートを行う
            switch (cellInfo.InfoKind)
            {
                // Each time the root is visited, its children are sorted by descending InfoKind
                // value. This order decides whether the header and footer nodes are stored before
                // the range cell that uses them.
                case InfoKind.RootCell: // ルートセルの場合
                    cellInfo.CellInfoes.Sort(new CellInfoComparer());
                    break;
                // Header and footer nodes only store themselves here and write nothing. Their
                // children are written later around each range-cell detail block, and the stored
                // node stays in the field until another replaces it.
                case InfoKind.SectionHeaderCell: // ヘッダーセルの場合
                    headerInfo = cellInfo;
                    return ErrorNo.OK;
                case InfoKind.SectionFooterCell: // フッターセルの場合
                    footerInfo = cellInfo;
                    return ErrorNo.OK;
            }

            // Gives 1 when RepeatType is None, RepeatTimes for a Times condition, and the row
            // count of the first table otherwise.
            int repeatCount = GetRepeatCount(cellInfo, 1, dataSet); // 繰り返しの指定タイプによって回数を返す
            for (int i = 0; i < repeatCount; i++) // 繰り返しの始まり
            {
                // A detail object is fetched for every repeat of every node, including plain
                // cells, because plain cells are addressed through it.
                SectionDetail sectionDetail = cellReport.Section.Detail(detail); // 詳細セクション取得

                if (cellInfo.InfoKind == InfoKind.Cell && cellInfo.CellPosition.RangeCell) // InfoKindがセルかつセル範囲の場合
                {
                    // 詳細セクションを開始する
                    if (this.cellReport.SectionDetailIndex == -1)
                    {
                        // A SectionDetailIndex of -1 is taken as the start of a new page, so the
                        // header and footer are written again for the next block.
                        initPage = true;

                    }
                    // Start opens the block, and the matching Next call comes after the children
                    // and any footer, so a range cell's output is always bracketed.
                    sectionDetail.Start(); // 開始タグを描く

                    // The header children are written at the same row as this repeat, before the
                    // detail children. With no stored header node, this step is skipped.
                    if (this.headerInfo != null && initPage)
                    {
                        foreach (CellInfo headerCellInfo in headerInfo.CellInfoes) // ヘッダーに属するすべてのセル情報に対して
                        {
                            // The row for children is shifted by the repeat number. A range cell
                            // at record 5 with three repeats gives rows 5, 6 and 7 to its
                            // children.
                            index = recordIndex + i; // 最初とか繰り返してるときとか
                            errorNo = this.SetSectionCellInfo(headerCellInfo, index, dataSet, detail, breakPoint, ref maxIndex); // ヘッダーセルを設定する

                            if (errorNo != ErrorNo.OK) // エラー処理
                                return errorNo;
                        }
                    }
                }

                // セル領域のセル情報を書き出す
                foreach (CellInfo childCellInfo in cellInfo.CellInfoes)
                {
                    // Children take the shifted row, and a failure in any child stops the walk at
                    // once and returns that child's code.
                    index = recordIndex + i;
                    errorNo = this.SetSectionCellInfo(childCellInfo, index, dataSet, detail, breakPoint, ref maxIndex); // 子に対する処理

                    if (errorNo != ErrorNo.OK) // エラー処理
                        return errorNo;
                }

                // The node's own value is always read from recordIndex, not from the shifted row,
                // so repetition reaches the data only through children.
                index = recordIndex;

                switch (cellInfo.InfoKind) // 情報の種類ごとの処理
                {
                    case InfoKind.Cell:
                        // Range cells write no value of their own; only single cells are addressed
                        // and filled.
                        if (!cellInfo.CellPosition.RangeCell)
                        {
                            Cell cell;
                            switch (cellInfo.CellType)
                            {
                                case CellType.CellString: // 文字
                                    // CellString addresses the cell by the position's text,
                                    // CellAlphabet by its start column and row, and ID or any
                                    // other type by the node's ID.
                                    cell = sectionDetail.Cell(cellInfo.CellPosition.ToString());
                                    break;
                                case CellType.CellAlphabet: // アルファベット
                                    cell = sectionDetail.Pos(cellInfo.CellPosition.StartColumnIndex, cellInfo.CellPosition.StartRowIndex);
                                    break;
                                case CellType.ID: // ID
                                default:
                                    cell = sectionDetail.Cell(cellInfo.ID);
                                    break;
                            }

                            // The value is written first and the attributes after it, and both use
                            // the same row limit and the same ref counter.
                            this.SetCellValue(dataSet, cellInfo, cell, index, breakPoint, ref maxIndex); // セルの値を設定する
                            this.SetCellAttr(cell, cellInfo); // セルの属性を設定する
                        }
                        break;

                    case InfoKind.Page:
                        break;
                    case InfoKind.ReportInfo:
                        break;
                    case InfoKind.RootCell:
                        break;
                }

                index = index + 1;

                // The footer closes the first block of a page and then clears initPage. Because
                // initPage is cleared only inside this branch, a tree without a footer node writes
                // the header before every detail block.
                if ((cellInfo.InfoKind == InfoKind.Cell && cellInfo.CellPosition.RangeCell))// InfoKindがセルかつセル範囲の場合
                {
                    if (this.footerInfo != null && initPage)
                    {
                        foreach (CellInfo footerCellInfo in footerInfo.CellInfoes)
                        {
                            index = recordIndex + i;
                            errorNo = this.SetSectionCellInfo(footerCellInfo, index, dataSet, detail, breakPoint, ref maxIndex);

                            if (errorNo != ErrorNo.OK) // エラー処理
                                return errorNo;
                        }
                        this.initPage = false;
                    }

                    // Closes the block opened by Start, so the next repeat or record begins a new
                    // detail block.
                    sectionDetail.Next(); // 詳細セクションの終わりのタグを描く

                }

            } // 繰り返しの終わり

            // Returns the code from the last child call, or OK when nothing ran.
            return errorNo;
        }

        /// <summary>
        /// セル情報を吐き出します．
        /// PageReportの場合
        /// </summary>
        /// <param name="cellInfo">セル情報</param>
        /// <param name="recordIndex">レコードインデックス</param>
        /// <returns>エラー番号</returns>
        private ErrorNo SetCellInfo(CellInfo cellInfo, int recordIndex, DataSet dataSet, Point offset, int breakPoint, ref int maxIndex)
        {
            // Recursive walker for the page path. offset is a Point passed by value, so changes
            // made here affect this node's later repeats and its children but not the caller.
            ErrorNo errorNo = ErrorNo.OK;
            int index = recordIndex;

            // Uses the same repeat rules as the section path, so a node without repetition runs
            // exactly once.
            int repeatCount = GetRepeatCount(cellInfo, 1, dataSet); // 繰り返しの指定タイプによって回数を返す
            for (int i = 0; i < repeatCount; i++) // 繰り返しの始まり
            {
                foreach (CellInfo childCellInfo in cellInfo.CellInfoes)
                {
                    // Children get the shifted row and the current offset. A failure stops the
                    // walk and returns the child's code.
                    index = recordIndex + i;
                    errorNo = this.SetCellInfo(childCellInfo, index, dataSet, offset, breakPoint, ref maxIndex); // 子に対する処理

                    if (errorNo != ErrorNo.OK)  // エラー処理
                        return errorNo;
                }

                // As on the section path, the node's own cell reads recordIndex, and repeats
                // differ only by their offset.
                index = recordIndex;

                switch (cellInfo.InfoKind) // 情報の種類ごとの処理
                {
                    case InfoKind.Cell:
                        Cell cell;
                        switch (cellInfo.CellType)
                        {
                            case CellType.CellString: // 文字
                                // Each way of addressing a cell applies the accumulated offset, so
                                // a repeated cell lands one step further on each pass.
                                cell = cellReport.Cell(cellInfo.CellPosition.ToString(), offset.X, offset.Y);
                                break;
                            case CellType.CellAlphabet: // アルファベット
                                // For CellAlphabet, both corners of the range are shifted by the
                                // same offset, which keeps its width and height.
                                cell = cellReport.Pos(
                                    cellInfo.CellPosition.StartColumnIndex + offset.X,
                                    cellInfo.CellPosition.StartRowIndex + offset.Y,
                                    cellInfo.CellPosition.EndColumnIndex + offset.X,
                                    cellInfo.CellPosition.EndRowIndex + offset.Y);
                                break;
                            case CellType.ID: // ID
                            default:
                                cell = cellReport.Cell(cellInfo.ID, offset.X, offset.Y);
                                break;
                        }
                        // Unlike the section path, every Cell node is written here, whether or not
                        // it is a range.
                        this.SetCellValue(dataSet, cellInfo, cell, index, breakPoint, ref maxIndex); // セルの値を設定する
                        this.SetCellAttr(cell, cellInfo);
                        break;
                    case InfoKind.Page:
                        break;
                    case InfoKind.ReportInfo:
                        break;
                    case InfoKind.RootCell:
                        break;
                }

                index = index + 1;
                // The step is taken after the cell is written. With Row, RepeatLength 2 and three
                // repeats, the X offsets for the three passes are 0, 2 and 4; Column adds to Y
                // instead.
                if (cellInfo.RepeatInfo.RepeatType == RepeatType.Row)
                {
                    offset.X += cellInfo.RepeatInfo.RepeatLength;
                }
                else if (cellInfo.RepeatInfo.RepeatType == RepeatType.Column)
                {
                    offset.Y += cellInfo.RepeatInfo.RepeatLength;
                }

            } // 繰り返しの終わり

            return errorNo;
        }

        /// <summary>
        /// レポート分割領域取得
        /// </summary>
        /// <param name="cellInfo">セル情報</param>
        /// <param name="header">ヘッダー</param>
        /// <param name="detail">ディテール</param>
        /// <param name="footer">フッタ－</param>
        internal void GetReportSectionArea(CellInfo cellInfo, ref string header, ref string detail, ref string footer)
        {
            // Children are visited before the node itself, so in each category the last node
            // visited in depth-first order overwrites earlier ones.
            foreach (CellInfo childCellInfo in cellInfo.CellInfoes) // 子セル情報に対して
            {
                GetReportSectionArea(childCellInfo, ref header, ref detail, ref footer); // 再帰で取る
            }

            switch (cellInfo.InfoKind) // Infokindが
            {
                case InfoKind.Cell: // cellインフォだったとき
                    // Only a range Cell counts as the detail area. A plain Cell leaves detail
                    // unchanged.
                    if (cellInfo.CellPosition.RangeCell == true)
                        detail = cellInfo.CellPosition.ToString(); // 詳細インフォ
                    break;
                case InfoKind.SectionHeaderCell: // ヘッダーだった時インフォ
                    header = cellInfo.CellPosition.ToString();
                    break;
                case InfoKind.SectionFooterCell: // フッターだった時インフォ
                    footer = cellInfo.CellPosition.ToString();
                    break;
            }
        }

        /// <summary>
        /// 繰り返しの指定タイプを取得して確認して回数を返します。
        /// </summary>
        /// <param name="cellInfo">セル情報</param>
        /// <param name="repeatType">繰り返しのタイプインデックス</param>
        /// <param name="dataSet">データセット</param>
        /// <returns>回数</returns>
        internal int GetRepeatCount(CellInfo cellInfo, int repeatType, DataSet dataSet)
        {
            // Mode 0 ignores RepeatType and always repeats, by RepeatTimes for a Times condition
            // or otherwise once per row of the first table.
            if (repeatType == 0)
            {
                return cellInfo.RepeatInfo.RepeatCondition == RepeatCondition.Times ? cellInfo.RepeatInfo.RepeatTimes : dataSet.Tables[0].Rows.Count;
            }
            else // 繰り返しの種類を確認する
            {
                // Any other mode gives 1 for RepeatType None. In this class it is only ever called
                // with 1.
                return cellInfo.RepeatInfo.RepeatType == RepeatType.None ? 1 : (cellInfo.RepeatInfo.RepeatCondition == RepeatCondition.Times ? cellInfo.RepeatInfo.RepeatTimes : dataSet.Tables[0].Rows.Count);
            }
        }

        /// <summary>
        /// フィールド名を取得
        /// </summary>
        /// <param name="fieldString">フィールド文字列</param>
        /// <returns>フィールド名</returns>
        internal string GetFieldName(string fieldString)
        {
            // Returns the text after the last dot. For example, a.b.c becomes c, and a name
            // without a dot is returned as it is.
            string fieldName = fieldString;

            try
            {
                if (fieldString.IndexOf(".") != -1) // 途中に.を含んでいる
                {
                    // Empty parts are dropped, so a.b. becomes b. A lone dot gives an empty array,
                    // and the index error that follows is caught.
                    string[] tables = fieldString.Split(new string[] { "." }, StringSplitOptions.RemoveEmptyEntries); // . で区切る
                    fieldName = tables[tables.Length - 1]; // 最後の.以降を取り出す
                }
            }
            catch
            {
                // Any exception, including a null input, returns the input unchanged.
                fieldName = fieldString;
            }
            return fieldName;
        }

        /// <summary>
        /// LongフィールドName生成
        /// </summary>
        /// <param name="fieldString">フィールド文字列</param>
        /// <returns>フィールド名</returns>
        internal string GetLongFieldName(string fieldString)
        {
            string[] tables;
            string fieldName = fieldString;

            try
            {
                if (fieldString.IndexOf(".") != -1)
                {
                    tables = fieldString.Split(new string[] { "." }, StringSplitOptions.RemoveEmptyEntries);
                    // With three or more parts, the last two are rejoined with a dot, so a.b.c
                    // becomes b.c. With two parts, only the last one is kept.
                    if (tables.Length > 2)
                    {
                        fieldName = tables[tables.Length - 2]; // 分割数-2 テーブル名
                        fieldName = fieldName + "." + tables[tables.Length - 1]; //+. + 分割数 フィールド名
                    }
                    else
                    {
                        fieldName = tables[tables.Length - 1];
                    }
                }
            }
            catch
            {
                // Failures return the input unchanged, just as GetFieldName does.
                fieldName = fieldString;
            }
            return fieldName;
        }
        #region <<数値変換>>
        /// <summary>
        /// 文字列が数値かどうか調べます
        /// </summary>
        /// <param name="str">文字列</param>
        /// <returns>数値か</returns>
        private static bool IsNumeric(string str)
        {
            int num;
            // Parses as an int with NumberStyles.Any under the current culture, so signs, group
            // separators and currency symbols are accepted.
            return int.TryParse(str, System.Globalization.NumberStyles.Any, null, out num);
        }

        /// <summary>
        /// オブジェクトが数値かどうか調べます
        /// </summary>
        /// <param name="obj">オブジェクト</param>
        /// <returns>数値か</returns>
        private static bool IsNumeric(object obj) {
            // Calls ToString on the object, so a null argument throws; the callers in this class
            // test for null first.
            return IsNumeric(obj.ToString());
        }

        /// <summary>
        /// 文字列がdouble型かどうか調べます
        /// </summary>
        /// <param name="str">文字列</param>
        /// <returns>数値か</returns>
        private static bool IsDouble(string str)
        {
            double num;
            // Uses the same rules as IsNumeric but for double, so every string that passes
            // IsNumeric also passes this test.
            return double.TryParse(str, System.Globalization.NumberStyles.Any, null, out num);
        }

        /// <summary>
        /// オブジェクトがdouble型かどうか調べます
        /// </summary>
        /// <param name="obj">オブジェクト</param>
        /// <returns>数値か</returns>
        private static bool IsDouble(object obj)
        {
            return IsDouble(obj.ToString());
        }
        #endregion
        /// <summary>
        /// フィールドの値を取得してセルに設定します
        /// </summary>
        /// <param name="dataSet">データセット</param>
        /// <param name="cellInfo">セル情報</param>
        /// <param name="cell">セル</param>
        /// <param name="breakPoint">ブレイクポイント</param>
        private void SetCellValue(DataSet dataSet, CellInfo cellInfo, Cell cell, int index, int breakPoint, ref int maxIndex)
        {
            // Data-bound values are read only when a display member is named, the type is not
            // FixedValue, and the data set has at least one table.
            if (cellInfo.CellValue.DisplayMember.Length != 0 // 表示メンバーが指定されている
                && cellInfo.CellValue.DataType != DataType.FixedValue  // 固定値でない
                && null != dataSet && dataSet.Tables.Count != 0)// データセットが存在する
            {
                // A row past the break point writes nothing, and the cell keeps its existing
                // content.
                if (breakPoint < index)
                {
                    return;
                }

                // This is how callers' loop counters move forward: reading row 7 while the counter
                // is 5 sets it to 7.
                if (maxIndex < index)
                {
                    maxIndex = index;
                }

                object value;
                try
                {
                    // The first lookup uses the first table and only the last segment of the
                    // member name as the column.
                    value = dataSet.Tables[0].Rows[index][this.GetFieldName(cellInfo.CellValue.DisplayMember)];
                }
                catch (Exception)
                {
                    // With two or more dots, the retry uses the last two segments, such as b.c, as
                    // a column name in the first table.
                    if (cellInfo.CellValue.DisplayMember.IndexOf(".") != cellInfo.CellValue.DisplayMember.LastIndexOf("."))
                    {
                        try
                        {
                            value = dataSet.Tables[0].Rows[index][this.GetLongFieldName(cellInfo.CellValue.DisplayMember)];
                        }
                        catch
                        {
                            value = null;
                        }
                    }
                    else if (cellInfo.CellValue.DisplayMember.Contains(".")) // 検索
                    {
                        try
                        {
                            // With exactly one dot, the part before it names the table, and the
                            // same row index is read from that table.
                            int first = cellInfo.CellValue.DisplayMember.IndexOf(".");
                            string table = cellInfo.CellValue.DisplayMember.Substring(0, first);
                            value = dataSet.Tables[table].Rows[index][this.GetFieldName(cellInfo.CellValue.DisplayMember)];
                        }
                        catch
                        {
                            value = null;
                        }
                    }
                    else
                    {
                        value = null;
                    }
                }

                // A database null is not a C# null, so it still goes through the conversion below.
                if (null != value) // 表示するフィールドが存在した場合
                {
                    try
                    {
                        // データ型と表示名のデータ型を比較して変換可能な場合は変換
                        switch (cellInfo.CellValue.DataType)
                        {
                            case DataType.String:
                                // A database null becomes an empty string here, while for Double
                                // it fails the IsDouble check and becomes null.
                                value = value.ToString(); // 文字列型に変換
                                break;
                            case DataType.Double: // ダブル型
                                // Values that do not parse become null, so the cell keeps its
                                // template content rather than receiving text.
                                if (IsDouble(value))
                                {
                                    value = Convert.ToDouble(value);
                                }
                                else
                                {
                                    value = null; // 変換できなかったら入れない
                                }
                                break;
                            case DataType.Int: // integer型
                                if (IsNumeric(value))
                                {
                                    value = int.Parse(value.ToString(), System.Globalization.NumberStyles.Any);
                                }
                                else
                                {
                                    value = null;
                                }
                                break;
                            case DataType.DateTime: // datetime型
                                // Writes the date as an OLE Automation serial number, the day
                                // count as a double. A database null or an unconvertible value
                                // throws and is caught below as null.
                                value = Convert.ToDateTime(value).ToOADate(); // 日付をOLEオートメーション形式に変換する(doubleになる)
                                break;
                        }
                    }
                    catch
                    {
                        // Any conversion failure leaves the cell untouched instead of stopping the
                        // report.
                        value = null;
                    }
                }

                if (null != value)
                {
                    cell.Value = value; 
                }
            }

            // Fixed values are checked separately from the data-bound block, so they are written
            // even when there is no data set or the row is past the break point.
            if (cellInfo.CellValue.DataType == DataType.FixedValue) // 指定データ型が固定値だった場合
            {
                // 変換
                object value = cellInfo.CellValue.Comment; // 固定値を取得する
                if (null != value && value.ToString().Length > 0)
                {
                    // A numeric text becomes an int and then, because every int also passes
                    // IsDouble, a double. The text 12 thus ends as 12.0, and non-numeric text
                    // stays a string.
                    if (IsNumeric(value)) // valueが数値かどうか
                    {
                        value = int.Parse(value.ToString(), System.Globalization.NumberStyles.Any);
                    }

                    if (IsDouble(value)) // valueが小数かどうか
                    {
                        value = double.Parse(value.ToString(), System.Globalization.NumberStyles.Any); 
                    }

                    // An empty or null fixed value is skipped, so nothing overwrites the cell.
                    cell.Value = value;
                }
            }
        }

        /// <summary>
        /// セルの属性を設定します。
        /// </summary>
        /// <param name="cell">セル</param>
        /// <param name="cellInfo">セル情報</param>
        private void SetCellAttr(Cell cell, CellInfo cellInfo)
        {
            // Each attribute is applied only when it is set, so anything left unset keeps the
            // cell's existing formatting.
            if (cellInfo.Format.Length != 0)
            {
                cell.Attr.Format = cellInfo.Format;
            }

            // Font settings are applied only when Apply is true; otherwise the font fields are
            // ignored completely.
            if (cellInfo.FontInfo.Apply)
            {
                // A style or underline can be set without a font; the cell then keeps its name and size.
                if (cellInfo.FontInfo.Font != null)
                {
                    cell.Attr.FontName = cellInfo.FontInfo.Font.Name; // 名前
                    cell.Attr.FontPoint = cellInfo.FontInfo.Font.Size; // サイズ
                }
                if (cellInfo.FontInfo.FontStyle != Design.FontStyle.None)
                {
                    cell.Attr.FontStyle = (System.Drawing.FontStyle)cellInfo.FontInfo.FontStyle; // スタイル
                }
                if (cellInfo.FontInfo.FontULine != FontULine.None)
                {
                    cell.Attr.FontULine = cellInfo.FontInfo.FontULine; // 下線
                }
            }

            // The casts to Pattern and BorderStyle in this method rely on the design enums and the
            // output enums sharing their numeric values.
            if (cellInfo.PatternInfo.PatternStyle != VBStyle.Pattern_Invalid)
            {
                cell.Attr.Pattern = (Pattern)cellInfo.PatternInfo.PatternStyle; // パターン
                // A color whose Name is 0 or blank counts as unset, and the fixed color is written
                // through ForeColor2 or BackColor2 instead. The same rule applies to every border
                // below.
                if ((cellInfo.PatternInfo.ForeColor.Name != "0") && (cellInfo.PatternInfo.ForeColor.Name.Trim() != ""))
                {
                    cell.Attr.ForeColor = cellInfo.PatternInfo.ForeColor;
                }
                else
                {
                    cell.Attr.ForeColor2 = cellInfo.PatternInfo.FixedForeColor; // フォアカラー
                }
                if ((cellInfo.PatternInfo.BackColor.Name != "0") && (cellInfo.PatternInfo.BackColor.Name.Trim() != ""))
                {
                    cell.Attr.BackColor = cellInfo.PatternInfo.BackColor;
                }
                else
                {
                    cell.Attr.BackColor2 = cellInfo.PatternInfo.FixedBackColor; // バックカラー
                }
            }
            // The box and each of the six single lines are independent, so a box and single lines
            // can both apply to one cell.
            if (cellInfo.BoxInfo.BorderStyle != XlsLineStyle.Invalid) // ボーダー
            {
                if ((cellInfo.BoxInfo.BorderColor.Name != "0") && (cellInfo.BoxInfo.BorderColor.Name.Trim() != ""))
                {
                    cell.Attr.Box(cellInfo.BoxInfo.BoxType, (BorderStyle)cellInfo.BoxInfo.BorderStyle, cellInfo.BoxInfo.BorderColor); // ボックス
                }
                else
                {
                    cell.Attr.Box(cellInfo.BoxInfo.BoxType, (BorderStyle)cellInfo.BoxInfo.BorderStyle, cellInfo.BoxInfo.FixedBorderColor); // ボックス
                }
            }

            if (cellInfo.LineLeft.BorderStyle != XlsLineStyle.Invalid) // left
            {
                if ((cellInfo.LineLeft.BorderColor.Name != "0") && (cellInfo.LineLeft.BorderColor.Name.Trim() != ""))
                {
                    cell.Attr.LineLeft((BorderStyle)cellInfo.LineLeft.BorderStyle, cellInfo.LineLeft.BorderColor); // left
                }
                else
                {
                    cell.Attr.LineLeft((BorderStyle)cellInfo.LineLeft.BorderStyle, cellInfo.LineLeft.FixedBorderColor); // left
                }
            }

            if (cellInfo.LineTop.BorderStyle != XlsLineStyle.Invalid) // top
            {
                if ((cellInfo.LineTop.BorderColor.Name != "0") && (cellInfo.LineTop.BorderColor.Name.Trim() != ""))
                {
                    cell.Attr.LineTop((BorderStyle)cellInfo.LineTop.BorderStyle, cellInfo.LineTop.BorderColor); // top
                }
                else
                {
                    cell.Attr.LineTop((BorderStyle)cellInfo.LineTop.BorderStyle, cellInfo.LineTop.FixedBorderColor); // top
                }
            }

            if (cellInfo.LineRight.BorderStyle != XlsLineStyle.Invalid) // right
            {
                if ((cellInfo.LineRight.BorderColor.Name != "0") && (cellInfo.LineRight.BorderColor.Name.Trim() != ""))
                {
                    cell.Attr.LineRight((BorderStyle)cellInfo.LineRight.BorderStyle, cellInfo.LineRight.BorderColor); // right
                }
                else
                {
                    cell.Attr.LineRight((BorderStyle)cellInfo.LineRight.BorderStyle, cellInfo.LineRight.FixedBorderColor); // right
                }
            }

            if (cellInfo.LineBottom.BorderStyle != XlsLineStyle.Invalid) // bottom
            {
                if ((cellInfo.LineBottom.BorderColor.Name != "0") && (cellInfo.LineBottom.BorderColor.Name.Trim() != ""))
                {
                    cell.Attr.LineBottom((BorderStyle)cellInfo.LineBottom.BorderStyle, cellInfo.LineBottom.BorderColor); // bottom
                }
                else
                {
                    cell.Attr.LineBottom((BorderStyle)cellInfo.LineBottom.BorderStyle, cellInfo.LineBottom.FixedBorderColor); // bottom
                }
            }

            if (cellInfo.LineLeftUp.BorderStyle != XlsLineStyle.Invalid) // left up
            {
                if ((cellInfo.LineLeftUp.BorderColor.Name != "0") && (cellInfo.LineLeftUp.BorderColor.Name.Trim() != ""))
                {
                    cell.Attr.LineLeftUp((BorderStyle)cellInfo.LineLeftUp.BorderStyle, cellInfo.LineLeftUp.BorderColor); // left up
                }
                else
                {
                    cell.Attr.LineLeftUp((BorderStyle)cellInfo.LineLeftUp.BorderStyle, cellInfo.LineLeftUp.FixedBorderColor); // left up
                }
            }
            if (cellInfo.LineRightUp.BorderStyle != XlsLineStyle.Invalid) // right up
            {
                if ((cellInfo.LineRightUp.BorderColor.Name != "0") && (cellInfo.LineRightUp.BorderColor.Name.Trim() != ""))
                {
                    cell.Attr.LineRightUp((BorderStyle)cellInfo.LineRightUp.BorderStyle, cellInfo.LineRightUp.BorderColor); // right up
                }
                else
                {
                    cell.Attr.LineRightUp((BorderStyle)cellInfo.LineRightUp.BorderStyle, cellInfo.LineRightUp.FixedBorderColor);
                }
            }

            // Alignment and orientation are written only when not Invalid.
            if (cellInfo.HorizontalAlignment != HorizontalAlignment.Invalid)
            {
                cell.Attr.HorizontalAlignment = cellInfo.HorizontalAlignment; // 水平配置
            }
            if (cellInfo.VerticalAlignment != VerticalAlignment.Invalid)
            {
                cell.Attr.VerticalAlignment = cellInfo.VerticalAlignment; // 垂直配置
            }
            if (cellInfo.Orientation != Orientation.Invalid)
            {
                cell.Attr.Orientation = cellInfo.Orientation; // 方向
            }
            // These flags can only switch a setting on. A false value leaves the cell's own
            // setting in place.
            if (cellInfo.WrapText)
            {
                cell.Attr.WrapText = true; // 折り返し
            }
            if (cellInfo.ShrinkToFit)
            {
                cell.Attr.ShrinkToFit = true; // 縮小して全体表示
            }
            if (cellInfo.MergeCells)
            {
                cell.Attr.MergeCells = true; // セルの結合
            }
        }

        /// <summary>
        /// CellInfoの比較を行うクラスです。
        /// </summary>
        internal class CellInfoComparer : IComparer<CellInfo>
        {
            /// <summary>
            /// オブジェクトの順序を比較します。
            /// </summary>
            /// <param name="item1">比較するオブジェクト1</param>
            /// <param name="item2">比較するオブジェクト2</param>
            /// <returns>item2 の InfoKind から item1 の InfoKind を引いた値</returns>
            public int Compare(CellInfo item1, CellInfo item2)
            {
                // Sorts in descending order of the InfoKind numeric value, so nodes with higher
                // kind values come first among a root's children.
                return item2.InfoKind - item1.InfoKind;
            }
        }

    }
}
