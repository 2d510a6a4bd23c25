/*
 * Converts spreadsheet formulas in both directions between text and the BIFF8 parsed-expression
 * form, which is a stream of ptg tokens. FormulaToString walks the token bytes of a record,
 * pushing operand text onto a stack and folding each operator or function call into infix text.
 * StringToFormula reads formula text one character at a time. CheckData builds operand items from
 * it, and an operator stack turns them into postfix entries in formulaDataList. Later passes set
 * reference classes, size each argument and write the token bytes, with any array-constant values
 * placed after the tokens. The instance fields hold this per-call parse state, and StringToFormula
 * resets them on entry, so one instance cannot run two conversions at the same time.
 */
using System;

using JalvoRia.VBReport8;
using JalvoRia.VBReport8.Common;


namespace JalvoRia.Xls
{
	// 数式パースクラス
	internal class ParseFormula
	{
		/// <summary>
		/// Longest sheet name, 31 characters; GetRefSheetNo rejects any '/'-separated name longer
		/// than 0x1f, which is the same value.
		/// </summary>
		internal const int REFSHEETNAME_LENGTH = 31;		// シート名の最大値

		/// <summary>
		/// Largest total encoding StringToFormula accepts, array-constant values included; anything
		/// longer fails with ERROR_FORMULADATAOVER.
		/// </summary>
		internal const int MAX_FORMULACODE = 1399;   //数式コードの最大長

		// 関数エラーコード
		internal const int ERROR_FORMULA			= (-100);
		/// <summary>
		/// StringToFormula stores these negative codes in error and returns -1. MEMALLOC is set
		/// when an array constant has more values than tableDataList can hold.
		/// </summary>
		internal const int ERROR_FORMULAMEMALLOC	= (-101);
		/// <summary>
		/// Set when the input text is empty or longer than _MAX_FORMULALENGTH.
		/// </summary>
		internal const int ERROR_FORMULAPARAMOVER	= (-102);
		internal const int ERROR_FORMULAFUNCKAKKO	= (-103);
		/// <summary>
		/// Set for names, function names and error literals that are not recognised, and for
		/// operators in places where they are not allowed.
		/// </summary>
		internal const int ERROR_FORMULAUNKNOWN		= (-104);
		/// <summary>
		/// Set for unbalanced parentheses, or for a '{' that is never closed.
		/// </summary>
		internal const int ERROR_FORMULABRACKETS	= (-105);
		/// <summary>
		/// Set when a call's argument count lies outside the min and max in formulaList.
		/// </summary>
		internal const int ERROR_FORMULAPARAM		= (-106);
		/// <summary>
		/// Set for a comma outside any function call, or a comma directly after '('.
		/// </summary>
		internal const int ERROR_FORMULANOFORMULA	= (-107);
		/// <summary>
		/// Set when the encoding is longer than the caller's size or longer than MAX_FORMULACODE.
		/// </summary>
		internal const int ERROR_FORMULADATAOVER	= (-108);
		/// <summary>
		/// Set for a string literal longer than _MAX_FORMULASTRING characters.
		/// </summary>
		internal const int ERROR_FORMULASTROVER		= (-109);

		// トークン
		internal const int ptgAdd = 3;
		/// <summary>
		/// Operator ids 3 to 14 are written as token bytes and are also pushed onto operatorData,
		/// where CheckPriority ranks them.
		/// </summary>
		internal const int ptgSub = 4;
		internal const int ptgMul = 5;
		internal const int ptgDiv = 6;
		internal const int ptgPower = 7;
		internal const int ptgConcat = 8;
		internal const int ptgLT = 9;
		internal const int ptgLE = 10;
		internal const int ptgEQ = 11;
		internal const int ptgGE = 12;
		internal const int ptgGT = 13;
		internal const int ptgNE = 14;
		internal const int ptgUplus = 18;
		internal const int ptgUminus = 19;
		internal const int ptgPercent = 20;
		/// <summary>
		/// Written only when a closing parenthesis ends a bracketed group; the ')' of a function
		/// call writes no such token.
		/// </summary>
		internal const int ptgParen = 21;
		/// <summary>
		/// Written for an empty argument, as in IF(A1,,B1).
		/// </summary>
		internal const int ptgMissArg = 22;
		internal const int ptgStr = 23;
		internal const int ptgAttr = 25;
		internal const int ptgErr = 28;
		internal const int ptgBool = 29;
		internal const int ptgInt = 30;
		internal const int ptgNum = 31;
		/// <summary>
		/// The value 0x20 is also added to a function's token byte through inFormula, which gives
		/// the array-class function id.
		/// </summary>
		internal const int ptgArray = 32;
		internal const int ptgFunc = 33;
		internal const int ptgFuncVar = 34;
		internal const int ptgName = 35;
		/// <summary>
		/// A reference-class id (0x20-0x3F) has a value-class twin at +0x20 and an array-class twin
		/// at +0x40, e.g. ptgRef 36, ptgRefV 68, ptgRefA 100. FormulaToString folds the twins back
		/// onto the base id, and StringToFormula adds 0x20 or 0x40 to pick a class.
		/// </summary>
		internal const int ptgRef = 36;
		internal const int ptgArea = 37;
		internal const int ptgRef3d = 58;
		internal const int ptgArea3d = 59;
		/// <summary>
		/// Every function token is first written as one of these value-class ids, 0x41 for the
		/// fixed-arity form or 0x42 for the variable-arity form, and then shifted by inFormula.
		/// </summary>
		internal const int ptgFuncV = 65;
		internal const int ptgFuncVarV = 66;
		internal const int ptgAreaV = 69;
		internal const int ptgRefV = 68;
		/// <summary>
		/// Written for the #REF! error literal in place of ptgErr.
		/// </summary>
		internal const int ptgRefErrV = 74;
		internal const int ptgRef3dV = 90;
		internal const int ptgArrayA = 96;
		internal const int ptgAreaA = 101;
		internal const int ptgRefA = 100;
		internal const int ptgArea3dA = 123;

		// 解析用の種別コード
		private const uint TYPE_OPEN = 0x10000;		// (
		/// <summary>
		/// Parse-only classes live in bits 16-19 of an entry's type, above the low 16 bits that
		/// hold ptg ids and function codes, so the two can never overlap.
		/// </summary>
		private const uint TYPE_SPACE = 0x30000;	// 空白
		private const uint TYPE_COMMA = 0x40000;	// ,
		private const uint TYPE_COLON = 0x50000;	// :
		private const uint TYPE_ARGEND = 0x60000;	// 引数の終わり
		private const uint TYPE_ERROR = 0x70000;	// #
		private const uint TYPE_NAME = 0x80000;		// 名前・数値
		private const uint TYPE_SHEET = 0x90000;	// !
		private const uint TYPE_TABLE = 0xA0000;	// {
		private const uint TYPE_ROWSEP = 0xC0000;	// ;
		/// <summary>
		/// Bit 20 marks a function; the low 16 bits then hold its formulaList code, which IsFormula
		/// extracts.
		/// </summary>
		private const uint FLAG_FUNC = 0x100000;	// 関数
		/// <summary>
		/// Bit 21 marks an argument bookkeeping entry: a function start, an argument separator, or,
		/// together with TYPE_ARGEND, the end of the argument list.
		/// </summary>
		private const uint FLAG_STEP = 0x200000;	// 引数区切り
		/// <summary>
		/// Bits 24-25 carry a leading + or - from the text; these later become ptgUplus or
		/// ptgUminus entries.
		/// </summary>
		private const uint SIGN_PLUS = 0x1000000;	// 正符号
		private const uint SIGN_MINUS = 0x2000000;	// 負符号
		/// <summary>
		/// Bits 28-29 give the phase: PARSE while an item is still collecting characters, FIXED
		/// once it is final. A slot whose phase is 0 is free.
		/// </summary>
		private const uint PHASE_PARSE = 0x10000000;	// 解析中
		private const uint PHASE_FIXED = 0x20000000;	// 確定

		/// <summary>
		/// Index of the formulaDataList slot currently being built; the entries below it are
		/// finished postfix items.
		/// </summary>
		internal int formulaCount;
		/// <summary>
		/// Depth of the operatorData stack, which runs in step with commaData and inFormula.
		/// </summary>
		internal int operatorCount;
		internal int operatorMax;
		/// <summary>
		/// Next free tableDataList slot while an array constant is read; each row is padded out to
		/// tableX values.
		/// </summary>
		internal int tableCount;
		/// <summary>
		/// Highest usable tableDataList index; InitDataList sets it to max - 1.
		/// </summary>
		internal int tableMax;
		/// <summary>
		/// Count of '(' still open, function parentheses included; it must be back at 0 when the
		/// text ends.
		/// </summary>
		internal int bracketsCount;
		/// <summary>
		/// Column count, counted on the first row of an array constant.
		/// </summary>
		internal int tableX;
		/// <summary>
		/// Row count of the array constant; it starts at 1 and each ';' adds one.
		/// </summary>
		internal int tableY;
		/// <summary>
		/// Number of values read so far in the array constant, used to pad short rows.
		/// </summary>
		internal int tableC;
		/// <summary>
		/// Set right after a function's '('. On the next token CheckData uses it to learn that the
		/// call has at least one argument.
		/// </summary>
		internal bool isParam;
		/// <summary>
		/// True between '{' and '}'.
		/// </summary>
		internal bool isTable;
		/// <summary>
		/// True between the opening and closing quote of a string literal.
		/// </summary>
		internal bool isString;
		/// <summary>
		/// Sheet names searched case-insensitively by GetSheetNo; a name's position plus 1 is its
		/// sheet number.
		/// </summary>
		internal string[] sheetNameTable;
		/// <summary>
		/// Set when the IF function is parsed.
		/// </summary>
		internal bool isIFFormula;
		/// <summary>
		/// Number of commas seen at bracket depth 1.
		/// </summary>
		internal int commaCount;
		/// <summary>
		/// Sheet names separated by '/', searched by GetRefSheetNo.
		/// </summary>
		internal string sheetRefTable;
		/// <summary>
		/// Error code of the last StringToFormula call, 0 on success.
		/// </summary>
		internal int error;
		/// <summary>
		/// Length of the token part alone, without the array-constant values appended after it.
		/// </summary>
		internal int formulaSize;
		internal string workString;
		/// <summary>
		/// Output bytes of the last StringToFormula call, _MAX_PARAMSTRING long.
		/// </summary>
		internal byte[] buffer;

		/// <summary>
		/// Parsed items in postfix order. Slots are reusable objects, refilled by InitDataList and
		/// extended by GetFormulaData.
		/// </summary>
		internal System.Collections.Generic.List<FORMULADATA> formulaDataList = new System.Collections.Generic.List<FORMULADATA>(256);

		/// <summary>
		/// Array-constant values in row-major order, one slot per element, padding included.
		/// </summary>
		internal System.Collections.Generic.List<TABLEDATA> tableDataList = new System.Collections.Generic.List<TABLEDATA>(256);

		/// <summary>
		/// Operator stack for CheckData: operator ids, '(', function codes with FLAG_FUNC and
		/// TYPE_COMMA markers, each with its sign bits. StringToFormula later reuses it as a stack
		/// of running byte totals, one per open call.
		/// </summary>
		internal uint[] operatorData = new uint[256];
		/// <summary>
		/// Argument count of the function in the operatorData slot with the same index.
		/// </summary>
		internal ushort[] commaData = new ushort[256];
		/// <summary>
		/// Amount added to the token byte when the function in the operatorData slot with the same
		/// index is written.
		/// </summary>
		internal byte[] inFormula = new Byte[256];

		/// <summary>
		/// Sheet names in the order they were first used; GetRefSheetNo returns a name's position
		/// plus 1.
		/// </summary>
		internal System.Collections.Generic.List<string> refSheetTableList = new System.Collections.Generic.List<string>();

		/// <summary>
		/// Size of the output buffer and of each item's character buffer.
		/// </summary>
		internal const int _MAX_PARAMSTRING = 4096;	//バッファの最大長
		/// <summary>
		/// Longest string literal, in characters.
		/// </summary>
		internal const int _MAX_FORMULASTRING = 255;	//数式列の最大長
		/// <summary>
		/// Longest accepted formula text.
		/// </summary>
		internal const int _MAX_FORMULALENGTH = 1024;	// 数式文字列の最大長
		/// <summary>
		/// Number of slots InitDataList creates, and the step by which GetFormulaData grows the
		/// list.
		/// </summary>
		internal const int _MAX_DATALIST = 256;

		// -------------------------------
		// コンストラクタ
		// -------------------------------
		public ParseFormula()
		{

			// 配列を生成
			this.InitDataList(ParseFormula._MAX_DATALIST);
		}

		// byte値を数式文字列に変換
		internal static string FormulaToString(short id, byte[] bytes, XlsBookData bookData)
		{
			// Starts reading at offset 22 with len -1, so unless the record id calls for other
			// offsets, the token count comes from the FORMULA record's cce field.
			return ParseFormula.FormulaToString(id, bytes, 22, -1, bookData, 0, 0);
		}

		// byte値を数式文字列に変換
		internal static string FormulaToString(short id, byte[] bytes, int index, int len, XlsBookData bookData)
		{
			// Relative references get no row or column shift (dx = dy = 0).
			return ParseFormula.FormulaToString(id, bytes, index, len, bookData, 0, 0);
		}

		// byte値を数式文字列に変換
		internal static string FormulaToString(short id, byte[] bytes, int index, int len, XlsBookData bookData, int dx, int dy)
		{
			// Evaluates the postfix tokens into text: each operand pushes its text, and each
			// operator or call pops its operands and pushes the combined text, so the finished
			// formula is the single entry left. A token that cannot be shown, or any exception
			// such as popping an empty stack, makes the result an empty string.
			System.Collections.Generic.Stack<string> stack = new System.Collections.Generic.Stack<string>();
			string workString = "";
			string outString = "";
			int sheetNo = -1;

			FormulateXY xy;
			FormulateXYW xyw;
			FORMULALIST formulaData;


			// A len of -1 means the token length is read from the record itself.
			if (len == -1)
			{
				FORMULA formula = new FORMULA(bytes);
				len = formula.cce;
			}

			// SHRFMLA レコードの場合
			if (id == 0x04BC)
			{
				// For shared-formula, array and BRAI records the token length sits at a fixed
				// offset, and these branches override both the caller's len and its index.
				len = XlsBitConverter.ToInt16(bytes, 8);
				index = 0;
			}
			// ARRAY レコードの場合
			else if (id == 0x0221)
			{
				len = XlsBitConverter.ToInt16(bytes, 12);
				index = 0;
			}
			// BRAI レコードの場合
			else if (id == 0x1051)
			{
				len = XlsBitConverter.ToInt16(bytes, 6);
				index = 8;
			}

			int paramCount = 0;
			// i advances by one for the token byte here and then by size, the token's payload
			// length, at the end of the loop.
			for (int i = 0; i < len; )
			{
				// 数式パースできない式を除外
				byte token = bytes[index + i++];
				// Any one of these token kinds makes the whole conversion return an empty string.
				if ((token == 0x01) ||	//PtgExp
					(token == 0x02) ||	//PtgTbl
					(token == 0x2C) ||	//PtgRefN
					(token == 0x4A) ||	//PtgRefErrV
					(token == 0x4D) ||	//PtgAreaNV
					(token == 0x6A))	//PtgRefErrA
				{
					return "";
				}

				// トークンを取得
				UInt16 temp = 0x0000;
				// Folds array-class and value-class ids onto the reference-class id: bytes of 0x60
				// and up lose 0x40, and bytes from 0x40 up lose 0x20. For example, ptgRefV 0x44
				// becomes ptgRef 0x24.
				if (token >= ptgArrayA)
				{
					temp = 0x40;
				}
				else if (token >= 0x40)
				{
					temp = 0x20;
				}
				int etoken = token - temp;	//トークン番号

				// A byte of 0x80 or more still lands at 0x40 or above and is not handled.
				if (etoken >= 0x40)
				{
					return "";
				}


				// パラメータ分割有り
				byte divide = XlsListEx.FormulaParam[etoken].divide;

				// サイズ取得
				int size = XlsListEx.FormulaParam[etoken].addSize;
				if (divide == 0x05)
				{
					//VTYPE型配列（可変長）
					UInt16 payloadSize = (UInt16)bytes[index + i];

					//	配列の場合の補正値追加
					if (index + i + 1 < bytes.Length && (bytes[index + i + 1] & 0x0001) != 0)
					{
						payloadSize *= 2;
					}

					size += payloadSize;
				}

				try
				{
					switch (etoken)
					{
						// 論理型
						// PtgBool
						case ptgBool:
							// Any non-zero byte reads as TRUE.
							workString = bytes[index + i] == 0x00 ? "FALSE" : "TRUE";
							stack.Push(workString);
							break;

						// 文字列定数
						// PtgStr
						case ptgStr:
							// Uses the same length rule as above, and GetString is handed the
							// position of the flag byte. Quotes inside the text are doubled, so
							// a"b comes back as "a""b".
							temp = (UInt16)bytes[index + i];
							//	コード取得・かつ補正値追加
							if ((bytes[index + i + 1] & 0x0001) != 0)
							{
								temp *= 2;
							}

							string ftemp = XlsShared.GetString(bytes, index + i + 1, (int)temp, true);
							workString = "\"" + ftemp.Replace("\"", "\"\"") + "\"";
							stack.Push(workString);
							break;

						// 整数
						// PtgInt
						case ptgInt:
							// An unsigned 16-bit value, 0 to 65535.
							workString = XlsBitConverter.ToUInt16(bytes, index + i).ToString();
							stack.Push(workString);
							break;

						// 数値（浮動小数点数）
						// PtgNum
						case ptgNum:
							// An 8-byte double.
							workString = System.BitConverter.ToDouble(bytes, index + i).ToString();
							stack.Push(workString);
							break;

						// 属性（SUM）
						// PtgAttr
						case ptgAttr:
							{
								// Only attribute byte 0x10 produces text: it is shown as function
								// code 4 from formulaList applied to the operand on top. Any other
								// attribute adds nothing.
								if (bytes[index + i] != 0x10)
								{
									break;
								}

								formulaData = GetFormulaList(0x0004);
								if (formulaData == null)
								{
									break;
								}

								// Parentheses are added only when the argument text is not already
								// enclosed, so "(A1:B2)" stays as it is and "(A1)+(B1)" gets them.
								string arg = stack.Pop();
								if (arg[0] != '(' || arg.IndexOf(')') != arg.Length - 1)
								{
									arg = "(" + arg + ")";
								}
								stack.Push(formulaData.name + arg);
							}

							break;

						// 配列
						// PtgArray
						case ptgArray:

							size = 7;
							paramCount++;
							break;

						// 関数
						// PtgFunc
						case ptgFunc:
							{
								// Fixed-arity call: the number of operands popped is the table's
								// max, so ROUND, with max 2, pops two and joins them as "a,b". An
								// unknown code leaves the operands on the stack.
								formulaData = GetFormulaList(XlsBitConverter.ToInt16(bytes, index + i));	//要素番号

								if (formulaData == null)
								{
									break;
								}

								string args = "";
								// Operands come off the stack last-first, so prepending each one
								// keeps them in source order.
								if (stack.Count > 0 && formulaData.max > 0)
								{
									args = stack.Pop();
								}

								for (int j = 0; j < formulaData.max - 1; j++)
								{
									args = stack.Pop() + "," + args;
								}

								// A call with no arguments gets "()".
								if (args.Length == 0 || args[0] != '(' || args.IndexOf(')') != args.Length - 1)
								{
									args = "(" + args + ")";
								}
								stack.Push(formulaData.name + args);
							}

							break;

						// 関数
						// PtgFuncVar
						case ptgFuncVar:
							{
								// Variable-arity call: the first payload byte is the argument
								// count, and the 2-byte function code follows it.
								byte num = bytes[index + i];
								formulaData = GetFormulaList(XlsBitConverter.ToInt16(bytes, index + i + 1));	//要素番号

								if (formulaData == null)
								{
									break;
								}

								string marge = "";
								if (stack.Count > 0 && num > 0)
								{
									marge = stack.Pop();
								}

								for (int j = 0; j < num - 1; j++)
								{
									marge = stack.Pop() + "," + marge;
								}

								if (marge.Length == 0 || marge[0] != '(' || marge.IndexOf(')') != marge.Length - 1)
								{
									marge = "(" + marge + ")";
								}
								stack.Push(formulaData.name + marge);
							}

							break;

						// 名前定義
						// PtgName
						case ptgName:
							{
								// Without book data, a name token pushes nothing.
								if (bookData == null)
								{
									break;
								}

								int nameNo = XlsBitConverter.ToInt16(bytes, index + i);
								workString = bookData.GetName(nameNo);
								stack.Push(workString);
								break;
							}

						// PtgRef
						case ptgRef:
							xy = new FormulateXY(bytes, index + i);
							workString = new XlsShared.Cells((int)xy.x, (int)xy.y, (xy.abs >> 6)).GetName();

							stack.Push(workString);
							break;

						// 相対参照
						// PtgRefN
						case 0x2C:
							{
								// Reached when 0x4C or 0x6C is folded onto 0x2C; a 0x2C byte
								// itself returned earlier. The stored row and column byte are
								// shifted by dy and dx before the cell is named.
								UInt16 wy = XlsBitConverter.ToUInt16(bytes, index + i);

								workString = new XlsShared.Cells(bytes[index + i + 2] + dx, wy + dy).GetName();

								stack.Push(workString);
								break;
							}

						// PtgArea
						case ptgArea:

							// Uses the same bounds that StringToFormula writes for A:C (rows 0 to
							// 0xFFFF) and for 1:3 (columns 0 to 0xFF).
							xyw = new FormulateXYW(bytes, index + i);
							// Rows 0 through 0xffff mean whole columns and are written as "A:C".
							// Columns 0 through 0xff mean whole rows, written 1-based as "1:3".
							if (xyw.y1 == 0 && xyw.y2 == 0xffff)
							{
								workString = string.Format("{0}:{1}", XlsShared.GetColumnName(xyw.x1), XlsShared.GetColumnName(xyw.x2));
							}
							else if (xyw.x1 == 0 && xyw.x2 == 0xff)
							{
								workString = string.Format("{0}:{1}", xyw.y1 + 1, xyw.y2 + 1);
							}
							else
							{
								workString = string.Format("{0}:{1}",
												new XlsShared.Cells((int)xyw.x1, (int)xyw.y1, (xyw.abs1 >> 6)).GetName(),
												new XlsShared.Cells((int)xyw.x2, (int)xyw.y2, (xyw.abs2 >> 6)).GetName());
							}

							stack.Push(workString);
							break;


						// 相対参照エリア
						// PtgAreaN
						case 0x2D:
							{
								// Reached for 0x2D and for 0x6D folded onto it. The payload holds
								// first row, last row, first column and last column, and the
								// whole-row and whole-column rules of ptgArea apply after dx and
								// dy are added.
								UInt16 wy1 = XlsBitConverter.ToUInt16(bytes, index + i);
								UInt16 wy2 = XlsBitConverter.ToUInt16(bytes, index + i + 2);
								byte wx1 = bytes[index + i + (2 + 2)];
								byte wx2 = bytes[index + i + (2 + 2 + 2)];


								if (wy1 == 0x0000 && wy2 == 0xFFFF)
								{
									// The byte cast wraps a column that was shifted past 255.
									workString = string.Format("{0}:{1}", XlsShared.GetColumnName((byte)(wx1 + dx)), XlsShared.GetColumnName((byte)(wx2 + dx)));
								}
								else if (wx1 == 0x00 && wx2 == 0xff)
								{
									workString = string.Format("{0}:{1}", wy1 + dy + 1, wy2 + dy + 1);
								}
								else
								{
									workString = string.Format("{0}:{1}", (new XlsShared.Cells(wx1 + dx, (wy1 + dy)).GetName()), (new XlsShared.Cells(wx2 + dx, (wy2 + dy)).GetName()));
								}

								stack.Push(workString);
								break;
							}

						// 不正なトークン
						// PtgRefErr
						case 0x2A:

							// Shows the stored cell with a #REF! prefix in front.
							xy = new FormulateXY(bytes, index + i);
							workString = string.Format("#REF!{0}", new XlsShared.Cells((int)xy.x, (int)xy.y, (xy.abs >> 6)).GetName());
							stack.Push(workString);
							break;

						// PtgRef3d
						case ptgRef3d:

							// A 3D reference needs book data to name its sheet; without it,
							// nothing is pushed.
							if (bookData == null)
							{
								break;
							}

							// The first two payload bytes are the sheet index passed to
							// GetSheetNameFromIndex, and the cell follows them.
							sheetNo = XlsBitConverter.ToInt16(bytes, index + i);
							xy = new FormulateXY(bytes, index + i + 2);

							sheetNo = XlsBitConverter.ToInt16(bytes, index + i);
							// The format string always quotes the sheet name, e.g. 'Sheet1'!A1.
							workString = string.Format("'{0}'!{1}", bookData.GetSheetNameFromIndex(sheetNo), new XlsShared.Cells((int)xy.x, (int)xy.y, (xy.abs >> 6)).GetName());

							stack.Push(workString);
							break;

						// PtgArea3d
						case ptgArea3d:

							if (bookData == null)
							{
								break;
							}

							sheetNo = XlsBitConverter.ToInt16(bytes, index + i);
							xyw = new FormulateXYW(bytes, index + i + 2);

							workString = string.Format("'{0}'!{1}:{2}", bookData.GetSheetNameFromIndex(sheetNo), new XlsShared.Cells((int)xyw.x1, (int)xyw.y1, (xyw.abs1 >> 6)).GetName(), new XlsShared.Cells((int)xyw.x2, (int)xyw.y2, (xyw.abs2 >> 6)).GetName());
							stack.Push(workString);
							break;

						// 処理しないトークン
						// PtgErr, PtgMemArea, PtgMemErr
						case ptgErr:
						// These tokens push nothing; their payload is only skipped.
						case 0x28:
						case 0x29:
							break;

						// 演算子
						default:

							// Operators, and any other token not matched above.
							if (divide == 0x06 || divide == 0x07)
							{
								return "";
							}

							if (XlsListEx.FormulaParam[etoken].token == ptgParen)
							{
								outString = "(" + stack.Pop() + ")";
							}
							else if (etoken == ptgUplus || etoken == ptgUminus)
							{
								// A unary sign takes only its operand, so B1*-A1 reads back as such.
								outString = XlsListEx.FormulaParam[etoken].s + stack.Pop();
							}
							else if (etoken == ptgPercent)
							{
								outString = stack.Pop() + XlsListEx.FormulaParam[etoken].s;
							}
							else
							{
								// For a binary operator the right operand is on top, so the tokens
								// A1, B1, ptgSub give "A1-B1". A missing left operand becomes
								// empty text.
								string right = stack.Pop();
								outString = (stack.Count > 0 ? stack.Pop() : "") + XlsListEx.FormulaParam[etoken].s + right;
							}

							stack.Push(outString);
							break;
					}
				}
				catch
				{
					return "";
				}

				// Every token's payload is skipped here, whether or not its case read it.
				i += size;
			}

			// An empty stack returns the last operator text, or "" if there was none.
			if (stack.Count == 0)
			{
				return outString;
			}
			else
			{
				return stack.Pop();
			}
		}


		//-------------------------------------------------
		// 関数番号から関数定義に変換
		//-------------------------------------------------
		private static FORMULALIST GetFormulaList(int formulaNumber)
		{
			// COUNT is stored in formulaList as 65535 because 0 in an entry's low bits means "no
			// function" to IsFormula; a token code of 0 is mapped back to it here.
			if (formulaNumber == 0)
			{
				formulaNumber = 65535;
			}

			// Linear search by code; returns null when the code is not in the table.
			foreach (FORMULALIST fl in ParseFormula.formulaList)
			{
				if (fl.cd == formulaNumber)
				{
					return fl;
				}
			}

			return null;
		}

		// 数式文字列をバイナリに変換
		internal int StringToFormula(string formulaString, byte[] data, int copyPos, int size, string refSheets, string[] sheetNameList,
									 ref int[] ss, ref int[] es, ref int xtiCount,
									 XlsList list0017, System.Collections.Generic.List<string> rs)
		{
			// 数式文字列の長さのリミットを超えないかをチェックする
			if (string.IsNullOrEmpty(formulaString) || formulaString.Length > _MAX_FORMULALENGTH)
			{
				// Empty text, or text longer than 1024 characters, fails before any other state
				// changes.
				this.error = ERROR_FORMULAPARAMOVER;
				return -1;
			}

			// The steps run in this order: a character scan through CheckData into postfix
			// entries, a final flush, draining the leftover operators, reference class conversion,
			// coordinate encoding, argument sizing, a class pass for references inside calls, byte
			// emission, and finally the array-constant values. Returns the total byte count, or -1
			// with error set.
			this.sheetRefTable = refSheets;
			this.sheetNameTable = sheetNameList;
			this.isIFFormula = false;
			this.commaCount = 0;
			// refSheetTableList now refers to the caller's list, so the sheet names GetRefSheetNo
			// adds end up in that list.
			this.refSheetTableList = rs;

			// True inside a quoted sheet name, where every character is taken as part of the name.
			bool isQ = false;

			// 数式データ解析中
			uint type;
			FORMULADATA w = new FORMULADATA();	//works

			// 関数エラーコードクリア
			this.error = 0;

			// リストの初期化
			this.isParam = false;
			this.isTable = false;
			this.isString = false;

			// 配列を生成
			this.InitDataList(ParseFormula._MAX_DATALIST);

			// 変数初期化
			this.formulaCount = 0;
			this.operatorCount = 0;
			this.bracketsCount = 0;
			this.tableCount = 0;
			this.formulaSize = 0;

			string work = formulaString;

			int num;
			// Leading spaces and one '=' are skipped, so " =A1+1" and "A1+1" parse the same way.
			for (num = 0; num < work.Length && work[num] == ' '; num++)
			{
				// nothing
			}

			if (num < work.Length && work[num] == '=')
			{
				num++;
			}

			// 1文字解析
			while (num < work.Length)
			{

				// Each character gets a class, TYPE_NAME by default for letters, digits, '.', '$'
				// and the like. From that class and the item in progress, CheckData decides
				// whether the item continues, ends, or a new one starts.
				type = TYPE_NAME;

				// "～" 解析
				if (work[num] == '\"')
				{
					// Inside a string, a doubled quote skips the first quote so that the second is
					// stored as text; a single quote closes the string.
					if (this.isString)
					{
						if (num + 1 < work.Length && work[num + 1] == '\"')
						{
							// "" チェック
							num++;
						}
						else
						{
							// String終了
							this.isString = false;
							type = ptgStr;

							if (isQ)
							{
								isQ = false;
							}
						}
					}
					else
					{
						this.isString = true;
						type = ptgStr;
					}
				}

				// 演算子解析
				if (num < work.Length)
				{
					// Operator characters are classed even inside a string, because CheckData
					// turns every class back into ptgStr while a string item is open.
					switch (work[num])
					{
						case '+':
							type = ptgAdd;
							break;
						case '-':
							type = ptgSub;
							break;
						case '*':
							type = ptgMul;
							break;
						case '/':
							type = ptgDiv;
							break;
						case '^':
							type = ptgPower;
							break;
						case '<':
							type = ptgLT;
							break;
						case '=':
							type = ptgEQ;
							break;
						case '>':
							type = ptgGT;
							break;
						case '%':
							type = ptgPercent;
							break;
						case '&':
							type = ptgConcat;
							break;
						case '(':
							type = TYPE_OPEN;
							break;
						case ')':
							type = ptgParen;
							break;
						case '{':
							type = TYPE_TABLE;
							break;
						case '}':
							type = ptgArrayA;
							break;
						case ',':
							type = TYPE_COMMA;
							break;
						case ':':
							type = TYPE_COLON;
							break;
						case ';':
							type = TYPE_ROWSEP;
							break;
						case '!':
							type = TYPE_SHEET;
							break;
						case '#':
							type = TYPE_ERROR;
							break;
						case ' ':
							type = TYPE_SPACE;
							break;

						// シート名を囲む ' の開始と終了
						case '\'':

							// A quote toggles sheet-name mode; the quote character itself is not
							// stored (see below).
							if (!isQ)
							{
								// '1回目
								isQ = true;
							}
							else
							{
								// 2回目
								isQ = false;
							}

							break;

						default:
							break;
					}
				}
				else
				{
					type = ptgStr;
				}

				// シート名の中は名前として扱う
				if (isQ)
				{
					type = TYPE_NAME;
				}

				// 文字列解析
				w = this.CheckData(ref type);
				if (w == null)
				{
					return -1;
				}

				if (num < work.Length)
				{
					// シートリスト’対応
					if (work[num] != '\'' || (work[num] == '\'' && type == ptgStr))
					{
						// 文字列に格納
						if (type == TYPE_NAME ||
							type == ptgStr ||
							type == ptgArea ||
							type == ptgRef3dV ||
							type == ptgRef3d ||
							type == ptgArea3d ||
							type == TYPE_ERROR)
						{
							w.data[w.dataCount] = work[num];
							w.dataCount++;
						}
					}
				}

				// シート名中の '' は一つの ' として格納する
				if (num < work.Length && type != ptgStr)
				{
					// A doubled quote inside a quoted sheet name: the first quote has just turned
					// isQ off, so it is turned back on and one quote is stored, making 'a''b' the
					// name a'b.
					if (work[num] == '\'' && num + 1 < work.Length && work[num + 1] == '\'')
					{

						isQ = true;

						num++;
						w.data[w.dataCount] = work[num];
						w.dataCount++;
					}
				}

				num++;
			}

			// 括弧チェック
			if (this.bracketsCount != 0)
			{
				// Every '(' must be closed, including those of function calls.
				this.error = ERROR_FORMULABRACKETS;
				return -1;
			}

			// A type of 0 tells CheckData the text has ended, so it finishes the last item.
			uint test = 0;
			w = this.CheckData(ref test);
			if (w == null)
			{
				return -1;
			}

			// テーブルチェック
			if (this.isTable)
			{
				// An array constant that was opened but never closed.
				this.error = ERROR_FORMULABRACKETS;
				return -1;
			}

			// 演算子が残っている場合
			for (int i = this.operatorCount - 1; i >= 0; i--)
			{
				if (IsFormula(this.operatorData[i]) != 0x000)
				{
					this.error = ParseFormula.ERROR_FORMULAUNKNOWN;
					return -1;
				}

				if (IsType(this.operatorData[i]) != TYPE_COMMA)
				{
					w = this.GetFormulaData(this.formulaCount);
					if (w == null)
					{
						return -1;
					}

					w.type = this.operatorData[i] | PHASE_FIXED;
					w.data = null;

					this.formulaCount++;
				}
			}


			// 関数の引数に応じて参照の種別を変換する
			int refPos = 0;
			// The walk starts at level 0 with no function, so only references inside calls can
			// change.
			FormulaRefConvert(this.formulaDataList, 0, ref refPos, this.formulaCount, 0, 0);

			int en;
			int codeSize;
			int tokenSize;
			int depth;

			// Turns the parsed coordinates into the BIFF8 reference layout. Row fields hold the
			// row; column fields hold the column in the low bits, with 0x4000 set for a relative
			// column and 0x8000 for a relative row.
			for (en = 0; en < this.formulaCount; en++)
			{
				// 参照かどうか
				if (IsType(this.formulaDataList[en].type) == ptgRef ||
					IsType(this.formulaDataList[en].type) == ptgRefV ||
					IsType(this.formulaDataList[en].type) == ptgRefA ||
					IsType(this.formulaDataList[en].type) == ptgRef3d ||
					IsType(this.formulaDataList[en].type) == ptgRef3dV ||
					IsType(this.formulaDataList[en].type) == ptgArea ||
					IsType(this.formulaDataList[en].type) == ptgAreaV ||
					IsType(this.formulaDataList[en].type) == ptgAreaA ||
					IsType(this.formulaDataList[en].type) == ptgArea3d)
				{

					// 絶対参照・指定なしのフラグを外す
					long a = this.formulaDataList[en].y1 & 0xFF5FFFFFL;
					long b = this.formulaDataList[en].y2 & 0xFF5FFFFFL;
					long c = this.formulaDataList[en].x1 & 0xFFAFFFFFL;
					long d = this.formulaDataList[en].x2 & 0xFFAFFFFFL;
					long wk;

					// x or y 小さい数字が前になるように条件を入れる
					if (c > d && (this.formulaDataList[en].x2 & 0x400000) == 0L)
					{
						wk = d;
						d = c;
						c = wk;
						wk = this.formulaDataList[en].x2;
						this.formulaDataList[en].x2 = this.formulaDataList[en].x1;
						this.formulaDataList[en].x1 = unchecked((int)wk);
					}

					// x or y 小さい数字が前になるように条件を入れる
					if (a > b && (this.formulaDataList[en].y2 & 0x800000) == 0L)
					{
						wk = b;
						b = a;
						a = wk;
						wk = this.formulaDataList[en].y2;
						this.formulaDataList[en].y2 = this.formulaDataList[en].y1;
						this.formulaDataList[en].y1 = unchecked((int)wk);
					}

					// ビットを切り替え
					c |= 0x0000c000;
					d |= 0x0000c000;

					if ((this.formulaDataList[en].x1 & 0x00100000) != 0)
					{
						c &= ~0x00004000;
					}

					if ((this.formulaDataList[en].y1 & 0x00200000) != 0)
					{
						c &= ~0x00008000;
					}

					if ((this.formulaDataList[en].x2 & 0x00100000) != 0)
					{
						d &= ~0x00004000;
					}

					if ((this.formulaDataList[en].y2 & 0x00200000) != 0)
					{
						d &= ~0x00008000;
					}

					// 列指定なし（行全体）
					if ((this.formulaDataList[en].x1 & 0x00400000) != 0)
					{
						c &= 0x00008000;
						d &= 0x00008000;
						d |= 0xff;
					}

					// 行指定なし（列全体）
					if ((this.formulaDataList[en].y1 & 0x00800000) != 0)
					{
						c &= ~0x00008000;
						d &= ~0x00008000;
						b |= 0xffff;
					}

					this.formulaDataList[en].y1 = unchecked((int)a);
					this.formulaDataList[en].y2 = unchecked((int)b);
					this.formulaDataList[en].x1 = unchecked((int)c);
					this.formulaDataList[en].x2 = unchecked((int)d);
				}
			}

			// ステップ値の設定
			codeSize = 0;
			tokenSize = 0;
			depth = 0;
			this.operatorCount = 0;
			FORMULADATA[] ws = new FORMULADATA[ParseFormula._MAX_DATALIST];
			bool toBool = false;
			for (en = 0; en < this.formulaCount; en++)
			{
				if (IsType(this.formulaDataList[en].type) != TYPE_COMMA && IsType(this.formulaDataList[en].type) != 0)
				{
					tokenSize = 0;

					if (IsStep(this.formulaDataList[en].type) != 0)
					{
						// toBool stays true while inside any call; tokens at top level are not
						// counted.
						toBool = true;

						// A separator replaces the previous step of the same call on ws, so depth
						// drops before the separator is pushed.
						if (depth != 0 && IsFormula(this.formulaDataList[en].type) == 0)
						{
							depth--;
						}

						// ステップ値は0スタート
						this.formulaDataList[en].dataCount = 0;

						ws[depth] = this.formulaDataList[en];
						depth++;

						// 引数の終わり？
						if (IsType(this.formulaDataList[en].type) == (FLAG_STEP | TYPE_ARGEND))
						{
							depth--;
							this.operatorCount--;
							if (depth != 0)
							{
								// The finished call's total is added to the step that holds the
								// call and to the enclosing call's running total.
								ws[depth - 1].dataCount += unchecked((int)this.operatorData[this.operatorCount]);
								this.operatorData[this.operatorCount - 1] += this.operatorData[this.operatorCount];
							}
							else
							{
								toBool = false;
							}
						}

						// 関数？
						else if (IsFormula(this.formulaDataList[en].type) != 0)
						{
							// Opens a running total for this call.
							this.operatorData[this.operatorCount] = 0;
							this.operatorCount++;
						}
					}
					else
					{
						// バイト数を計算
						if (IsFormula(this.formulaDataList[en].type) != 0)
						{
							// A function token takes 3 bytes (id plus 2-byte code) when the table
							// allows at most one argument, and 4 bytes otherwise, to include the
							// count byte.
							int m;
							for (m = 0; m < ParseFormula.formulaList.Length; m++)
							{
								if (ParseFormula.formulaList[m].cd == IsFormula(this.formulaDataList[en].type))
								{
									break;
								}
							}
							if (ParseFormula.formulaList[m].max == 1)
							{
								tokenSize += 3;
							}
							else
							{
								tokenSize += 4;
							}
						}
						else
						{
							tokenSize++;
						}

						// データ長を計算
						switch (IsType(this.formulaDataList[en].type))
						{
							case ptgInt:			// 整数
								tokenSize += 2;
								break;

							case ptgNum:			// 実数
								tokenSize += 8;
								break;

							case ptgStr:			// 文字列
								// Uses the length of the data array, capped at _MAX_FORMULASTRING,
								// plus the length byte and the flag byte.
								tokenSize += ((byte)System.Math.Min(this.formulaDataList[en].data.Length, _MAX_FORMULASTRING)) + 1 + 1;
								break;

							case ptgErr:
							case ptgBool:
							case ptgArrayA:
								tokenSize++;
								break;

							case ptgRef:
							case ptgRefV:
							case ptgRefA:
								tokenSize += 4;
								break;

							case ptgArea:
							case ptgAreaV:
							case ptgAreaA:
								tokenSize += 8;
								break;

							case ptgRef3d:
							case ptgRef3dV:
								tokenSize += 6;
								break;

							case ptgArea3d:
								tokenSize += 10;
								break;
						}

						if (toBool)
						{
							// Adds the token's size to the innermost call's total and to its
							// current argument.
							this.operatorData[this.operatorCount - 1] += unchecked((uint)tokenSize);
							ws[depth - 1].dataCount += tokenSize;
						}
					}
				}
			}

			// 関数の引数にある参照の種別を設定する
			depth = 0;
			// Chooses the class of references that sit inside calls. ws now holds the enclosing
			// function starts, and for each ptgRef, ptgArea or ptgArea3d, the formulaList entry of
			// the innermost call decides. The while body always ends in a break, so it runs at
			// most once.
			for (en = 0; en < this.formulaCount; en++)
			{
				if (IsStep(this.formulaDataList[en].type) != 0)
				{
					if (IsFormula(this.formulaDataList[en].type) != 0)
					{
						ws[depth] = this.formulaDataList[en];
						this.formulaDataList[en].x1 = 0;
						depth++;
					}
					else if (IsType(this.formulaDataList[en].type) == (FLAG_STEP | TYPE_ARGEND))
					{
						depth--;
					}
				}
				else
				{
					//一つ上のデータを取得
					if (depth > 0)
					{
						// tokenSize is reused here as the ws index of the innermost enclosing
						// call.
						tokenSize = depth - 1;

						//ポインタまたはエリアの場合
						while (IsType(this.formulaDataList[en].type) == ptgRef ||
							   IsType(this.formulaDataList[en].type) == ptgArea ||
							   IsType(this.formulaDataList[en].type) == ptgArea3d)
						{
							int m;
							for (m = 0; m < ParseFormula.formulaList.Length; m++)
							{
								if (ParseFormula.formulaList[m].cd == IsFormula(ws[tokenSize].type))
								{
									break;
								}
							}

							// ポインタ又はエリアの場合
							if (IsType(this.formulaDataList[en].type) == ptgRef || IsType(this.formulaDataList[en].type) == ptgArea || IsType(this.formulaDataList[en].type) == ptgArea3d)
							{

								// With value 0, a reference that forms its argument alone keeps
								// reference class. If other tokens follow it within the argument,
								// every ptgRef up to the next step becomes ptgRefV. In SUM(A1+B1),
								// A1 is followed by B1 and '+', so cnt is 3 and both references
								// change; in SUM(A1), A1 stays ptgRef.
								if (ParseFormula.formulaList[m].value == 0)
								{
									int cnt = 1;
									//引数の続きを数える
									for (int i = en + 1; i < this.formulaCount; i++)
									{
										if ((this.formulaDataList[i].type & FLAG_FUNC) != 0 ||
											(this.formulaDataList[i].type & FLAG_STEP) != 0 ||
											 this.formulaDataList[i].type == (PHASE_FIXED | 0x11))
										{
											break;
										}

										cnt++;
									}

									if (cnt <= 1)
									{
										break;
									}

									for (int i = en; i < this.formulaCount; i++)
									{
										if ((this.formulaDataList[i].type & FLAG_FUNC) != 0 || (this.formulaDataList[i].type & FLAG_STEP) != 0)
										{
											break;
										}

										if (IsType(this.formulaDataList[i].type) == ptgRef)
										{
											this.formulaDataList[i].type += 0x00000020;
										}
									}

									break;
								}

								// Otherwise value is added to ptgRef, giving ptgRefV for 0x20 and
								// ptgRefA for 0x40. Areas change only inside function code 228
								// (SUMPRODUCT).
								if (IsType(this.formulaDataList[en].type) == ptgRef)
								{
									this.formulaDataList[en].type += (uint)ParseFormula.formulaList[m].value;
								}

								if (ParseFormula.formulaList[m].cd == 228 && IsType(this.formulaDataList[en].type) == ptgArea)
								{
									this.formulaDataList[en].type += ((uint)ParseFormula.formulaList[m].value);
								}

								if (ParseFormula.formulaList[m].cd == 228 && IsType(this.formulaDataList[en].type) == ptgArea3d)
								{
									this.formulaDataList[en].type += ((uint)ParseFormula.formulaList[m].value);
								}

								break;
							}
						}
					}
				}
			}

			XlsList list = null;
			int xtiIndex = 0;
			int xs = 0;
			short listId = 0;
			short listLen = 0;
			byte[] listData = null;
			int pos = 0;

			// バッファ配列生成
			this.buffer = new byte[ParseFormula._MAX_PARAMSTRING];

			//数式構造の作成
			for (en = 0; en < this.formulaCount; en ++)
			{
				// Writes each entry's token. Step entries write nothing except ptgMissArg for an
				// empty argument. A function start followed directly by its argument end, a call
				// with no arguments, writes nothing.
				if (IsType(this.formulaDataList[en].type) != TYPE_COMMA && IsType(this.formulaDataList[en].type) != 0)
				{
					if (IsStep(this.formulaDataList[en].type) != 0)
					{
						if (IsType(this.formulaDataList[en].type) != (FLAG_STEP | TYPE_ARGEND) &&
							this.formulaDataList[en].dataCount == 0 &&
							(IsFormula(this.formulaDataList[en].type) == 0 || IsType(this.formulaDataList[en + 1].type) != (FLAG_STEP | TYPE_ARGEND)))
						{

							// For example, in IF(A1,,B1) the separator before the empty argument
							// has dataCount 0.
							this.buffer[pos] = ptgMissArg;
							pos++;
							codeSize++;
						}
					}
					else
					{
						if (IsFormula(this.formulaDataList[en].type) != 0)
						{
							//関数長チェック
							int m;
							for (m = 0; m < ParseFormula.formulaList.Length; m++)
							{
								//見つけた
								if (ParseFormula.formulaList[m].cd == IsFormula(this.formulaDataList[en].type))
								{
									break;
								}
							}

							// The argument count from commaData is checked against the table's min
							// and max. ROUND(A1) gives 1 where 2 is required, so it fails with
							// ERROR_FORMULAPARAM.
							if (ParseFormula.formulaList[m].min > this.formulaDataList[en].dataCount || ParseFormula.formulaList[m].max < this.formulaDataList[en].dataCount)
							{
								this.error = ParseFormula.ERROR_FORMULAPARAM;
								return -1;
							}

							//関数の格納数
							if (ParseFormula.formulaList[m].max != 1 ||
								ParseFormula.formulaList[m].cd == 9 ||
								ParseFormula.formulaList[m].cd == 0x4d ||
								ParseFormula.formulaList[m].cd == 8)
							{
								this.buffer[pos] = ptgFuncVarV;
								this.buffer[pos + 1] = ((byte)this.formulaDataList[en].dataCount);
								System.Array.Copy(System.BitConverter.GetBytes(IsFormula(this.formulaDataList[en].type)), 0, this.buffer, pos + 2, 2);
								tokenSize = 4;

								// COUNT は関数番号0
								if (IsFormula(this.formulaDataList[en].type) == 0xFFFF)
								{
									this.buffer[pos + 2] = this.buffer[pos + 3] = 0;
								}
							}
							else
							{
								this.buffer[pos] = ptgFuncV;
								System.Array.Copy(System.BitConverter.GetBytes(IsFormula(this.formulaDataList[en].type)), 0, this.buffer, pos + 1, 2);
								tokenSize = 3;
							}
							// The inFormula amount is added to the byte and wraps around: 0x42 +
							// 0xE0 gives 0x22 (ptgFuncVar, reference class), and 0x42 + 0x20 gives
							// 0x62 (array class).
							if ((this.buffer[pos] > ptgArray) && (this.formulaDataList[en].infunc != 0x00))
							{
								this.buffer[pos] += (byte)(this.formulaDataList[en].infunc);
							}
						}
						else
						{
							// Operators, literals and references write the low byte of their type
							// as the token id; the flag bits above it never reach the byte.
							this.buffer[pos] = (byte)IsType(this.formulaDataList[en].type);
							tokenSize = 1;
						}
						codeSize += tokenSize;
						pos += tokenSize;
						tokenSize = 0;

						//データ長分確保
						switch (IsType(this.formulaDataList[en].type))
						{
							case ptgInt:			// Int型(s) >> 2byte変換
								// data holds the two value bytes packed into one char by
								// ConvertBytesToChars.
								System.Array.Copy(ParseFormula.ConvertCharsToBytes(this.formulaDataList[en].data), 0, this.buffer, pos, 2);
								tokenSize += 2;
								break;

							case ptgNum:			// Real型(s) >> 8byte変換
								System.Array.Copy(ParseFormula.ConvertCharsToBytes(this.formulaDataList[en].data), 0, this.buffer, pos, 8);
								tokenSize += 8;
								break;

							case ptgStr:
								BiffString bstr = new BiffString();
								// SetString fills in cch and grbit. When grbit is 0, the length
								// written is the parsed character count instead of cch.
								byte[] tbytes = XlsShared.SetString(new string(this.formulaDataList[en].data, 0, this.formulaDataList[en].dataCount), ref bstr);
								int leng = bstr.cch;

								if (bstr.grbit == 0)
								{
									leng = this.formulaDataList[en].dataCount;
								}

								// The payload is a length byte, a flag byte, then the character
								// bytes.
								this.buffer[pos] = ((byte)System.Math.Min(leng, 0x7FFF));
								this.buffer[pos + 1] = bstr.grbit;
								System.Array.Copy(tbytes, 0, this.buffer, pos + 2, tbytes.Length);
								tokenSize += tbytes.Length + 1 + 1;
								break;

							case ptgBool:
								this.buffer[pos] = (byte)this.formulaDataList[en].data[0];
								tokenSize = 1;
								break;

							case ptgErr:
								// #REF!
								if (this.formulaDataList[en].data[0] == 0x4A)
								{
									// The error constant for #REF! is written as a ptgRefErrV
									// token. It overwrites the ptgErr byte already written at
									// pos - 1, and its 4 unused bytes follow.
									this.buffer[pos - 1] = ptgRefErrV;	// 前につける！
									XlsShared.Fill<byte>(ref this.buffer, 0x00, pos, 4);
									tokenSize = 4;
								}
								else
								{
									this.buffer[pos] = ((byte)this.formulaDataList[en].data[0]);
									tokenSize = 1;
								}
								break;

							case ptgRef:
							case ptgRefV:
							case ptgRefA:
								// Row (2 bytes), then the column with its relative bits (2 bytes).
								// GetBytes returns little-endian bytes, and only the low two are
								// copied.
								System.Array.Copy(System.BitConverter.GetBytes(this.formulaDataList[en].y1), 0, this.buffer, pos, 2);
								System.Array.Copy(System.BitConverter.GetBytes(this.formulaDataList[en].x1), 0, this.buffer, pos + 2, 2);
								tokenSize = 4;
								break;

							case ptgRef3d:
							case ptgRef3dV:
								// Looks for the EXTERNSHEET entry whose first and last sheet match
								// this reference. Read is called from the top until it returns
								// non-zero. If nothing matches, the index is the list's current
								// count, where a new entry would go.
								xtiIndex = list0017.dataCount;
								list = list0017;
								xs = 0;
								listData = null;
								list.Top();

								while (list.Read(ref listId, ref listLen, ref listData) == 0)
								{
									XTI xti = new XTI(listData);
									short wc = unchecked((short)xti.itabFirst);
									short wf = unchecked((short)xti.itabLast);

									if (wc == this.formulaDataList[en].ss &&
										wf == this.formulaDataList[en].se)
									{
										xtiIndex = xs;
										break;
									}

									xs++;
								}

								System.Array.Copy(System.BitConverter.GetBytes((ushort)xtiIndex), 0, this.buffer, pos, 2);
								System.Array.Copy(System.BitConverter.GetBytes(this.formulaDataList[en].y1), 0, this.buffer, pos + 2, 2);
								System.Array.Copy(System.BitConverter.GetBytes(this.formulaDataList[en].x1), 0, this.buffer, pos + 4, 2);
								tokenSize = 2 + 2 + 2;
								// ss and es record the sheet range for each index. When the index
								// passes xtiCount, an XTI with supbook 0 is appended and xtiCount
								// is raised.
								ss[xtiIndex] = (ushort)this.formulaDataList[en].ss;
								es[xtiIndex] = (ushort)this.formulaDataList[en].se;
								xtiIndex++;

								if (xtiCount < xtiIndex)
								{
									xtiCount = xtiIndex;	//内蔵シート数

									XTI tempXTI = new XTI();
									tempXTI.iSUPBOOK = 0;
									tempXTI.itabFirst = (ushort)ss[xtiIndex - 1];
									tempXTI.itabLast = (ushort)es[xtiIndex - 1];
									byte[] list0017Bytes = tempXTI.GetBytes();
									list0017.Append((short)FileFormat.RecName.EXTERNSHEET, (short)list0017Bytes.Length, list0017Bytes);
								}
								break;


							case ptgArea:
							case ptgAreaV:
							case ptgAreaA:

								System.Array.Copy(System.BitConverter.GetBytes(this.formulaDataList[en].y1), 0, this.buffer, pos, 2);
								System.Array.Copy(System.BitConverter.GetBytes(this.formulaDataList[en].y2), 0, this.buffer, pos + 2, 2);
								System.Array.Copy(System.BitConverter.GetBytes(this.formulaDataList[en].x1), 0, this.buffer, pos + 4, 2);
								System.Array.Copy(System.BitConverter.GetBytes(this.formulaDataList[en].x2), 0, this.buffer, pos + 6, 2);
								tokenSize = 8;
								break;

							case ptgArea3d:
							case ptgArea3dA:
								// Same lookup and append as for ptgRef3d, but with a 10-byte
								// payload: index, two rows, two columns.
								xtiIndex = list0017.dataCount;
								list = list0017;
								xs = 0;
								listData = null;
								list.Top();

								while (list.Read(ref listId, ref listLen, ref listData) == 0)
								{
									XTI xti = new XTI(listData);
									short wc = unchecked((short)xti.itabFirst);
									short wf = unchecked((short)xti.itabLast);

									if (wc == this.formulaDataList[en].ss && wf == this.formulaDataList[en].se)
									{
										xtiIndex = xs;
										break;
									}

									xs++;
								}

								System.Array.Copy(System.BitConverter.GetBytes((ushort)xtiIndex), 0, this.buffer, pos, 2);
								System.Array.Copy(System.BitConverter.GetBytes(this.formulaDataList[en].y1), 0, this.buffer, pos + 2, 2);
								System.Array.Copy(System.BitConverter.GetBytes(this.formulaDataList[en].y2), 0, this.buffer, pos + 4, 2);
								System.Array.Copy(System.BitConverter.GetBytes(this.formulaDataList[en].x1), 0, this.buffer, pos + 6, 2);
								System.Array.Copy(System.BitConverter.GetBytes(this.formulaDataList[en].x2), 0, this.buffer, pos + 8, 2);
								ss[xtiIndex] = (ushort)this.formulaDataList[en].ss;
								es[xtiIndex] = (ushort)this.formulaDataList[en].se;
								tokenSize = (2 + 2 + 2 + 2 + 2);
								xtiIndex++;
								if (xtiCount < xtiIndex)
								{
									xtiCount = xtiIndex;	//内蔵シート数

									XTI tempXTI = new XTI();
									tempXTI.iSUPBOOK = 0;
									tempXTI.itabFirst = (ushort)ss[xtiIndex - 1];
									tempXTI.itabLast = (ushort)es[xtiIndex - 1];
									byte[] list0017Btes = tempXTI.GetBytes();
									list0017.Append((short)FileFormat.RecName.EXTERNSHEET, (short)list0017Btes.Length, list0017Btes);

								}
								break;

							case ptgArrayA:
								// The array token stores columns - 1 as one byte and rows - 1 as
								// two bytes, then 4 zero bytes. x1 and y1 stay decremented for the
								// value pass, which writes them again and then restores them.
								this.formulaDataList[en].x1--;
								this.formulaDataList[en].y1--;

								this.buffer[pos] = (byte)this.formulaDataList[en].x1;
								System.Array.Copy(System.BitConverter.GetBytes(this.formulaDataList[en].y1), 0, this.buffer, pos + 1, 2);

								XlsShared.Fill<byte>(ref this.buffer, 0x00, pos + 3, 4);
								tokenSize = 7;
								break;

							case ptgAttr:
								// Attribute byte from x1, followed by a 2-byte value from
								// dataCount.
								this.buffer[pos] = ((byte)this.formulaDataList[en].x1);
								System.Array.Copy(System.BitConverter.GetBytes(this.formulaDataList[en].dataCount), 0, this.buffer, pos + 1, 2);
								tokenSize = 3;
								break;
						}

						codeSize += tokenSize;
						pos += tokenSize;
					}
				}
			}

			// 設定
			this.formulaSize = codeSize;

			// 配列定数の値を格納
			this.tableCount = 0;
			// Array values follow the token stream, one block per ptgArrayA entry in token order,
			// taking tableDataList entries in sequence. Each block repeats the size header and
			// then holds columns × rows elements, each a type byte plus its payload.
			for (en = 0; en < this.formulaCount; en++)
			{

				if (IsType(this.formulaDataList[en].type) == ptgArrayA)
				{
					this.buffer[pos] = ((byte)this.formulaDataList[en].x1);
					System.Array.Copy(System.BitConverter.GetBytes(this.formulaDataList[en].y1), 0, this.buffer, pos + 1, 2);
					tokenSize = 1 + 2;

					codeSize += tokenSize;
					pos += tokenSize;

					this.formulaDataList[en].x1++;
					this.formulaDataList[en].y1++;

					// For {1,2;3,4}, x1 and y1 are back to 2 and 2, so 4 elements are written,
					// each 1 + 8 bytes for a number.
					for (int cnt = 0; cnt < (this.formulaDataList[en].x1 * this.formulaDataList[en].y1); codeSize += tokenSize, pos += tokenSize, cnt++, this.tableCount++)
					{
						this.buffer[pos] = this.tableDataList[this.tableCount].type;
						codeSize++;
						pos++;
						switch ((TableType)this.tableDataList[this.tableCount].type)
						{
							case TableType.Number:
								System.Array.Copy(ParseFormula.ConvertCharsToBytes(this.tableDataList[this.tableCount].data), 0, this.buffer, pos, 8);
								tokenSize = 8;
								break;

							case TableType.String:
								BiffString bstr = new BiffString();
								// Trailing NULs of the parse buffer are trimmed. The element holds
								// a 2-byte length, a flag byte, then the character bytes.
								byte[] tempString = XlsShared.SetString(new string(this.tableDataList[this.tableCount].data).TrimEnd('\0'), ref bstr);

								System.Array.Copy(System.BitConverter.GetBytes(bstr.cch), 0, this.buffer, pos, 2);
								this.buffer[pos + 2] = bstr.grbit;	//grbit
								System.Array.Copy(tempString, 0, this.buffer, pos + 3, tempString.Length);
								tokenSize = tempString.Length + 1 + 2;
								break;

							case TableType.Bool:
								// A boolean is one value byte padded to 8 bytes.
								this.buffer[pos] = ((byte)this.tableDataList[this.tableCount].data[0]);
								XlsShared.Fill<byte>(ref this.buffer, 0x00, pos + 1, 7);
								tokenSize = 8;
								break;
						}
					}
				}
			}

			// Both limits are checked after encoding. data is copied only when it has room from
			// copyPos onward, and with null data the size is still returned.
			if (codeSize > size)
			{
				this.error = ParseFormula.ERROR_FORMULADATAOVER;
				return -1;
			}

			if (codeSize > ParseFormula.MAX_FORMULACODE)
			{
				this.error = ParseFormula.ERROR_FORMULADATAOVER;
				return -1;
			}

			if (data != null && data.Length >= copyPos + codeSize)
			{
				System.Array.Copy(this.buffer, 0, data, copyPos, codeSize);
			}

			return codeSize;
		}

		// -------------------------------
		//データ配列生成
		// -------------------------------
		private void InitDataList(int max)
		{
			// Replaces both lists with max fresh entries, dropping the objects from any earlier
			// call. With max 256, tableMax is 255.
			this.formulaDataList.Clear();
			this.tableDataList.Clear();
			this.tableMax = max - 1;

			for (int num = 0; num < max; num++)
			{
				this.formulaDataList.Add(new FORMULADATA());
				this.tableDataList.Add(new TABLEDATA());
			}
		}

		// 文字列分析
		private FORMULADATA CheckData(ref uint type)
		{
			// Called once per character with that character's class, and once with 0 at the end.
			// It works on the slot at formulaCount: while that slot is collecting (PHASE_PARSE),
			// the incoming class either extends it (isTemp) or ends it. An ended item is
			// finalized, operators pass through the operator stack, and formulaCount moves on;
			// then a slot opens for the new character. type is passed back, and a value of 0 means
			// the character opens nothing and is not stored.
			int num;
			int pos = 0;
			string str;
			uint sign;
			uint op = 0;
			uint emp = 0;

			FORMULADATA result = this.GetFormulaData(this.formulaCount);
			if (result == null)
			{
				return null;
			}

			// isParam was set by the function name just before; any token other than ')' means the
			// call has an argument, so the function's count, sitting under the TYPE_COMMA marker
			// at operatorCount - 2, starts at 1.
			if (this.isParam && IsType(type) != ptgParen)
			{
				this.commaData[this.operatorCount - 2] = 1;
			}

			this.isParam = false;
			if (IsType(type) == TYPE_OPEN)
			{
				this.bracketsCount++;
			}

			if (IsType(type) == ptgParen)
			{
				this.bracketsCount--;
			}

			if (IsType(type) == TYPE_COMMA &&
				this.bracketsCount == 0x01)
			{
				this.commaCount++;
			}

			// Outside a string a space is ignored and ends nothing, so "A1 + B1" parses like
			// "A1+B1".
			if (IsType(type) == TYPE_SPACE)
			{
				if (IsPhase(result.type) == PHASE_PARSE)
				{
					if (IsType(result.type) != ptgStr)
					{
						return result;
					}
				}
				else
				{
					return result;
				}
			}

			// At the very start formulaCount is 0 and the first slot may still be blank, so that
			// case is processed here as well.
			if (IsPhase(result.type) == PHASE_PARSE ||
				this.formulaCount == 0x00)
			{

				bool isTemp = false;

				if (IsType(result.type) == ptgStr)
				{

					//文字列モード中は区切り文字も文字列とする
					if (type != ptgStr &&
						type != 0)
					{
						type = ptgStr;
						isTemp = true;
					}
					else
					{
						// 文字列終了
						result.data[result.dataCount] = (char)0x00;
						type = 0;

						// A string longer than 255 characters fails with ERROR_FORMULASTROVER.
						if (result.dataCount > ParseFormula._MAX_FORMULASTRING)
						{
							this.error = ParseFormula.ERROR_FORMULASTROVER;
							return null;
						}
					}
				}


				// A formula may not start with *, /, ^, =, > or <.
				if (this.formulaCount == 0 && result.type == 0)
				{

					// 演算子で始まっていないか
					if (IsType(type) == ptgMul ||
						IsType(type) == ptgDiv ||
						IsType(type) == ptgPower ||
						IsType(type) == ptgEQ ||
						IsType(type) == ptgGT ||
						IsType(type) == ptgLT)
					{

						this.error = ParseFormula.ERROR_FORMULAUNKNOWN;
						return null;
					}
				}

				switch (IsType(type))
				{
					// 符号
					case ptgAdd:
					case ptgSub:
						// A + or - placed after an operator, '(', a comma, a step or at the start
						// becomes the first character of a name. "=-A1" collects "-A1", which is
						// later split into SIGN_MINUS and A1.
						if (IsType(result.type) == TYPE_OPEN ||
							IsType(result.type) == ptgAdd ||
							IsType(result.type) == ptgSub ||
							IsType(result.type) == ptgMul ||
							IsType(result.type) == ptgDiv ||
							IsType(result.type) == ptgPower ||
							IsType(result.type) == ptgConcat ||
							IsType(result.type) == ptgEQ ||
							IsType(result.type) == ptgLT ||
							IsType(result.type) == ptgGT ||
							IsType(result.type) == TYPE_COMMA ||
							IsType(result.type) == 0 ||
							IsStep(result.type) != 0)
						{
							type = TYPE_NAME;
						}
						break;

					// #DIV/0! など
					case ptgDiv:
						// '/' directly after a '#' item continues an error literal such as
						// #DIV/0!; the '!' case below does the same.
						if (IsType(result.type) == TYPE_ERROR)
						{
							type = TYPE_ERROR;
							isTemp = true;
						}
						break;

					// >= <=
					case ptgEQ:
						// '=' after '>' or '<' merges into ptgGE or ptgLE on the same slot, and
						// type 0 keeps a new slot from opening.
						if (IsType(result.type) == ptgGT)
						{
							result.type = PHASE_PARSE | ptgGE;
							type = 0;
						}

						if (IsType(result.type) == ptgLT)
						{
							result.type = PHASE_PARSE | ptgLE;
							type = 0;
						}
						break;

					// <>
					case ptgGT:
						// '>' after '<' merges into ptgNE; "=>" is rejected.
						if (IsType(result.type) == ptgLT)
						{
							result.type = PHASE_PARSE | ptgNE;
							type = 0;
						}

						if (IsType(result.type) == ptgEQ)
						{
							this.error = ParseFormula.ERROR_FORMULAUNKNOWN;
							return null;
						}
						break;

					case ptgParen:
						// A '(' followed directly by ')' outside a call is rejected. PI() is
						// unaffected, because its slot is a function start rather than TYPE_OPEN.
						if (IsType(result.type) == TYPE_OPEN)
						{
							this.error = ParseFormula.ERROR_FORMULAUNKNOWN;
							return null;
						}
						break;

					case ptgArrayA:
						// Rejects "{}" and a ';' directly after '{'.
						if (IsType(result.type) == TYPE_TABLE)
						{
							this.error = ParseFormula.ERROR_FORMULAUNKNOWN;
							return null;
						}
						break;

					case TYPE_ROWSEP:
						if (IsType(result.type) == TYPE_TABLE)
						{
							this.error = ParseFormula.ERROR_FORMULAUNKNOWN;
							return null;
						}
						break;

					// #REF! など
					case TYPE_SHEET:
						if (IsType(result.type) == TYPE_ERROR)
						{
							type = TYPE_ERROR;
							isTemp = true;
						}
						break;

					case TYPE_OPEN:
						// An area directly followed by '(' is rejected.
						if (IsType(result.type) == ptgArea)
						{
							this.error = ParseFormula.ERROR_FORMULAUNKNOWN;
							return null;
						}
						break;

					case TYPE_SPACE:
						if (IsType(result.type) == TYPE_SPACE)
						{
							isTemp = true;
						}
						break;

					// 名前の続き
					case TYPE_NAME:
						if (IsType(result.type) == TYPE_ERROR)
						{
							type = TYPE_ERROR;
							isTemp = true;
						}

						// Letters and digits continue a name, an error literal, or the second part
						// of an area or 3D reference.
						if (IsType(result.type) == TYPE_NAME ||
							IsType(result.type) == ptgArea ||
							IsType(result.type) == ptgArea3d ||
							IsType(result.type) == ptgRef3d ||
							IsType(result.type) == ptgRef3dV)
						{
							isTemp = true;
						}
						break;

					default:
						break;
				}

				// エラー値チェック
				if (!isTemp && IsType(result.type) == TYPE_ERROR)
				{

					result.data[result.dataCount] = (char)0x00;

					str = new string(result.data, 0, result.dataCount);
					str = str.ToUpper();
					int loop;
					for (loop = 0; loop < errorList.Length; loop++)
					{
						if (string.Compare(errorList[loop].name, str) == 0)
						{
							break;
						}
					}

					if (loop < ParseFormula.errorList.Length && !string.IsNullOrEmpty(ParseFormula.errorList[loop].name))
					{
						result.data = new char[1];
						result.data[0] = (char)ParseFormula.errorList[loop].cd;
						result.type = PHASE_FIXED | ptgErr;
					}
					else
					{
						this.error = ParseFormula.ERROR_FORMULAUNKNOWN;
						return null;
					}
				}

				// 名前・数値
				if (!isTemp && IsType(result.type) == TYPE_NAME)
				{
					// The text is NUL-terminated, and a leading + or - becomes a sign flag that
					// pos then skips.
					result.data[result.dataCount] = (char)0x00;

					if (result.data[0] == '+')
					{
						result.type |= SIGN_PLUS;
					}

					if (result.data[0] == '-')
					{
						result.type |= SIGN_MINUS;
					}

					// シート名
					if (IsType(type) == TYPE_SHEET)
					{
						str = new string(result.data, 0, result.dataCount);
						str = str.ToUpper();

						if (IsSign(result.type) != 0)
						{
							pos++;
						}

						int testNo = this.GetSheetNo(str.Substring(pos));		//見つからないとき　０

						//参照するシートのシート名
						int refTableNo = this.GetRefSheetNo(str.Substring(pos));

						if (testNo != 0 && refTableNo != 0)
						{
							result.type = ptgRef3dV | PHASE_PARSE | IsSign(result.type);
							type = ptgRef3dV;

							isTemp = true;

							result.ss = result.se = testNo - 1;
							result.xs = refTableNo;
							result.dataCount = 0;
						}
						else
						{
							this.error = ParseFormula.ERROR_FORMULAUNKNOWN;
							return null;
						}

					}
					// 関数名
					else if (IsType(type) == TYPE_OPEN)
					{
						str = new string(result.data, 0, result.dataCount);
						str = str.ToUpper();

						if (IsSign(result.type) != 0)
						{
							pos++;
						}

						// An optional '@' prefix is skipped before the name is matched against
						// formulaList.
						if (pos < str.Length && str[pos] == '@')
						{
							pos++;
						}

						// When the text before '(' carries a leading sign, the item becomes a
						// signed opening parenthesis instead of a call, and its sign is carried in
						// type.
						if (IsSign(result.type) != 0 && pos <= str.Length)
						{
							// 符号付きの括弧
							type = IsSign(result.type) | TYPE_OPEN;

							result.data = null;
							result.type = 0;
							isTemp = true;
						}
						else
						{
							//文字列と関数名を比べる
							for (num = 0; num < ParseFormula.formulaList.Length; num++)
							{
								if (string.Compare(str.Substring(pos), ParseFormula.formulaList[num].name) == 0)
								{
									break;
								}
							}

							if (num < ParseFormula.formulaList.Length)
							{
								// Pushes the function (code, FLAG_FUNC, sign) and then a
								// TYPE_COMMA marker above it, so the function's own slot is
								// operatorCount - 2 while its first argument is read. The slot
								// becomes a function-start step entry, which stays in the output
								// ahead of the arguments.
								type = 0;

								this.operatorData[this.operatorCount] =
									ParseFormula.formulaList[num].cd |
									FLAG_FUNC |
									IsSign(result.type);

								this.commaData[this.operatorCount] = 0;
								this.inFormula[this.operatorCount] = 0;

								// OFFSET, INDEX, INDIRECT
								if (ParseFormula.formulaList[num].cd == 78 ||
									ParseFormula.formulaList[num].cd == 29 ||
									ParseFormula.formulaList[num].cd == 148)
								{
									// Applies only when another function is already open below
									// this one; 0xE0 moves the written token to reference class
									// (see the emission loop).
									for (int i = this.operatorCount - 2; i >= 0; i--)
									{
										if ((this.operatorData[i] & FLAG_FUNC) != 0)
										{
											this.inFormula[this.operatorCount] = 0xe0;
											break;
										}
									}
								}

								// SUBTOTAL, COUNTIF, ROW, COLUMN
								if (ParseFormula.formulaList[num].cd == 344 ||
									ParseFormula.formulaList[num].cd == 346 ||
									ParseFormula.formulaList[num].cd == 8 ||
									ParseFormula.formulaList[num].cd == 9)
								{
									//関数の中なら
									for (int i = this.operatorCount - 2; i >= 0; i--)
									{
										if ((this.operatorData[i] & FLAG_FUNC) != 0)
										{
											this.inFormula[this.operatorCount] = ptgArray;
											break;
										}
									}
								}

								this.operatorCount++;

								this.isParam = true;

								this.operatorData[this.operatorCount] = TYPE_COMMA;

								this.operatorCount++;

								result.data = null;
								result.type = ParseFormula.formulaList[num].cd |
											  FLAG_STEP |
											  FLAG_FUNC |
											  PHASE_PARSE;
								isTemp = true;

								if (num == 0x0001)
								{
									this.isIFFormula = true;
								}
							}
							else
							{
								this.error = ParseFormula.ERROR_FORMULAUNKNOWN;
								return null;
							}
						}
					}
					else
					{
						str = new string(result.data, 0, result.dataCount);

						if (IsSign(result.type) != 0)
						{
							pos++;
						}

						// x1 and y1 come from the text after any sign, and a missing part is
						// marked 0x400000 or 0x800000. x2 and y2 start out missing until an area
						// end fills them in.
						result.x1 = this.GetAreaX(str.Substring(pos).TrimEnd('\0'));
						result.y1 = this.GetAreaY(str.Substring(pos).TrimEnd('\0'));
						result.x2 = 0x400000;
						result.y2 = 0x800000;


						// エリアの開始
						if (IsType(type) == TYPE_COLON)
						{
							// A name before ':' is either the first sheet of a sheet range
							// (Sheet1:Sheet3!A1) or the first corner of an area. The corner needs
							// at least a column or a row, so A:C and 1:3 are allowed.
							this.workString = str.ToUpper();

							int sheetNo = this.GetSheetNo(this.workString);
							int refTableNo = this.GetRefSheetNo(this.workString);


							if (sheetNo != 0 && refTableNo != 0)
							{
								result.type = PHASE_PARSE | ptgRef3d | IsSign(result.type);
								type = ptgRef3d;

								isTemp = true;

								result.ss = result.se = sheetNo - 1;
								result.xs = refTableNo;
								result.dataCount = 0;
							}
							else if ((result.x1 & 0x400000) == 0 || (result.y1 & 0x800000) == 0)
							{
								result.type = PHASE_PARSE | ptgArea | IsSign(result.type);
								isTemp = true;

								type = ptgArea;
								result.dataCount = 0;
							}
							else
							{
								this.error = ParseFormula.ERROR_FORMULAUNKNOWN;
								return null;
							}
						}
						// セル参照
						else if ((result.x1 & 0x400000) == 0 && (result.y1 & 0x800000) == 0)
						{
							// A cell outside any call, or with a sign, becomes ptgRefV. Inside a
							// call it becomes ptgRef, and later passes choose its class.
							result.data = null;

							for (num = this.operatorCount - 1; num >= 0; num--)
							{
								if (IsFormula(this.operatorData[num]) != 0)
								{
									break;
								}
							}

							if (num < 0 || IsSign(result.type) != 0)
							{
								result.type = PHASE_FIXED | ptgRefV | IsSign(result.type);
							}
							else
							{
								result.type = PHASE_FIXED | ptgRef | IsSign(result.type);
							}
						}
						else
						{
							str = new string(result.data, 0, result.dataCount);

							//整数チェック
							for (pos = 0; pos < str.Length; pos++)
							{
								if ((str[pos] < '0' || str[pos] > '9') && (str[pos] != '+'))
								{
									break;
								}
							}

							if (pos >= str.Length && System.Convert.ToDouble(str) <= 0xffff)
							{
								result.type = PHASE_PARSE | ptgInt;
							}
							else
							{
								//実数チェック
								str = new string(result.data, 0, result.dataCount);
								for (pos = 0; pos < str.Length; pos++)
								{
									if ((str[pos] < '0' || str[pos] > '9') && (str[pos] != '-' && str[pos] != '+' && str[pos] != 'e' && str[pos] != '.' && str[pos] != 'E'))
									{
										break;
									}
								}
								if (pos >= str.Length)
								{
									result.type = PHASE_PARSE | ptgNum;
								}
								else
								{
									//TRUE・FALSEチェック
									this.workString = new string(result.data, 0, result.dataCount).ToUpper();
									// TRUE and FALSE, in any case, become ptgBool with one char
									// holding 1 or 0. Any other word is rejected.
									if (string.Compare(this.workString, "TRUE") == 0)
									{
										result.data = new char[1];
										result.data[0] = (char)0x01;
										result.dataCount = 1;
										result.type = PHASE_FIXED | ptgBool;
									}
									else if (string.Compare(this.workString, "FALSE") == 0)
									{
										result.data = new char[1];
										result.data[0] = (char)0;
										result.dataCount = 1;
										result.type = PHASE_FIXED | ptgBool;
									}
									else
									{
										this.error = ParseFormula.ERROR_FORMULAUNKNOWN;
										return null;
									}
								}
							}
						}
					}
				}

				if (!isTemp)
				{
					switch (IsType(result.type))
					{
						// 配列定数の開始
						case TYPE_TABLE:
							// '{' opens an array constant, and nesting is rejected. The
							// formulaCount-- here, with the ++ below, means the '{' takes no slot.
							result.data = null;

							//ネストしたら
							if (this.isTable)
							{
								this.error = ParseFormula.ERROR_FORMULAUNKNOWN;
								return null;
							}

							this.isTable = true;
							this.tableX = 0;
							this.tableY = 1;     //カウント初期化
							this.tableC = 0;
							this.formulaCount--;

							break;

						// 整数
						case ptgInt:
							// Stores the value's two little-endian bytes packed into one char, so
							// 258 gives bytes 02 01 and the char 0x0102.
							str = new string(result.data, 0, result.dataCount);
							ushort intValue;
							ushort.TryParse(str, out intValue);
							result.data = ConvertBytesToChars(System.BitConverter.GetBytes(intValue));
							result.type = IsType(result.type) | PHASE_FIXED;
							break;

						// 実数
						case ptgNum:
							// The double's 8 bytes become 4 chars.
							str = new string(result.data, 0, result.dataCount);
							double numValue;

							double.TryParse(str, out numValue);
							result.data = ParseFormula.ConvertBytesToChars(System.BitConverter.GetBytes(numValue));
							result.type = IsType(result.type) | PHASE_FIXED;
							break;

						// シート参照
						case ptgRef3d:
						case ptgRef3dV:

							result.data[result.dataCount] = (char)0x00;
							// data starts with the '!' or ':' stored when the reference began, so
							// Substring(1) drops it.
							str = new string(result.data, 0, result.dataCount).Substring(1);

							if (IsType(type) == TYPE_SHEET)
							{
								// A '!' after Sheet1:Sheet3 sets the range's last sheet (se); ss
								// stays on the first sheet.
								str = str.ToUpper();

								int sheetNo = this.GetSheetNo(str);             //該当の位置を取得
								int refSheetNo = this.GetRefSheetNo(str);          //参照シート番号を取得する
								if (sheetNo != 0 && refSheetNo != 0)
								{
									type = ptgRef3d;
									isTemp = true;

									result.se = sheetNo - 1;
									result.xs = refSheetNo;
									result.dataCount = 0;
								}
								else
								{
									this.error = ParseFormula.ERROR_FORMULAUNKNOWN;
									return null;
								}
							}
							else
							{
								// After '!', the text is the cell part: a following ':' turns it
								// into the start of a 3D area, and otherwise it must be a full
								// cell.
								result.x1 = this.GetAreaX(str);
								result.y1 = this.GetAreaY(str);
								result.x2 = 0x400000;
								result.y2 = 0x800000;

								if (IsType(type) == TYPE_COLON)
								{
									if ((result.x1 & 0x400000) != 0 && (result.y1 & 0x00800000) != 0)
									{
										this.error = ParseFormula.ERROR_FORMULAUNKNOWN;
										return null;
									}

									result.type = PHASE_PARSE | ptgArea3d | IsSign(result.type);
									type = ptgArea3d;
									isTemp = true;
									result.dataCount = 0;
								}
								else
								{
									result.data = null;

									//セル参照でなければエラーとする
									if ((result.x1 & 0x400000) != 0 || (result.y1 & 0x800000) != 0)
									{
										this.error = ParseFormula.ERROR_FORMULAUNKNOWN;
										return null;
									}

									result.type = IsType(result.type) | IsSign(result.type) | PHASE_FIXED;
								}
							}

							break;

						// エリアの終わり
						case ptgArea:
						case ptgArea3d:

							result.data[result.dataCount] = (char)0x00;
							// data starts with the ':' stored when the area began, so ":B2" gives
							// B2.
							str = new string(result.data, 0, result.dataCount).Substring(1);

							result.x2 = this.GetAreaX(str.TrimEnd('\0'));
							result.y2 = this.GetAreaY(str.TrimEnd('\0'));
							result.data = null;

							// Rejects these corner mixes: a second part with neither column nor
							// row, a column-only part paired with a row-only part (A:3, 1:C), and
							// a full first cell with a partial second (A1:C).
							if ((result.x2 & 0x400000) != 0 && (result.y2 & 0x800000) != 0 || (result.x1 & 0x400000) != 0 && (result.y2 & 0x800000) != 0 || (result.y1 & 0x800000) != 0 && (result.x2 & 0x400000) != 0)
							{
								this.error = ParseFormula.ERROR_FORMULAUNKNOWN;
								return null;
							}

							if ((result.x1 & 0x400000) == 0 && (result.y1 & 0x800000) == 0)
							{
								if ((result.x2 & 0x400000) != 0 || (result.y2 & 0x800000) != 0)
								{
									this.error = ParseFormula.ERROR_FORMULAUNKNOWN;
									return null;
								}
							}

							// An area directly followed by '!' or ':' is rejected.
							if (IsType(type) == TYPE_SHEET ||
								IsType(type) == TYPE_COLON)
							{
								this.error = ParseFormula.ERROR_FORMULAUNKNOWN;
								return null;
							}

							break;

						// 演算子、区切り
						case ptgAdd:
						case ptgSub:
						case ptgMul:
						case ptgDiv:
						case ptgPower:
						case ptgConcat:
						case ptgLT:
						case ptgLE:
						case ptgEQ:
						case ptgGE:
						case ptgGT:
						case ptgNE:
						case ptgParen:
						case TYPE_OPEN:
						case TYPE_SPACE:
						case TYPE_COMMA:
						case TYPE_COLON:

							// Inside an array constant a comma only separates values and takes no
							// slot.
							if (this.isTable && IsType(result.type) == TYPE_COMMA)
							{
								result.data = null;
								this.formulaCount--;
								break;
							}

							// ( の次は , はだめ
							if (this.operatorCount > 0 && IsType(this.operatorData[this.operatorCount - 1]) == TYPE_OPEN && IsType(result.type) == TYPE_COMMA)
							{
								this.error = ParseFormula.ERROR_FORMULANOFORMULA;
								return null;
							}

							op = IsType(result.type);

							// : は範囲演算子
							if (op == TYPE_COLON)
							{
								// The colon becomes token 0x11, the range operator.
								op = 0x11;
							}

							// ,の時
							if (IsType(result.type) == TYPE_COMMA)
							{
								// A comma adds one to the count of the innermost open function;
								// with no open function it is an error.
								for (num = this.operatorCount - 1; num >= 0; num--)
								{
									if (IsFormula(this.operatorData[num]) != 0)
									{
										this.commaData[num]++;
										break;
									}
								}

								if (num < 0)
								{
									this.error = ParseFormula.ERROR_FORMULANOFORMULA;
									return null;
								}
							}


							// 演算子判定
							if (this.operatorCount != 0)
							{
								// Scans the operator stack from the top; what is popped depends on
								// the incoming operator op.
								for (num = this.operatorCount - 1; num >= 0; num--)
								{
									emp = IsType(this.operatorData[num]);

									// 関数
									if (IsFormula(emp) != 0)
									{
										if (op != ptgParen)
										{
											break;
										}

										// Emits the call token, with the argument count in
										// dataCount (SUM(A1,B1) gives 2), then the inFormula
										// amount and a sign token if the name was signed.
										result.type = emp | PHASE_FIXED;
										result.data = null;
										result.dataCount = this.commaData[num];

										this.operatorCount--;
										this.formulaCount++;

										result = this.GetFormulaData(this.formulaCount);

										if (this.inFormula[num] != 0x00)
										{
											this.formulaDataList[this.formulaCount - 1].infunc = this.inFormula[num];
										}

										if (result == null)
										{
											return null;
										}

										sign = 0;

										if (IsSign(emp) == SIGN_PLUS)
										{
											sign = ptgUplus;
										}

										if (IsSign(emp) == SIGN_MINUS)
										{
											sign = ptgUminus;
										}

										//符号がなければ
										if (sign == 0)
										{
											break;
										}

										result.type = sign | PHASE_FIXED;

										this.formulaCount++;
										result = this.GetFormulaData(this.formulaCount);
										if (result != null)
										{
											break;
										}
										return null;
									}

									// 括弧
									if (emp == TYPE_OPEN)
									{
										// Only ')' removes a '(', and it carries the parenthesis
										// sign into emp for the code below.
										if (op != ptgParen)
										{
											break;
										}

										emp |= IsSign(this.operatorData[num]);
										this.operatorCount--;
										break;
									}

									// 引数区切り
									if (emp == TYPE_COMMA)
									{
										// A comma emits a separator step and replaces the
										// TYPE_COMMA marker, because the comma itself is pushed
										// again below. A ')' emits the argument end and then
										// reaches the priority test, which pops the marker too.
										if (op == TYPE_COMMA)
										{
											result.type = PHASE_FIXED | FLAG_STEP;
											this.formulaCount++;
											result = this.GetFormulaData(this.formulaCount);
											if (result == null)
											{
												return null;
											}
										}

										if (op == ptgParen)
										{
											result.type = PHASE_FIXED | FLAG_STEP | TYPE_ARGEND;
											this.formulaCount++;
											result = this.GetFormulaData(this.formulaCount);
											if (result == null)
											{
												return null;
											}
										}

										if (op == TYPE_COMMA)
										{
											this.operatorCount--;
										}

										if (op != ptgParen)
										{
											break;
										}
									}

									// 優先順位チェック
									if (this.CheckPriority(op, emp) <= 0x00)
									{
										result.type = emp | PHASE_FIXED;
										result.data = null;
										this.operatorCount--;

										this.formulaCount++;
										result = this.GetFormulaData(this.formulaCount);
										if (result == null)
										{
											return null;
										}
									}

								}

							}

							//括弧を閉じているとき
							if (op == ptgParen)
							{
								// A ')' that closed a plain group emits ptgParen, plus a sign
								// token when the '(' was signed, as in -(A1+B1).
								if (IsFormula(emp) == 0)
								{
									result.type = op | PHASE_FIXED;
									result.data = null;
									this.formulaCount++;

									result = this.GetFormulaData(this.formulaCount);
									if (result == null)
									{
										return null;
									}

									sign = 0;

									//正符号
									if (IsSign(emp) == SIGN_PLUS)
									{
										sign = ptgUplus;
									}

									//負符号
									if (IsSign(emp) == SIGN_MINUS)
									{
										sign = ptgUminus;
									}

									if (sign != 0)
									{
										result.type = sign | PHASE_FIXED;

										this.formulaCount++;
										result = this.GetFormulaData(this.formulaCount);
										if (result == null)
										{
											return null;
										}
									}
								}
							}
							else
							{
								//退避
								this.operatorData[this.operatorCount] = op | IsSign(result.type);
								this.operatorCount++;
							}

							// The operator's own slot is freed, and the formulaCount-- cancels the
							// increment below, so the list grows only by the entries emitted here.
							result.type = 0;
							result.data = null;
							this.formulaCount--;
							break;

						default:
							break;
					}

					// 符号付きの参照
					if (IsType(result.type) == ptgRef ||
						IsType(result.type) == ptgRefV ||
						IsType(result.type) == ptgRef3d ||
						IsType(result.type) == ptgRef3dV ||
						IsType(result.type) == ptgArea ||
						IsType(result.type) == ptgArea3d)
					{
						// A finished signed reference gets a ptgUplus or ptgUminus entry right
						// after it, so -A1 gives A1 followed by ptgUminus.
						if (IsSign(result.type) != 0 && !isTemp)
						{
							if (IsSign(result.type) == SIGN_PLUS)
							{
								sign = ptgUplus;
							}
							else
							{
								sign = ptgUminus;
							}

							this.formulaCount++;
							result = this.GetFormulaData(this.formulaCount);
							if (result == null)
							{
								return null;
							}

							result.type = sign | PHASE_FIXED;
						}
					}
				}

				if (!isTemp)
				{
					// 配列定数の中
					if (this.isTable)
					{

						bool cnt = true;

						// More values than tableDataList can hold fail with ERROR_FORMULAMEMALLOC.
						if (this.tableCount > this.tableMax)
						{
							this.error = ParseFormula.ERROR_FORMULAMEMALLOC;
							return null;
						}

						switch (IsType(result.type))
						{
							case ptgInt:
								// An integer's one char holds its value; the element takes it as
								// an 8-byte double.
								this.tableDataList[this.tableCount].type = (byte)TableType.Number;
								this.tableDataList[this.tableCount].data = ParseFormula.ConvertBytesToChars(System.BitConverter.GetBytes((double)result.data[0]));
								break;

							case ptgNum:
								this.tableDataList[this.tableCount].type = (byte)TableType.Number;
								this.tableDataList[this.tableCount].data = result.data;
								break;

							case ptgStr:
								this.tableDataList[this.tableCount].type = (byte)TableType.String;
								this.tableDataList[this.tableCount].data = result.data;
								break;

							case ptgBool:
								this.tableDataList[this.tableCount].type = (byte)TableType.Bool;
								this.tableDataList[this.tableCount].data = result.data;
								break;

							case TYPE_COMMA:
							case TYPE_TABLE:
								cnt = false;
								result.type = 0;
								break;

							// 配列定数の終わり
							case ptgArrayA:
								// Pads the last row to full width and stores the size. {1,2,3;4}
								// is 3 columns by 2 rows, with its second row padded by two slots.
								this.isTable = false;
								cnt = false;
								if ((this.tableC % this.tableX) != 0x00)
								{
									this.tableCount += this.tableX - (this.tableC % this.tableX);
								}

								result.x1 = this.tableX;
								result.y1 = this.tableY;
								break;

							// 次の行
							case TYPE_ROWSEP:
								// A ';' starts a new row; a short row is padded to tableX values,
								// and the ';' takes no slot.
								this.tableY++;
								this.formulaCount--;
								cnt = false;
								result.type = 0;
								if ((this.tableC % this.tableX) != 0x00)
								{
									this.tableCount += this.tableX - (this.tableC % this.tableX);
								}
								break;

							default:
								this.error = ParseFormula.ERROR_FORMULAUNKNOWN;
								return null;
						}

						result.data = null;

						// A stored value counts toward the width only while tableY is 1. Its token
						// slot is dropped, so array values never appear in the token list.
						if (cnt)
						{
							if (this.tableY == 0x01)
							{
								this.tableX++;
							}

							this.tableC++;
							this.tableCount++;
							this.formulaCount--;
							result.type = 0;
						}
					}

					// Commits the finished item and moves to the next slot, which the list grows
					// to hold if needed.
					this.formulaCount++;
					result = this.GetFormulaData(this.formulaCount);
					if (result == null)
					{
						return null;
					}
				}

			}

			// 新しいデータの開始
			if (IsPhase(result.type) == 0 &&
				type != 0)
			{
				// A character the current item did not absorb opens a new slot with a
				// _MAX_PARAMSTRING buffer, and its class and sign become the slot's type. For an
				// opening quote, type is returned as 0 so that the caller does not store the
				// quote.
				result.data = new char[_MAX_PARAMSTRING];
				result.dataCount = 0;
				result.type = IsType(type) | PHASE_PARSE | IsSign(type);
				if (IsType(type) == ptgStr)
				{
					type = 0;
				}
			}

			return result;
		}

		// バイト配列から文字配列に変換
		private static char[] ConvertBytesToChars(byte[] bytes)
		{
			// Packs the bytes two per char, low byte first, and an odd final byte fills a char on
			// its own; the 8 bytes of a double give 4 chars.
			int length = bytes.Length;
			int num = length / 2;
			if (length % 2 == 1)
			{
				num++;
			}

			char[] array = new char[num];
			for (int i = 0; i < num; i++)
			{
				ushort code = (ushort)bytes[i * 2];
				if (i * 2 + 1 < length)
				{
					code += (ushort)(bytes[i * 2 + 1] << 8);
				}

				array[i] = (char)code;
			}
			return array;
		}

		// 文字配列からバイト配列に変換
		private static byte[] ConvertCharsToBytes(char[] chrs)
		{
			// Unpacks two bytes per char, low byte first, so for an even-length b,
			// ConvertCharsToBytes(ConvertBytesToChars(b)) equals b.
			int num = chrs.Length;
			byte[] array = new byte[num * 2];
			for (int i = 0; i < num; i++)
			{
				ushort code = chrs[i];
				array[i * 2] = (byte)(code & 255);
				array[i * 2 + 1] = (byte)(code >> 8);
			}
			return array;
		}

		// 演算子優先順位計算
		private int CheckPriority(uint type1, uint type2)
		{
			// Ranks ')' 0, '&' 1, comparisons 2, + and - 3, * and / 4, ^ 5 and '(' 6; anything
			// else, such as TYPE_COMMA or the range operator 0x11, ranks 0. The result is
			// rank(type1) - rank(type2), and the caller pops when it is 0 or less.
			int priority1 = 0;
			int priority2 = 0;
			if (type1 == ptgParen)
			{
				priority1 = 0;
			}

			if (type1 == ptgConcat)
			{
				priority1 = 1;
			}

			if (type1 == ptgEQ || type1 == ptgLT || type1 == ptgGT || type1 == ptgGE || type1 == ptgLE || type1 == ptgNE)
			{
				priority1 = 2;
			}

			if (type1 == ptgAdd || type1 == ptgSub)
			{
				priority1 = 3;
			}

			if (type1 == ptgMul || type1 == ptgDiv)
			{
				priority1 = 4;
			}

			if (type1 == ptgPower)
			{
				priority1 = 5;
			}

			if (type1 == TYPE_OPEN)
			{
				priority1 = 6;
			}

			if (type2 == ptgParen)
			{
				priority2 = 0;
			}

			if (type2 == ptgConcat)
			{
				priority2 = 1;
			}

			if (type2 == ptgEQ || type2 == ptgLT || type2 == ptgGT || type2 == ptgGE || type2 == ptgLE || type2 == ptgNE)
			{
				priority2 = 2;
			}

			if (type2 == ptgAdd || type2 == ptgSub)
			{
				priority2 = 3;
			}

			if (type2 == ptgMul || type2 == ptgDiv)
			{
				priority2 = 4;
			}

			if (type2 == ptgPower)
			{
				priority2 = 5;
			}

			if (type2 == TYPE_OPEN)
			{
				priority2 = 6;
			}

			return priority1 - priority2;
		}

		// 参照先シート番号を取得する
		private int GetRefSheetNo(string sheetName)
		{
			// Splits sheetRefTable at '/' and compares each name with sheetName, ignoring case. On
			// a match, returns the name's 1-based position in refSheetTableList, adding it there
			// first if absent. With "Data/Calc" and an empty list, "CALC" is added and 1 is
			// returned. An empty table, an empty name segment, a segment longer than 31
			// characters, or no match returns 0.
			if (string.IsNullOrEmpty(this.sheetRefTable))
			{
				return 0;
			}

			char[] array = new char[32];
			int num = 0;
			int pos = 0;
			while (pos < this.sheetRefTable.Length)
			{
				int nameLength = 0;
				while (this.sheetRefTable.Length > pos)
				{
					if (this.sheetRefTable[pos] == '/')
					{
						pos++;
						break;
					}

					array[nameLength++] = this.sheetRefTable[pos++];
				}

				if (nameLength == 0 || nameLength > 0x1f)
				{
					return 0;
				}

				if (string.Compare(new string(array, 0, nameLength), sheetName, true) == 0)
				{
					int cnt;
					for (cnt = 0; cnt < this.refSheetTableList.Count; cnt++)
					{
						if (string.Compare(sheetName, this.refSheetTableList[cnt], true) == 0)
						{
							return cnt + 1;
						}
					}

					this.refSheetTableList.Add(sheetName);
					return cnt + 1;
				}

				num++;
			}

			return 0;
		}

		// シート番号を取得する
		private int GetSheetNo(string sheetName)
		{
			// Returns the 1-based position of the first name that matches ignoring case, or 0 when
			// there is none; callers subtract 1 to get the sheet index.
			if (this.sheetNameTable == null || this.sheetNameTable.Length == 0)
			{
				return 0;
			}

			for (int i = 0; i < this.sheetNameTable.Length; i++)
			{
				if (string.Compare(this.sheetNameTable[i], sheetName, true) == 0)
				{
					return i + 1;
				}
			}

			return 0;
		}

		// 列情報取得
		private int GetAreaX(string col)
		{
			// Reads an optional leading '$', then letters in either case, as a zero-based column:
			// A is 0, Z is 25, AB is 27 (A gives 0, the second letter adds 1, then ×26 + 1). It
			// stops at the first non-letter, so "B3" gives 1. No letter, or a column over 255,
			// gives 0x400000, and a leading '$' adds 0x100000.
			int num = 0;
			bool found = false;
			bool isAbsolute = false;
			int i = 0;
			int letterCount = 0;
			if (col[i] == '$')
			{
				isAbsolute = true;
				i++;
			}

			while (i < col.Length)
			{
				char c = col[i];
				char upper = '\0';
				if (c >= 'a' && c <= 'z')
				{
					upper = (char)(c - 'a' + 'A');
				}

				if (c >= 'A' && c <= 'Z')
				{
					upper = c;
				}

				if (upper == '\0')
				{
					break;
				}

				found = true;
				if (letterCount == 1)
				{
					num++;
				}

				letterCount++;
				num *= 26;
				num += (upper - 'A');
				i++;
			}

			if (!found)
			{
				return 0x400000;
			}

			if (num > 255)
			{
				return 0x400000;
			}

			if (isAbsolute)
			{
				num |= 0x100000;
			}

			return num;
		}

		// 行取得
		private int GetAreaY(string row)
		{
			// Skips everything up to the first digit, reads the digits and returns row - 1, so A1
			// gives 0 and B65536 gives 65535. No digit, or a number over 65536, gives 0x800000.
			// 0x200000 is added when the text's first character is '$'.
			int num = 0;
			bool found = false;
			bool isAbsolute = false;
			int i = 0;
			if (row[i] == '$')
			{
				isAbsolute = true;
				i++;
			}

			// 数字まで読み飛ばす
			while (i < row.Length && (row[i] < '0' || row[i] > '9'))
			{
				i++;
			}

			while (i < row.Length)
			{
				char c = row[i];
				char digit = '\0';
				if (c >= '0' && c <= '9')
				{
					digit = c;
				}

				if (digit == '\0')
				{
					break;
				}

				found = true;
				num *= 10;
				num += (digit - '0');
				i++;
			}

			if (!found)
			{
				return 0x800000;
			}

			if (num > 65536)
			{
				return 0x800000;
			}

			num--;
			if (isAbsolute)
			{
				num |= 0x200000;
			}

			return num;
		}

		// -------------------------------
		// 関数の引数位置に応じて参照の種別を変換する
		// -------------------------------
		private static int FormulaRefConvert(System.Collections.Generic.List<FORMULADATA> fd, int level, ref int pos, int limit, uint formulaCode, uint parentCode)
		{
			// 変換テーブルを探す
			int tableNo = -1;
			// Looks up this call's rule. When formulaCode is not listed, tableNo stops on the end
			// entry with cd 0, which the cd > 0 test below skips.
			if (formulaCode > 0)
			{
				tableNo = 0;
				while (formulaRefConvertList[tableNo].cd != 0)
				{
					if (formulaRefConvertList[tableNo].cd == formulaCode)
					{
						break;
					}

					tableNo++;
				}
			}

			int argPos = 0;
			bool isRange = false;

			while (pos < limit)
			{
				// fm is the flag and phase part of the type (bits 16 and up). 0x1030 is a function
				// start (PHASE_PARSE | FLAG_STEP | FLAG_FUNC), 0x2010 a call token, 0x2020 an
				// argument separator and 0x2026 the argument end.
				uint data = fd[pos].type;
				uint fm = data >> 16;
				uint ptg = data & 0xff;
				if ((ptg == ptgRef) || (ptg == ptgArea))
				{
					// A reference is a whole argument when the entry after it is a separator or
					// the argument end; the end of the list counts as a separator.
					int refCode = pos + 1;
					bool	inBracket = false;
					uint fw = (refCode < limit) ? fd[refCode].type >> 16 : 0x2020u;
					if (level > 0)
					{
						if ((fw == 0x2020) || (fw == 0x2026))
						{
							inBracket = true;
						}
					}

					// The rule applies only when bit argPos of argPosMap is set and the area mask
					// allows the kind, with 1 for references and 2 for areas. Inside a call whose
					// parent is code 228, 0x20 more is added.
					if ((inBracket) && (tableNo >= 0) && (formulaRefConvertList[tableNo].cd > 0))
					{
						uint argPosMap = formulaRefConvertList[tableNo].argPosMap;
						uint bp = 1u << argPos;
						if ((argPosMap & bp) > 0)
						{
							byte area = formulaRefConvertList[tableNo].area;
							if ((ptg == ptgRef && (area & 1) > 0) || (ptg == ptgArea && (area & 2) > 0))
							{
								fd[pos].type += formulaRefConvertList[tableNo].append;
								if ((formulaRefConvertList[tableNo].append > 0) && (parentCode == 228))
								{
									fd[pos].type += 0x20;
								}
							}
						}
					}
				}

				// OFFSET の第1引数
				if ((formulaCode == 78) && (argPos == 0) && (ptg == ptgRef3dV))
				{
					// Turns ptgRef3dV (0x5A) into ptgRef3d (0x3A).
					fd[pos].type -= 32;
				}

				// 関数の開始
				if (fm == 0x1030)
				{
					// A nested function start: the walk recurses with its code (low 16 bits) and
					// with this call as parent. The recursion stops on the call token, and the
					// pos++ below steps over it.
					pos++;
					FormulaRefConvert(fd, level + 1, ref pos, limit, data & 0xffff, formulaCode);
				}

				// 関数の終わり
				if (fm == 0x2010)
				{
					break;
				}

				if (fm == 0x2026)
				{
					// After the argument end no more separators are counted.
					isRange = true;
				}

				// 引数区切り
				if ((fm == 0x2020) && (!isRange))
				{
					argPos++;
				}

				pos++;
			}

			return 0;
		}

		/// <summary>
		/// Masks bits 28-31, the phase. IsType keeps the low 24 bits, FLAG_FUNC and FLAG_STEP
		/// included, which is why entries are compared with (FLAG_STEP | TYPE_ARGEND).
		/// </summary>
		private static uint IsPhase(uint value)
		{
			return (value & 0xf0000000u);
		}

		private static uint IsType(uint value)
		{
			return (value & 0x00ffffffu);
		}

		private static uint IsFormula(uint value)
		{
			// Without FLAG_FUNC the result is 0, so a function code of 0 could not be told apart
			// from "no function".
			if ((value & FLAG_FUNC) == 0)
			{
				return 0;
			}

			return (value & 0xffff);
		}

		private static uint IsSign(uint value)
		{
			return (value & 0x03000000u);
		}

		private static uint IsStep(uint value)
		{
			return (value & FLAG_STEP);
		}

		// 全角文字チェック
		private static int _ismbblead(uint c)
		{
			// Returns 1 for a byte in the Shift_JIS lead-byte ranges 0x81-0x9F and 0xE0-0xFC, and
			// 0 otherwise.
			if ((c >= 0x81 && c <= 0x9f) || (c >= 0xe0 && c <= 0xfc))
			{
				return 1;
			}
			return 0;
		}

		// FORMULADATA 情報取得
		private FORMULADATA GetFormulaData(int no)
		{
			// Grows the list 256 slots at a time. Growth that would take it past 0x500 (1280)
			// slots returns null instead, so indices up to 1279 succeed.
			while (no >= this.formulaDataList.Count)
			{
				// リストサイズが大きくなりすぎるとエラーとして返す
				if (this.formulaDataList.Count + ParseFormula._MAX_DATALIST > 0x500)
				{
					return null;
				}

				// リストサイズを増やす
				for (int i = 0; i < ParseFormula._MAX_DATALIST; i++)
				{
					this.formulaDataList.Add(new FORMULADATA());
				}
			}

			return this.formulaDataList[no];
		}

		/// <summary>
		/// Error literals, each with the byte written after ptgErr. Text is upper-cased and must
		/// equal a name exactly. The emission loop writes ptgRefErrV for the entry with code 0x4A.
		/// </summary>
		static private ERRORLIST[] errorList = new ERRORLIST[7]
		{
			new ERRORLIST("#DIV/0!",	0x07),
			new ERRORLIST("#N/A",		0x2a),
			new ERRORLIST("#NAME?",		0x1d),
			new ERRORLIST("#NULL!",		0x00),
			new ERRORLIST("#NUM!",		0x24),
			new ERRORLIST("#REF!",		0x4a),
			new ERRORLIST("#VALUE!",		0x0f)
		};

		/// <summary>
		/// Looked up by name in CheckData and by cd elsewhere. min and max bound a call's argument
		/// count, value sets the class of references inside the call, and COUNT stands at 65535 in
		/// place of code 0.
		/// </summary>
		private static FORMULALIST[] formulaList = new FORMULALIST[]{
	new FORMULALIST("COUNT", 65535, 1, 30, 0, 0),
	new FORMULALIST("IF", 1, 2, 3, 0x20, 0x20),
	new FORMULALIST("ISNA", 2, 1, 1, 0x20, 0x20),
	new FORMULALIST("ISERROR", 3, 1, 1, 0x20, 0x20),
	new FORMULALIST("SUM", 4, 1, 30, 0, 0),
	new FORMULALIST("AVERAGE", 5, 1, 30, 0, 0),
	new FORMULALIST("MIN", 6, 1, 30, 0, 0),
	new FORMULALIST("MAX", 7, 1, 30, 0, 0),
	new FORMULALIST("ROW", 8, 0, 1, 0, 0),
	new FORMULALIST("COLUMN", 9, 0, 1, 0, 0),
	new FORMULALIST("NA", 10, 0, 0, 0, 0),
	new FORMULALIST("NPV", 11, 2, 30, 0, 0x20),
	new FORMULALIST("STDEV", 12, 1, 30, 0, 0),
	new FORMULALIST("YEN", 13, 1, 2, 0, 0x20),
	new FORMULALIST("FIXED", 14, 1, 3, 0, 0x20),
	new FORMULALIST("SIN", 15, 1, 1, 0, 0x20),
	new FORMULALIST("COS", 16, 1, 1, 0, 0x20),
	new FORMULALIST("TAN", 17, 1, 1, 0, 0x20),
	new FORMULALIST("ATAN", 18, 1, 1, 0, 0x20),
	new FORMULALIST("PI", 19, 0, 0, 0, 0),
	new FORMULALIST("SQRT", 20, 1, 1, 0, 0x20),
	new FORMULALIST("EXP", 21, 1, 1, 0, 0x20),
	new FORMULALIST("LN", 22, 1, 1, 0x20, 0x20),
	new FORMULALIST("LOG10", 23, 1, 2, 0, 0x20),
	new FORMULALIST("ABS", 24, 1, 1, 0, 0x20),
	new FORMULALIST("INT", 25, 1, 1, 0, 0x20),
	new FORMULALIST("SIGN", 26, 1, 1, 0, 0x20),
	new FORMULALIST("ROUND", 27, 2, 2, 0, 0x20),
	new FORMULALIST("LOOKUP", 28, 2, 3, 0, 0),
	new FORMULALIST("INDEX", 29, 2, 4, 0, 0),
	new FORMULALIST("REPT", 30, 2, 2, 0x20, 0x20),
	new FORMULALIST("MID", 31, 3, 3, 0x20, 0x20),
	new FORMULALIST("LEN", 32, 1, 1, 0x20, 0x20),
	new FORMULALIST("VALUE", 33, 1, 1, 0x20, 0x20),
	new FORMULALIST("TRUE", 34, 0, 0, 0x20, 0x20),
	new FORMULALIST("FALSE", 35, 0, 0, 0, 0),
	new FORMULALIST("AND", 36, 1, 30, 0, 0x20),
	new FORMULALIST("OR", 37, 1, 30, 0, 0),
	new FORMULALIST("NOT", 38, 1, 1, 0x20, 0x20),
	new FORMULALIST("MOD", 39, 2, 2, 0, 0x20),
	new FORMULALIST("DCOUNT", 40, 3, 3, 0, 0),
	new FORMULALIST("DSUM", 41, 3, 3, 0, 0),
	new FORMULALIST("DAVERAGE", 42, 3, 3, 0, 0),
	new FORMULALIST("DMIN", 43, 3, 3, 0, 0),
	new FORMULALIST("DMAX", 44, 3, 3, 0, 0),
	new FORMULALIST("DSTDEV", 45, 3, 3, 0, 0),
	new FORMULALIST("VAR", 46, 1, 30, 0, 0),
	new FORMULALIST("DVAR", 47, 3, 3, 0, 0),
	new FORMULALIST("TEXT", 48, 2, 2, 0, 0x20),
	new FORMULALIST("LINEST", 49, 1, 4, 0, 0),
	new FORMULALIST("TREND", 50, 1, 4, 0, 0),
	new FORMULALIST("LOGEST", 51, 1, 4, 0, 0),
	new FORMULALIST("GROWTH", 52, 1, 4, 0, 0),
	new FORMULALIST("PV", 56, 3, 5, 0, 0x20),
	new FORMULALIST("FV", 57, 3, 5, 0, 0x20),
	new FORMULALIST("NPER", 58, 3, 5, 0, 0x20),
	new FORMULALIST("PMT", 59, 3, 5, 0, 0x20),
	new FORMULALIST("RATE", 60, 3, 6, 0, 0x20),
	new FORMULALIST("MIRR", 61, 3, 3, 0, 0),
	new FORMULALIST("IRR", 62, 1, 2, 0, 0),
	new FORMULALIST("RAND", 63, 0, 0, 0, 0),
	new FORMULALIST("MATCH", 64, 2, 3, 0, 0x20),
	new FORMULALIST("DATE", 65, 3, 3, 0x20, 0x20),
	new FORMULALIST("TIME", 66, 3, 3, 0x20, 0x20),
	new FORMULALIST("DAY", 67, 1, 1, 0x20, 0x20),
	new FORMULALIST("MONTH", 68, 1, 1, 0x20, 0x20),
	new FORMULALIST("YEAR", 69, 1, 1, 0x20, 0x20),
	new FORMULALIST("WEEKDAY", 70, 1, 2, 0x20, 0x20),
	new FORMULALIST("HOUR", 71, 1, 1, 0x20, 0x20),
	new FORMULALIST("MINUTE", 72, 1, 1, 0x20, 0x20),
	new FORMULALIST("SECOND", 73, 1, 1, 0x20, 0x20),
	new FORMULALIST("NOW", 74, 0, 0, 0x20, 0x20),
	new FORMULALIST("AREAS", 75, 1, 1, 0, 0),
	new FORMULALIST("ROWS", 76, 1, 1, 0, 0),
	new FORMULALIST("COLUMNS", 77, 1, 1, 0, 0),
	new FORMULALIST("OFFSET", 78, 3, 5, 0, 0),
	new FORMULALIST("SEARCH", 82, 2, 3, 0x20, 0x20),
	new FORMULALIST("TRANSPOSE", 83, 1, 1, 0x20, 0x20),
	new FORMULALIST("TYPE", 86, 1, 1, 0x20, 0x20),
	new FORMULALIST("ATAN2", 97, 2, 2, 0, 0x20),
	new FORMULALIST("ASIN", 98, 1, 1, 0, 0x20),
	new FORMULALIST("ACOS", 99, 1, 1, 0, 0x20),
	new FORMULALIST("CHOOSE", 100, 2, 30, 0x20, 0x20),
	new FORMULALIST("HLOOKUP", 101, 3, 4, 0, 0x20),
	new FORMULALIST("VLOOKUP", 102, 3, 4, 0, 0x20),
	new FORMULALIST("ISREF", 105, 1, 1, 0, 0),
	new FORMULALIST("LOG", 109, 1, 2, 0, 0x20),
	new FORMULALIST("CHAR", 111, 1, 1, 0, 0x20),
	new FORMULALIST("LOWER", 112, 1, 1, 0x20, 0x20),
	new FORMULALIST("UPPER", 113, 1, 1, 0x20, 0x20),
	new FORMULALIST("PROPER", 114, 1, 1, 0x20, 0x20),
	new FORMULALIST("LEFT", 115, 1, 2, 0x20, 0x20),
	new FORMULALIST("RIGHT", 116, 1, 2, 0x20, 0x20),
	new FORMULALIST("EXACT", 117, 2, 2, 0x20, 0x20),
	new FORMULALIST("TRIM", 118, 1, 1, 0x20, 0x20),
	new FORMULALIST("REPLACE", 119, 4, 4, 0x20, 0x20),
	new FORMULALIST("SUBSTITUTE", 120, 3, 4, 0x20, 0x20),
	new FORMULALIST("CODE", 121, 1, 1, 0x20, 0x20),
	new FORMULALIST("FIND", 124, 2, 3, 0x20, 0x20),
	new FORMULALIST("CELL", 125, 1, 2, 0, 0),
	new FORMULALIST("ISERR", 126, 1, 1, 0x20, 0x20),
	new FORMULALIST("ISTEXT", 127, 1, 1, 0x20, 0x20),
	new FORMULALIST("ISNUMBER", 128, 1, 1, 0x20, 0x20),
	new FORMULALIST("ISBLANK", 129, 1, 1, 0x20, 0x20),
	new FORMULALIST("T", 130, 1, 1, 0, 0),
	new FORMULALIST("N", 131, 1, 1, 0, 0),
	new FORMULALIST("DATEVALUE", 140, 1, 1, 0x20, 0x20),
	new FORMULALIST("TIMEVALUE", 141, 1, 2, 0x20, 0x20),
	new FORMULALIST("SLN", 142, 3, 3, 0, 0x20),
	new FORMULALIST("SYD", 143, 4, 4, 0, 0x20),
	new FORMULALIST("DDB", 144, 4, 5, 0, 0x20),
	new FORMULALIST("INDIRECT", 148, 1, 2, 0x20, 0x20),
	new FORMULALIST("CLEAN", 162, 1, 1, 0x20, 0x20),
	new FORMULALIST("MDETERM", 163, 1, 1, 0x40, 0x40),
	new FORMULALIST("MINVERSE", 164, 1, 1, 0x40, 0x40),
	new FORMULALIST("MMULT", 165, 2, 2, 0x40, 0x40),
	new FORMULALIST("IPMT", 167, 4, 6, 0, 0x20),
	new FORMULALIST("PPMT", 168, 4, 6, 0, 0x20),
	new FORMULALIST("COUNTA", 169, 1, 30, 0, 0),
	new FORMULALIST("PRODUCT", 183, 1, 30, 0, 0),
	new FORMULALIST("FACT", 184, 1, 1, 0, 0x20),
	new FORMULALIST("DPRODUCT", 189, 3, 3, 0, 0),
	new FORMULALIST("ISNONTEXT", 190, 1, 1, 0x20, 0x20),
	new FORMULALIST("STDEVP", 193, 1, 30, 0, 0),
	new FORMULALIST("VARP", 194, 1, 30, 0, 0),
	new FORMULALIST("DSTDEVP", 195, 3, 3, 0, 0),
	new FORMULALIST("DVARP", 196, 3, 3, 0, 0),
	new FORMULALIST("TRUNC", 197, 1, 2, 0x20, 0x20),
	new FORMULALIST("ISLOGICAL", 198, 1, 1, 0x20, 0x20),
	new FORMULALIST("DCOUNTA", 199, 3, 3, 0, 0),
	new FORMULALIST("DOLLAR", 204, 1, 2, 0, 0x20),
	new FORMULALIST("FINDB", 205, 2, 3, 0x20, 0x20),
	new FORMULALIST("SEARCHB", 206, 2, 3, 0x20, 0x20),
	new FORMULALIST("REPLACEB", 207, 4, 4, 0x20, 0x20),
	new FORMULALIST("LEFTB", 208, 1, 2, 0x20, 0x20),
	new FORMULALIST("RIGHTB", 209, 1, 2, 0x20, 0x20),
	new FORMULALIST("MIDB", 210, 3, 3, 0x20, 0x20),
	new FORMULALIST("LENB", 211, 1, 1, 0x20, 0x20),
	new FORMULALIST("ROUNDUP", 212, 2, 2, 0, 0x20),
	new FORMULALIST("ROUNDDOWN", 213, 2, 2, 0, 0x20),
	new FORMULALIST("ASC", 214, 1, 1, 0x20, 0x20),
	new FORMULALIST("JIS", 215, 1, 1, 0, 0x20),
	new FORMULALIST("RANK", 216, 2, 3, 0, 0x20),
	new FORMULALIST("ADDRESS", 219, 2, 5, 0, 0x20),
	new FORMULALIST("DAYS360", 220, 2, 3, 0x20, 0x20),
	new FORMULALIST("TODAY", 221, 0, 0, 0x20, 0x20),
	new FORMULALIST("VDB", 222, 5, 7, 0, 0x20),
	new FORMULALIST("MEDIAN", 227, 1, 30, 0, 0),
	new FORMULALIST("SUMPRODUCT", 228, 1, 30, 0x40, 0x40),
	new FORMULALIST("SINH", 229, 1, 1, 0, 0x20),
	new FORMULALIST("COSH", 230, 1, 1, 0, 0x20),
	new FORMULALIST("TANH", 231, 1, 1, 0, 0x20),
	new FORMULALIST("ASINH", 232, 1, 1, 0, 0x20),
	new FORMULALIST("ACOSH", 233, 1, 1, 0, 0x20),
	new FORMULALIST("ATANH", 234, 1, 1, 0, 0x20),
	new FORMULALIST("DGET", 235, 3, 3, 0, 0),
	new FORMULALIST("INFO", 244, 1, 1, 0x20, 0x20),
	new FORMULALIST("DB", 247, 4, 5, 0, 0x20),
	new FORMULALIST("FREQUENCY", 252, 2, 2, 0, 0),
	new FORMULALIST("ERROR.TYPE", 261, 1, 1, 0x20, 0x20),
	new FORMULALIST("AVEDEV", 269, 1, 30, 0, 0),
	new FORMULALIST("BETADIST", 270, 3, 5, 0, 0x20),
	new FORMULALIST("GAMMALN", 271, 1, 1, 0, 0x20),
	new FORMULALIST("BETAINV", 272, 3, 5, 0, 0x20),
	new FORMULALIST("BINOMDIST", 273, 4, 4, 0, 0x20),
	new FORMULALIST("CHIDIST", 274, 2, 2, 0, 0x20),
	new FORMULALIST("CHIINV", 275, 2, 2, 0, 0x20),
	new FORMULALIST("COMBIN", 276, 2, 2, 0, 0x20),
	new FORMULALIST("CONFIDENCE", 277, 3, 3, 0, 0x20),
	new FORMULALIST("CRITBINOM", 278, 3, 3, 0, 0x20),
	new FORMULALIST("EVEN", 279, 1, 1, 0, 0x20),
	new FORMULALIST("EXPONDIST", 280, 3, 3, 0, 0x20),
	new FORMULALIST("FDIST", 281, 3, 3, 0, 0x20),
	new FORMULALIST("FINV", 282, 3, 3, 0, 0x20),
	new FORMULALIST("FISHER", 283, 1, 1, 0, 0x20),
	new FORMULALIST("FISHERINV", 284, 1, 1, 0, 0x20),
	new FORMULALIST("FLOOR", 285, 2, 2, 0, 0x20),
	new FORMULALIST("GAMMADIST", 286, 4, 4, 0, 0x20),
	new FORMULALIST("GAMMAINV", 287, 3, 3, 0, 0x20),
	new FORMULALIST("CEILING", 288, 2, 2, 0, 0x20),
	new FORMULALIST("HYPGEOMDIST", 289, 4, 4, 0, 0x20),
	new FORMULALIST("LOGNORMDIST", 290, 3, 3, 0, 0x20),
	new FORMULALIST("LOGINV", 291, 3, 3, 0, 0x20),
	new FORMULALIST("NEGBINOMDIST", 292, 3, 3, 0, 0x20),
	new FORMULALIST("NORMDIST", 293, 4, 4, 0, 0x20),
	new FORMULALIST("NORMSDIST", 294, 1, 1, 0, 0x20),
	new FORMULALIST("NORMINV", 295, 3, 3, 0, 0x20),
	new FORMULALIST("NORMSINV", 296, 1, 1, 0, 0x20),
	new FORMULALIST("STANDARDIZE", 297, 3, 3, 0, 0x20),
	new FORMULALIST("ODD", 298, 1, 1, 0x20, 0x20),
	new FORMULALIST("PERMUT", 299, 2, 2, 0x20, 0x20),
	new FORMULALIST("POISSON", 300, 3, 3, 0, 0x20),
	new FORMULALIST("TDIST", 301, 3, 3, 0, 0x20),
	new FORMULALIST("WEIBULL", 302, 4, 4, 0, 0x20),
	new FORMULALIST("SUMXMY2", 303, 2, 2, 0x40, 0x40),
	new FORMULALIST("SUMX2MY2", 304, 2, 2, 0x40, 0x40),
	new FORMULALIST("SUMX2PY2", 305, 2, 2, 0x40, 0x40),
	new FORMULALIST("CHITEST", 306, 2, 2, 0x40, 0x40),
	new FORMULALIST("CORREL", 307, 2, 2, 0x40, 0x40),
	new FORMULALIST("COVAR", 308, 2, 2, 0x40, 0x40),
	new FORMULALIST("FORECAST", 309, 3, 3, 0x20, 0x20),
	new FORMULALIST("FTEST", 310, 2, 2, 0x40, 0x40),
	new FORMULALIST("INTERCEPT", 311, 2, 2, 0x40, 0x40),
	new FORMULALIST("PEARSON", 312, 2, 2, 0x40, 0x40),
	new FORMULALIST("RSQ", 313, 2, 2, 0x40, 0x40),
	new FORMULALIST("STEYX", 314, 2, 2, 0x40, 0x40),
	new FORMULALIST("SLOPE", 315, 2, 2, 0x40, 0x40),
	new FORMULALIST("TTEST", 316, 4, 4, 0x40, 0x40),
	new FORMULALIST("PROB", 317, 3, 4, 0x40, 0x40),
	new FORMULALIST("DEVSQ", 318, 1, 30, 0, 0),
	new FORMULALIST("GEOMEAN", 319, 1, 30, 0, 0),
	new FORMULALIST("HARMEAN", 320, 1, 30, 0, 0),
	new FORMULALIST("SUMSQ", 321, 1, 30, 0, 0),
	new FORMULALIST("KURT", 322, 1, 30, 0, 0),
	new FORMULALIST("SKEW", 323, 1, 30, 0, 0),
	new FORMULALIST("ZTEST", 324, 2, 3, 0, 0),
	new FORMULALIST("LARGE", 325, 2, 2, 0, 0),
	new FORMULALIST("SMALL", 326, 2, 2, 0, 0),
	new FORMULALIST("QUARTILE", 327, 2, 2, 0, 0),
	new FORMULALIST("PERCENTILE", 328, 2, 2, 0, 0),
	new FORMULALIST("PERCENTRANK", 329, 2, 3, 0, 0),
	new FORMULALIST("MODE", 330, 1, 30, 0x40, 0x40),
	new FORMULALIST("TRIMMEAN", 331, 2, 2, 0, 0),
	new FORMULALIST("TINV", 332, 2, 2, 0, 0x20),
	new FORMULALIST("CONCATENATE", 336, 1, 30, 0x20, 0x20),
	new FORMULALIST("POWER", 337, 2, 2, 0, 0x20),
	new FORMULALIST("RADIANS", 342, 1, 1, 0, 0x20),
	new FORMULALIST("DEGREES", 343, 1, 1, 0, 0x20),
	new FORMULALIST("SUBTOTAL", 344, 2, 3, 0, 0),
	new FORMULALIST("SUMIF", 345, 2, 3, 0, 0),
	new FORMULALIST("COUNTIF", 346, 2, 2, 0, 0),
	new FORMULALIST("COUNTBLANK", 347, 1, 1, 0, 0),
	new FORMULALIST("ISPMT", 350, 4, 4, 0, 0x20),
	new FORMULALIST("DATEDIF", 351, 3, 3, 0x20, 0x20),
	new FORMULALIST("DATESTRING", 352, 1, 1, 0, 0x20),
	new FORMULALIST("NUMBERSTRING", 353, 2, 2, 0, 0x20),
	new FORMULALIST("ROMAN", 354, 1, 2, 0, 0x20),
	new FORMULALIST("HYPERLINK", 359, 1, 2, 0, 0x20),
	new FORMULALIST("PHONETIC", 360, 1, 1, 0, 0),
	new FORMULALIST("AVERAGEA", 361, 1, 30, 0, 0),
	new FORMULALIST("MAXA", 362, 1, 30, 0, 0),
	new FORMULALIST("MINA", 363, 1, 30, 0, 0),
	new FORMULALIST("STDEVPA", 364, 1, 30, 0, 0),
	new FORMULALIST("VARPA", 365, 1, 30, 0, 0),
	new FORMULALIST("STDEVA", 366, 1, 30, 0, 0),
	new FORMULALIST("VARA", 367, 1, 30, 0, 0)
};

		/// <summary>
		/// Rules for FormulaRefConvert: argPosMap bit n selects argument n, area selects references
		/// (1) or areas (2), and append is added to those entries. The entry with cd 0 ends the
		/// search.
		/// </summary>
		static private FORMULAREFCONVERTLIST[] formulaRefConvertList = new FORMULAREFCONVERTLIST[]
		{
			new FORMULAREFCONVERTLIST(345,	3,	0x20,	2),
			new FORMULAREFCONVERTLIST(346,	3,	0x20,	2),
			new FORMULAREFCONVERTLIST(78,	3,	0x20,	0x1e),
			new FORMULAREFCONVERTLIST(0,		0,	0,		0)
		};

	}
}
