using System;
using System.Collections.Generic;
using System.Collections;

namespace JalvoRia.VBReport8
{
    /// <summary>
    /// 検索用の比較を行うIComparerクラス。
    /// </summary>
    /// <remarks>
    /// 照合順序で検査に指定されているCultureの情報を使用します。
    /// </remarks>
    class SearchComparer : IComparer
    {
        /// <summary>
        /// 比較を行います。
        /// </summary>
        /// <param name="data1">比較する値1</param>
        /// <param name="data2">比較する値2</param>
        /// <returns>比較した値の優劣</returns>
        public int Compare(object data1, object data2)
        {
            //文字列として比較する
            string infoName = ((SheetNameInfo)data1).sheetName.ToLower();
            // The second argument must be a plain string, not a SheetNameInfo, so the comparer
            // only fits lookups by name; the wrong type throws.
            string wantedName = ((string)data2).ToLower();

            // 照合順序で検査に指定されているCultureの情報を使用する
            return infoName.CompareTo(wantedName);
        }
    }
}
