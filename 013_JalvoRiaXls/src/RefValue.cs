namespace JalvoRia.Xls
{
    /// <summary>
    /// 値型を参照で共有するためのクラス
    /// </summary>
    internal class RefValue<T>
    {
        internal T value;
    }
}
