/*
 * Turns drawing settings and shape requests on the parent CellReport into calls on its
 * CoreComponent. Color setters pass ARGB values for Xlsx but reorder or mask them for other file
 * types; line weight and text-box font size are range-checked and scaled to integers; most other
 * setters forward a value or an enum cast. Every Add method narrows to one full overload, which
 * sets negative positions to -1, converts them to pixels through ConvertScaleToPixel, and, while
 * the parent is InRepeatNext, passes a sheet number and row offset and then resets the core's
 * SheetNo. Image and Metafile inputs are first written to a temporary file, which is deleted after
 * the core call returns.
 */
using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;

namespace JalvoRia.VBReport8
{
	/// <summary>
	/// Drawingプロパティのクラスです
	/// </summary>
	public class Drawing
	{
		#region メンバ変数

		/// <summary>
		/// The parent report whose CoreComponent receives every setting and shape; Drawing keeps no
		/// state of its own.
		/// </summary>
		private CellReport parentComponent;
		#endregion

		#region コンストラクタ
		/// <summary>
		/// コンストラクタ
		/// </summary>
		/// <param name="parent">親コンポーネント</param>
		public Drawing(CellReport parent)
		{
			this.parentComponent = parent;
		}
		#endregion

		#region プロパティ

		/// <summary>
		/// LineColorプロパティ
		/// </summary>
		public Color LineColor
		{
			set
			{
				// Xlsx takes the Color's ARGB integer as is; any other file type goes through the
				// byte reorder below.
				if (this.parentComponent.CoreComponent.ExcelFileType == ExcelFileType.Xlsx)
				{
					this.parentComponent.CoreComponent.LineColor = value.ToArgb();
				}
				else
				{
					// Red and blue trade places while alpha and green stay put: for ARGB
					// 0xFF112233 (A FF, R 11, G 22, B 33) the result is 0xFF332211, with blue in
					// bits 16 to 23 and red in the low byte.
					int abgrColor = value.A << 24
						| ((value.ToArgb() >> 16) & 255)
						| (value.ToArgb() & 65280)
						| ((value.ToArgb() << 16) & 16711680);

					this.parentComponent.CoreComponent.LineColor = abgrColor;
				}
			}
		}

		/// <summary>
		/// LineColor2プロパティ
		/// </summary>
		public xlColor LineColor2
		{
			set
			{
				// For Xlsx the xlColor value is passed as its raw integer, with no masking.
				if (this.parentComponent.CoreComponent.ExcelFileType == ExcelFileType.Xlsx)
				{
					this.parentComponent.CoreComponent.LineColor = (int)value;
				}
				else
				{
					// Only the exact value 0x70000000 is replaced, by adding 0x40; after masking
					// this gives low bits 0x40, whereas the fill color uses 0x41 for the same
					// input.
					if ((int)value == 0x70000000)
					{
						value = value + 0x40;
					}

					// Keeps the low 24 bits and sets bit 27 (134217728 is 0x8000000); for example,
					// 0x70000040 becomes 0x40 | 0x8000000 = 0x8000040.
					int indexedColor = (int)value & 16777215 | 134217728;

					this.parentComponent.CoreComponent.LineColor = indexedColor;
				}
			}
		}

		/// <summary>
		/// LineWeightプロパティ
		/// </summary>
		public double LineWeight
		{
			set
			{
				// Values outside 0 to 1584 are refused with RangeOver and are not written; a
				// successful set does not call SetError.
				if (value < 0.0 || value > 1584)
				{
					this.parentComponent.SetError(ErrorNo.RangeOver);

					return;
				}

				// The value is multiplied by 12700 and truncated toward zero: 1.5 gives 19050, and
				// the upper limit 1584 gives 20116800, well inside int range.
				int weightEmu = (int)(value * 12700.0);

				this.parentComponent.CoreComponent.LineWeight = weightEmu;
			}
		}

		/// <summary>
		/// LineStyleプロパティ
		/// </summary>
		public LineStyle LineStyle
		{
			set
			{
				// LineStyle, both arrow types and the text-box font style and underline pass the
				// enum's integer value, so reordering those enum members changes the numbers the
				// core receives.
				this.parentComponent.CoreComponent.LineStyle = (int)value;
			}
		}

		/// <summary>
		/// ArrowTypeSプロパティ
		/// </summary>
		public ArrowType ArrowTypeS
		{
			set
			{
				this.parentComponent.CoreComponent.ArrowTypeS = (int)value;
			}
		}

		/// <summary>
		/// ArrowTypeEプロパティ
		/// </summary>
		public ArrowType ArrowTypeE
		{
			set
			{
				this.parentComponent.CoreComponent.ArrowTypeE = (int)value;
			}
		}

		/// <summary>
		/// FillColorプロパティ
		/// </summary>
		public Color FillColor
		{
			set
			{
				// Same file-type split as LineColor: ARGB for Xlsx, with red and blue swapped
				// otherwise.
				if (this.parentComponent.CoreComponent.ExcelFileType == ExcelFileType.Xlsx)
				{
					this.parentComponent.CoreComponent.FillColor = value.ToArgb();
				}
				else
				{
					int abgrColor = value.A << 24
						| ((value.ToArgb() >> 16) & 255)
						| (value.ToArgb() & 65280)
						| ((value.ToArgb() << 16) & 16711680);

					this.parentComponent.CoreComponent.FillColor = abgrColor;
				}
			}
		}

		/// <summary>
		/// FillColor2プロパティ
		/// </summary>
		public xlColor FillColor2
		{
			set
			{
				if (this.parentComponent.CoreComponent.ExcelFileType == ExcelFileType.Xlsx)
				{
					this.parentComponent.CoreComponent.FillColor = (int)value;
				}
				else
				{
					// For the single input 0x70000000, the fill path adds 0x41 where the line path
					// adds 0x40, so the same xlColor value gives different low bits for line and
					// fill.
					if ((int)value == 0x70000000)
					{
						value = value + 0x41;
					}

					int indexedColor = (int)value & 16777215 | 134217728;

					this.parentComponent.CoreComponent.FillColor = indexedColor;
				}
			}
		}

		/// <summary>
		/// ShapeNoFillプロパティ
		/// </summary>
		public bool ShapeNoFill
		{
			set
			{
				// ShapeNoFill is forwarded without a file-type check or a SetError call.
				this.parentComponent.CoreComponent.ShapeNoFill = value;
			}
		}

		/// <summary>
		/// FontNameプロパティ
		/// </summary>
		public string FontName
		{
			set
			{
				this.parentComponent.CoreComponent.TextBoxFontName = value;
			}
		}

		/// <summary>
		/// FontPointプロパティ
		/// </summary>
		public double FontPoint
		{
			set
			{
				// Sizes below 1 or above 4000 are refused with RangeOver before anything is
				// written.
				if (value < 1.0 || value > 4000)
				{
					this.parentComponent.SetError(ErrorNo.RangeOver);

					return;
				}

				// Stored in hundredths and truncated to int: 10.5 becomes 1050, and 10.555 becomes
				// 1055.
				this.parentComponent.CoreComponent.TextBoxFontPoint = (int)(value * 100);
			}
		}

		/// <summary>
		/// FontColorプロパティ
		/// </summary>
		public Color FontColor
		{
			set
			{
				// The text-box font color is passed as the ARGB integer for every file type,
				// without the red and blue swap that LineColor and FillColor apply.
				this.parentComponent.CoreComponent.TextBoxFontColor = value.ToArgb();
			}
		}

		/// <summary>
		/// FontColor2プロパティ
		/// </summary>
		public xlColor FontColor2
		{
			set
			{
				if (this.parentComponent.CoreComponent.ExcelFileType == ExcelFileType.Xlsx)
				{
					this.parentComponent.CoreComponent.TextBoxFontColor = (int)value;
				}
				else
				{
					// For targets other than Xlsx, the low 24 bits are kept and bit 27 is set, as
					// for lines and fills, but without the 0x70000000 substitution.
					int indexedColor = (int)value & 16777215 | 134217728;

					this.parentComponent.CoreComponent.TextBoxFontColor = indexedColor;
				}
			}
		}

		/// <summary>
		/// FontStyleプロパティ
		/// </summary>
		public TextBoxFontStyle FontStyle
		{
			set
			{
				this.parentComponent.CoreComponent.TextBoxFontStyle = (int)value;
			}
		}

		/// <summary>
		/// FontULineプロパティ
		/// </summary>
		public FontULine FontULine
		{
			set
			{
				this.parentComponent.CoreComponent.TextBoxFontULine = (int)value;
			}
		}

		/// <summary>
		/// TextAnchorプロパティ
		/// </summary>
		public TextAnchor TextAnchor
		{
			set
			{
				if (this.parentComponent.CoreComponent.ExcelFileType == ExcelFileType.Xlsx)
				{
					// The substitution happens only for Xlsx; other file types receive
					// MiddleAndCenter unchanged.
					if (value == TextAnchor.MiddleAndCenter)
					{ //XlsxではMiddleAndCenterは存在しない
						value = TextAnchor.MiddleCenter;
					}
				}

				this.parentComponent.CoreComponent.TextAnchor = value;
			}
		}

		/// <summary>
		/// TextVerticalプロパティ
		/// </summary>
		public TextVertical TextVertical
		{
			set
			{
				this.parentComponent.CoreComponent.TextVertical = value;
			}
		}

		/// <summary>
		/// TextAlignプロパティ
		/// </summary>
		public TextAlign TextAlign
		{
			set
			{
				this.parentComponent.CoreComponent.TextAlign = value;
			}
		}

		#endregion
		#region メソッド

		/// <summary>
		/// Initメソッド
		/// </summary>
		public void Init()
		{
			// Both init calls run whatever the current file type, so neither set of core drawing
			// values is skipped.
			this.parentComponent.CoreComponent.InitXlsxDrawValue();
			this.parentComponent.CoreComponent.InitXlsDrawValue();
		}

		/// <summary>
		/// AddImageメソッド
		/// </summary>
		/// <param name="fileName">画像ファイル名</param>
		public void AddImage(string fileName)
		{
			// -1 in every position and size slot marks the value as not given; ConvertScaleToPixel
			// passes -1 through unchanged.
			this.AddImage(fileName, -1, -1, -1, -1, -1, -1);
		}

		/// <summary>
		/// AddImageメソッド
		/// </summary>
		/// <param name="fileName">画像ファイル名</param>
		/// <param name="sxoff">左上のx座標オフセット値</param>
		/// <param name="syoff">左上のy座標オフセット値</param>
		/// <param name="exoff">右下のx座標オフセット値</param>
		/// <param name="eyoff">右下のy座標オフセット値</param>
		public void AddImage(string fileName, double sxoff, double syoff, double exoff, double eyoff)
		{
			this.AddImage(fileName, sxoff, syoff, exoff, eyoff, -1, -1);
		}

		/// <summary>
		/// AddImageメソッド
		/// </summary>
		/// <param name="fileName">画像ファイル名</param>
		/// <param name="width">幅</param>
		/// <param name="height">高さ</param>
		public void AddImage(string fileName, double width, double height)
		{
			this.AddImage(fileName, -1, -1, -1, -1, width, height);
		}

		/// <summary>
		/// AddImageメソッド
		/// </summary>
		/// <param name="fileName">画像ファイル名</param>
		/// <param name="sxoff">左上のx座標オフセット値</param>
		/// <param name="syoff">左上のy座標オフセット値</param>
		/// <param name="exoff">右下のx座標オフセット値</param>
		/// <param name="eyoff">右下のy座標オフセット値</param>
		/// <param name="width">幅</param>
		/// <param name="height">高さ</param>
		public void AddImage(string fileName, double sxoff, double syoff, double exoff, double eyoff, double width, double height)
		{
			// Any negative is forced to exactly -1 because ConvertScaleToPixel recognizes only -1:
			// without this step, -0.5 in Point mode would become (int)(-0.666) = 0, a real zero
			// offset.
			if (sxoff < 0)
			{ sxoff = -1; }

			if (syoff < 0)
			{ syoff = -1; }

			if (exoff < 0)
			{ exoff = -1; }

			if (eyoff < 0)
			{ eyoff = -1; }

			if (width < 0)
			{ width = -1; }

			if (height < 0)
			{ height = -1; }


			// Outside a repeat pass, the core gets rowOffset 0 and sheetNo -1.
			int rowOffset = 0;
			int sheetNo = -1;

			if (this.parentComponent.InRepeatNext)
			{
				// Inside InRepeatNext, the sheet number passed is the parent's SheetNo plus 2 and
				// the parent's RowOffset is forwarded: with SheetNo 3, the image goes to sheetNo
				// 5.
				sheetNo = this.parentComponent.SheetNo + 2;
				rowOffset = this.parentComponent.RowOffset;
			}



			this.parentComponent.CoreComponent.AddImage(fileName
					, this.ConvertScaleToPixel(sxoff)
					, this.ConvertScaleToPixel(syoff)
					, this.ConvertScaleToPixel(exoff)
					, this.ConvertScaleToPixel(eyoff)
					, this.ConvertScaleToPixel(width)
					, this.ConvertScaleToPixel(height)
					, rowOffset
					, sheetNo);

			// SetError runs before SheetNo is reassigned, so the recorded error is the one left by
			// the AddImage call.
			this.parentComponent.SetError(this.parentComponent.CoreComponent.ErrorNo);

			if(this.parentComponent.InRepeatNext) {
				// After the add, the core's SheetNo is set to the parent's SheetNo plus 1; with
				// SheetNo 3 the core is left at 4, one less than the value just passed.
				this.parentComponent.CoreComponent.SheetNo = this.parentComponent.SheetNo + 1;
			}
		}

		/// <summary>
		/// AddImageメソッド
		/// </summary>
		/// <param name="image">イメージ</param>
		public void AddImage(Image image)
		{
			// -1 markers fill the unspecified slots, as in the file-name overloads.
			this.AddImage(image, -1, -1, -1, -1, -1, -1);
		}

		/// <summary>
		/// AddImageメソッド
		/// </summary>
		/// <param name="image">イメージ</param>
		/// <param name="sxoff">左上のx座標オフセット値</param>
		/// <param name="syoff">左上のy座標オフセット値</param>
		/// <param name="exoff">右下のx座標オフセット値</param>
		/// <param name="eyoff">右下のy座標オフセット値</param>
		public void AddImage(Image image, double sxoff, double syoff, double exoff, double eyoff)
		{
			this.AddImage(image, sxoff, syoff, exoff, eyoff, -1, -1);
		}

		/// <summary>
		/// AddImageメソッド
		/// </summary>
		/// <param name="image">イメージ</param>
		/// <param name="width">幅</param>
		/// <param name="height">高さ</param>
		public void AddImage(Image image, double width, double height)
		{
			this.AddImage(image, -1, -1, -1, -1, width, height);
		}

		/// <summary>
		/// AddImageメソッド
		/// </summary>
		/// <param name="image">イメージ</param>
		/// <param name="sxoff">左上のx座標オフセット値</param>
		/// <param name="syoff">左上のy座標オフセット値</param>
		/// <param name="exoff">右下のx座標オフセット値</param>
		/// <param name="eyoff">右下のy座標オフセット値</param>
		/// <param name="width">幅</param>
		/// <param name="height">高さ</param>
		public void AddImage(Image image, double sxoff, double syoff, double exoff, double eyoff, double width, double height)
		{
			// Same normalization to -1 as the file-name form.
			if (sxoff < 0)
			{ sxoff = -1; }

			if (syoff < 0)
			{ syoff = -1; }

			if (exoff < 0)
			{ exoff = -1; }

			if (eyoff < 0)
			{ eyoff = -1; }

			if (width < 0)
			{ width = -1; }

			if (height < 0)
			{ height = -1; }

			string path = "";
			// A random file name with prefix AD and extension png is made under
			// Document.TemporaryPath, and the image is saved there so the core can take it by
			// path.
			Tools.GetRandomFileName(Document.TemporaryPath, "AD", "png", out path);
			image.Save(path);


			int rowOffset = 0;
			int sheetNo = -1;

			// Same repeat-pass sheet number and row offset as the file-name overload.
			if (this.parentComponent.InRepeatNext)
			{
				sheetNo = this.parentComponent.SheetNo + 2;
				rowOffset = this.parentComponent.RowOffset;
			}


			this.parentComponent.CoreComponent.AddImage(path
					, this.ConvertScaleToPixel(sxoff)
					, this.ConvertScaleToPixel(syoff)
					, this.ConvertScaleToPixel(exoff)
					, this.ConvertScaleToPixel(eyoff)
					, this.ConvertScaleToPixel(width)
					, this.ConvertScaleToPixel(height)
					, rowOffset
					, sheetNo);

			// The temporary file is removed right after the core call and before SetError, so the
			// core has to be finished with the file by the time AddImage returns.
			File.Delete(path);

			this.parentComponent.SetError(this.parentComponent.CoreComponent.ErrorNo);

			// The core's SheetNo is reset to the parent's SheetNo plus 1, as in the other Add
			// methods.
			if (this.parentComponent.InRepeatNext)
			{
				this.parentComponent.CoreComponent.SheetNo = this.parentComponent.SheetNo + 1;
			}
		}

		/// <summary>
		/// AddImageメソッド
		/// </summary>
		/// <param name="metafile">ベクトル画像</param>
		public void AddImage(Metafile metafile)
		{
			this.AddImage(metafile, -1, -1, -1, -1, -1, -1);
		}

		/// <summary>
		/// AddImageメソッド
		/// </summary>
		/// <param name="metafile">ベクトル画像</param>
		/// <param name="sxoff">左上のx座標オフセット値</param>
		/// <param name="syoff">左上のy座標オフセット値</param>
		/// <param name="exoff">右下のx座標オフセット値</param>
		/// <param name="eyoff">右下のy座標オフセット値</param>
		public void AddImage(Metafile metafile, double sxoff, double syoff, double exoff, double eyoff)
		{
			this.AddImage(metafile, sxoff, syoff, exoff, eyoff, -1, -1);
		}

		/// <summary>
		/// AddImageメソッド
		/// </summary>
		/// <param name="metafile">ベクトル画像</param>
		/// <param name="width">幅</param>
		/// <param name="height">高さ</param>
		public void AddImage(Metafile metafile, double width, double height)
		{
			this.AddImage(metafile, -1, -1, -1, -1, width, height);
		}

		/// <summary>
		/// AddImageメソッド
		/// </summary>
		/// <param name="metafile">ベクトル画像</param>
		/// <param name="sxoff">左上のx座標オフセット値</param>
		/// <param name="syoff">左上のy座標オフセット値</param>
		/// <param name="exoff">右下のx座標オフセット値</param>
		/// <param name="eyoff">右下のy座標オフセット値</param>
		/// <param name="width">幅</param>
		/// <param name="height">高さ</param>
		public void AddImage(Metafile metafile, double sxoff, double syoff, double exoff, double eyoff, double width, double height)
		{
			// Negative inputs become -1, matching the other overloads.
			if (sxoff < 0)
			{ sxoff = -1; }

			if (syoff < 0)
			{ syoff = -1; }

			if (exoff < 0)
			{ exoff = -1; }

			if (eyoff < 0)
			{ eyoff = -1; }

			if (width < 0)
			{ width = -1; }

			if (height < 0)
			{ height = -1; }

			string path = "";
			// An emf name is made under the temporary path to hold the metafile copy.
			Tools.GetRandomFileName(Document.TemporaryPath, "AD", "emf", out path);

			// The Metafile is cloned first because GetHenhmetafile leaves the object it is called
			// on unusable; cloning keeps the caller's metafile valid.
			IntPtr hEmf = ((Metafile)metafile.Clone()).GetHenhmetafile();
			// CopyEnhMetaFile writes the metafile to the file at path and returns a handle to that
			// copy.
			IntPtr hCopy = Drawing.CopyEnhMetaFile(hEmf, path);
			// Both handles are released right away; the file on disk remains and is what the core
			// receives.
			Drawing.DeleteEnhMetaFile(hEmf);
			Drawing.DeleteEnhMetaFile(hCopy);


			int rowOffset = 0;
			int sheetNo = -1;

			// Repeat-pass sheet and row values are chosen as in the file-name AddImage.
			if (this.parentComponent.InRepeatNext)
			{
				sheetNo = this.parentComponent.SheetNo + 2;
				rowOffset = this.parentComponent.RowOffset;
			}


			this.parentComponent.CoreComponent.AddImage(path
					, this.ConvertScaleToPixel(sxoff)
					, this.ConvertScaleToPixel(syoff)
					, this.ConvertScaleToPixel(exoff)
					, this.ConvertScaleToPixel(eyoff)
					, this.ConvertScaleToPixel(width)
					, this.ConvertScaleToPixel(height)
					, rowOffset
					, sheetNo);

			this.parentComponent.SetError(this.parentComponent.CoreComponent.ErrorNo);

			// Unlike the Image overload, this one deletes the temporary file only after SetError
			// and the SheetNo reset.
			if (this.parentComponent.InRepeatNext)
			{
				this.parentComponent.CoreComponent.SheetNo = this.parentComponent.SheetNo + 1;
			}

			File.Delete(path);
		}

		/// <summary>
		/// CopyEnhMetaFile関数の呼び出し
		/// </summary>
		/// <param name="hemfSrc">拡張メタファイルハンドル</param>
		/// <param name="lpszFile">ファイル名</param>
		/// <returns>ハンドル値</returns>
		[System.Runtime.InteropServices.DllImport("gdi32.dll")]
		private static extern IntPtr CopyEnhMetaFile(IntPtr hemfSrc, string lpszFile);

		/// <summary>
		/// DeleteEnhMetaFile関数の呼び出し
		/// </summary>
		/// <param name="hEnhMetaFile">拡張メタファイルハンドル</param>
		/// <returns>成功した場合非ゼロ、失敗した場合 0.</returns>
		[System.Runtime.InteropServices.DllImport("gdi32.dll")]
		private static extern Boolean DeleteEnhMetaFile(IntPtr hEnhMetaFile);

		/// <summary>
		/// AddLineメソッド
		/// </summary>
		/// <param name="type">線の種類</param>
		public void AddLine(ShapeType type)
		{
			// Omitted positions and sizes are passed as -1.
			this.AddLine(type, -1, -1, -1, -1, -1, -1);
		}

		/// <summary>
		/// AddLineメソッド
		/// </summary>
		/// <param name="type">線の種類</param>
		/// <param name="sxoff">左上のx座標オフセット値</param>
		/// <param name="syoff">左上のy座標オフセット値</param>
		/// <param name="exoff">右下のx座標オフセット値</param>
		/// <param name="eyoff">右下のy座標オフセット値</param>
		public void AddLine(ShapeType type, double sxoff, double syoff, double exoff, double eyoff)
		{
			this.AddLine(type, sxoff, syoff, exoff, eyoff, -1, -1);
		}

		/// <summary>
		/// AddLineメソッド
		/// </summary>
		/// <param name="type">線の種類</param>
		/// <param name="width">幅</param>
		/// <param name="height">高さ</param>
		public void AddLine(ShapeType type, double width, double height)
		{
			this.AddLine(type, -1, -1, -1, -1, width, height);
		}

		/// <summary>
		/// AddLineメソッド
		/// </summary>
		/// <param name="type">線の種類</param>
		/// <param name="sxoff">左上のx座標オフセット値</param>
		/// <param name="syoff">左上のy座標オフセット値</param>
		/// <param name="exoff">右下のx座標オフセット値</param>
		/// <param name="eyoff">右下のy座標オフセット値</param>
		/// <param name="width">幅</param>
		/// <param name="height">高さ</param>
		public void AddLine(ShapeType type, double sxoff, double syoff, double exoff, double eyoff, double width, double height)
		{
			// Negative values become -1 so that they survive pixel conversion as the not-given
			// marker.
			if (sxoff < 0)
			{ sxoff = -1; }

			if (syoff < 0)
			{ syoff = -1; }

			if (exoff < 0)
			{ exoff = -1; }

			if (eyoff < 0)
			{ eyoff = -1; }

			if (width < 0)
			{ width = -1; }

			if (height < 0)
			{ height = -1; }


			int rowOffset = 0;
			int sheetNo = -1;

			// InRepeatNext picks the parent's SheetNo plus 2 and its RowOffset, as for images.
			if (this.parentComponent.InRepeatNext)
			{
				sheetNo = this.parentComponent.SheetNo + 2;
				rowOffset = this.parentComponent.RowOffset;
			}



			// The ShapeType is passed as its integer value, ahead of the six converted
			// coordinates.
			this.parentComponent.CoreComponent.AddLine((int)type
					, this.ConvertScaleToPixel(sxoff)
					, this.ConvertScaleToPixel(syoff)
					, this.ConvertScaleToPixel(exoff)
					, this.ConvertScaleToPixel(eyoff)
					, this.ConvertScaleToPixel(width)
					, this.ConvertScaleToPixel(height)
					, rowOffset
					, sheetNo);

			this.parentComponent.SetError(this.parentComponent.CoreComponent.ErrorNo);

			// The core's SheetNo goes back to the parent's SheetNo plus 1 after the error is
			// recorded.
			if (this.parentComponent.InRepeatNext)
			{
				this.parentComponent.CoreComponent.SheetNo = this.parentComponent.SheetNo + 1;
			}

		}

		/// <summary>
		/// AddShapeメソッド
		/// </summary>
		/// <param name="type">図形の種類</param>
		public void AddShape(ShapeType type)
		{
			// Shapes use the same -1 defaults as lines.
			this.AddShape(type, -1, -1, -1, -1, -1, -1);
		}

		/// <summary>
		/// AddShapeメソッド
		/// </summary>
		/// <param name="type">図形の種類</param>
		/// <param name="sxoff">左上のx座標オフセット値</param>
		/// <param name="syoff">左上のy座標オフセット値</param>
		/// <param name="exoff">右下のx座標オフセット値</param>
		/// <param name="eyoff">右下のy座標オフセット値</param>
		public void AddShape(ShapeType type, double sxoff, double syoff, double exoff, double eyoff)
		{
			this.AddShape(type, sxoff, syoff, exoff, eyoff, -1, -1);
		}

		/// <summary>
		/// AddShapeメソッド
		/// </summary>
		/// <param name="type">図形の種類</param>
		/// <param name="width">幅</param>
		/// <param name="height">高さ</param>
		public void AddShape(ShapeType type, double width, double height)
		{
			this.AddShape(type, -1, -1, -1, -1, width, height);
		}

		/// <summary>
		/// AddShapeメソッド
		/// </summary>
		/// <param name="type">図形の種類</param>
		/// <param name="sxoff">左上のx座標オフセット値</param>
		/// <param name="syoff">左上のy座標オフセット値</param>
		/// <param name="exoff">右下のx座標オフセット値</param>
		/// <param name="eyoff">右下のy座標オフセット値</param>
		/// <param name="width">幅</param>
		/// <param name="height">高さ</param>
		public void AddShape(ShapeType type, double sxoff, double syoff, double exoff, double eyoff, double width, double height)
		{
			// Negatives are set to -1 for the same reason as in AddImage.
			if (sxoff < 0)
			{ sxoff = -1; }

			if (syoff < 0)
			{ syoff = -1; }

			if (exoff < 0)
			{ exoff = -1; }

			if (eyoff < 0)
			{ eyoff = -1; }

			if (width < 0)
			{ width = -1; }

			if (height < 0)
			{ height = -1; }


			int rowOffset = 0;
			int sheetNo = -1;

			// Same repeat-pass values as the other Add methods.
			if (this.parentComponent.InRepeatNext)
			{
				sheetNo = this.parentComponent.SheetNo + 2;
				rowOffset = this.parentComponent.RowOffset;
			}



			this.parentComponent.CoreComponent.AddShape((int)type
					, this.ConvertScaleToPixel(sxoff)
					, this.ConvertScaleToPixel(syoff)
					, this.ConvertScaleToPixel(exoff)
					, this.ConvertScaleToPixel(eyoff)
					, this.ConvertScaleToPixel(width)
					, this.ConvertScaleToPixel(height)
					, rowOffset
					, sheetNo);

			this.parentComponent.SetError(this.parentComponent.CoreComponent.ErrorNo);

			// The reset of the core's SheetNo follows SetError, as in AddLine.
			if (this.parentComponent.InRepeatNext)
			{
				this.parentComponent.CoreComponent.SheetNo = this.parentComponent.SheetNo + 1;
			}

		}

		/// <summary>
		/// AddTextBoxメソッド
		/// </summary>
		/// <param name="type">テキストボックスの種類</param>
		/// <param name="text">テキストボックスに表示する文字列</param>
		public void AddTextBox(ShapeType type, string text)
		{
			// Text boxes take the text plus the same -1 defaults.
			this.AddTextBox(type, text, -1, -1, -1, -1, -1, -1);
		}

		/// <summary>
		/// AddTextBoxメソッド
		/// </summary>
		/// <param name="type">テキストボックスの種類</param>
		/// <param name="text">テキストボックスに表示する文字列</param>
		/// <param name="sxoff">左上のx座標オフセット値</param>
		/// <param name="syoff">左上のy座標オフセット値</param>
		/// <param name="exoff">右下のx座標オフセット値</param>
		/// <param name="eyoff">右下のy座標オフセット値</param>
		public void AddTextBox(ShapeType type, string text, double sxoff, double syoff, double exoff, double eyoff)
		{
			this.AddTextBox(type, text, sxoff, syoff, exoff, eyoff, -1, -1);
		}

		/// <summary>
		/// AddTextBoxメソッド
		/// </summary>
		/// <param name="type">テキストボックスの種類</param>
		/// <param name="text">テキストボックスに表示する文字列</param>
		/// <param name="width">幅</param>
		/// <param name="height">高さ</param>
		public void AddTextBox(ShapeType type, string text, double width, double height)
		{
			this.AddTextBox(type, text, -1, -1, -1, -1, width, height);
		}

		/// <summary>
		/// AddTextBoxメソッド
		/// </summary>
		/// <param name="type">テキストボックスの種類</param>
		/// <param name="text">テキストボックスに表示する文字列</param>
		/// <param name="sxoff">左上のx座標オフセット値</param>
		/// <param name="syoff">左上のy座標オフセット値</param>
		/// <param name="exoff">右下のx座標オフセット値</param>
		/// <param name="eyoff">右下のy座標オフセット値</param>
		/// <param name="width">幅</param>
		/// <param name="height">高さ</param>
		public void AddTextBox(ShapeType type, string text, double sxoff, double syoff, double exoff, double eyoff, double width, double height)
		{
			// Negatives become -1 before conversion.
			if (sxoff < 0)
			{ sxoff = -1; }

			if (syoff < 0)
			{ syoff = -1; }

			if (exoff < 0)
			{ exoff = -1; }

			if (eyoff < 0)
			{ eyoff = -1; }

			if (width < 0)
			{ width = -1; }

			if (height < 0)
			{ height = -1; }


			int rowOffset = 0;
			int sheetNo = -1;

			// Inside InRepeatNext, the text box goes to sheet SheetNo plus 2 with the parent's
			// RowOffset.
			if (this.parentComponent.InRepeatNext)
			{
				sheetNo = this.parentComponent.SheetNo + 2;
				rowOffset = this.parentComponent.RowOffset;
			}


			// The text is passed unchanged, between the shape type and the converted coordinates.
			this.parentComponent.CoreComponent.AddTextBox((int)type
					, text
					, this.ConvertScaleToPixel(sxoff)
					, this.ConvertScaleToPixel(syoff)
					, this.ConvertScaleToPixel(exoff)
					, this.ConvertScaleToPixel(eyoff)
					, this.ConvertScaleToPixel(width)
					, this.ConvertScaleToPixel(height)
					, rowOffset
					, sheetNo);

			this.parentComponent.SetError(this.parentComponent.CoreComponent.ErrorNo);

			if (this.parentComponent.InRepeatNext)
			{
				// The core's SheetNo is set back to the parent's SheetNo plus 1.
				this.parentComponent.CoreComponent.SheetNo = this.parentComponent.SheetNo + 1;
			}
		}

		/// <summary>
		/// 座標値→ピクセル変換
		/// </summary>
		/// <param name="dbl">座標値</param>
		/// <returns>変換後の座標値</returns>
		private int ConvertScaleToPixel(double dbl)
		{
			// -1 is the not-given marker and is returned as -1 without scaling; any other value,
			// negative or not, is converted.
			if (dbl == -1)
			{ return (int)dbl; }

			// Each unit is turned into pixels at 96 per inch and truncated toward zero.
			switch (this.parentComponent.ScaleMode)
			{
				case ScaleMode.Twip:
					// 1440 twips make an inch: 1440 gives 96, and 720 gives 48.
					return (int)(dbl * 96.0 / 1440.0);

				case ScaleMode.Point:
					// 72 points make an inch: 72 gives 96, and 10 gives 13 (13.33 truncated).
					return (int)(dbl * 96.0 / 72.0);

				case ScaleMode.Inch:
					// The factors of 100 cancel, so this is inches times 96: 1.5 gives 144.
					return (int)(dbl * 100.0 * 96.0 / 100.0);

				case ScaleMode.Millimeter:
					// Millimeters are divided by 25.4 per inch: 10 gives 37.79, truncated to 37.
					return (int)(dbl * 100.0 * 96.0 / 25.4 / 100.0);

				case ScaleMode.Centimeter:
					// Centimeters are divided by 2.54 per inch: 1 gives 37.79, truncated to 37,
					// and 5 gives 188.
					return (int)(dbl * 100.0 * 96.0 / 2.54 / 100.0);

				case ScaleMode.Pixel:
					// Pixels pass through and are only truncated to int.
					return (int)dbl;

				default:
					// Any other ScaleMode value is treated like Pixel.
					return (int)dbl;
			}
		}

		#endregion
	}
}
