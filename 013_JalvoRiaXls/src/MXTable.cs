/*
 * Stores sparse values of type T by column index and row index in a three-level tree. MXTable
 * splits rows into 256 blocks of 256 (MXTableY), and each row is an MXTableX of 256 columns held
 * in eight 32-slot MXTableBase arrays. Each level keeps a minPos/maxPos range of occupied children
 * and a 256-bit flag bitmap from MXParent, updated as values are set and deleted. Children are
 * allocated on first write and nulled once empty; indices past each level's capacity are ignored.
 * RowInsert, condensing RowDelete and ColumnConvert shift rows or cells, carrying rows across
 * block boundaries, then rebuild ranges and bitmaps.
 */
using System;

namespace JalvoRia.Xls
{
	/// <summary>
	/// Fixed block of 32 slots; indices wrap modulo 32, so slot 33 would alias slot 1, and callers
	/// pass index % 32.
	/// </summary>
	internal class MXTableBase<T>
	{
		internal const int  BIT_PAR_BYTE = 8;
		internal const int  MAX_VALUE = int.MaxValue;

		internal const int tableSize = 32;
		T[] table = new T[32];

		public MXTableBase()
		{
		}
		internal virtual T GetData(int index)
		{
			return table[index % tableSize];
		}

		internal virtual void SetData(int index,T data)
		{
			table[index % tableSize] = data;
		}
		
	}

	internal class MXParent<T>
	{
		/// <summary>
		/// maxPos 0 with minPos int.MaxValue starts inverted, so IsValid() reports empty until the
		/// first SetData pulls both to the written index.
		/// </summary>
		internal int  maxPos = 0;
		internal const int  tableSize = 32;
		internal int minPos=MXTableBase<T>.MAX_VALUE;
		protected MXTableBase<T>[] au = new MXTableBase<T>[32];
		/// <summary>
		/// 32 bytes give 256 bits, one per child index: bit index % 8 of byte index / 8.
		/// </summary>
		protected byte[] flag = new byte[32];

		public MXParent()
		{

		}

		/// <summary>
		/// Column 40, for example, maps to byte 5, bit 0; indices at 256 or above report false
		/// instead of throwing.
		/// </summary>
		internal  bool IsValid(int index)
		{
			int fIndex = (index / MXTableBase<T>.BIT_PAR_BYTE);
			if (fIndex >= flag.Length)
			{
				return false;
			}
			if ((flag[fIndex] & (1 << (index % MXTableBase<T>.BIT_PAR_BYTE))) == 0)
			{
				return false;
			}
			return true;
		}

	    /// <summary>
	    /// Turns false when a RowDeletePos method pushes minPos past maxPos after the last entry
	    /// goes.
	    /// </summary>
	    internal bool IsValid()
	    {
		    if (minPos > maxPos)
		    {
			    return false;
		    }
		    return true;
	    }

	    internal MXTableBase<T> GetChild(int index)
	    {
			return au[index];
	    }

	    internal byte GetFlag(int index)
		{
			return flag[index];
		}

		/// <summary>
		/// Returns the live arrays, so changes made by callers such as RowDelete and RowInsert
		/// alter this object directly.
		/// </summary>
		internal MXTableBase<T>[] GetASP()
		{
			return au;
		}

		internal byte[] GetFSP()
		{
			return flag;
		}

	    internal  void SetFlag(int index)
	    {
		    int fIndex = (index / MXTableBase<T>.BIT_PAR_BYTE);
		    if (fIndex >= flag.Length)
		    {
			    return;
		    }
            flag[fIndex] |= (byte)((1 << (index % MXTableBase<T>.BIT_PAR_BYTE)));
	    }
    }

	/// <summary>
	/// One row of up to 256 columns, split into 8 blocks of 32 that are created on first write.
	/// </summary>
	internal class MXTableX<T>: MXParent<T>
	{
		internal const int tableSize = 8;
		internal MXTableBase<T>[] mx = new MXTableBase<T>[8];
		public MXTableX()
		{

		}
		
		/// <summary>
		/// The flag bit is checked first, so a deleted cell reads as absent even while its block
		/// still exists; data is left untouched on false.
		/// </summary>
		internal bool GetData(int index, ref T data)
		{
			if (!IsValid(index))
			{
				return false;
			}
			// Column 40, for example, is block 1, slot 8.
			int mxPos = index / MXTableBase<T>.tableSize;
			if ((mxPos >= tableSize) || (mx[mxPos] == null))
			{
				return false;
			}
			data = mx[mxPos].GetData(index % MXTableBase<T>.tableSize);
			return true;
		}
		internal void SetData(int index, T data)
		{
			int mxPos = index / MXTableBase<T>.tableSize;
			if (mxPos >= tableSize)
			{
				return;
			}
			// Writing null acts as a delete; for a value-type T this comparison is always false,
			// so this path runs only for reference types.
			if (data == null)
			{
				if (mx[mxPos] == null)
				{
					return;
				}
				mx[mxPos].SetData(index % MXTableBase<T>.tableSize, default(T));
				RowDeletePosX(index);
				return;
			}
			if (mx[mxPos] == null)
			{
				mx[mxPos] = new MXTableBase<T>();
			}
			mx[mxPos].SetData(index % MXTableBase<T>.tableSize, data);
			// The range only widens here; RowDeletePosX narrows it.
			if (minPos > index)
			{
				minPos = index;
			}
			if (maxPos < index)
			{
				maxPos = index;
			}
			SetFlag(index);
		}
		internal void DeleteData(int index)
		{
			int mxPos = index / MXTableBase<T>.tableSize;
			if (mxPos >= tableSize)
			{
				return;
			}
			if (mx[mxPos] == null)
			{
				return;
			}
			mx[mxPos].SetData(index % MXTableBase<T>.tableSize, default(T));
			RowDeletePosX(index);
		}
		/// <summary>
		/// Positive count shifts cells from index rightwards by count; negative count shifts
		/// leftwards, both within columns 0..255. Each moved cell is copied to its target, then its
		/// source is deleted.
		/// </summary>
		internal void ColumnConvert(int index, int count)
		{
			const int  END_COLUMN = 255;
			if ((index / MXTableBase<T>.tableSize) >= tableSize)
			{
				return;
			}
			T data = default(T);
			if (count > 0)
			{
				// Walking down from 255 reads each source before it can be overwritten: with index
				// 2 and count 3, column 252 moves to 255 first and column 2 to 5 last.
				for (int i = END_COLUMN; (i - count) >= index; i--)
				{
					if (GetData(i - count, ref data) && (data != null))
					{
						SetData(i, data);
						DeleteData(i - count);
					}
				}
			}
			else
			{
				count = (0 - count);
				// With index 10 and count -2, column 12 moves to 10 and column 255 to 253; columns
				// 254 and 255 have no source and are cleared.
				for (int i = index; i <= END_COLUMN; i++)
				{
					int tmpI = (i + count);
					if ((tmpI <= END_COLUMN) && GetData(tmpI, ref data) && (data != null))
					{
						SetData(i, data);
						DeleteData(tmpI);
					}
					else if (GetData(i, ref data) && (data != null))
					{
						DeleteData(i);
					}
				}
			}
		}

		/// <summary>
		/// Reads stored values, not flags, so the slot must already hold default. With range 3..10,
		/// deleting 3 while 4 and 5 are empty leaves minPos 6; deleting the only cell moves minPos
		/// past maxPos.
		/// </summary>
		internal void RowDeletePosX(int index)
		{
			if (index == minPos)
			{
				minPos++;
				int mxPos;
				while (minPos <= maxPos)
				{
					mxPos = minPos / MXTableBase<T>.tableSize;
					if ((mx[mxPos] != null) && (mx[mxPos].GetData(minPos % MXTableBase<T>.tableSize) != null))
					{
						break;
					}
					minPos++;
				}
			}
			if (index == maxPos)
			{
				maxPos--;
				int mxPos;
				while (maxPos >= minPos)
				{
					mxPos = maxPos / MXTableBase<T>.tableSize;
					if ((mx[mxPos] != null) && (mx[mxPos].GetData(maxPos % MXTableBase<T>.tableSize) != null))
					{
						break;
					}
					maxPos--;
				}
			}
			int fIndex = (index / MXTableBase<T>.BIT_PAR_BYTE);

			if (fIndex >= flag.Length)
			{
				return;
			}
			flag[fIndex] &= (byte)(255 ^ (1 << (index % MXTableBase<T>.BIT_PAR_BYTE)));
		}

	}

	/// <summary>
	/// 256 rows, each an MXTableX, with one flag bit per occupied row.
	/// </summary>
	internal class MXTableY<T>:MXParent<T>
	{
		internal const int tableSize = 256;
		internal MXTableX<T>[] mx = new MXTableX<T>[MXTableY<T>.tableSize];
		
		public MXTableY()
		{
		}

		internal MXTableX<T> GetChild(int index)
		{
			return mx[index];
		}

		internal MXTableX<T>[] GetASP()
		{
			return mx;
		}
		
		internal bool GetData(int index,int y, ref T data)
		{
			if ((y >= MXTableY<T>.tableSize) || (mx[y] == null))
			{
				return false;
			}
			return mx[y].GetData(index, ref data);
		}

		internal void SetData(int index,int y, T data)
		{
			if (y >= MXTableY<T>.tableSize)
			{
				return;
			}
			if (mx[y] == null)
			{
				mx[y] = new MXTableX<T>();
			}
			mx[y].SetData(index, data);
			SetFlag(y);
			if (minPos > y)
			{
				minPos = y;
			}
			if (maxPos < y)
			{
				 maxPos = y;
			}
		}
		/// <summary>
		/// Drops the row once its last cell goes, so RowDeletePos can find the new range by testing
		/// rows for null.
		/// </summary>
		internal void DeleteData(int index, int y)
		{
			if (y >= tableSize)
			{
				return;
			}
			if (mx[y] == null)
			{
				return;
			}
			mx[y].DeleteData(index);
			if (!(mx[y].IsValid()))
			{
				mx[y] = null;
				RowDeletePos(y);
			}
		}
		/// <summary>
		/// Removes the row without moving the rows below it.
		/// </summary>
		internal void RowDelete(int y)
		{
			if (y >= tableSize)
			{
				return;
			}
			if (mx[y] == null)
			{
				return;
			}
			mx[y] = null;
			RowDeletePos(y);
		}
		internal void ColumnConvert(int y, int x, int count)
		{
			if (y >= tableSize)
			{
				return;
			}
			if (mx[y] == null)
			{
				return;
			}
			mx[y].ColumnConvert(x, count);
		}

		internal void RowDeletePos(int index)
		{
			if (index == minPos)
			{
				minPos++;
				while (minPos <= maxPos)
				{
					if (mx[minPos] != null)
					{
						break;
					}
					minPos++;
				}
			}
			if (index == maxPos)
			{
				maxPos--;
				while (maxPos >= minPos)
				{
					if (mx[maxPos] != null)
					{
						break;
					}
					maxPos--;
				}
			}
			int fIndex = (index / MXTableBase<T>.BIT_PAR_BYTE);

			if (fIndex >= flag.Length)
			{
				return;
			}
			flag[fIndex] &= (byte)(255 ^ (1 << (index % MXTableBase<T>.BIT_PAR_BYTE)));
		}

	}

	/// <summary>
	/// Splits y into block y / 256 and row y % 256, so rows reach 65535.
	/// </summary>
	internal class MXTable<T>:MXParent<T>
	{
		internal const int tableSize = 256;
		internal MXTableY<T>[] mx = new MXTableY<T>[MXTable<T>.tableSize];
		
		public MXTable()
		{
		}

		internal MXTableY<T> GetChild(int index)
		{
			return mx[index];
		}

		internal MXTableY<T>[] GetASP()
		{
			return mx;
		}
		
		/// <summary>
		/// Row 700, for example, is block 2, row 188.
		/// </summary>
		internal bool GetData(int index,int y, ref T data)
		{
			int mxPos = y / MXTable<T>.tableSize;
			if ((mxPos >= MXTable<T>.tableSize) || (mx[mxPos] == null))
			{
				return false;
			}
			return mx[mxPos].GetData(index, y % MXTable<T>.tableSize, ref data);
		}

		internal void SetData(int index,int y, T data)
		{
			int mxPos = y / MXTable<T>.tableSize;
			if (mxPos >= MXTable<T>.tableSize)
			{
				return;
			}
			if (mx[mxPos] == null)
			{
				mx[mxPos] = new MXTableY<T>();
			}
			mx[mxPos].SetData(index, y % MXTable<T>.tableSize, data);
			SetFlag(mxPos);
			if (minPos > mxPos)
			{
				minPos = mxPos;
			}
			if (maxPos < mxPos)
			{
				maxPos = mxPos;
			}
		}

		internal void DeleteData(int index, int y)
		{
			int mxPos = y / MXTable<T>.tableSize;
			if (mxPos >= MXTable<T>.tableSize)
			{
				return;
			}
			if (mx[mxPos] == null)
			{
				return;
			}
			mx[mxPos].DeleteData(index, y % MXTable<T>.tableSize);
			if (!(mx[mxPos].IsValid()))
			{
				mx[mxPos] = null;
				RowDeletePos(mxPos);
			}
		}

		/// <summary>
		/// A zero count returns before anything is touched.
		/// </summary>
		internal void ColumnConvert(int y, int x, int count)
		{
			if (count == 0)
			{
				return;
			}
			int mxPos = y / MXTable<T>.tableSize;
			if (mxPos >= MXTable<T>.tableSize)
			{
				return;
			}
			int yPos = y % MXTable<T>.tableSize;
			if (mx[mxPos] == null)
			{
				return;
			}
			mx[mxPos].ColumnConvert(yPos, x, count);
		}
		/// <summary>
		/// Without condense the row is only emptied. With condense each later row moves up one:
		/// each block shifts its rows down by one, and slot 255 takes row 0 of the next block,
		/// which the next pass then shifts out of slot 0.
		/// </summary>
		internal void RowDelete(int y, bool condense)
		{
			int mxPos = y / MXTable<T>.tableSize;
			const int END_MX_TABLE = (MXTable<T>.tableSize - 1);
			if (mxPos >= MXTable<T>.tableSize)
			{
				return;
			}
			int yPos = y % MXTable<T>.tableSize;
			if (mx[mxPos] != null)
			{
				mx[mxPos].RowDelete(yPos);
			}
			if (!condense)
			{
				return;
			}
			const int END_MXTABLEX = (MXTableY<T>.tableSize - 1);
			int firstMxPos = mxPos;
			int i;
			for (i = mxPos; i <= END_MX_TABLE; i++)
			{
				// Only the first block starts at the deleted row; later blocks shift from slot 0.
				int first_yPos = (firstMxPos == i) ? yPos : 0;
				MXTableX<T> childMXX = null;
				if ((i < END_MX_TABLE) && (mx[i + 1] != null))
				{
					childMXX = mx[i + 1].GetChild(0);
				}
				if ((mx[i] != null) || (childMXX != null))
				{
					if (mx[i] == null)
					{
						mx[i] = new MXTableY<T>();
					}
					MXTableY<T> child = mx[i];
					MXTableX<T>[] au = child.GetASP();
					byte[] flag = child.GetFSP();

					if (child.IsValid())
					{
						// With first_yPos 10, for example, the 245 entries in slots 11..255 move
						// to 10..254.
						Array.Copy(au, first_yPos + 1, au, first_yPos, END_MXTABLEX - first_yPos);
						au[END_MXTABLEX] = childMXX;
						child.minPos = MXTableBase<T>.MAX_VALUE;
						child.maxPos = 0;
						Array.Clear(flag, 0, MXTableY<T>.tableSize / MXTableBase<T>.BIT_PAR_BYTE);
						for (int y2 = 0; y2 <= END_MXTABLEX; y2++)
						{
							if (au[y2] != null)
							{
								if (child.minPos == MXTableBase<T>.MAX_VALUE)
								{
									child.minPos = y2;
								}
								child.maxPos = y2;
								child.SetFlag(y2);
							}
						}
					}
					else if (childMXX != null)
					{
						au[END_MXTABLEX] = childMXX;
						SetFlag(i);
						if (minPos > i)
						{
							minPos = i;
						}
						child.minPos = child.maxPos = END_MXTABLEX;
						child.SetFlag(END_MXTABLEX);
					}
					// A block left with no rows is nulled so the top-level range stays on occupied
					// blocks.
					if (!(child.IsValid()))
					{
						mx[i] = null;
						RowDeletePos(i);
					}
				}
			}
		}

		/// <summary>
		/// Opens an empty row at y by shifting later rows down one. Each block's slot 255 is saved
		/// before the shift and placed at the start of the next block. In the first block nothing
		/// is carried, so slot yPos becomes empty. A row shifted out of the last block's slot 255
		/// is dropped.
		/// </summary>
		internal void RowInsert(int y)
		{
			int mxPos = y / MXTable<T>.tableSize;
			const int END_MX_TABLE = (MXTable<T>.tableSize - 1);
			if (mxPos >= MXTable<T>.tableSize)
			{
				return;
			}
			int yPos = y % MXTable<T>.tableSize;
			int firstMxPos = mxPos;
			const int END_MXTABLEX = (MXTableY<T>.tableSize - 1);
			MXTableX<T> lastChildMXX = null;
			for (int i = mxPos; i <= END_MX_TABLE; i++)
			{
				int first_yPos = (firstMxPos == i) ? yPos : 0;
				// Absent blocks are skipped unless a row is carried into them, which creates the
				// block.
				if ((mx[i] != null) || (lastChildMXX != null))
				{
					if (mx[i] == null)
					{
						mx[i] = new MXTableY<T>();
						SetFlag(i);
						if (maxPos < i)
						{
							maxPos = i;
						}
					}
					MXTableY<T> child = mx[i];
					MXTableX<T>[] au = child.GetASP();
					byte[] flag = child.GetFSP();
					MXTableX<T> childMXX = child.GetChild(END_MXTABLEX);
					// Only a block holding rows is shifted; a new empty block just receives the
					// carried row.
					if (child.IsValid())
					{
						for (int weekY = END_MXTABLEX; weekY > first_yPos; weekY--)
						{
							au[weekY] = au[weekY - 1];
						}
					}
					au[first_yPos] = lastChildMXX;
					lastChildMXX = childMXX;
					// Every index may have moved, so the range and bitmap are rebuilt by scanning
					// all 256 slots.
					child.minPos = MXTableBase<T>.MAX_VALUE;
					child.maxPos = 0;
					Array.Clear(flag, 0, MXTableY<T>.tableSize / MXTableBase<T>.BIT_PAR_BYTE);
					for (int y2 = 0; y2 <= END_MXTABLEX; y2++)
					{
						if (au[y2] != null)
						{
							if (child.minPos == MXTableBase<T>.MAX_VALUE)
							{
								child.minPos = y2;
							}
							child.maxPos = y2;
							child.SetFlag(y2);
						}
					}
					if (!(child.IsValid()))
					{
						mx[i] = null;
						RowDeletePos(i);
					}
				}
			}
		}
		
		internal void RowDeletePos(int index)
		{
			if (index == minPos)
			{
				minPos++;
				while (minPos <= maxPos)
				{
					if (mx[minPos] != null)
					{
						break;
					}
					minPos++;
				}
			}
			if (index == maxPos)
			{
				maxPos--;
				while (maxPos >= minPos)
				{
					if (mx[maxPos] != null)
					{
						break;
					}
					maxPos--;
				}
			}
			int fIndex = (index / MXTableBase<T>.BIT_PAR_BYTE);

			if (fIndex >= flag.Length)
			{
				return;
			}
			// The mask clears only this index's bit; index 13 clears bit 5 of byte 1 using mask
			// 223.
			flag[fIndex] &= (byte)(255 ^ (1 << (index % MXTableBase<T>.BIT_PAR_BYTE)));
		}
	}
}
