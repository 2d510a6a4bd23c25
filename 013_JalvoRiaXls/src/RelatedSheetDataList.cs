namespace JalvoRia.Xls
{
    /// <summary>
    /// <see cref="RelatedSheetDataList"/>
    /// 置換処理のために使用するリスト。
    /// </summary>
    internal class RelatedSheetDataList
    {
        /// <summary>
        /// シート参照の開始座標
        /// </summary>
        internal RefValue<int> sPoint = new RefValue<int>();

        /// <summary>
        /// シート参照の終了座標
        /// </summary>
        internal RefValue<int> ePoint = new RefValue<int>();


        /// <summary>
        /// シート初期値リスト
        /// </summary>
        internal XlsList list00e5 = new XlsList();


        /// <summary>
        /// シート計算式リスト
        /// </summary>
        internal XlsList list007d = new XlsList();

        /// <summary>
        /// シート配列情報リスト
        /// </summary>
        internal XlsListEs list0208 = new XlsListEs();

        /// <summary>
        /// シート4次元検索データ
        /// </summary>
        internal XlsVarName xlsVarName = new XlsVarName();
    }
}
