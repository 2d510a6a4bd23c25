/*
 * Parses a page list such as "1,3,5,15-" into inclusive from-to pairs, and Check tells whether a
 * 1-based page falls in any of them. A null or blank list becomes "1-", which means every page.
 */
using System.Collections.Generic;

namespace JalvoRia.VBReport8
{
	/// <summary>
	/// ページの範囲 ("1,3,5,15-" や "1-20"。空は全ページ)
	/// </summary>
	public class FromTo
	{
		private List<int[]> ranges = new List<int[]>();

		public FromTo(string range)
		{
			if (string.IsNullOrEmpty(range) || range.Trim().Length == 0)
			{
				range = "1-";
			}
			foreach (string part in range.Split(','))
			{
				string[] ends = part.Split('-');
				int from, to;
				// A part with more than one dash, or an end that is not a number, is skipped
				// without error. "15-" gives 15 to int.MaxValue, and "-3" gives 1 to 3.
				if (ends.Length > 2 || !Parse(ends[0], 1, out from))
				{
					continue;
				}
				if (ends.Length == 1)
				{
					to = from;
				}
				else if (!Parse(ends[1], int.MaxValue, out to))
				{
					continue;
				}
				this.ranges.Add(new int[] { from, to });
			}
		}

		/// <summary>空はその端 (empty), 数でなければ false</summary>
		private static bool Parse(string text, int empty, out int value)
		{
			text = text.Trim();
			if (text.Length == 0)
			{
				value = empty;
				return true;
			}
			return int.TryParse(text, out value);
		}

		/// <summary>ページ (1 から) が範囲に入るかどうか</summary>
		public bool Check(int page)
		{
			foreach (int[] range in this.ranges)
			{
				if (range[0] <= page && page <= range[1])
				{
					return true;
				}
			}
			return false;
		}
	}
}
