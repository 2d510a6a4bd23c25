namespace JalvoRia.VBReport8
{
    /// <summary>
    /// 作成するブックの Excel のバージョン
    /// </summary>
    public enum xlsVersion
    {
    }

    /// <summary>
    /// 変数名 (**name) の挿入方法 (XlsVarName.insertMode のビット)
    /// </summary>
    public enum VarInsertMode
    {
    }

    /// <summary>
    /// ストリームモード
    /// </summary>
    public enum StreamMode
    {
    }

    /// <summary>
    /// 最終位置の求め方
    /// </summary>
    public enum MaxEndPoint
    {
        Max = 1,
    }

    /// <summary>
    /// セル属性の詳細の種類
    /// </summary>
    public enum AttrType
    {
        Format = 1,
    }
}
