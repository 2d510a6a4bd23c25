/*
 * Orders SheetNameInfo items by sheet name, ignoring case.
 */
using System;
using System.Collections.Generic;
using System.Collections;

namespace JalvoRia.VBReport8
{
    /// <summary>
    /// ソート用の比較を行うIComparerクラス。
    /// </summary>
	class SortComparer : IComparer
	{
        /// <summary>
        /// 比較を行います。
        /// </summary>
        /// <param name="data1">比較する値1</param>
        /// <param name="data2">比較する値2</param>
        /// <returns>比較した値の優劣</returns>
		public int Compare(object data1, object data2)
		{
			SheetNameInfo sheetInfo1 = (SheetNameInfo)data1;
			SheetNameInfo sheetInfo2 = (SheetNameInfo)data2;

			// シート名での比較とする。
			string sheetName1 = sheetInfo1.sheetName.ToLower();
			string sheetName2 = sheetInfo2.sheetName.ToLower();
			// Both names are lowercased with current-culture rules and compared
			// culture-sensitively: "Data" equals "data", and "Sheet10" sorts before "Sheet2"
			// because '1' precedes '2'.
			return sheetName1.CompareTo(sheetName2);
		}
    }
}
