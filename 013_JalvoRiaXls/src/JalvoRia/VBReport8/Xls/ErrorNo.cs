namespace JalvoRia.VBReport8
{
    /// <summary>
    /// エラー番号
    /// </summary>
    /// <remarks>
    /// The engine returns its failures as negative codes and XlsCore.SetError stores their
    /// absolute value, so the values below 200 are the engine's own codes. The others are set by
    /// name only.
    /// </remarks>
    public enum ErrorNo
    {
        NoError = 0,
        OK = 0,
        NotOpened = 3,
        ClearFailed = 20,
        CopyFailed = 21,
        PasteFailed = 22,
        InvalidCell = 32,
        InvalidParameter = 34,
        StringTooLong = 35,
        VarNameNotFound = 37,
        WriteFailed = 40,
        InvalidFormula = 100,
        AlreadyOpened = 201,
        BookNotSelected = 202,
        FileNotFound = 203,
        FileNameTooLong = 204,
        SheetNotFound = 205,
        TemplateNotFound = 206,
        TemporaryFile = 207,
        OpenFailed = 208,
        Timeout = 209,
        InvalidData = 210,
        BreakFailed = 211,
        StreamWrite = 212,
        RangeOver = 213,
        CantUpdateNewExcelFile = 214,
        NullReferenceException = 215,
        SectionCopyError = 216,
        ExcelNotInstalled = 217,
        ExcelObjectIsInvalid = 218,
        ExcelObjectVersionIsInvalid = 219,
        UserStopped = 220,
        UserStoppedAfterPrint = 221,
        PrintFailed = 222,
    }
}
