namespace JalvoRia.Xls
{
    /// <summary>
    /// 数式トークンのオペランドの種類 (XlsListEx.FormulaParam)
    /// </summary>
    /// <remarks>
    /// The values are those the formula code tests: 1 a cell reference, 2 an area, 5 a
    /// variable-length operand, 6 and 7 tokens whose operands are never moved.
    /// </remarks>
    internal enum MatrixDivide : byte
    {
        ok = 0,
        xys = 1,
        xyw = 2,
        rcs = 3,
        variable = 5,
        error = 6,
        unknown = 7,
    }

    /// <summary>
    /// 配列定数の要素の種類 ([MS-XLS] SerAr)
    /// </summary>
    internal enum TableType : byte
    {
        Number = 1,
        String = 2,
        Bool = 4,
    }

    /// <summary>
    /// ブロック編集のクリップボードの状態
    /// </summary>
    internal enum ClipModes
    {
        NoData = 0,
        BlockMode,
        RowMode,
        ColumnMode,
    }
}
