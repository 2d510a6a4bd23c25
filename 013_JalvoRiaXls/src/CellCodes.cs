namespace JalvoRia.Xls
{
    /// <summary>
    /// セル値の種別 (XlsStorage.GetCellData / XlsSheetData.GetCellData の戻り値)
    /// </summary>
    internal enum CellStatus
    {
        CELL_VOID = -1,
        CELL_BLANK = 0,
        CELL_INTEGER = 1,
        CELL_NUMERIC = 2,
        CELL_LOGICAL = 3,
        CELL_STRING = 4,
    }

    /// <summary>
    /// セル読込み (GetReadBin / GetData) の種別
    /// </summary>
    internal enum CELL_TYPE
    {
        BLANK = 0,
        STRING = 1,
        NUMERIC = 2,
    }

    /// <summary>
    /// FORMULA レコードの計算結果の種別 ([MS-XLS] FormulaValue)
    /// </summary>
    internal enum ERROR_FLAG
    {
        BOOLERROR = 1,
        FORMULAERROR = 2,
        STRING = 3,
    }

    /// <summary>
    /// エラー値 ([MS-XLS] BErr)
    /// </summary>
    internal enum ERROR_VALUE
    {
        NULL = 0x00,
        DIV = 0x07,
        VALUE = 0x0F,
        REF = 0x17,
        NAME = 0x1D,
        NUM = 0x24,
        NA = 0x2A,
    }
}
