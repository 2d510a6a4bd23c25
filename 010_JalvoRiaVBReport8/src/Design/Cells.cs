/*
 * Holds one saved design: the root book node of the CellInfo tree, the data set name, the Excel
 * file type and the report type. SaveStream binary-serializes the whole object. Modify and
 * DataSource are NonSerialized, so they are never written, and DataSource must be set before
 * loading for the nodes to receive it.
 */
using System;
using System.Data;
using System.IO;
using System.Runtime.Serialization.Formatters.Binary;

namespace JalvoRia.VBReport8.Design
{
    /// <summary>
    /// 1 つのデザイン (ブックのセル情報のツリーと、その種類とデータセットの名前) です。
    /// ファイルには、この型をバイナリでシリアル化して保存します (データセットは保存しません)。
    /// </summary>
    [Serializable]
    public class Cells
    {
        CellInfo bookInfo;
        [NonSerialized]
        bool modify;
        [NonSerialized]
        DataSet dataSource;
        string dataSetName = "";
        ExcelFileType fileType = ExcelFileType.XLS;
        ReportType reportType = ReportType.SimpleGrid;

        /// <summary>ブックの項目 (ツリーの根。新しいデザインでは null)</summary>
        public CellInfo BookInfo { get { return bookInfo; } set { bookInfo = value; } }

        /// <summary>エディタで変更されたかどうか</summary>
        public bool Modify { get { return modify; } set { modify = value; } }

        public DataSet DataSource { get { return dataSource; } set { dataSource = value; } }

        public string DataSetName { get { return dataSetName; } set { dataSetName = value; } }

        public ExcelFileType FileType { get { return fileType; } set { fileType = value; } }

        /// <summary>SimpleGrid (1 件 1 ページ) か SectionReport (ヘッダー・明細・フッター)</summary>
        public ReportType ReportType { get { return reportType; } set { reportType = value; } }

        public void LoadFile(string fileName)
        {
            using (FileStream stream = File.OpenRead(fileName))
            {
                LoadStream(stream);
            }
        }

        /// <summary>
        /// 保存したデザインを読みます。すべての項目に今の DataSource を設定します。
        /// </summary>
        public void LoadStream(Stream stream)
        {
            // Reads the design into a separate instance and copies only the saved fields. This
            // object's Modify flag and data source therefore stay as they were.
            Cells cells = (Cells)new BinaryFormatter().Deserialize(stream);
            bookInfo = cells.bookInfo;
            dataSetName = cells.dataSetName;
            fileType = cells.fileType;
            reportType = cells.reportType;
            // A design saved before any book was made has a null root, and then there are no nodes
            // to give the data source to.
            if (bookInfo != null)
            {
                bookInfo.SetDataSource(dataSource);
            }
        }

        public void SaveFile(string fileName)
        {
            using (FileStream stream = File.Create(fileName))
            {
                SaveStream(stream);
            }
        }

        public void SaveStream(Stream stream)
        {
            new BinaryFormatter().Serialize(stream, this);
        }
    }
}
