/*
 * Gathers the BIFF8 record type numbers used when reading and writing workbook streams, grouped by
 * the code that looks them up, plus the reader's return codes. Several numbers appear in more than
 * one group, such as 0x000A as RECORD_EOF, XLS_RECORD_EOF and RecName.EOF. The copies are
 * independent, so a change to one leaves the others as they are.
 */
namespace JalvoRia.Xls
{
    /// <summary>
    /// BIFF8 レコード番号 ([MS-XLS] 2.3)
    /// </summary>
    internal static class XlsRecordId
    {
        internal const short RECORD_FORMULA = 0x0006;
        internal const short RECORD_EOF = 0x000A;
        /// <summary>
        /// CONTINUE carries the rest of a record whose data exceeds one record's size limit;
        /// SharedString writes its SST overflow this way.
        /// </summary>
        internal const short RECORD_CONTINUE = 0x003C;
        internal const short RECORD_OBJ = 0x005D;
        internal const short RECORD_MULRK = 0x00BD;
        internal const short RECORD_MULBLANK = 0x00BE;
        internal const short RECORD_MSODRAWINGGROUP = 0x00EB;
        internal const short RECORD_MSODRAWING = 0x00EC;
        internal const short RECORD_SST = 0x00FC;
        /// <summary>
        /// LABELSST is a cell whose text is an index into the SST table.
        /// </summary>
        internal const short RECORD_LABELSST = 0x00FD;
        internal const short RECORD_TXO = 0x01B6;
        internal const short RECORD_BLANK = 0x0201;
        internal const short RECORD_NUMBER = 0x0203;
        /// <summary>
        /// RK holds one number in the compact RK form; MULRK holds several for adjacent cells of
        /// one row.
        /// </summary>
        internal const short RECORD_RK = 0x027E;
    }

    /// <summary>
    /// BIFF8 レコード番号 (シート読込み用)
    /// </summary>
    internal static class XlsDefine
    {
        internal const short XLS_RECORD_EOF = 0x000A;
        internal const short XLS_RECORD_COLINFO = 0x007D;
    }

    /// <summary>
    /// BIFF8 レコード番号 (リスト操作用)
    /// </summary>
    internal enum RecordID : short
    {
        CONTINUE = 0x003C,
        COLINFO = 0x007D,
        MULRK = 0x00BD,
        MULBLANK = 0x00BE,
        TXO = 0x01B6,
        BLANK = 0x0201,
        ROW = 0x0208,
        RK = 0x027E,
    }

    /// <summary>
    /// BIFF8 レコード番号 (名前定義用)
    /// </summary>
    internal enum RecordId : short
    {
        Name = 0x0018,
    }

    /// <summary>
    /// ファイル形式の定義
    /// </summary>
    internal static class FileFormat
    {
        /// <summary>
        /// BIFF8 レコード番号
        /// </summary>
        internal enum RecName : short
        {
            FORMULA = 0x0006,
            EOF = 0x000A,
            EXTERNSHEET = 0x0017,
            NAME = 0x0018,
            LABELSST = 0x00FD,
            BLANK = 0x0201,
            NUMBER = 0x0203,
            /// <summary>
            /// STRING follows a FORMULA record and holds the formula's cached text result.
            /// </summary>
            STRING = 0x0207,
            RK = 0x027E,
            STYLE = 0x0293,
            XF = 0x00E0,
        }
    }

    /// <summary>
    /// 処理結果
    /// </summary>
    internal static class XlsMisc
    {
        internal const int RET_NORMAL = 0;
        internal const int RET_ERROR = -1;
    }

    /// <summary>
    /// 定数定義
    /// </summary>
    internal static class Constants
    {
        /// <summary>
        /// 戻り値 (負の値は ErrorNo の値の符号を反転したもの)
        /// </summary>
        internal enum ReturnCode
        {
            XLSGLOBAL_SUCCESS = 0,
            XLS_NULL_BOOK = -3,
            XLS_OTHER_FORMAT = -34,
            XLS_STRING_OVER = -35,
        }
    }
}
