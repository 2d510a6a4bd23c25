using System;
using System.Drawing;
using System.Text;

namespace JalvoRia.Xls
{
	/// <summary>
	/// Cell-record list for one sheet that also keeps mxTable, a row and column index over the same
	/// nodes. Every add and delete goes through AddRecord or DeleteRecord so the linked list and
	/// mxTable stay in step.
	/// </summary>
	internal class XlsListEx: XlsList
	{
		internal RelatedSheetDataList sheetDataList = new RelatedSheetDataList();			//Blocks of cells and display regions
		internal Rectangle clipArea;					//Size of the paste area
		internal XlsList clipList = new XlsList();		//Blocks of cells copied from the rectangular selection
		internal XlsList clipListMergeCell = new XlsList();
		/// <summary>
		/// Sparse index of nodes. The outer level is row / 256, the inner level is row % 256, and
		/// the leaf is keyed by the node position. Top walks it backwards to find a row's
		/// predecessor without scanning the list.
		/// </summary>
		internal MXTable<XlsListNode> mxTable = new MXTable<XlsListNode>();
		internal string cellDataString;					//Used in calculating operations
		internal ClipModes clipMode;					//Block Editing Mode
	
		#region Formula conversion and conversion inspection constants
		internal const int FORMULATE_CONVERT_ERROR	= -1;
		internal const int FORMULATE_NO_CONVERT		= 0;
		internal const int FORMULATE_CONVERT_DONE		= 1;
		internal const int FORMULATE_INVALIDADDRESS	= 2;
		#endregion

		#region Return value constants for recording operations
		internal const int LEX_SUCCESS				= 0;
		internal const int LEX_OPERATION_ERROR		= -1;
		internal const int LEX_X_LIMIT_ERROR		= -2;
		internal const int LEX_Y_LIMIT_ERROR		= -3;
		internal const int LEX_FORMULATE_ERROR		= -4;
		internal const int LEX_PARAMETER_ERROR		= -5;
		#endregion


		#region Constructor initialization

		public XlsListEx()
		{
		}

		#endregion


		#region List operation

		/// <summary>
		/// Positions the read cursor just before the first record of row sy. The sx argument is not
		/// used in the search.
		/// </summary>
		internal override void Top(int sx, int sy)
		{
			XlsListNode prevNode = null;

			Top(sx, sy, ref prevNode);
		}

		/// <summary>
		/// Finds the last record whose row is below sy and sets nextNode to it, so the next read
		/// starts at row sy or just before it. For sy &lt;= 0 or sy &gt;= 65536 only base.Top()
		/// runs, so reading starts from the first node. prev is updated only when the caller passes
		/// a non-null value.
		/// </summary>
		internal override void Top(int sx, int sy, ref XlsListNode prev)
		{
			base.Top();

			if ((sy <= 0)
				|| (mxTable == null) || (sy >= 65536)
				)
			{
				return;
			}

			XlsListNode recordNode = null;

			// cs is the outer mxTable slot that holds row sy. For example, row 600 gives slot 2
			// and inner index 600 % 256 = 88.
			int cs = sy / 256;


			for (int cy = cs ; cy >= mxTable.minPos ; cy --)
			{
                // Each flag covers 8 slots. An empty group jumps cy to the group's first slot, and
                // the loop decrement then lands on the last slot of the previous group. For
                // example, cy = 19 becomes 16 and then 15.
                if (mxTable.GetFlag(cy / 8) == 0)
                {
                    cy = cy / 8 * 8;
                    continue;
                }

                MXTableY<XlsListNode> cty = mxTable.GetChild(cy);
				
				if (cty == null)
					continue;

                int cx = cty.maxPos;
				
				// Only the slot that holds sy starts at sy's own row. Earlier slots start from
				// their highest used row.
				if (cy == cs)
					cx = sy % 256;


                for ( ; cx >= cty.minPos; cx--)
				{
                    if (cty.GetFlag(cx / 8) == 0)
                    {
                        cx = cx / 8 * 8;
                        continue;
                    }

					// Skips sy itself, so the node found lies strictly before row sy.
					if (cy * 256 + cx >= sy)
						continue;

					MXTableX<XlsListNode> ctx = cty.GetChild(cx);
					
					if (ctx == null)
						continue;

					for (int pos = ctx.maxPos; pos >= ctx.minPos; pos--)
					{					
						if (!ctx.GetData(pos, ref recordNode))
							continue;

						if (recordNode == null)
							continue;

						nextNode = recordNode;
						if (prev != null)
							prev = recordNode.xlsNode;

						return;
					}
				}
			}
		}


		/// <summary>
		/// Links newNode after prev, or at the head when prev is null, and registers it in mxTable.
		/// xlsNode is the back pointer, and both neighbours are relinked here. dataSize counts each
		/// record's body plus a 4-byte id and length header.
		/// </summary>
		internal override int AddRecord(XlsListNode prev, XlsListNode newNode)
		{
			mxTable.SetData(newNode.sx, newNode.sy, newNode );
	
			dataSize += newNode.len + 4;	//4Write ID field or length from length field
			dataCount++;

			newNode.xlsNode = prev;
			if (prev != null)
			{
				newNode.nextNode = prev.nextNode;
				nextNode = prev.nextNode;
				prev.nextNode = newNode;

				// Appending after the current tail moves the tail to the new node.
				if (prev == appendNode)
					appendNode = newNode;
			}
			else
			{
				newNode.nextNode = firstNode;
				nextNode = newNode.nextNode;
				firstNode = newNode;
			}

			if (nextNode != null)
			{
				nextNode.xlsNode = newNode;
			}
			if (appendNode == null)
				appendNode = newNode;
			
			nowNode = newNode;
			return 0;
		}


		/// <summary>
		/// Pre-links readNode as newNode's successor before the normal add. AddRecord then
		/// overwrites nextNode from prev.
		/// </summary>
		internal override int InsertRecord(XlsListNode prev, XlsListNode readNode, XlsListNode newNode)
		{
			newNode.nextNode = readNode;
			if (readNode != null)
				readNode.xlsNode = newNode;
			
			return AddRecord(prev, newNode);
		}


		internal override int DeleteRecord(XlsListNode deleteNode, XlsListNode prev)
		{
			return DeleteRecord(deleteNode, prev, true);
		}


		/// <summary>
		/// isMxTableDelete false leaves the mxTable entry alone, for callers that have already
		/// removed or rebuilt it. The back pointer of the following node is fixed before base
		/// unlinks the node.
		/// </summary>
		internal int DeleteRecord(XlsListNode deleteNode, XlsListNode prev, bool isMxTableDelete)
		{
			if (isMxTableDelete)
				mxTable.DeleteData( deleteNode.sx, deleteNode.sy );

			XlsListNode prevNode = deleteNode.xlsNode;

			if (deleteNode.nextNode != null)
			{
				deleteNode.nextNode.xlsNode = prevNode;
			}
			
			return base.DeleteRecord(deleteNode, prev);
		}
		#endregion


		#region Insert into list (range specified)

		/// <param name="sx">x coordinate</param>
		/// <param name="sy">y coordinate</param>
		///<summary>
		/// Append a record at the specified position in the list.
		/// The specified position is x, y
		///</summary>
		internal override int SortedAppend(short id, short len, byte[] data, ushort sy, short sx, short ex, int last, short dataLength)
		{
			return SortedAppend(id, len, data, 0, sy, sx, ex, last, dataLength);
		}


		/// <summary>
		/// Inserts a record in position order (row, first column, last column). A record with the
		/// same position replaces the existing one. A record that lands inside a MULRK or MULBLANK
		/// run on the same row is handed to SeparateRecord so the run can be split. A non-zero last
		/// skips the search and appends at the tail, so the caller must already be supplying
		/// records in order.
		/// </summary>
		internal override int SortedAppend(short id, short len, byte[] data, int index, ushort sy, short sx, short ex, int last, short dataLength)
		{
			// dataLength is never smaller than the record body length.
			if (dataLength < len)
				dataLength = len;
				
			XlsListNode apNode = CreateRecord(id, len, data, index, sy, sx, ex, dataLength);
			if (apNode == null)
				return -1;

			uint newPos	= apNode.pos;
			
			//Create cross-reference array if it has not been created yet
			if (mxTable == null)
				mxTable = new MXTable<XlsListNode>();

			if (last != 0)
				return AddRecord( appendNode, apNode );
			

			XlsListNode prevNode = null;
			XlsListNode	readNode = null;
			
			Top(sx, sy, ref prevNode);
            readNode = nextNode;

			while( readNode != null )
			{
				uint readPos = readNode.pos;

				if (sy == readNode.sy && (readNode.id == XlsRecordId.RECORD_MULRK || readNode.id == XlsRecordId.RECORD_MULBLANK))
				{
					// The pos of a run record carries its first column in bits 8..15 and its last
					// column in bits 0..7.
					short startX = (short)((readPos >> 8) & 0xff);
					short endX = (short)(readPos & 0xff);
					if (sx >= startX && sx <= endX)
					{
						return SeparateRecord(readNode.id, prevNode, readNode, apNode, sx, sy, startX, endX);
					}					
				}
				
				if (newPos <= readPos)
				{
					if (newPos == readPos)
					{
						DeleteRecord(readNode, prevNode);
						AddRecord(prevNode, apNode);						
					}
					
					else
						return InsertRecord( prevNode, readNode, apNode );

					return 0;
				}

				prevNode = readNode;
				readNode = readNode.nextNode;
			}
			
			return AddRecord( appendNode, apNode );
		}



		/// <summary>
		/// Looks up the cell at (sx, sy), including cells held inside MULBLANK or MULRK runs. It
		/// returns 0 when the cell is found and -1 when it is not. For a run, xf and, for MULRK, rk
		/// are the values of the one requested column, and data is the whole run record.
		/// </summary>
		internal int CellDataGet(int sx, int sy, ref short rid, ref byte[] data, ref short xf, ref int rk)
		{
			short			len		= -1;
			short   		id		= -1;
			byte[]			recordData = null;
			bool		found		= false;
			XlsListNode 	prevNode	= null;
			ushort			yIndex		= 0;
			ushort			xIndex		= 0;

			Top(0, sy, ref prevNode);

			while(SortedRead(ref id, ref len, ref recordData, 0) == 0)
			{
				yIndex = XlsBitConverter.ToUInt16(recordData, 0);
				
				// Top may leave the cursor on earlier rows, so those rows are skipped until row sy
				// is reached.
				if(yIndex < sy)
					continue;
				
				if(yIndex > sy)
					break;
				
				if(( XlsStorage.IsValidDataId_SGL(id) ) || (id == 0x205))
				{
					xIndex = XlsBitConverter.ToUInt16(recordData, 2);
					if(xIndex == sx)
					{
						rid = id;
						xf = XlsBitConverter.ToInt16(recordData, 4);
						data = recordData;
						found = true;
						break;
					}
				}

				if(id == XlsRecordId.RECORD_MULBLANK)
				{
					xIndex = XlsBitConverter.ToUInt16(recordData, 2);
					// MULBLANK holds 2 bytes per cell after row, first column and a 2-byte
					// trailing last column. A len of 12 gives (12 - 6) / 2 = 3 cells.
					short xs = (short)((len-6)/2);
					short xStart = (short)xIndex;
					short xEnd = (short)(xs + xStart);
					if(sx >= xStart && sx < xEnd)
					{
						short pos = (short)(sx-xStart);
						int baseIndex = 4;
						data = recordData;
						rid = id;
						xf = XlsBitConverter.ToInt16(data, baseIndex + pos*2);
						found = true;
						break;
					}
				}

				if(id == XlsRecordId.RECORD_MULRK)
				{
					xIndex = XlsBitConverter.ToUInt16(recordData, 2);
					// MULRK holds 6 bytes per cell, an xf followed by a 4-byte RK. A len of 18
					// gives (18 - 6) / 6 = 2 cells.
					short xs = (short)((len-6)/6);
					short xStart = (short)xIndex;
					short xEnd = (short)(xs + xStart);
					if(sx >= xStart && sx < xEnd)
					{
						short pos = (short)(sx-xStart);
						int baseIndex = 4;
						data = recordData;
						rid = id;
						xf = XlsBitConverter.ToInt16(data, baseIndex + pos*6);
						rk = XlsBitConverter.ToInt32(data, baseIndex + pos*6 + 2);
						found = true;
						break;
					}
				}
			}

			if(!found)
				return -1;
			return 0;
		}


		/// <summary>
		/// Reads a cell and classifies its value. The return values are: -1 for no cell or an
		/// unreadable cell, 0 for blank, 1 for an integral RK in num, 2 for a double in dbl
		/// (FORMULATE_INVALIDADDRESS is reused for this, and a formula's numeric result also
		/// returns 2), 3 for a boolean or error in dbl, 4 for a 4-byte string table index in data,
		/// 5 for a formula string result, and 6 for a LABEL's characters in data. A true boolean is
		/// stored as -1 and a false one as 0. Error codes are mapped to 1..7 by the table, and any
		/// other code is mapped to 8.
		/// </summary>
		internal int CellDataGetEx(int sx, int sy, ref int num, ref double dbl, ref byte[] data, ref short xf, ref string formulaString, XlsBookData bookData)
		{
			byte[] recordData = null;
			short id = -1;
			int rk = -1;
			if(CellDataGet( sx, sy, ref id, ref recordData, ref xf, ref rk) != 0)	// No data
				return FORMULATE_CONVERT_ERROR;

			if(id == XlsRecordId.RECORD_BLANK || id == XlsRecordId.RECORD_MULBLANK)
				return FORMULATE_NO_CONVERT;

			// A single RK keeps its value after the row, column and xf fields. MULRK already
			// supplied rk from CellDataGet.
			if(id == XlsRecordId.RECORD_RK)
				rk = XlsBitConverter.ToInt32(recordData, 6);

			if(id == XlsRecordId.RECORD_RK || id == XlsRecordId.RECORD_MULRK)
			{
				bool isRKDouble = false;
				dbl = XlsStorage.RKToDouble(rk, ref isRKDouble);
				if (isRKDouble)
				{
					num = (int)dbl;
					return FORMULATE_CONVERT_DONE;	// int
				}
				else
				{
					return FORMULATE_INVALIDADDRESS; // double
				}
			}
			
			if(id == XlsRecordId.RECORD_NUMBER)
			{
				NUMBER number = new NUMBER(recordData);
				dbl = number.num;
				return FORMULATE_INVALIDADDRESS;	// Of double type
			}
		
			if(id == XlsRecordId.RECORD_LABELSST)
			{
				data = new byte[4];
				Array.Copy(recordData, 6, data, 0, 4);
				return 4;	// Character string type
			}

			if(id == 0x204)	// LABEL
			{
				LABEL label = new LABEL(recordData);
				data = label.rgch;
				return 6;	// Character string type
			}

			// Matches any id whose low byte is 0x05. The second byte after xf selects a boolean
			// (0) or an error (1), and any other value is rejected.
			if((id & 0xff) == 0x05)	// BOOLERR
			{
				int baseIndex = 6;	// id:2 row:2 col:2 xf:2
				short val = recordData[baseIndex];

				if( recordData[baseIndex+1] == 0 )
				{
					if(val != 0)
						dbl = -1;
					else
						dbl = 0;
					return 3;	// boolean
				}
				else if( recordData[baseIndex+1] == 1 )
				{
					switch(val)
					{
						case 0x0: dbl = 1; break;
						case 0x7: dbl = 2; break;
						case 0xF: dbl = 3; break;
						case 0x17: dbl = 4; break;
						case 0x1D: dbl = 5; break;
						case 0x24: dbl = 6; break;
						case 0x2A: dbl = 7; break;
						default: dbl = 8; break;
					}
					return 3;	// Error
				}
				return FORMULATE_CONVERT_ERROR;
			}
		
			if(id == XlsRecordId.RECORD_FORMULA)
			{
				formulaString = ParseFormula.FormulaToString(id, recordData, bookData);
				int baseIndex = 6;	// id:2 row:2 col:2 xf:2

				int length;
				short code;
				// A result field of 0xffff means the cached result is not a number. Its first byte
				// then gives the kind: 0 for a string, 1 for a boolean, 2 for an error.
				if(XlsBitConverter.ToUInt16(recordData, baseIndex + 6) == 0xffff)
				{
					code = recordData[baseIndex + 2];

					if(recordData[baseIndex] == 1 )	// Boolean
					{
						if(code != 0)
							dbl = -1;
						else
							dbl = 0;
						return 3;
					}
					else if(recordData[baseIndex] == 2) // Others
					{
						switch(code)
						{
							case 0x0: dbl = 1; break;
							case 0x7: dbl = 2; break;
							case 0xF: dbl = 3; break;
							case 0x17: dbl = 4; break;
							case 0x1D: dbl = 5; break;
							case 0x24: dbl = 6; break;
							case 0x2A: dbl = 7; break;
							default: dbl = 8; break;
						}
						return 3;	// Others
					}
					else if(recordData[baseIndex] != 0)
						return FORMULATE_CONVERT_ERROR;
					
					// Character string type
					baseIndex = new FORMULA(recordData).cce + 22;
					code = XlsBitConverter.ToInt16(recordData, baseIndex);
					while(code == 0x221 || code == 0x236)
					{
						baseIndex += XlsBitConverter.ToInt16(recordData, baseIndex+2) + 4;
						if(recordData.Length <= baseIndex)
							return FORMULATE_CONVERT_ERROR;
						code = XlsBitConverter.ToInt16(recordData, baseIndex);
					}

					if(code == (short)FileFormat.RecName.STRING)
					{
						length = recordData.Length - (baseIndex + 4);
						// data is reused when it is large enough. Only length bytes are written, so
						// any bytes past length keep their old contents.
						if(data == null || data.Length < length)
							data = new byte[length];
						Array.Copy(recordData, baseIndex + 4, data, 0, length);
					}
					return 5;
				}
				else
				{
					// Number
					NUMBER number = new NUMBER(recordData);
					dbl = number.num;
					return 2;
				}
			}

			return FORMULATE_CONVERT_ERROR;
		}
		#endregion


		#region Extraction of sequence between specified blocks
		/// <summary>
		/// Copies every record that touches the rectangle into clipList, and every merged range
		/// that intersects it into clipListMergeCell. Run records that overlap an edge are trimmed
		/// to the part inside the rectangle. A width of 0x100 means whole rows, so runs are copied
		/// intact.
		/// </summary>
		internal int BlockDataGet(int sx, int sy, int dxCount, int dyCount)
		{
			if ((dxCount <= 0) || (dyCount <= 0))
				return FORMULATE_CONVERT_ERROR;

			short			newLen;
			short			newId	= -1;
			byte[]			newData	= null;
			// Large enough for the widest run record; see the size in the comment.
			byte[]			buf		= new byte [1542];	// Maximum length of MUL(4 + 2 * 256 + 4)

			int				sxw = sx + dxCount - 1;
			int				syh = sy + dyCount - 1;
			XlsListNode 	prevNode	= null;
			ushort			yIndex		= 0;
			int				xIndex		= 0;
			BLANK blank = new BLANK();

			clipList.Clear ();

			Top(0, sy, ref prevNode);
			newLen = -1;
			newId = -1;
			newData = null;

			while(SortedRead(ref newId, ref newLen, ref newData, 0) == 0)
			{
				blank.SetBytes(newData);
				yIndex = blank.rw;

				if(yIndex < sy)
					continue;
				
				if(yIndex > syh)
					break;

				xIndex = blank.col;
				// Cells right of the rectangle are skipped, but a run starting left of sx is still
				// examined below.
				if (xIndex > sxw)
					continue;

				if( XlsStorage.IsValidDataId_SGL(newId) )
				{
					if (xIndex >= sx)
					{
						clipList.SortedAppend(
							newId,
							newLen,
							newData,
							yIndex,
							(short)blank.col,
							(short)blank.col,
							1,
							0);
							// 2000.3.7  When writing a ROW record, the writing does not pass through this part, so the slen of RecListNode of clipList may be different.
							// Standardize to format slen. Although the size calculation is based on slen, there is no problem for output data only because rw is replaced here.
							if (newId == XlsRecordId.RECORD_FORMULA && 
								clipList.nowNode.slen != nowNode.slen)
									clipList.nowNode.slen = nowNode.slen;
					}
				}
				else
				{
					int colStart = blank.col;
					int colEnd = blank.col;
				
					if( XlsStorage.IsValidDataId_MUL(newId) )
					{
						colEnd = XlsBitConverter.ToInt16(newData, newLen - 2);	// Last column of the run
					}

					if (dxCount == 0x100)
					{
						clipList.SortedAppend(
							newId,
							newLen,
							newData,
							yIndex,
							(short)blank.col,
							(short)colEnd,
							1,
							0);
						continue;
					}

					// Overlap of the run with [sx, sxw]. For example, a run over columns 2..9 with
					// sx = 5 and sxw = 7 gives sxStart = 5, wlen = 3 and pos = 3.
					int sxStart = Math.Max(sx, colStart);
					int wlen = Math.Min(sxw, colEnd) - sxStart + 1;
					if (wlen < 1)
						continue;

					int pos = Math.Max(sx - colStart, 0);

					if (!MulToSgl(ref newId,
						newData,
						pos,
						wlen,
						buf,
						ref newLen))
						continue;

					blank.SetBytes(buf);

					clipList.SortedAppend(
						newId,
						newLen,
						buf,
						yIndex,
						(short)blank.col,
						(short)(sxStart+wlen-1),
						1,
						0);
				}
			}


			//2000.3.8 Add a collection process to obtain a list of merged cells included in the specified range and process them sequentially.
			//	       Create a new sheetDataList.list00e5 copy list in clipListMergeCell
			{
				XlsList wList;
				MERGECELL mergecell = new MERGECELL();
				wList = sheetDataList.list00e5;
				newData = null;
				clipListMergeCell.Clear ();
				wList.Top();
				wList.prevNode = wList.nowNode = null;
				while(wList.Read (ref newId, ref newLen, ref newData) == 0)
				{
					mergecell.SetBytes(newData);
					// Keeps a merged range if it overlaps the rectangle at all, even partly.
					if(mergecell.sx > sxw || mergecell.ex < sx || mergecell.sy > syh || mergecell.ey < sy)
						continue;
					clipListMergeCell.Append(newId, newLen, newData );	// copy
				}
			}
			return 0;
		}


		///<summary>
		/// Clear the rectangle.
		///</summary>
		internal int BlockClear(int sx, int sy, int dxCount, int dyCount)
		{
			if (dxCount < 0)
				return FORMULATE_CONVERT_ERROR;

			short			len			= -1;
			short			id			= -1;
			byte[]			data		= null;
			int				sxw = sx + dxCount - 1;
			int				syh = sy + dyCount - 1;
			byte[]			newData	= new byte [1542];	// MUL(FOR MulToSgl)maximum length
			int				col;
			int				span;
			ushort			yIndex = 0;	
			// Start search from the start node of the target row
			Top(0, sy);

			// Clears the cursor so SortedRead starts at the node that Top selected, and so
			// prevNode tracks the real predecessor for DeleteRecord.
			this.nowNode	= null;
			this.prevNode	= null;

			BLANK blank = new BLANK();
			while(this.SortedRead(ref id, ref len, ref data, 0) == 0)
			{
				blank.SetBytes(data);
				yIndex = blank.rw;

				if(yIndex < sy)
					continue;
				
				if(yIndex > syh)
					break;

				col = blank.col;
				span = blank.col;
				if( XlsStorage.IsValidDataId_MUL(id) )
				{
					span = XlsBitConverter.ToInt16(data, len - 2);
				}

				if((span < sx) || (col > sxw))
					continue;
				
				if( (col >= sx) && (span <= sxw) )
				{
					DeleteRecord(nowNode, prevNode);
				}
				else
				{
					int	pieceCol;
					int	pieceSpan;
					int		clipx;
					int		wlen;
					XlsListNode nodeLeft	= null;
					XlsListNode nodeRight	= null;

					if( col < sx && span >= sx)
					{
						short leftId = id;
						pieceCol	= col;
						// The left piece keeps columns col..sx-1, taken from the start of the run.
						pieceSpan	= sx-1;
						wlen	= (pieceSpan - pieceCol) + 1;
						clipx	= 0;
						if (!MulToSgl(ref leftId, data, clipx, wlen, newData, ref len))
							continue;
						blank.SetBytes(newData);

						nodeLeft = CreateRecord(leftId, len, newData, blank.rw, (short)pieceCol, (short)pieceSpan, len);
					}
					
					if(col <= sxw && span > sxw)
					{
						short rightId = id;
						// The right piece keeps columns sxw+1..span. clipx is its offset within
						// the original run.
						pieceCol	= sxw+1;
						pieceSpan	= span;
						wlen	= (pieceSpan - pieceCol) + 1;
						clipx	= (pieceCol - col);
						if (!MulToSgl(ref rightId, data, clipx, wlen, newData, ref len))
							continue;
						blank.SetBytes(newData);

						nodeRight = CreateRecord(rightId, len, newData, blank.rw, (short)pieceCol, (short)pieceSpan, len);
					}
					
					// The original is deleted before the pieces are added, so that they take its
					// place in order. nowNode is then left on the last piece so the read continues
					// after it.
					DeleteRecord(nowNode, prevNode);
					
					if (nodeLeft != null)
					{
						AddRecord(prevNode, nodeLeft);
						prevNode = nodeLeft;
					}
					
					if (nodeRight != null)
					{
						AddRecord(prevNode, nodeRight);
						prevNode = nodeRight;
					}
					
					nowNode = prevNode;
				} 
			} 

			if (dxCount <= 0)
				return 0;
			
			//2000.3.8 Delete list of merged cells included in the specified range. Processing the cancellation operation collectively.
			{
				XlsList wList;
				MERGECELL mergecell = new MERGECELL();
				wList = sheetDataList.list00e5;
				data = null;
				wList.Top();
				wList.prevNode = wList.nowNode = null;
				while(wList.Read (ref id, ref len, ref data) == 0)
				{
					mergecell.SetBytes(data);
					if(mergecell.sy < sy || mergecell.ey > syh || mergecell.sx < sx || mergecell.ex > sxw)
						continue;
					wList.DeleteRecord ( wList.nowNode, wList.prevNode );
				}
			}

			int i;
			// Processing name definition
			XlsVarName vn;
			vn = sheetDataList.xlsVarName;
			for(i = 0; i < vn.varNameList.Count; i++)
			{
				VarName varName = vn.varNameList[i];
				if(varName.sx >= sx && varName.sx <= sxw && varName.sy >= sy && varName.sy <= syh)
				{
					// i-- keeps the index on the element that moved into the removed slot.
					vn.varNameList.RemoveAt(i--);
				}
			}

			return 0;
		}

		///<summary>
		/// Copy block from left upper coordinate (sx, sy) to specified number of cells (dxCount, dyCount).
		///</summary>
		internal int BlockClip(int sx, int sy, int dxCount, int dyCount)
		{
			// Fills the clip buffer. clipMode stays NoData if extraction fails, so a later paste
			// is refused.
			if (dxCount <= 0 || dyCount <= 0)
				return FORMULATE_CONVERT_ERROR;

			this.clipMode = ClipModes.NoData;
			if (BlockDataGet(sx, sy, dxCount, dyCount) != 0)
				return FORMULATE_CONVERT_ERROR;

			this.clipMode	= ClipModes.BlockMode;

			this.clipArea.X = sx;
			this.clipArea.Y = sy;
			this.clipArea.Width = dxCount;
			this.clipArea.Height = dyCount;

			return 0;
		}


		///<summary>
		/// Paste the block.
		///</summary>
		internal int BlockPaste(int dx, int dy, XlsListEx source)
		{
			if (source == null)
				source = this;
			
			if (source.clipMode == ClipModes.NoData)
				return FORMULATE_CONVERT_ERROR;

			int sx = source.clipArea.X;
			int sy = source.clipArea.Y;
			int dxCount = source.clipArea.Width;
			int dyCount = source.clipArea.Height;
			int rx = dx - sx;
			int ry = dy - sy;

			short	id = -1;
			short	len = -1;
			byte[]	newData = new byte [65536];	// FORMULA length max:65225
			int checkResult;
			XlsList fromList = source.clipList;			// 2000.3.8 Handling of merged cells is modified.
			// Runs before any change, so a failed check leaves the sheet untouched.
			checkResult = ChangeAddressCheck(sx, sy, 0, 0, rx, ry, fromList);
			
			if (checkResult != 0)
				return checkResult;

			// Clear the destination first
			if (this.BlockClear(dx, dy, dxCount, dyCount) != 0)
				return FORMULATE_CONVERT_ERROR;

			BLANK blank = new BLANK();

			fromList.Top();
			while( fromList.SortedRead(ref id, ref len, ref newData, 0) == 0)
			{
				// The clip list's own bytes must stay unshifted so the same buffer can be pasted
				// again.
				byte[] wData = (byte[])newData.Clone();
				blank.SetBytes(wData);
				
				// Casting a negative offset to ushort wraps modulo 65536, so the addition still
				// moves the column or row backwards.
				blank.col += (ushort)rx;
				blank.rw += (ushort)ry;
				blank.Update();

				int colSpan = blank.col;
				
				if( XlsStorage.IsValidDataId_MUL(id) )
				{
					// The trailing last-column field of a run moves by the same column offset.
					short colTmp = (short)(XlsBitConverter.ToInt16(wData, len - 2) + (short)rx);
					Array.Copy(BitConverter.GetBytes(colTmp), 0, wData, len - 2, 2);

					colSpan = colTmp;
				}

				if (id == XlsRecordId.RECORD_FORMULA)
				{
					FormulateAddressChange(0, 0, 0, 0, rx, ry, wData, false, true);
				}

				SortedAppend(
					id,
					len,
					wData,
					blank.rw,
					(short)blank.col,
					(short)colSpan,
					0,
					0);
				
				// Range is extended.
				PointReGeneration(blank.col, blank.rw, colSpan, blank.rw);

				// 2000.3.7 Within SortedAppend, the slen for the FORMULA record is generated from len only when it is output with the row record, and both are consolidated to the same length.
				// The slen of RecListNode is different between the original node and the newly added node.
				// If this is the case, the formatting may be shifted when you scroll up and down the screen, so standardize the formatting.
				if (id == XlsRecordId.RECORD_FORMULA && this.nowNode.slen != fromList.nowNode.slen)
					this.nowNode.slen = fromList.nowNode.slen;
			}


			//2000.3.8 Restore by changing the display range.
			//		Add a collection process to obtain a list of merged cells included in the specified range and process them sequentially.
			//		Create a new sheetDataList.list00e5 copy list in clipListMergeCell
			{
				XlsList wList;
				MERGECELL mergecell = new MERGECELL();
				wList = sheetDataList.list00e5;
				newData = null;
				source.clipListMergeCell.Top();
				while(source.clipListMergeCell.Read (ref id, ref len, ref newData) == 0)
				{
					mergecell.SetBytes(newData);
					int colStart = mergecell.sx;
					int colEnd = mergecell.ex;
					int rowStart = mergecell.sy;
					int rowEnd = mergecell.ey;

					colStart += rx;
					rowStart += ry;
					colEnd += rx;
					rowEnd += ry;

					// Ranges that move fully off the sheet are dropped. Ranges that are partly off
					// are clipped to the sheet and to the pasted rectangle.
					if (!((colStart <= 0x100) && (colEnd >= 0)))
						continue;
					
					if (colStart < dx)
						colStart = dx;

					if (colEnd > 0x100)
						colEnd = 0x100;
					
					if (colEnd >= dx + dxCount)
						colEnd = dx + dxCount - 1;

					if(!((rowStart <= 65536) && (rowEnd >= 0)))
						continue;
					
					if (rowStart < dy)
						rowStart = dy;
					
					if (rowEnd > 65536)
						rowEnd = 65536;
					
					if (rowEnd >= dy+dyCount)
						rowEnd = dy + dyCount-1;

					mergecell.sy = (ushort)rowStart;
					mergecell.ey = (ushort)rowEnd;
					mergecell.sx = (ushort)colStart;
					mergecell.ex = (ushort)colEnd;
					wList.Append( id, len, mergecell.GetBytes() );	// copy
				}
			}
			return 0;
		}

		/// <summary>
		/// Copies a block, then pastes it at (dx, dy). A dx or dy of -1 only fills the clip buffer.
		/// </summary>
		internal int BlockCopy(int sx, int sy, int dxCount, int dyCount, int dx, int dy)
		{
			int iRet = BlockClip(sx, sy, dxCount, dyCount);
			if (iRet != 0)
			{
				return iRet;
			}

			if (dx == -1 || dy == -1)
			{
				return iRet;
			}

			return BlockPaste(dx, dy, null);
		}
		#endregion


		#region Line Item
		///<summary>
		/// Extract lines of the specified line to this list.
		///</summary>
		internal int RowDataGet(int sy)
		{
			return this.BlockDataGet(0, sy, 0x100, 1);
		}
		///<summary>
		/// Clear a single line.
		///</summary>
		internal int RowClear(int sy)
		{
			return this.RowDelete(sy, false);
		}
		///<summary>
		/// Cut line of single line.
		///</summary>
		internal int RowClip(int sy)
		{
			int iRet = BlockClip(0, sy, 0x100, 1);
			if (iRet != 0)
			{
				return iRet;
			}

			clipMode	= ClipModes.RowMode;

			return 0;
		}
		///<summary>
		/// Paste a single line.
		///</summary>
		internal int RowPaste(int dy)
		{
			if (clipMode != ClipModes.RowMode)
				return FORMULATE_CONVERT_ERROR;

			int iRet = RowClear(dy);
			if (iRet != 0)
			{
				return iRet;
			}

			iRet = BlockPaste(0, dy, null);
			if (iRet != 0)
			{
				return iRet;
			}

			// Process line items
			short id = -1;
			short len = -1;
			XlsListEs wList = sheetDataList.list0208;
			byte[] data = null;

			int sy = clipArea.Top;
			ROW row = new ROW();
			wList.Top((uint)sy);
			while(wList.SortedRead(ref id, ref len, ref data, 0) == 0)
			{
				row.SetBytes(data);
				if(row.rw < sy)
					continue;

				if(row.rw > sy)
					break;
				row.rw = (ushort)dy;

				wList.SortedAppend((short)RecordID.ROW, 16, row.GetBytes(), row.rw, 0, 0);
			}

			return 0;
		}


		///<summary>
		/// Copy the specified line and the write line.
		///</summary>
		internal int RowCopy(int sy, int dy)
		{
			int iRet = RowClip(sy);

			if (iRet != 0)
			{
				return iRet;
			}

			// Copying a row onto itself only fills the clip buffer.
			if( dy == -1 || sy == dy )
			{
				return iRet;
			}

			return RowPaste(dy);
		}


		/// <summary>
		/// Copies dyCount rows starting at sy into destination at row dy. A negative sy reuses the
		/// current clip buffer, and a negative dy only clips. ROW records are read from this
		/// sheet's list and written to the destination's list with their rows offset.
		/// </summary>
		internal int RowCopyEx(int sy, int dyCount, XlsListEx destination, int dy)
		{
			if (destination == null)
				destination = this;
			
			if (dyCount < 1)
				dyCount = 1;
			
			int iRet;

			// Extracting the source lines
			if (sy >= 0)
			{
				iRet = BlockClip(0, sy, 0x100, dyCount);
				if (iRet != 0)
				{
					return iRet;
				}
				
				clipMode	= ClipModes.RowMode;
			}

			if(dy < 0)
				return 0;


			// Paste the line to the transfer destination
			if (clipMode != ClipModes.RowMode)
				return FORMULATE_CONVERT_ERROR;

			// Clear the transfer destination
			for (int i = 0; i < dyCount; i++)
			{	
				iRet = destination.RowDelete(dy + i, false);
				if (iRet != 0)
				{
					return iRet;
				}
			}

			// Paste the line
			iRet = destination.BlockPaste(0, dy, this);
			if (iRet != 0)
			{
				return iRet;
			}

			// Process line items
			short id = -1;
			short len = -1;
			XlsListEs lEs = sheetDataList.list0208;
			byte[] data = null;

			ROW srcRow = new ROW();
			ROW newRow = new ROW();

			lEs.Top((uint)sy);
			while(lEs.SortedRead(ref id, ref len, ref data, 0) == 0)
			{
				srcRow.SetBytes(data);
				if(srcRow.rw < clipArea.Top)
					continue;

				if(srcRow.rw >= clipArea.Bottom)
					break;

				newRow.SetBytes((byte[])data.Clone());
				// Rebases each source row onto dy. For example, with clipArea.Top = 10 and dy =
				// 40, row 12 becomes 42.
				newRow.rw = (ushort)(newRow.rw - clipArea.Top + dy);
				newRow.Update();
				destination.sheetDataList.list0208.SortedAppend((short)RecordID.ROW, 16, newRow.GetBytes(), newRow.rw, 0, 0);
			}

			return 0;
		}

		///<summary>
		/// Insert one line at line number (sy).
		///</summary>
		internal int RowInsert(int sy)
		{
			if (sy < 0)
				return FORMULATE_CONVERT_ERROR;

			int iRet = ChangeAddressCheck(0, sy, 0, 0, 0, 1, this);
			if (iRet != 0)
			{
				return iRet;
			}

			short	len			= -1;
			short	id			= -1;
			byte[]	data		= null;
			int		ny			= 1;
			
			// 1995.5.10 Add Y to the y-coordinate of the list in line (sy).
			BLANK blank = new BLANK();
			this.Top(0, sy);
			this.nowNode = this.prevNode = null;
			while(this.SortedRead(ref id, ref len, ref data, 0) == 0)
			{
				blank.SetBytes(data);
				if(blank.rw < sy)
					continue;

				if(XlsStorage.IsValidDataId_SGL(id) || XlsStorage.IsValidDataId_MUL(id))	// SGL or MUL
				{
					blank.rw = (ushort)(blank.rw + ny);
					blank.Update();

					// The node's key and mxTable must follow the new row, or later searches would
					// miss the record.
					nowNode.sy = blank.rw;
					KeyReGeneration(0, ny, nowNode);
				}
			}

			// The index is moved once, after all node rows have changed.
			if(mxTable != null)
				mxTable.RowInsert(sy);


			// In the formula cell, the cell address in the expression string is reflected.
			this.Top();
			while(this.SortedRead(ref id, ref len, ref data, 0) == 0)
			{
				if(id != XlsRecordId.RECORD_FORMULA)
					continue;
				
				FormulateAddressChange(0, sy, 0, 0, 0, ny, data, false, false);
			}


			// Set the column in line(sy)Change address area.
			XlsListEs wList;
			wList = this.sheetDataList.list0208;
			int newSY;
			newSY = ny;

			ROW row = new ROW();

			wList.Top((uint)sy);
			while(wList.SortedRead(ref id, ref len, ref data, 0) == 0)
			{
				row.SetBytes(data);
				if(row.rw < sy)
					continue;

				// A ROW record that would move past the last row is deleted instead.
				if(row.rw+newSY < 65536)
				{
					row.rw = (ushort)(row.rw + newSY);
					
					row.Update ();
					wList.nowNode.key += (uint)newSY;
				}
				else
				{
					wList.DeleteRecord();
				}
			}


			// 2000.3.8 Add a process to enlarge the merge cell range if it straddles the row to be inserted.
			XlsList mcList;
			mcList = this.sheetDataList.list00e5;
			data = null;
			MERGECELL mc = new MERGECELL();

			mcList.Top();
			mcList.prevNode = mcList.nowNode = null;
			while(mcList.Read (ref id, ref len, ref data) == 0)
			{
				mc.SetBytes(data);
				if(mc.ey < sy)
					continue;
				// A range that would start past the last row is removed. A range ending there is
				// clamped to 65535.
				if(mc.sy+newSY >= 65536)
				{
					mcList.DeleteRecord ( mcList.nowNode, mcList.prevNode );
				}
				else
				{
					// A range starting above sy but ending at or below it only grows at the
					// bottom.
					if(mc.sy >= sy)
						mc.sy		= (ushort)(mc.sy + newSY);
					if(mc.ey + newSY > 65536)
						mc.ey = 65535;
					else
						mc.ey		= (ushort)(mc.ey + newSY);
				}
				mc.Update();
			}


			// Process name definition
			XlsVarName vn;
			int i;
			vn = this.sheetDataList.xlsVarName;
			for(i = 0; i < vn.varNameList.Count; i++)
			{
				VarName varName = vn.varNameList[i];
				if(varName.sy >= sy)
				{
					varName.sy = (ushort)(varName.sy + newSY);
				}
			}

			return 0;
		}


		///<summary>
		/// Delete lines specified by line number (sy).
		///</summary>
		internal int RowDelete(int sy)
		{
			return RowDelete(sy, true);
		}
		
		
		///<summary>
		/// Delete lines specified by line number (sy).
		///</summary>
		internal int RowDelete(int sy, bool isCondense)
		{
			if (isCondense)
			{
				int iRet = ChangeAddressCheck(0, sy, 0, 1, 0, 0, this);
				if (iRet != 0)
				{
					return iRet;
				}
			}

			short	len			= -1;
			short	id			= -1;
			byte[]	data		= null;

			BLANK blank = new BLANK();
			Top(0, sy, ref prevNode);

			this.nowNode = this.prevNode = null;
			while(this.SortedRead(ref id, ref len, ref data, 0) == 0)
			{
				blank.SetBytes(data);
				
				if(blank.rw < sy)
					continue;

				if(XlsStorage.IsValidDataId_SGL(id) || XlsStorage.IsValidDataId_MUL(id))	// SGL or MUL
				{
					if(blank.rw == sy)
					{
						DeleteRecord(nowNode, prevNode);
						continue;
					}
					
					if(!isCondense)
						break;

					blank.rw = (ushort)(blank.rw - 1);
					blank.Update();

					nowNode.sy = blank.rw;
					KeyReGeneration(0, -1, nowNode);
				}
			}
		
			if(mxTable != null)
				mxTable.RowDelete(sy, isCondense);

			XlsList wList;
			int i;
			MERGECELL mergecell = new MERGECELL();
			
			// 2000.3.8 In the merged cell range, line(sy)Processing to reduce the range.
			wList = sheetDataList.list00e5;
			data = null;
			wList.Top();
			wList.prevNode = wList.nowNode = null;

			while (wList.Read (ref id, ref len, ref data) == 0)
			{
				
				mergecell.SetBytes(data);
				if(mergecell.ey < sy)
					continue;
				if(mergecell.sy > sy)
				{
					if(isCondense)
					{
						mergecell.sy--;
						mergecell.ey--;
						mergecell.Update();
					}
					continue;
				}
				// A merged range of only row sy has nothing left and is removed.
				if(mergecell.sy == mergecell.ey && mergecell.sy == sy)
				{
					wList.DeleteRecord ( wList.nowNode, wList.prevNode );
					mergecell.Update();
					continue;
				}
				if(isCondense)
				{
					mergecell.ey--;
				}
				else
				{
					mergecell.sy++;
				}
				// A range reduced to a single cell is no longer a merge and is removed.
				if(mergecell.sx == mergecell.ex && mergecell.sy == mergecell.ey)
				{
					wList.DeleteRecord ( wList.nowNode, wList.prevNode );
				}
				mergecell.Update();
			}


			int newSY = 1;

			// Process name definition
			XlsVarName vn;
			vn = sheetDataList.xlsVarName;
			for(i = 0; i < vn.varNameList.Count; i++)
			{
				VarName varName = vn.varNameList[i];
				if(varName.sy < sy)
					continue;
				if(varName.sy == sy)
				{
					vn.varNameList.RemoveAt(i--);
				}
				else if (isCondense)
				{
					varName.sy -= (ushort)newSY;
				}
			}

			if (!isCondense)
				return 0;

			// Within the formula cell, change the range of the cell address described in the expression.
			data = null;
			this.Top();
			while(this.SortedRead(ref id, ref len, ref data, 0) == 0)
			{
				if(id != XlsRecordId.RECORD_FORMULA)
					continue;

				FormulateAddressChange(0, sy, 0, 1, 0, 0, data, false, false);
			}
		
			
			// Change the range of line(sy)Delete all line items within.
			XlsListEs rowList;
			rowList = this.sheetDataList.list0208;
			data = null;
			ROW row = new ROW();

			rowList.Top((uint)sy);
			while(rowList.SortedRead(ref id, ref len, ref data, 0) == 0)
			{
				row.SetBytes(data);
				if(row.rw < sy)
					continue;

				if(row.rw == sy)
				{
					rowList.DeleteRecord();
				}
				else
				{
					if(row.rw-newSY >= 0)
						row.rw = (ushort)(row.rw - newSY);

					rowList.nowNode.key -= (uint)newSY;
				}

				row.Update ();
			}

			return 0;
		}
		#endregion


		#region column

		///<summary>
		/// Extract the column of the specified column number to this list.
		///</summary>
		internal int ColumnDataGet(int sx)
		{
			// 65536 rows covers the whole column.
			return this.BlockDataGet(sx, 0, 1, 65536);
		}
		///<summary>
		/// Clear a table.
		///</summary>
		internal int ColumnClear(int sx, int dxCount)
		{
			return this.BlockClear(sx, 0, dxCount, 65536);
		}


		///<summary>
		/// Cut the column of 1 column.
		///</summary>
		internal int	ColumnClip(int sx)
		{
			this.clipMode = ClipModes.NoData;
			if (ColumnDataGet(sx) != 0)
				return FORMULATE_CONVERT_ERROR;

			this.clipMode	= ClipModes.ColumnMode;

			this.clipArea.X = sx;
			this.clipArea.Y = 0;
			this.clipArea.Width = 1;
			this.clipArea.Height = 65536;

			return 0;
		}


		///<summary>
		/// Paste one column.
		///</summary>
		internal int	ColumnPaste(int dx)
		{
			if (clipMode != ClipModes.ColumnMode)
				return FORMULATE_CONVERT_ERROR;

			int iRet = this.BlockPaste(dx, 0, null);
			if (iRet != 0)
			{
				return iRet;
			}

			return 0;
		}


		///<summary>
		/// Copy the specified column and continue.
		///</summary>
		internal int ColumnCopy(int sx, int dx)
		{
			int iRet = ColumnClip(sx);
			if (iRet != 0)
			{
				return iRet;
			}

			if ((dx == -1) || (dx == sx))
			{
				return iRet;
			}

			return ColumnPaste(dx);
		}


		///<summary>
		/// Insert one column at column number (sx).
		///</summary>
		internal int ColumnInsert(int sx, int dxCount)
		{
			int iRet = ChangeAddressCheck(sx, 0, 0, 0, dxCount, 0, this);
			if (iRet != 0)
			{
				return iRet;
			}

			short	id			= -1;
			short	len			= -1;
			byte[]	data		= null;
			int i;

			// Clear target area
			this.ColumnClear(sx, 0);

			// For CELL record belonging to the row in the changed area, the cross-reference array is updated.
			int syOld = -1;
			BLANK blank = new BLANK();

			Top();
			this.nowNode = this.prevNode = null;
			while( this.SortedRead(ref id, ref len, ref data, 0) == 0)
			{
				blank.SetBytes(data);
				
				if(blank.col < sx)
					continue;

				// Consecutive records of one row share a row, so mxTable is converted once per
				// row.
				if(syOld == blank.rw)
					continue;

				syOld = blank.rw;
				if(this.mxTable != null)
					mxTable.ColumnConvert(syOld, sx, dxCount);
			}


			// Change the column number of the cell in the change range.
			Top();
			this.nowNode = this.prevNode = null;
			while(this.SortedRead(ref id, ref len, ref data, 0) == 0)
			{
				blank.SetBytes(data);
				
				if( XlsStorage.IsValidDataId_SGL(id) && blank.col >= sx)	// SGL
				{
					blank.col += (ushort)dxCount;
				}

				if( XlsStorage.IsValidDataId_MUL(id) && blank.col >= sx)	// MUL
				{
					short sxMul = XlsBitConverter.ToInt16(data, len-2);
					sxMul += (short)dxCount;
					Array.Copy(BitConverter.GetBytes(sxMul), 0, data, len-2, 2);
					blank.col += (ushort)dxCount;
				}
				blank.Update();

				if(blank.col >= sx)
				{
					KeyReGeneration(dxCount, 0, nowNode);
					nowNode.sx = blank.col;
				}

				short sxMerge;
				// Reads the trailing last-column field that the runs carry. For single-cell
				// records the cell's own column is used.
				sxMerge = XlsStorage.IsValidDataId_MUL(id) ? XlsBitConverter.ToInt16(data, len-2) : (short)blank.col;

				PointReGeneration(blank.col, blank.rw, sxMerge, blank.rw);

				if(id == XlsRecordId.RECORD_FORMULA)
				{
					FormulateAddressChange(sx, 0, 0, 0, dxCount, 0, data, false, false);
				}
			}

			
			// Change area within changed area, empty
			// Destroy the column definition of the changed column in the inserted destination column.

			XlsList wList;

			wList = sheetDataList.list007d;
			int cxread = -1;
			short ixfe = 15;
			
			COLINFO colinfo = new COLINFO();

			wList.Top();
			wList.prevNode = wList.nowNode = null;
			
			while(wList.SortedRead(ref id, ref len, ref data, 0) == 0)
			{
				colinfo.SetBytes(data);

				// A COLINFO over columns 0..256 covers the whole sheet, so later records need no
				// shift.
				if(colinfo.colFirst == 0 && colinfo.colLast == 256)
					break;	// Because all column defaults, it is not necessary to process any more first.

				// The width and format of the column just left of sx are inherited by the inserted
				// columns. If a range that spans sx is found later, inheritance is cancelled.
				if(colinfo.colLast == sx-1)
				{
					cxread = colinfo.coldx;		//Column width obtained
					ixfe = colinfo.ixfe;
				}

				if(colinfo.colLast >= sx)
				{
					if(colinfo.colFirst < sx && colinfo.colLast >= sx ) 
						cxread = -1;		//Since it is not within the target column group, the acquired column width is canceled.

					if(colinfo.colFirst >= sx)
						colinfo.colFirst += (ushort)dxCount;

					if(colinfo.colLast >= sx)
						colinfo.colLast += (ushort)dxCount;

					if(colinfo.colLast > 0x100)
						colinfo.colLast = 0x100;

					colinfo.Update();

					if(colinfo.colFirst >= 0x100)
					{
						wList.DeleteRecord ( wList.nowNode, wList.prevNode );
					}
					else
						wList.nowNode.pos = (uint)((colinfo.colFirst<<8) | (colinfo.colLast&0xff));
				}
			}

			//COLINFO added for inserted area
			if(cxread != -1)
			{
				colinfo = new COLINFO();
				colinfo.colFirst = (ushort)sx;
				colinfo.colLast = (ushort)(sx + dxCount -1);
				colinfo.coldx = (ushort) cxread;
				colinfo.ixfe = ixfe;
				// Options for the inserted columns' COLINFO; the value is kept as written.
				colinfo.grbit = 0x02;
				colinfo.rsv = 0x0;

				if(colinfo.colLast > 0xff)
					colinfo.colLast = 0xff;

				wList.SortedAppend( (short)RecordID.COLINFO, 12, colinfo.GetBytes(), 0, (short)colinfo.colFirst, (short)colinfo.colLast, 0, 0 );
			}


            // 2000.3.8 Add a process to eliminate what protrudes in the amount of insertion if the merge cell range is beyond the insertion range.
			wList = sheetDataList.list00e5;
			data = null;
			MERGECELL mergecell = new MERGECELL();
			wList.Top();
			wList.prevNode = wList.nowNode = null;

			while (wList.Read (ref id, ref len, ref data) == 0)
			{
				mergecell.SetBytes(data);
				if(mergecell.ex < sx)
					continue;
				if(mergecell.sx >= sx)
					mergecell.sx += (ushort)dxCount;
				
				if(mergecell.ex >= sx)
					mergecell.ex += (ushort)dxCount;

				if(mergecell.ex > 0x100)
					mergecell.ex = 0x100;

				mergecell.Update();
				
				if(mergecell.sx >= 0x100)
				{
					wList.DeleteRecord ( wList.nowNode, wList.prevNode );
				}
			}

			// Process name definition
			XlsVarName vn;
			vn = sheetDataList.xlsVarName;
			for(i = 0; i < vn.varNameList.Count; i++)
			{
				VarName varName = vn.varNameList[i];
				if(varName.sx >= sx)
					varName.sx    = (ushort)(varName.sx + dxCount);
			}
			return 0;
		}

		///<summary>
		/// Delete column specified by column number (sx).
		///</summary>
		internal int ColumnDelete(int sx, int dxCount)
		{
			return ColumnDelete(sx, dxCount, true);
		}


		///<summary>
		/// Delete column specified by column number (sx).
		///</summary>
		internal int ColumnDelete(int sx, int dxCount, bool isCondense)
		{
			int iRet = ChangeAddressCheck(sx, 0, dxCount, 0, 0, 0, this);
			if (iRet != 0)
			{
				return iRet;
			}

			if (dxCount <= 0)
				return FORMULATE_CONVERT_ERROR;

			short	len			= -1;
			short	id			= -1;
			byte[]	data		= null;
			if(this.ColumnClear(sx, dxCount) != 0)
				return FORMULATE_CONVERT_ERROR;

			int exx;
			exx = sx + dxCount - 1;
			// Any deletion that reaches column 255 is treated as running to the sheet's end,
			// 0x100.
			if (exx >= 0xff)
			{
				exx = 0x100;
			}

			// With isCondense false the columns are only cleared, and nothing shifts.
			if (!isCondense)
			{
				return 0;
			}
			
			// key Regenerate CELL records in the changed row in the changed area.
			
			int syOld = -1;
			BLANK blank = new BLANK();

			Top();
			this.nowNode = this.prevNode = null;
			while( this.SortedRead(ref id, ref len, ref data, 0) == 0)
			{
				blank.SetBytes(data);
				
				// Only rows with cells at or right of exx need their index converted.
				if(blank.col < exx)
					continue;

				if(syOld == blank.rw)
					continue;

				syOld = blank.rw;
				if(mxTable != null)
					mxTable.ColumnConvert(syOld, sx, -dxCount);
			}


			// Change the column number of the cell in the change range.
			Top();
			this.nowNode = this.prevNode = null;
			while(this.SortedRead(ref id, ref len, ref data, 0) == 0)
			{
				blank.SetBytes(data);

				if(blank.col >= exx)
				{
					blank.col = (ushort)(blank.col - dxCount);
					blank.Update();

					if( XlsStorage.IsValidDataId_MUL(id) )	// MUL
					{
						Array.Copy(BitConverter.GetBytes((short)(XlsBitConverter.ToInt16(data, len-2) - (short)dxCount)), 0, data, len-2, 2);
					}

					KeyReGeneration(-dxCount, 0, nowNode);
					nowNode.sx = blank.col;
				}

				if(id == XlsRecordId.RECORD_FORMULA)
				{
					FormulateAddressChange(sx, 0, dxCount, 0, 0, 0, data, false, false);
				}
			}


			//Change the range of the list of column definitions.
			
			XlsList wList;

			wList = sheetDataList.list007d;
			
			COLINFO colinfo = new COLINFO();

			wList.Top();
			wList.prevNode = wList.nowNode = null;
			
			while(wList.SortedRead(ref id, ref len, ref data, 0) == 0)
			{
				colinfo.SetBytes(data);
				if(colinfo.colLast < sx)
					continue;
				
				// For a range that starts before the deletion: if it ended inside the deletion it
				// is cut at sx-1, otherwise it shrinks by dxCount. Example: 2..10 with sx = 4 and
				// dxCount = 3 becomes 2..7.
				if(colinfo.colFirst < sx) // starting point is secluded
				{
					if(colinfo.colLast <= exx)	// If the end point in the range is erased, it is up to the start of the range.
						colinfo.colLast = (ushort)(sx-1);
					else // Subtract the column width from the end point.
						colinfo.colLast = (ushort)(colinfo.colLast - dxCount);
				}
				else							// Start point is the resulting position
				{
					if(colinfo.colLast <= exx)	// Delete column definition if it is entirely deleted and disappears.
					{
						wList.DeleteRecord ( wList.nowNode, wList.prevNode );
						continue;
					}
					
					// 0x100 marks a range that runs to the sheet's end. It stays at the end and is
					// not shifted.
					if(colinfo.colLast != 0x100)	// When the final column is specified up to, it becomes the maximum column, so except that column is subtracted.
						colinfo.colLast = (ushort)(colinfo.colLast - dxCount);

					if(colinfo.colFirst > exx) // If the starting point is the deleted starting point or more, subtract the column width
						colinfo.colFirst = (ushort)(colinfo.colFirst - dxCount);
					else						// If the starting point is already deleted, the starting point is reduced to the starting point of the erasure.
						colinfo.colFirst = (ushort)(sx);
				}

				colinfo.Update();
				wList.nowNode.pos = (uint)((colinfo.colFirst<<8) | (colinfo.colLast&0xff));
			}


			// 2000.3.8 Process to change the range of merged cell base.
			wList = sheetDataList.list00e5;
			data = null;
			MERGECELL mergecell = new MERGECELL();
			wList.Top();
			wList.prevNode = wList.nowNode = null;

			while (wList.Read (ref id, ref len, ref data) == 0)
			{
				mergecell.SetBytes(data);
				if(mergecell.ex < sx)
					continue;
				if(mergecell.sx < sx)		// starting point is secluded
				{
					if(mergecell.ex <= exx)	// If the end point in the range is erased, it is up to the start of the range.
						mergecell.ex = (ushort)(sx-1);
					else 					// Subtract the column width from the end point.
						mergecell.ex = (ushort)(mergecell.ex - dxCount);
					
					if(mergecell.sx == mergecell.ex && mergecell.sy == mergecell.ey)
					{
						wList.DeleteRecord ( wList.nowNode, wList.prevNode );
					}
				}
				else							// Start point is the resulting position
				{
					if(mergecell.ex <= exx)	// Delete column definition if it is entirely deleted and disappears.
					{
						wList.DeleteRecord ( wList.nowNode, wList.prevNode );
						continue;
					}

					if(mergecell.sx > exx) // If the starting point is the deleted starting point or later, subtract the column width
						mergecell.sx = (ushort)(mergecell.sx - dxCount);
					else						// If the starting point is already deleted, the starting point is reduced to the starting point of the erasure.
						mergecell.sx = (ushort)(sx);

					mergecell.ex = (ushort)(mergecell.ex - dxCount);
				}
				
				mergecell.Update();
			}
			
			// Process name definition
			XlsVarName vn;
			int i;
			vn = sheetDataList.xlsVarName;
			for(i = 0; i < vn.varNameList.Count; i++)
			{
				VarName varName = vn.varNameList[i];
				// Names in the first deleted column are removed. Names further right shift left. A
				// name in a later deleted column shifts left without being removed.
				if(varName.sx < sx)
					continue;
				if(varName.sx > sx)
				{
					varName.sx    = (ushort)(varName.sx - dxCount);
				}
				else
				{
					vn.varNameList.RemoveAt(i--);
				}
			}
			return 0;
		}



		#endregion


		#region Copy between lists

		/// <param name="list">Reference source list</param>
		/// <param name="sortMode">The flag whether to carry out the succession of the sortMode</param>
		/// <param name="appendMode">appendMode inheritance flag</param>
		internal void Copy(XlsListEx list, bool sortMode, bool appendMode)
		{
			if (!sortMode)
			{
				base.Copy(list, sortMode, appendMode);
			}

			if (!appendMode)
			{
				mxTable = new MXTable<XlsListNode>();
			}

			list.nextNode = list.firstNode;
			while (list.nextNode != null)
			{
				XlsListNode node		= list.nextNode;
				list.nextNode			= list.nextNode.nextNode;

				XlsListNode insertNode	= new XlsListNode();
				node.CopyTo(ref insertNode);

				insertNode.nextNode		= null;
				AddRecord(appendNode, insertNode);
			}
		}

		#endregion
      

		#region  Formula change

		/*
		 * FormulateAddressChange
		 * 
		 * The area including x and y is moved by xy
		 * Returns -1 if the formula holds a constant part or cannot be parsed, 1 if an address is changed, 0 if nothing applies.
		 * When isCheckOnly is true, the value indicated by data is not changed.
		 */
		internal int FormulateAddressChange(int sx,
			int sy,
			int dxCount,
			int dyCount,
			int rx,
			int ry,
			byte[] data,
			bool isCheckOnly,
			bool copyMode)
		{
			int cce = new FORMULA(data).cce;
			int dataPos	= 22;
			int cb		= 0;
			int no;

			bool retChange = false;
			while(cb < cce)
			{
				no		= data[dataPos + cb++];

				int	classNumber	= 0;
				// Token ids 64..95 and 96..127 are class variants of the base id. For example,
				// 0x44 maps to 0x24 and 0x64 also maps to 0x24.
				if(no >= 96)
					classNumber = 64;
				else if(no >= 64)
					classNumber = 32;
				int rpnType = no - classNumber;
				if(rpnType >= 64)
					return XlsListEx.FORMULATE_CONVERT_ERROR;	// Error because there is no rpn with no of 63 or more

				int		addSize	= 0;
				int 	chgx	= 0;
				int		chgy	= 0;
				
				byte divide = XlsListEx.FormulaParam[rpnType].divide;
				// Tokens 0x3a and 0x3b carry 2 extra bytes before their row and column fields.
				int baseLen	= (rpnType == 0x3a || rpnType == 0x3b) ? 2 : 0;

				// Token 0x01 points to a following SHRFMLA record. Its own address is moved, and
				// then the record's range and, if the length allows, its tokens are processed. The
				// loop continues over those tokens.
				if (rpnType == 0x01)
				{
					ushort  y			= XlsBitConverter.ToUInt16(data, dataPos + cb);
					short x				= data[dataPos + cb + 2];
				
					if((chgx = ChangeAddressX(sx, dxCount, rx, ref x, isCheckOnly, false)) != 0)
						retChange = true;

					data[dataPos + cb + 2] = (byte)x;
					if((chgy = ChangeAddressY(sy, dyCount, ry, ref y, isCheckOnly, false)) != 0)
						retChange = true;
					Array.Copy(BitConverter.GetBytes(y), 0, data, dataPos + cb, 2);

					// Are there any subsequent SHRFMLA records?
					if (XlsBitConverter.ToUInt16(data, 12) == 0xffff)
					{
						// Stops when the record is too short to hold the trailing SHRFMLA data.
						// 0xffff at offset 12 means an extra result record of 4 + 2 bytes precedes
						// it.
						if (data.Length < cce + 22 +4+2+4)
							break;
					}
					else
					{
						if (data.Length < cce + 22 + 4)
							break;
					}

					// Address conversion processing of address list of SHRFMLA record
					short type;	// Data type of SHRFMLA record

					type = XlsBitConverter.ToInt16(data, dataPos + cce);
					if(type != 0x0221)
						return XlsListEx.FORMULATE_CONVERT_ERROR;
					
					dataPos	+= cce + 4;

					// From here cce and dataPos refer to the SHRFMLA tokens.
					cce = XlsBitConverter.ToInt16(data, dataPos + 12);  // Total number of characters in SHRFMLA
					cb	= 0;
					
					x = data[dataPos + 4];
					if((chgx = ChangeAddressX(sx, dxCount, rx, ref x, isCheckOnly, false)) != 0)
						retChange = true;
					data[dataPos + 4] = (byte)x;
					y = XlsBitConverter.ToUInt16(data, dataPos);
					if((chgy = ChangeAddressY(sy, dyCount, ry, ref y, isCheckOnly, false)) != 0)
						retChange = true;
					Array.Copy(BitConverter.GetBytes(y), 0, data, dataPos, 2);

					x = data[dataPos + 5];
					if((chgx = ChangeAddressX(sx, dxCount, rx, ref x, isCheckOnly, true)) != 0)
						retChange = true;
					data[dataPos + 5] = (byte)x;
					y = XlsBitConverter.ToUInt16(data, dataPos + 2);
					if((chgy = ChangeAddressY(sy, dyCount, ry, ref y, isCheckOnly, true)) != 0)
						retChange = true;
					Array.Copy(BitConverter.GetBytes(y), 0, data, dataPos + 2, 2);

					dataPos += 14;
				}
				else
				{
					if(divide == 0x07 || divide == 0x06)	// If the fixed part, there is no address to be changed
						return XlsListEx.FORMULATE_CONVERT_ERROR;	

					addSize = XlsListEx.FormulaParam[rpnType].addSize;
					// In the case of Relative reference (RefN / AreaN) without copy, Always move with formula
					if(!copyMode)
					{
						if (rpnType == 0x3a || rpnType == 0x3b)
						{
							cb += addSize;
							continue;
						}
					}
					
					// When token 0x19 has flag 0x04, a table of (count + 1) 2-byte entries follows
					// it.
					if(rpnType == 0x19 && data[dataPos + cb] == 0x04)
						addSize += (data[dataPos + cb + 1]+1)*2;

					// Variable-length tokens: the first byte is the character count, doubled when
					// the next byte marks two-byte characters.
					if(divide == 0x05)			// If variable, add by value
					{
						int siz = data[dataPos + cb];
						if( data[dataPos + cb + 1] != 0 )
							siz *= 2;
						addSize += siz;
					}		

					if(divide == 0x01)
					{
						int pos = dataPos + cb + baseLen;

						ushort y	= XlsBitConverter.ToUInt16(data, pos);
						short x		= data[pos + 2];

						if(copyMode)
						{
							byte relative	= data[pos + 3];
							// Bit 0x40 marks a relative column and bit 0x80 a relative row.
							if( (relative & 0x40) != 0)
							{
								if((chgx = ChangeAddressX(sx, dxCount, rx, ref x, isCheckOnly, false)) != 0)
									retChange = true;
							}
							if( (relative & 0x80) != 0)
							{
								if((chgy = ChangeAddressY(sy, dyCount, ry, ref y, isCheckOnly, false)) != 0)
									retChange = true;
							}
						}
						else
						{
							if((chgx = ChangeAddressX(sx, dxCount, rx, ref x, isCheckOnly, false)) != 0)
								retChange = true;
							if((chgy = ChangeAddressY(sy, dyCount, ry, ref y, isCheckOnly, false)) != 0)
								retChange = true;
						}
						Array.Copy(BitConverter.GetBytes(y), 0, data, pos, 2);
						data[pos + 2] = (byte)x;

						if(!isCheckOnly)
						{
							if(chgx == 2 || chgy == 2)
								data[pos-baseLen-1]	= (byte)((baseLen!=0 ? 0x3c : 0x2a) + classNumber);		//If the referenced cell is lost, change it to a reference error token
						}
					}

					if(divide == 0x02)
					{
						int pos = dataPos + cb + baseLen;

						ushort y	= XlsBitConverter.ToUInt16(data, pos);
						ushort yw	= XlsBitConverter.ToUInt16(data, pos + 2);
						short x		= data[pos + 4];
						short xw	= data[pos + 6];
						
						int chgxw = 0;
						int chgyw = 0;

						if(copyMode)
						{
							byte relative	= data[pos + 5];
							byte relativew	= data[pos + 7];
							
							if( (relative & 0x40) != 0)
							{
								if((chgx = ChangeAddressX(sx, dxCount, rx, ref x, isCheckOnly, false)) != 0)
									retChange = true;
							}
							if( (relative & 0x80) != 0)
							{
								if((chgy = ChangeAddressY(sy, dyCount, ry, ref y, isCheckOnly, false)) != 0)
									retChange = true;
							}
							if( (relativew & 0x40) != 0)
							{
								if((chgxw = ChangeAddressX(sx, dxCount, rx, ref xw, isCheckOnly, true)) != 0)
									retChange = true;
							}
							if( (relativew & 0x80) != 0)
							{
								if((chgyw = ChangeAddressY(sy, dyCount, ry, ref yw, isCheckOnly, true)) != 0)
									retChange = true;
							}
						}
						else
						{
							if((chgx = ChangeAddressX(sx, dxCount, rx, ref x, isCheckOnly, false)) != 0)
								retChange = true;

							if((chgy = ChangeAddressY(sy, dyCount, ry, ref y, isCheckOnly, false)) != 0)
								retChange = true;

							if((chgxw = ChangeAddressX(sx, dxCount, rx, ref xw, isCheckOnly, true)) != 0)
								retChange = true;

							if((chgyw = ChangeAddressY(sy, dyCount, ry, ref yw, isCheckOnly, true)) != 0)
								retChange = true;
						}

						Array.Copy(BitConverter.GetBytes(y), 0, data, pos, 2);
						Array.Copy(BitConverter.GetBytes(yw), 0, data, pos+2, 2);

						data[pos + 4] = (byte)x;
						data[pos + 6] = (byte)xw;

						if(!isCheckOnly)
						{
							// An area becomes an error only when both of its ends fall in the
							// deleted band on the same axis.
							if((chgx == 2 && chgxw == 2) || (chgy == 2 && chgyw == 2))
							{
								data[pos-baseLen-1]	= ((byte)((baseLen!=0 ? 0x3d : 0x2b) + classNumber));	//If the referenced area is lost, change it to an area error token
							}
						}
					}
					cb += addSize;
				}
			}

			if(!retChange)
				return FORMULATE_NO_CONVERT;
			return FORMULATE_CONVERT_DONE;
		}


		///<summary>
		/// When moving the area of a rectangle of the given coordinates, rename the specified name.
		///</summary>
		internal int NameAddressChange(int sx, int sy, int dxCount, int dyCount, int rx, int ry, short type, ref short x1, ref ushort y1, ref short x2, ref ushort y2)
		{
			bool isCheckOnly = false;
			int chgx, chgy, chgx2, chgy2;
			switch(type)
			{
				case 0x3a:		// Ref3d
					chgx = ChangeAddressX(sx, dxCount, rx, ref x1, isCheckOnly, false);
					chgy = ChangeAddressY(sy, dyCount, ry, ref y1, isCheckOnly, false);

					if(chgx == 2 || chgy == 2)
						return 2;
					if(chgx != 0 || chgy != 0)
						return 1;
					break;

				case 0x3b:		// Area3d
					chgx = ChangeAddressX(sx, dxCount, rx, ref x1, isCheckOnly, false);
					chgy = ChangeAddressY(sy, dyCount, ry, ref y1, isCheckOnly, false);
					chgx2 = ChangeAddressX(sx, dxCount, rx, ref x2, isCheckOnly, true);

					// When the area's bottom row lies strictly inside the deleted rows, the
					// deletion is narrowed so the row shrinks only to the deleted band's start.
					if(y2 > sy && y2 < sy + dyCount)
						chgy2 = ChangeAddressY(sy, y2- sy + 1, ry, ref y2, isCheckOnly, true);
					else
						chgy2 = ChangeAddressY(sy, dyCount, ry, ref y2, isCheckOnly, true);

					if((chgx == 2 && chgx2 == 2) 
						|| (chgy == 2 && chgy2 == 2))
						return 2;
					if((chgx != 0) || (chgy != 0) || chgx2 != 0 || chgy2 != 0)
						return 1;
					break;

				default:
					return 0;
			}
			
			return 0;
		}


		/// <summary>
		/// Returns 2 when px lies in the deleted columns [sx, sx+dxCount). An area end moves before
		/// sx; other references clamp to sx. It returns 1 when px is shifted left by a deletion or
		/// moved by rx, and 0 when nothing applies. A move outside 0..255 returns 2 and leaves px
		/// unchanged. Example: sx = 3, dxCount = 2, px = 7 gives 5.
		/// </summary>
		private int ChangeAddressX(int sx, int dxCount, int rx, ref short px, bool isCheckOnly, bool isEndArea)
		{
			if ((px >= sx) && (px < sx + dxCount))
			{
				if (!isCheckOnly)
				{
					int i = px;
					// n is how far into the deleted band px lies, capped at the band width. For
					// example, sx = 3, dxCount = 4, px = 4 gives n = 2 and i = 2.
					int n = px - sx + 1;
					if (n > dxCount)
						n = dxCount;
					i -= n;
					if (!isEndArea && i < sx)
						i = sx;
					px = (short)i;
				}
				return 2;
			}

			if ((dxCount > 0) && (px > sx))
			{
				if (!isCheckOnly)
				{
					px = (short)(px - ((short)dxCount));
				}
				return 1;
			}

			if ((px >= sx) && (rx != 0))
			{
				int i = px + rx;
				if (i < 0 || i >= 256)
				{
					return 2;
				}

				if (!isCheckOnly)
				{
					px = (short)i;
				}
				return 1;
			}

			return 0;
		}


		/// <summary>
		/// Same rules as ChangeAddressX for rows, with the 0..65535 limit. A row inside the band
		/// moves back by the whole dyCount rather than by its depth into the band. A row after the
		/// band shifts only when it is above row 0.
		/// </summary>
		private int ChangeAddressY(int sy, int dyCount, int ry, ref ushort py, bool isCheckOnly, bool isEndArea)
		{
			if ((py >= sy) && (py < sy + dyCount))
			{
				if (!isCheckOnly)
				{
					int i = py;
					i -= dyCount;
					if (!isEndArea && i < sy)
						i = sy;
					py = (ushort)i;
				}	
				return 2;
			}

			if ((dyCount > 0) && (py >= sy) && (py > 0))
			{
				if (!isCheckOnly)
				{
					py = (ushort)(py - ((ushort)dyCount));
				}
				return 1;
			}

			if ((py >= sy) && (ry != 0))
			{
				int i = py + ry;
				if (i < 0 || i >= 65536)
				{
					return 2;
				}

				if (!isCheckOnly)
				{
					py = (ushort)i;
				}
				return 1;
			}
			return 0;
		}
		#endregion


		#region Private method

		// Set MUL to the initial address of block, copy from mul to address, and write number of cells to count.
		// From 1995.5.10 if count is 1, it becomes BLANK or RK which is a single cell.
		// return : true ... If bytes holds the converted data
		//          false ... Illegal data if id is not 0x0bd or 0x0be.
		private bool MulToSgl(ref short id, byte[] mul, int pos, int count, byte[] bytes, ref short len)
		{
			int lenBase;		//length per cell
			if (id == XlsRecordId.RECORD_MULBLANK)
				lenBase = 2;	
			else if (id == XlsRecordId.RECORD_MULRK)
				lenBase = 6;
			else
				return false;

			int offset = 4;

			int srcIndex = offset;		// COLUMN-RUN position
			int dstIndex = offset;		// CELL-String position

			// Copies the row and column header; the start column is then advanced by pos.
			Array.Copy(mul, bytes, Math.Min(mul.Length, bytes.Length));		// Copy the source record as the base

			BLANK blank = new BLANK(bytes);
			blank.col += (ushort)pos;
			blank.Update();

			int cellsLength = count * lenBase;
			Array.Copy(mul, srcIndex + pos * lenBase, bytes, dstIndex, cellsLength);

			if (count == 1)
			{
				if (id == XlsRecordId.RECORD_MULBLANK)
				{
					len = 6;
					id = XlsRecordId.RECORD_BLANK;
				}
				else
				{
					len = 10;
					id = XlsRecordId.RECORD_RK;
				}
				return true;
			}

			Array.Copy(BitConverter.GetBytes((short)(blank.col+count-1)), 0, bytes, dstIndex + cellsLength, 2);	// Write the ending column of MUL
			len = (short)(cellsLength + 6);
			return true;
		}

		/*
		* ChangeAddressCheck
		* 
		* The area including x and y is moved by xy
		* Check the possibility of changing the address of the formula cell.
		* returns -2 if the last column exceeds the sheet, or -3 if the last line exceeds.
		*/
		private int ChangeAddressCheck(int sx,
			int sy,
			int dxCount,
			int dyCount,
			int rx,
			int ry,
			XlsList list)
		{
			short	len			= -1;
			short	id			= -1;
			byte[]	data		= null;

			//Parameter error
			if(dxCount < 0 || dyCount < 0)
				return LEX_PARAMETER_ERROR;

			int sxw = sx + dxCount - 1;
			int syh = sy + dyCount - 1;

			// The deleted width is subtracted from the shift so the limit check applies the net
			// movement. Example: rx = 0 with dxCount = 2 checks span - 2.
			if(dxCount > 0)		// If the column is increased, the range to be returned due to the increased amount is subtracted.
				rx -= dxCount;
			if(dyCount > 0)		// If the line is increased, the range to be returned due to the increased amount is subtracted.
				ry -= dyCount;

			BLANK blank = new BLANK();
			list.Top();
			while(list.SortedRead(ref id, ref len, ref data, 0) == 0)
			{
				blank.SetBytes(data);
				
				int col = blank.col;
				int span = blank.col;
				int rw = blank.rw;

				if( XlsStorage.IsValidDataId_MUL(id) )	// MUL
				{
					span = XlsBitConverter.ToInt16(data, len-2);
				}

				if(span > sxw)	//Only cells on the right side of the applicable area or more are converted.
				{
					if(span > sxw && col < sxw)	// Change the starting point of the span and combine it with the wild card so that the edge does not remain.
						col = sxw+1;		
					if(span+rx >= 0x100)
						return LEX_X_LIMIT_ERROR;	// When the left side of the applicable range is deleted and the wild card is long, it gets thrown outside the range.
				}


				if(rw > syh)//Only cells below the applicable area or more are converted.
				{
					if(rw+ry >= 65536) 
						return LEX_Y_LIMIT_ERROR;
				}

				if(id != XlsRecordId.RECORD_FORMULA)
					continue;		//formula

				if(FormulateAddressChange(sx, sy, dxCount, dyCount, rx, ry, data, true, false) == XlsListEx.FORMULATE_CONVERT_ERROR)
					return LEX_FORMULATE_ERROR;
			}
			return LEX_SUCCESS;
		}

	

		/*
		 *  FormulateSheetNoChange
		 * 	Among the Formulas attributed to the record,
		 * 	change the sheet number referenced by Ref3d and Area3d to newSheetNo.
		 */
		internal static int FormulateSheetNoChange(byte[] data, int len, int newSheetNo)
		{
			int dataPos	= 8;
			int cb		= 0;
			int no;

			while(cb < len)
			{
				no		= data[dataPos + cb++];

				int	classNumber	= 0;
				if(no >= 96)
					classNumber = 64;
				else if(no >= 64)
					classNumber = 32;
				int rpnType = no - classNumber;
				if(rpnType >= 64)
					return XlsListEx.FORMULATE_CONVERT_ERROR;	// Error because there is no rpn with no of 63 or more

				int		addSize	= 0;
				byte divide = XlsListEx.FormulaParam[rpnType].divide;

				if(rpnType == 0x01)
					return XlsListEx.FORMULATE_NO_CONVERT;

				if(divide == 0x07 || divide == 0x06)	// If the fixed part, there is no address to be changed
					return XlsListEx.FORMULATE_NO_CONVERT;

				addSize = XlsListEx.FormulaParam[rpnType].addSize;

				if(rpnType == 0x3a || rpnType == 0x3b)
				{
					Array.Copy(BitConverter.GetBytes(newSheetNo), 0, data, dataPos+cb, 2);
					cb += addSize;
				}
				else
				{
					if(divide == 0x05)			// If variable, add by value
					{
						int siz = data[dataPos + cb];
						if( data[dataPos + cb + 1] != 0 )
							siz *= 2;
						addSize += siz;
					}		

					cb += addSize;
				}
			}

			return FORMULATE_CONVERT_DONE;
		}		

		/*
		 *  FormulateTableNoChange
		 * 	Among the Formulas attributed to the record,
		 * 	decrement each Name reference whose index is nameTableCount or more.
		 */
		internal static int FormulateTableNoChange(byte[] data, int index, int len, int nameTableCount)
		{
			int cb		= 0;
			int no;

			while(cb < len)
			{
				no		= data[index + cb++];

				int	classNumber	= 0;
				if(no >= 96)
					classNumber = 64;
				else if(no >= 64)
					classNumber = 32;
				int rpnType = no - classNumber;
				if(rpnType >= 64)
					return XlsListEx.FORMULATE_CONVERT_ERROR;	// Error because there is no rpn with no of 63 or more

				int		addSize	= 0;

				byte divide = XlsListEx.FormulaParam[rpnType].divide;

				if(rpnType == 0x01)
					return XlsListEx.FORMULATE_NO_CONVERT;

				if(divide == 0x07 || divide == 0x06)	// If the fixed part, there is no address to be changed
					return XlsListEx.FORMULATE_NO_CONVERT;

				addSize = XlsListEx.FormulaParam[rpnType].addSize;


				if(rpnType == 0x23)	// Name
				{
					uint refNameTableNo;
					refNameTableNo = XlsBitConverter.ToUInt32(data, index + cb);
					if(refNameTableNo >= nameTableCount)
						refNameTableNo--;
					Array.Copy(BitConverter.GetBytes(refNameTableNo), 0, data, index + cb, 4);
					cb += addSize;
				}
				else
				{
					if(divide == 0x05)			// If variable, add by value
					{
						int siz = data[index + cb];
						if( data[index + cb + 1] != 0 )
							siz *= 2;
						addSize += siz;
					}		

					cb += addSize;
				}
			}

			return FORMULATE_CONVERT_DONE;
		}		

		
		#endregion


		#region Key Regeneration

		//Update the key corresponding to rx and ry
		//key is used when searching for records that need to be relocated
		private void KeyReGeneration(int rx, int ry, XlsListNode node)
		{
			uint pos	= nowNode.pos;
			uint posy	= pos>>16;
			uint posx	= (pos>>8) & 0xff;
			uint posxLast	= pos & 0xff;

			posy	= posy + (uint)ry;
			posx	= posx + (uint)rx ;
			posxLast	= posxLast + (uint)rx ;

			nowNode.pos	= (posy<<16) | (posx <<8) | (posxLast & 0xff);
		}


		/// <summary>
		/// Widens the sheet's used extent to include the given cells. Each point is encoded as row
		/// &lt;&lt; 8 | column, for example row 2 column 5 gives 0x205, so comparison orders by row
		/// first.
		/// </summary>
		private void PointReGeneration(int sx, int sy, int ex, int ey)
		{
			int t;

			t = (sy << 8) | sx;
			if (t < sheetDataList.sPoint.value )
				sheetDataList.sPoint.value = t;

			t = (ey << 8) | ex;
			if (t > sheetDataList.ePoint.value )
				sheetDataList.ePoint.value = t;
		}

		#endregion


		/// <summary>
		/// One entry per base token id 0..63. The columns are operand size in bytes, operand kind
		/// and display text. FormulateAddressChange and the two Formulate...NoChange methods depend
		/// on this order and on the sizes to step through the token stream.
		/// </summary>
		internal static FormulateDivideTable[]	FormulaParam =
		{
			new FormulateDivideTable(0x00,  0, MatrixDivide.error, ""), // 0
			new FormulateDivideTable(0x01,  4, MatrixDivide.rcs, ""),   // 1
			new FormulateDivideTable(0x02,  4, MatrixDivide.rcs, ""),   // 2
			new FormulateDivideTable(0x03,  0, MatrixDivide.ok, "+"),   // 3
			new FormulateDivideTable(0x04,  0, MatrixDivide.ok, "-"),   // 4
			new FormulateDivideTable(0x05,  0, MatrixDivide.ok, "*"),   // 5
			new FormulateDivideTable(0x06,  0, MatrixDivide.ok, "/"),   // 6
			new FormulateDivideTable(0x07,  0, MatrixDivide.ok, "^"),   // 7
			new FormulateDivideTable(0x08,  0, MatrixDivide.ok, "&"),   // 8
			new FormulateDivideTable(0x09,  0, MatrixDivide.ok, "<"),   // 9
			new FormulateDivideTable(0x0a,  0, MatrixDivide.ok, "<="),  // 10
			new FormulateDivideTable(0x0b,  0, MatrixDivide.ok, "="),   // 11
			new FormulateDivideTable(0x0c,  0, MatrixDivide.ok, ">="),  // 12
			new FormulateDivideTable(0x0d,  0, MatrixDivide.ok, ">"),   // 13
			new FormulateDivideTable(0x0e,  0, MatrixDivide.ok, "<>"),  // 14
			new FormulateDivideTable(0x0f,  0, MatrixDivide.ok, "&"),   // 15
			new FormulateDivideTable(0x10,  0, MatrixDivide.ok, ","),   // 16
			new FormulateDivideTable(0x11,  0, MatrixDivide.ok, ":"),   // 17
			new FormulateDivideTable(0x12,  0, MatrixDivide.ok, "+"),   // 18
			new FormulateDivideTable(0x13,  0, MatrixDivide.ok, "-"),   // 19
			new FormulateDivideTable(0x14,  0, MatrixDivide.ok, "%"),   // 20
			new FormulateDivideTable(0x15,  0, MatrixDivide.ok, "()"),  // 21
			new FormulateDivideTable(0x16,  0, MatrixDivide.ok, ""),    // 22
			new FormulateDivideTable(0x17,  2, MatrixDivide.variable, ""),    // 23
			new FormulateDivideTable(0x18,  4, MatrixDivide.ok, ""),    // 24
			new FormulateDivideTable(0x19,  3, MatrixDivide.ok, ""),    // 25
			new FormulateDivideTable(0x1a,  0, MatrixDivide.ok, ""),    // 26
			new FormulateDivideTable(0x1b,  0, MatrixDivide.ok, ""),    // 27
			new FormulateDivideTable(0x1c,  1, MatrixDivide.ok, ""),    // 28
			new FormulateDivideTable(0x1d,  1, MatrixDivide.ok, ""),    // 29
			new FormulateDivideTable(0x1e,  2, MatrixDivide.ok, ""),    // 30
			new FormulateDivideTable(0x1f,  8, MatrixDivide.ok, ""),    // 31
			new FormulateDivideTable(0x20,  7, MatrixDivide.ok, ""),    // 32
			new FormulateDivideTable(0x21,  2, MatrixDivide.ok, ""),    // 33
			new FormulateDivideTable(0x22,  3, MatrixDivide.ok, ""),    // 34
			new FormulateDivideTable(0x23,  4, MatrixDivide.ok, ""),    // 35
			new FormulateDivideTable(0x24,  4, MatrixDivide.xys, ""),   // 36
			new FormulateDivideTable(0x25,  8, MatrixDivide.xyw, ""),   // 37
			new FormulateDivideTable(0x26,  6, MatrixDivide.ok, ""),    // 38
			new FormulateDivideTable(0x27,  6, MatrixDivide.ok, ""),    // 39
			new FormulateDivideTable(0x28,  6, MatrixDivide.ok, ""),    // 40
			new FormulateDivideTable(0x29,  2, MatrixDivide.ok, ""),    // 41
			new FormulateDivideTable(0x2a,  4, MatrixDivide.ok, ""),    // 42
			new FormulateDivideTable(0x2b,  8, MatrixDivide.ok, ""),    // 43
			new FormulateDivideTable(0x2c,  4, MatrixDivide.xys, ""),   // 44
			new FormulateDivideTable(0x2d,  8, MatrixDivide.xyw, ""),   // 45
			new FormulateDivideTable(0x2e,  2, MatrixDivide.variable, ""),    // 46
			new FormulateDivideTable(0x2f,  2, MatrixDivide.variable, ""),    // 47
			new FormulateDivideTable(0x30,  0, MatrixDivide.unknown, ""),  // 48
			new FormulateDivideTable(0x31,  0, MatrixDivide.unknown, ""),  // 49
			new FormulateDivideTable(0x32,  0, MatrixDivide.unknown, ""),  // 50
			new FormulateDivideTable(0x33,  0, MatrixDivide.unknown, ""),  // 51
			new FormulateDivideTable(0x34,  0, MatrixDivide.unknown, ""),  // 52
			new FormulateDivideTable(0x35,  0, MatrixDivide.unknown, ""),  // 53
			new FormulateDivideTable(0x36,  0, MatrixDivide.unknown, ""),  // 54
			new FormulateDivideTable(0x37,  0, MatrixDivide.unknown, ""),  // 55
			new FormulateDivideTable(0x38,  0, MatrixDivide.unknown, ""),  // 56
			new FormulateDivideTable(0x39,  6, MatrixDivide.ok, ""),	// 57
			new FormulateDivideTable(0x3a,  6, MatrixDivide.xys, ""), // 58
			new FormulateDivideTable(0x3b, 10, MatrixDivide.xyw, ""), // 59
			new FormulateDivideTable(0x3c,  6, MatrixDivide.ok, ""),	// 60
			new FormulateDivideTable(0x3d, 10, MatrixDivide.ok, ""),	// 61
			new FormulateDivideTable(0x3e,  0, MatrixDivide.unknown, ""),  // 62
			new FormulateDivideTable(0x3f,  0, MatrixDivide.unknown, "")   // 63
		};


	}
}
