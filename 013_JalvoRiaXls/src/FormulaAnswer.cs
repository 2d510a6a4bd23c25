namespace JalvoRia.Xls
{
    /// <summary>
    /// 数式の計算結果 (FORMULA レコードに書き込む値)
    /// </summary>
    internal class FormulaAnswer
    {
        internal int type;
        internal double num;
        internal string s;
        internal int len;
    }
}
