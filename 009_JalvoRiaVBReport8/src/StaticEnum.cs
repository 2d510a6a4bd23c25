namespace JalvoRia.VBReport8
{
    /// <summary>
    /// 끝내고 가는 방법
    /// </summary>
    public enum ReleaseExcelTask { 
        /// <summary>
        /// 다 끝내고 즉시 Dispose 될때 사용
        /// </summary>
        Dispose = 0,
        /// <summary>
        /// Output 이후 뒷처리
        /// </summary>
        OutputMethod = 1
    }
    /// <summary>
    /// 리포트 파일 형식
    /// </summary>
    public enum FileFormat
    {
        /// <summary>
        /// Values are explicit and not sequential, so keep each number as written; casting this
        /// enum to int yields exactly these values.
        /// </summary>
        OpenXMLWorkbook = 51, //.xlsx
        OpenXMLWorkbookMacroEnabled = 52, //.xlsm
        OpenXMLTemplate = 54, //.xltx
        OpenXMLTemplateMacroEnabled = 53, //.xltm
        OpenBinaryWorkbook = 50, //.xlsb
        OpenXMLAddIn = 55, //.xlam
        Excel8 = 56, //.xls
    }

    /// <summary>
    /// VBReport에서 리포팅 작업중 발생할 수 있는 에러를 보여주는 이벤트의 Callback 함수의 프로토타입
    /// </summary>
    public delegate void ReportErrorEventHandler(object sender, ReportErrorEventArgs e);
}
