using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Imaging;
using System.Text;

namespace JalvoRia.VBReport8 {
	/// <summary>
	/// The page renderer: draws one page of a report (a ViewData) through ViewGraphics, onto a
	/// System.Drawing Graphics or a PDF page. It draws in 1/100 mm from the paper's top left
	/// corner; the caller's transform takes that to the device.
	/// </summary>
	/// <remarks>
	/// Order: cell fills, borders, cell texts, pictures and shapes, then header and footer.
	/// </remarks>
	public class Draw {
		/// <summary>1/100 mm a point.</summary>
		private const float PointUnit = 2540f / 72f;
		private ViewGraphics g;
		private ViewData view;

		public Draw(ViewGraphics graphics) {
			g = graphics;
		}

		/// <summary>
		/// Draws a page onto a System.Drawing Graphics, the paper filling target (in the Graphics'
		/// pixels): for the preview, the printer and pictures.
		/// </summary>
		public static void DrawPage(System.Drawing.Graphics graphics, ViewData view, RectangleF target, int pageNo, int pageCount, string fileName) {
			GraphicsState state = graphics.Save();
			graphics.PageUnit = GraphicsUnit.Pixel;
			graphics.TranslateTransform(target.X, target.Y);
			graphics.ScaleTransform(target.Width / view.paperWidth, target.Height / view.paperHeight);
			new Draw(new ViewGraphics(graphics, GraphicsMode.Graphics)).DrawPage(view, pageNo, pageCount, fileName);
			graphics.Restore(state);
		}

		/// <summary>
		/// Draws every page of a document onto pages of the PDF, each of its paper's size, with the
		/// report's picture type and JPEG quality (75 when not set).
		/// pageSaved is told the page number and the page count after each page; when it says
		/// true the save stops and false is returned.
		/// </summary>
		public static bool DrawPdf(Document document, JalvoRia.PDF.Document pdf, ImageType imageType, int quality, Func<int, int, bool> pageSaved) {
			pdf.Resources.Quality = quality > 0 ? quality : 75;
			using (Bitmap bitmap = new Bitmap(1, 1))
			using (System.Drawing.Graphics measure = System.Drawing.Graphics.FromImage(bitmap)) {
				for (int i = 0; i < document.AllPage; i++) {
					ViewData view = document.Pages[i];
					float toPoint = 72f / 2540f;
					ViewGraphics vg = new ViewGraphics(measure, pdf.AddPage(view.paperWidth * toPoint, view.paperHeight * toPoint), pdf, GraphicsMode.Pdf);
					vg.ImageType = (JalvoRia.PDF.Objects.ImageObject.ImageType)((int)imageType + 1);
					vg.ScaleTransform(toPoint, toPoint);
					new Draw(vg).DrawPage(view, i + 1, document.AllPage, document.FileName);
					if (pageSaved != null && pageSaved(i + 1, document.AllPage)) { return false; }
				}
			}
			return true;
		}

		/// <summary>
		/// Draws the page: pageNo and pageCount are what &amp;P and &amp;N of the header and footer
		/// show (view.pageNo instead of pageNo where the Document has numbered the page),
		/// fileName what &amp;F shows.
		/// </summary>
		public void DrawPage(ViewData view, int pageNo, int pageCount, string fileName) {
			this.view = view;
			if (view.pageNo > 0) { pageNo = view.pageNo; }
			HashSet<Point> texts = new HashSet<Point>();
			foreach (CellData cell in view.cellData) {
				if (TextOf(cell) != "") { texts.Add(cell.start.Location); }
			}
			foreach (CellData cell in view.cellData) { DrawFill(cell); }
			foreach (CellData cell in view.cellData) { DrawBorders(cell); }
			foreach (CellData cell in view.cellData) { DrawCellText(cell, texts); }
			Rectangle page = view.pageRect[0];
			g.SetClip(new Rectangle(view.offset.X, view.offset.Y, Document.Sum(view.cellWidth, page.X, page.Right), Document.Sum(view.cellHeight, page.Y, page.Bottom)));
			foreach (ShapeInfo shape in view.shapeInfo) { DrawShape(shape); }
			g.ResetClip(new Region(), CombineMode.Replace);
			DrawHeaderFooter(view.headerString, view.headerMargin, false, pageNo, pageCount, fileName);
			DrawHeaderFooter(view.footerString, view.paperHeight - view.footerMargin, true, pageNo, pageCount, fileName);
		}

		#region セル

		private CellAttrInfo AttrOf(int xfno) {
			return xfno >= 0 && xfno < view.attrInfo.Count ? view.attrInfo[xfno] : new CellAttrInfo();
		}

		private string TextOf(CellData cell) {
			if (cell.pos < 0 || cell.pos >= view.cellTextInfoList.Count) { return ""; }
			StringBuilder text = new StringBuilder();
			foreach (TextInfo info in view.cellTextInfoList[(int)cell.pos].textInfoList) { text.Append(info.text); }
			return text.ToString();
		}

		/// <summary>
		/// A palette colour; 64 and above (the automatic colours) are black, or white for a
		/// background.
		/// </summary>
		private Color PaletteColor(int index, bool background) {
			if (view.palette != null && index >= 0 && index < view.palette.Length && index < 64) { return view.palette[index]; }
			return background ? Color.White : Color.Black;
		}

		private static readonly HatchStyle[] patterns = {
			HatchStyle.Percent50, HatchStyle.Percent75, HatchStyle.Percent25, HatchStyle.DarkHorizontal, HatchStyle.DarkVertical,
			HatchStyle.DarkDownwardDiagonal, HatchStyle.DarkUpwardDiagonal, HatchStyle.SmallCheckerBoard, HatchStyle.Percent70,
			HatchStyle.LightHorizontal, HatchStyle.LightVertical, HatchStyle.LightDownwardDiagonal, HatchStyle.LightUpwardDiagonal,
			HatchStyle.SmallGrid, HatchStyle.DiagonalCross, HatchStyle.Percent10, HatchStyle.Percent05,
		};

		/// <summary>
		/// The cell's fill: solid (the engine reads its colour into icvBack), or one of Excel's 17
		/// patterns in the pattern colour over the background colour.
		/// </summary>
		private void DrawFill(CellData cell) {
			CellAttrInfo attr = AttrOf(XfOf(cell));
			if (attr.fls <= 0 || MergeOf(cell) != Rectangle.Empty) { return; }
			Brush brush = attr.fls == 1 || attr.fls - 2 >= patterns.Length ? (Brush)new SolidBrush(PaletteColor(attr.icvBack, true))
				: new HatchBrush(patterns[attr.fls - 2], PaletteColor(attr.icvFore, false), PaletteColor(attr.icvBack, true));
			g.FillRectangle(brush, cell.end);
			brush.Dispose();
		}

		private int XfOf(CellData cell) {
			return cell.pos >= 0 && cell.pos < view.cellTextInfoList.Count ? view.cellTextInfoList[(int)cell.pos].xfno : -1;
		}

		/// <summary>
		/// One border of Excel's 13 line styles: width in 1/100 mm, dashes, and double lines.
		/// </summary>
		private void DrawBorder(int style, int color, PointF p1, PointF p2) {
			if (style <= 0 || style > 13) { return; }
			float[] widths = { 0, 18, 35, 18, 18, 53, 18, 9, 35, 18, 35, 18, 35, 35 };
			DashStyle[] dashes = { 0, DashStyle.Solid, DashStyle.Solid, DashStyle.Dash, DashStyle.Dot, DashStyle.Solid, DashStyle.Solid,
				DashStyle.Dot, DashStyle.Dash, DashStyle.DashDot, DashStyle.DashDot, DashStyle.DashDotDot, DashStyle.DashDotDot, DashStyle.DashDot };
			using (Pen pen = new Pen(PaletteColor(color, false), widths[style])) {
				pen.DashStyle = dashes[style];
				if (style != 6) {
					g.DrawLine(pen, p1, p2);
					return;
				}
				// Double: two lines, each 25 units to a side, across the line.
				float dx = p2.Y - p1.Y, dy = p1.X - p2.X, length = (float)Math.Sqrt(dx * dx + dy * dy);
				dx = dx / length * 25; dy = dy / length * 25;
				g.DrawLine(pen, new PointF(p1.X + dx, p1.Y + dy), new PointF(p2.X + dx, p2.Y + dy));
				g.DrawLine(pen, new PointF(p1.X - dx, p1.Y - dy), new PointF(p2.X - dx, p2.Y - dy));
			}
		}

		/// <summary>
		/// The merged range (X, Y to Width, Height as the last column and row) that covers the
		/// cell when the cell is not its top left one, else Rectangle.Empty.
		/// </summary>
		private Rectangle MergeOf(CellData cell) {
			Point p = cell.start.Location;
			foreach (Rectangle merge in view.mergeRectArray ?? new Rectangle[0]) {
				if (p.X >= merge.X && p.X <= merge.Width && p.Y >= merge.Y && p.Y <= merge.Height && p != merge.Location) { return merge; }
			}
			return Rectangle.Empty;
		}

		/// <summary>
		/// The cell's borders; a cell inside a merged range draws only those on the range's edge.
		/// </summary>
		private void DrawBorders(CellData cell) {
			CellAttrInfo attr = AttrOf(XfOf(cell));
			Rectangle r = cell.end, merge = MergeOf(cell);
			bool inside = merge != Rectangle.Empty;
			Point p = cell.start.Location;
			if (!inside || p.Y == merge.Y) { DrawBorder(attr.dgTop, attr.icvTop, new PointF(r.Left, r.Top), new PointF(r.Right, r.Top)); }
			if (!inside || p.Y == merge.Height) { DrawBorder(attr.dgBottom, attr.icvBottom, new PointF(r.Left, r.Bottom), new PointF(r.Right, r.Bottom)); }
			if (!inside || p.X == merge.X) { DrawBorder(attr.dgLeft, attr.icvLeft, new PointF(r.Left, r.Top), new PointF(r.Left, r.Bottom)); }
			if (!inside || p.X == merge.Width) { DrawBorder(attr.dgRight, attr.icvRight, new PointF(r.Right, r.Top), new PointF(r.Right, r.Bottom)); }
			if (inside) { return; }
			if ((attr.grbitDiag & 1) != 0) { DrawBorder(attr.dgDiag, attr.icvDiag, new PointF(r.Left, r.Top), new PointF(r.Right, r.Bottom)); }
			if ((attr.grbitDiag & 2) != 0) { DrawBorder(attr.dgDiag, attr.icvDiag, new PointF(r.Left, r.Bottom), new PointF(r.Right, r.Top)); }
		}

		/// <summary>
		/// A font of the ViewData (its point size times the print scale), in 1/100 mm.
		/// </summary>
		private Font FontOf(int fontNo, float shrink) {
			FontInfo info = fontNo >= 0 && fontNo < view.fontInfo.Count ? view.fontInfo[fontNo] : null;
			string name = info != null && info.fontName != "" ? info.fontName : view.defFontName;
			double point = info != null && info.fontPoint > 0 ? info.fontPoint : view.defFontPoint;
			FontStyle style = (FontStyle)((info != null ? info.fontStyle : view.defFontStyle) & 0x0B) | ((info != null ? info.fontULine : view.defFontULine) != 0 ? FontStyle.Underline : 0);
			return new Font(name, (float)(point * view.scale / 100 * PointUnit * shrink), style, GraphicsUnit.Pixel);
		}

		/// <summary>The text's colour: its number format's, else its font's.</summary>
		private Color ColorOf(TextInfo text) {
			FontInfo info = text.fontNo >= 0 && text.fontNo < view.fontInfo.Count ? view.fontInfo[text.fontNo] : null;
			return text.color != Color.Empty ? text.color : PaletteColor(info != null ? info.fontColor : view.defFontColor, false);
		}

		private float MeasureWidth(string text, Font font) {
			if (text == "") { return 0; }
			return g.GraphicsMode == GraphicsMode.Pdf ? g.GetTextSize(text, font) : g.MeasureCharacterRanges(text, font).Width;
		}

		/// <summary>
		/// The cell's text with its font, colour, alignment, indent, wrap, shrink to fit and
		/// rotation. Text that doesn't wrap runs on over empty cells beside it; a number too
		/// wide for its cell shows ###.
		/// </summary>
		private void DrawCellText(CellData cell, HashSet<Point> texts) {
			string text = TextOf(cell);
			if (text == "") { return; }
			SerializeText serialize = view.cellTextInfoList[(int)cell.pos];
			TextInfo first = serialize.textInfoList[0];
			CellAttrInfo attr = AttrOf(serialize.xfno);
			int fontNo = first.fontNo;
			Color color = ColorOf(first);
			bool number = cell.type == 2;
			bool wrap = attr.fWrap != 0 || attr.alc == 5 || attr.alc == 7 || attr.alcV == 3 || attr.alcV == 4;
			int padding = 60 * view.scale / 100;
			RectangleF rect = RectangleF.FromLTRB(cell.end.Left + padding, cell.end.Top, cell.end.Right - padding, cell.end.Bottom);
			int indent = attr.cIndent * 350 * view.scale / 100;
			StringFormat format = new StringFormat(wrap ? 0 : StringFormatFlags.NoWrap);
			format.Alignment = attr.alc == 2 || attr.alc == 6 || attr.alc == 7 ? StringAlignment.Center
				: attr.alc == 3 || (attr.alc == 0 && number) ? StringAlignment.Far : StringAlignment.Near;
			format.LineAlignment = attr.alcV == 0 ? StringAlignment.Near : attr.alcV == 2 ? StringAlignment.Far : StringAlignment.Center;
			if (format.Alignment == StringAlignment.Near) { rect.X += indent; rect.Width -= indent; }
			if (format.Alignment == StringAlignment.Far) { rect.Width -= indent; }
			Font font = FontOf(fontNo, 1);
			if (attr.trot == 255) {
				text = string.Join("\n", Array.ConvertAll(text.ToCharArray(), c => c.ToString()));
				format.FormatFlags |= StringFormatFlags.NoWrap;
			} else if (attr.trot != 0) {
				DrawRotated(text, font, color, rect, format, attr.trot <= 90 ? -attr.trot : attr.trot - 90);
				return;
			}
			float width = wrap ? 0 : MeasureWidth(text, font);
			if (!wrap && width > rect.Width) {
				if (attr.fShrinkToFit != 0) {
					font.Dispose();
					font = FontOf(fontNo, Math.Max(0.1f, rect.Width / width));
				} else if (number) {
					float sharp = MeasureWidth("#", font);
					text = new string('#', Math.Max(1, (int)(rect.Width / Math.Max(1, sharp))));
				} else {
					rect = Overflow(cell, rect, format.Alignment, width, texts);
				}
			}
			using (SolidBrush brush = new SolidBrush(color)) { g.DrawString(text, font, brush, rect, format); }
			font.Dispose();
			format.Dispose();
		}

		/// <summary>
		/// The text's rectangle widened over the empty cells of its row, to the side its alignment
		/// runs to (both sides alike when centred), as far as the page goes.
		/// </summary>
		private RectangleF Overflow(CellData cell, RectangleF rect, StringAlignment alignment, float width, HashSet<Point> texts) {
			Rectangle page = view.pageRect[0];
			float right = 0, left = 0, need = width - rect.Width;
			for (int x = cell.start.Right; alignment != StringAlignment.Far && x < page.Right && right < need && !texts.Contains(new Point(x, cell.start.Y)); x++) {
				right += view.cellWidth[x];
			}
			for (int x = cell.start.X - 1; alignment != StringAlignment.Near && x >= page.X && left < need && !texts.Contains(new Point(x, cell.start.Y)); x--) {
				left += view.cellWidth[x];
			}
			if (alignment == StringAlignment.Center) { left = right = Math.Min(left, right); }
			return RectangleF.FromLTRB(rect.Left - left, rect.Top, rect.Right + right, rect.Bottom);
		}

		private void DrawRotated(string text, Font font, Color color, RectangleF rect, StringFormat format, float angle) {
			System.Drawing.Drawing2D.Matrix saved = g.Transform;
			g.SetClip(rect);
			g.TranslateTransform(rect.X + rect.Width / 2, rect.Y + rect.Height / 2);
			g.RotateTransform(angle);
			format.Alignment = format.LineAlignment = StringAlignment.Center;
			format.FormatFlags |= StringFormatFlags.NoClip;
			using (SolidBrush brush = new SolidBrush(color)) { g.DrawString(text, font, brush, new PointF(0, 0), format); }
			g.Transform = saved;
			g.ResetClip(new Region(), CombineMode.Replace);
			font.Dispose();
		}

		#endregion

		#region 図形

		/// <summary>
		/// A chart's picture from Excel (none until ExcelAutomation.Save gives it), a picture (a
		/// metafile from the bitmap the book holds beside it, else left blank; one that can't be
		/// read is left blank too), or a shape with its fill, line, arrows and text, turned by its angle.
		/// </summary>
		private void DrawShape(ShapeInfo shape) {
			Rectangle r = shape.rect;
			System.Drawing.Drawing2D.Matrix saved = g.Transform;
			if (shape.angle != 0) {
				g.TranslateTransform(r.X + r.Width / 2f, r.Y + r.Height / 2f);
				g.RotateTransform(shape.angle / 65536f);
				g.TranslateTransform(-(r.X + r.Width / 2f), -(r.Y + r.Height / 2f));
			}
			if (shape.drawType == 5) {
				if (shape.graphImage != null) { g.DrawImage(shape.graphImage, typeof(Bitmap), shape.rectRelative); }
			} else if (shape.drawType == 1 && shape.image != null) {
				try {
					if (shape.imageType != typeof(Metafile)) {
						g.DrawImage(shape.image, shape.imageType, r);
					} else if (shape.graphImage != null) {
						g.DrawImage(shape.graphImage, typeof(Bitmap), r);
					}
				} catch (ArgumentException) {
					// GDI+ reads no picture from these bytes (InvalidParameter)
				}
			} else if (shape.shapeType == (int)ShapeType.Line) {
				DrawLineShape(shape, new PointF(shape.flipH ? r.Right : r.Left, shape.flipV ? r.Bottom : r.Top),
					new PointF(shape.flipH ? r.Left : r.Right, shape.flipV ? r.Top : r.Bottom));
			} else {
				PointF[] outline = Outline((ShapeType)shape.shapeType, r);
				if (shape.shapeFill.style == 1 || shape.shapeFill.style == 3 || shape.shapeFill.style == 4) {
					using (SolidBrush brush = new SolidBrush(shape.shapeFill.foreColor)) { g.FillPolygon(brush, outline); }
				} else if (shape.shapeFill.style == 2) {
					using (HatchBrush brush = new HatchBrush(HatchStyle.Percent50, shape.shapeFill.foreColor, shape.shapeFill.backColor)) { g.FillPolygon(brush, outline); }
				} else if (shape.shapeFill.style >= 5) {
					Gradation gradation = new Gradation();
					gradation.Add(0, shape.shapeFill.foreColor);
					gradation.Add(100, shape.shapeFill.backColor);
					gradation.SetType(shape.shapeFill.style == 5 ? 0x20 : 0xA0);
					gradation.Draw(this, r, Array.ConvertAll(outline, Point.Round));
				}
				using (Pen pen = LinePen(shape.shapeLine)) {
					if (pen != null) { g.DrawPolygon(pen, outline); }
				}
				DrawShapeText(shape);
			}
			g.Transform = saved;
		}

		private static readonly DashStyle[] lineDashes = { DashStyle.Solid, DashStyle.Dash, DashStyle.Dot, DashStyle.DashDot, DashStyle.DashDotDot,
			DashStyle.Dot, DashStyle.Dash, DashStyle.Dash, DashStyle.DashDot, DashStyle.DashDot, DashStyle.DashDotDot };

		/// <summary>The shape's pen (null when it has no line), at least a hair wide.</summary>
		private static Pen LinePen(ShapeLine line) {
			if (line.style == 0xFFFFFFFF) { return null; }
			Pen pen = new Pen(line.foreColor, Math.Max(9, line.width));
			pen.DashStyle = line.style < lineDashes.Length ? lineDashes[line.style] : DashStyle.Solid;
			return pen;
		}

		private void DrawLineShape(ShapeInfo shape, PointF from, PointF to) {
			using (Pen pen = LinePen(shape.shapeLine)) {
				if (pen == null) { return; }
				g.DrawLine(pen, from, to);
				DrawArrow(shape.shapeLine.arrowStyleS, shape.shapeLine.arrowSizeS, pen, to, from);
				DrawArrow(shape.shapeLine.arrowStyleE, shape.shapeLine.arrowSizeE, pen, from, to);
			}
		}

		/// <summary>
		/// An arrow head at tip pointing away from tail: triangle, stealth, diamond, oval or open;
		/// its length grows with the line's width and its size number.
		/// </summary>
		private void DrawArrow(int style, int size, Pen pen, PointF tail, PointF tip) {
			if (style <= 0) { return; }
			float dx = tip.X - tail.X, dy = tip.Y - tail.Y, length = (float)Math.Sqrt(dx * dx + dy * dy);
			if (length == 0) { return; }
			float headLength = Math.Max(pen.Width, 25) * (3 + (size % 3));
			float ux = dx / length * headLength, uy = dy / length * headLength, nx = -uy / 2, ny = ux / 2;
			PointF back = new PointF(tip.X - ux, tip.Y - uy);
			PointF[] head;
			switch (style) {
				case 2: head = new[] { tip, new PointF(back.X + nx, back.Y + ny), new PointF(tip.X - ux * 0.6f, tip.Y - uy * 0.6f), new PointF(back.X - nx, back.Y - ny) }; break;
				case 3: head = new[] { new PointF(tip.X + ux / 2, tip.Y + uy / 2), new PointF(tip.X + nx, tip.Y + ny), new PointF(tip.X - ux / 2, tip.Y - uy / 2), new PointF(tip.X - nx, tip.Y - ny) }; break;
				case 4: head = Ellipse(new RectangleF(tip.X - headLength / 2, tip.Y - headLength / 2, headLength, headLength)); break;
				case 5:
					g.DrawLine(pen, tip, new PointF(back.X + nx, back.Y + ny));
					g.DrawLine(pen, tip, new PointF(back.X - nx, back.Y - ny));
					return;
				default: head = new[] { tip, new PointF(back.X + nx, back.Y + ny), new PointF(back.X - nx, back.Y - ny) }; break;
			}
			using (SolidBrush brush = new SolidBrush(pen.Color)) { g.FillPolygon(brush, head); }
		}

		private static PointF[] Ellipse(RectangleF r) {
			PointF[] points = new PointF[72];
			for (int i = 0; i < points.Length; i++) {
				double angle = Math.PI * 2 * i / points.Length;
				points[i] = new PointF(r.X + r.Width / 2 * (float)(1 + Math.Cos(angle)), r.Y + r.Height / 2 * (float)(1 + Math.Sin(angle)));
			}
			return points;
		}

		/// <summary>
		/// The outline of a shape as a polygon: ellipse, diamond, triangles, parallelogram,
		/// trapezoid, hexagon, octagon; any other shape (rectangle, text box) as its rectangle.
		/// </summary>
		private static PointF[] Outline(ShapeType type, RectangleF r) {
			float l = r.Left, t = r.Top, rt = r.Right, b = r.Bottom, cx = l + r.Width / 2, cy = t + r.Height / 2, w4 = r.Width / 4, h4 = r.Height / 4;
			switch (type) {
				case ShapeType.Ellipse: return Ellipse(r);
				case ShapeType.Diamond: return new[] { new PointF(cx, t), new PointF(rt, cy), new PointF(cx, b), new PointF(l, cy) };
				case ShapeType.Triangle: return new[] { new PointF(cx, t), new PointF(rt, b), new PointF(l, b) };
				case ShapeType.RightTriangle: return new[] { new PointF(l, t), new PointF(rt, b), new PointF(l, b) };
				case ShapeType.Parallelogram: return new[] { new PointF(l + w4, t), new PointF(rt, t), new PointF(rt - w4, b), new PointF(l, b) };
				case ShapeType.Trapezoid: return new[] { new PointF(l + w4, t), new PointF(rt - w4, t), new PointF(rt, b), new PointF(l, b) };
				case ShapeType.Hexagon: return new[] { new PointF(l + w4, t), new PointF(rt - w4, t), new PointF(rt, cy), new PointF(rt - w4, b), new PointF(l + w4, b), new PointF(l, cy) };
				case ShapeType.Octagon:
					return new[] { new PointF(l + w4, t), new PointF(rt - w4, t), new PointF(rt, t + h4), new PointF(rt, b - h4),
						new PointF(rt - w4, b), new PointF(l + w4, b), new PointF(l, b - h4), new PointF(l, t + h4) };
			}
			return new[] { new PointF(l, t), new PointF(rt, t), new PointF(rt, b), new PointF(l, b) };
		}

		private void DrawShapeText(ShapeInfo shape) {
			if (shape.shapeText.pos < 0 || shape.shapeText.pos >= view.shapeTextInfoList.Count) { return; }
			TextInfo text = view.shapeTextInfoList[(int)shape.shapeText.pos].textInfoList[0];
			Rectangle textMargin = shape.shapeText.margin, r = shape.rect;
			RectangleF rect = RectangleF.FromLTRB(r.Left + textMargin.X, r.Top + textMargin.Y, r.Right - textMargin.Width, r.Bottom - textMargin.Height);
			using (StringFormat format = new StringFormat())
			using (Font font = FontOf(text.fontNo, 1))
			using (SolidBrush brush = new SolidBrush(ColorOf(text))) {
				format.Alignment = (StringAlignment)Math.Min(2, shape.shapeText.alcH >> 4);
				format.LineAlignment = (StringAlignment)Math.Min(2, shape.shapeText.alcV >> 4);
				g.DrawString(text.text, font, brush, rect, format);
			}
		}

		/// <summary>
		/// One band of a gradation, from per1 to per2 percent of the way, its colour going from
		/// c1 to c2: kind 1 top to bottom, 3 left to right, 2 and 4 along the diagonals, 5 and 9
		/// from the centre out (rings); cut to the polygon pt when one is given.
		/// </summary>
		public void DrawGradation2(Rectangle rc, Point[] pt, uint kind, int per1, int per2, Color c1, Color c2) {
			if (per2 <= per1) { return; }
			if (pt != null) {
				GraphicsPath path = new GraphicsPath();
				path.AddPolygon(pt);
				g.SetClip(path, CombineMode.Intersect);
			}
			if (kind == 5 || kind == 9) {
				// Rings from the outside in, each a step of the colour.
				float cx = rc.X + rc.Width / 2f, cy = rc.Y + rc.Height / 2f, rx = rc.Width * 0.71f, ry = rc.Height * 0.71f;
				for (int per = per2; per >= per1; per--) {
					float ringScale = per / 100f, t = (float)(per - per1) / (per2 - per1);
					using (SolidBrush brush = new SolidBrush(Blend(c1, c2, t))) {
						g.FillPolygon(brush, Ellipse(new RectangleF(cx - rx * ringScale, cy - ry * ringScale, rx * ringScale * 2, ry * ringScale * 2)));
					}
				}
			} else {
				PointF start = kind == 4 ? new PointF(rc.Right, rc.Top) : new PointF(rc.Left, rc.Top);
				PointF way = kind == 1 ? new PointF(0, rc.Height) : kind == 3 ? new PointF(rc.Width, 0) : kind == 4 ? new PointF(-rc.Width, rc.Height) : new PointF(rc.Width, rc.Height);
				// Along way, the band runs from per1 to per2; across it, far enough to cover rc.
				float across = (float)(rc.Width + rc.Height) / (float)Math.Sqrt(way.X * way.X + way.Y * way.Y);
				PointF normal = new PointF(-way.Y * across, way.X * across);
				PointF p1 = new PointF(start.X + way.X * per1 / 100f, start.Y + way.Y * per1 / 100f);
				PointF p2 = new PointF(start.X + way.X * per2 / 100f, start.Y + way.Y * per2 / 100f);
				PointF[] band = { new PointF(p1.X - normal.X, p1.Y - normal.Y), new PointF(p1.X + normal.X, p1.Y + normal.Y), new PointF(p2.X + normal.X, p2.Y + normal.Y), new PointF(p2.X - normal.X, p2.Y - normal.Y) };
				PointF gradientEnd = new PointF(p2.X + (p2.X - p1.X) * 0.001f, p2.Y + (p2.Y - p1.Y) * 0.001f);
				using (LinearGradientBrush brush = new LinearGradientBrush(p1, gradientEnd, c1, c2)) { g.FillPolygon(brush, band); }
			}
			if (pt != null) { g.ResetClip(new Region(), CombineMode.Replace); }
		}

		private static Color Blend(Color c1, Color c2, float t) {
			return Color.FromArgb((int)(c1.R + (c2.R - c1.R) * t), (int)(c1.G + (c2.G - c1.G) * t), (int)(c1.B + (c2.B - c1.B) * t));
		}

		#endregion

		#region ヘッダーとフッター

		/// <summary>
		/// Excel's header or footer ("&amp;L..&amp;C..&amp;R..") in the page's margins: &amp;P
		/// page, &amp;N pages, &amp;A sheet, &amp;F file, &amp;D date, &amp;T time, &amp;&amp; an
		/// ampersand; font codes are left out. y is the top of a header and the bottom of a footer.
		/// </summary>
		private void DrawHeaderFooter(string value, int y, bool bottom, int pageNo, int pageCount, string fileName) {
			if (string.IsNullOrEmpty(value)) { return; }
			StringBuilder[] parts = { new StringBuilder(), new StringBuilder(), new StringBuilder() };
			int part = 1;
			for (int i = 0; i < value.Length; i++) {
				char c = value[i];
				if (c != '&' || i + 1 >= value.Length) { parts[part].Append(c); continue; }
				char code = char.ToUpper(value[++i]);
				switch (code) {
					case 'L': part = 0; break;
					case 'C': part = 1; break;
					case 'R': part = 2; break;
					case 'P': parts[part].Append(pageNo); break;
					case 'N': parts[part].Append(pageCount); break;
					case 'A': parts[part].Append(view.sheetName); break;
					case 'F': parts[part].Append(System.IO.Path.GetFileName(fileName ?? "")); break;
					case 'D': parts[part].Append(DateTime.Now.ToString("yyyy/MM/dd")); break;
					case 'T': parts[part].Append(DateTime.Now.ToString("H:mm")); break;
					case '&': parts[part].Append('&'); break;
					case '"': i = value.IndexOf('"', i + 1); if (i < 0) { i = value.Length; } break;
					default: while (char.IsDigit(code) && i + 1 < value.Length && char.IsDigit(value[i + 1])) { i++; } break;
				}
			}
			RectangleF rect = RectangleF.FromLTRB(view.marginArea.X, bottom ? y - 2000 : y, view.paperWidth - view.marginArea.Width, bottom ? y : y + 2000);
			using (Font font = FontOf(0, 1))
			using (SolidBrush brush = new SolidBrush(Color.Black))
			using (StringFormat format = new StringFormat(StringFormatFlags.NoWrap)) {
				format.LineAlignment = bottom ? StringAlignment.Far : StringAlignment.Near;
				for (int i = 0; i < 3; i++) {
					format.Alignment = (StringAlignment)i;
					if (parts[i].Length > 0) { g.DrawString(parts[i].ToString(), font, brush, rect, format); }
				}
			}
		}

		#endregion
	}
}
