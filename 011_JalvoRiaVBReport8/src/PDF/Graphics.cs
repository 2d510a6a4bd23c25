/*
 * Turns System.Drawing-style drawing calls into PDFsharp calls on one page. Transform and clip
 * live here as System.Drawing objects, and every change to them clears applied. Each drawing call
 * first runs Apply, which pops the previous saved XGraphics state, pushes a fresh one, intersects
 * the clip paths and then multiplies in the transform. Brushes other than solid and linear
 * gradient are painted into a bitmap, text is measured and wrapped line by line with the
 * Document's font choice, and clip modes other than Replace and Intersect are reduced to the
 * rectangles of a Region.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Text;
using PdfSharp.Drawing;

namespace JalvoRia.PDF.Drawing {
	/// <summary>
	/// The drawing surface of one PDF page with the System.Drawing calls ViewGraphics makes,
	/// handed on to PDFsharp's XGraphics. Units are points from the page's top left corner
	/// until a transform is set; the transform and clip are kept here, as System.Drawing keeps
	/// them, and laid on the page before each drawing call.
	/// </summary>
	public class Graphics {
		/// <summary>
		/// The page's XGraphics; Document keeps the same object in its list and disposes it on Save
		/// or Dispose, so nothing may be drawn after those.
		/// </summary>
		private XGraphics xg;
		private Document document;
		/// <summary>
		/// The current world transform. It starts as identity, so units are page points until a
		/// transform call changes it.
		/// </summary>
		private System.Drawing.Drawing2D.Matrix transform = new System.Drawing.Drawing2D.Matrix();
		/// <summary>The clip as paths in page units (all of them intersect); empty is no clip.</summary>
		private List<GraphicsPath> clip = new List<GraphicsPath>();
		/// <summary>
		/// True while the XGraphics already carries the current clip and transform; every transform
		/// or clip change sets it false so the next drawing call reapplies them.
		/// </summary>
		private bool applied;
		/// <summary>
		/// True once Apply has pushed a state. Restoring it is the only way to loosen the clip,
		/// since PDFsharp can only intersect clips.
		/// </summary>
		private bool saved;
		/// <summary>
		/// Shared by all instances and used only as the Graphics argument that Region.IsInfinite
		/// needs.
		/// </summary>
		private static System.Drawing.Graphics measure = System.Drawing.Graphics.FromImage(new Bitmap(1, 1));

		internal Graphics(XGraphics xg, Document document) {
			this.xg = xg;
			this.document = document;
		}

		public Matrix Transform {
			get { return new Matrix(transform); }
			set { transform = value.TransformMatrix; applied = false; }
		}

		/// <summary>
		/// Clip paths are stored in page units, so they are intersected before the transform is
		/// multiplied in. Example: after TranslateTransform(10, 0), SetClip of a rectangle at x 0
		/// stores it at x 10, and it is laid at x 10 whatever the transform later becomes.
		/// </summary>
		private void Apply() {
			if (applied) { return; }
			if (saved) { xg.Restore(); }
			xg.Save();
			saved = true;
			foreach (GraphicsPath path in clip) { xg.IntersectClip(ToXPath(path)); }
			float[] elements = transform.Elements;
			xg.MultiplyTransform(new XMatrix(elements[0], elements[1], elements[2], elements[3], elements[4], elements[5]));
			applied = true;
		}

		#region 塗り潰しと線

		public void FillRectangle(Brush brush, Rectangle rect) { FillRectangle(brush, (RectangleF)rect); }
		public void FillRectangle(Brush brush, int x, int y, int width, int height) { FillRectangle(brush, new RectangleF(x, y, width, height)); }
		public void FillRectangle(Brush brush, float x, float y, float width, float height) { FillRectangle(brush, new RectangleF(x, y, width, height)); }

		public void FillRectangle(Brush brush, RectangleF rect) {
			GraphicsPath path = new GraphicsPath();
			path.AddRectangle(rect);
			Fill(brush, path);
		}

		/// <summary>
		/// Without a fill mode, polygons are filled with Alternate (even-odd).
		/// </summary>
		public void FillPolygon(Brush brush, Point[] pt) { FillPolygon(brush, ToPointF(pt), FillMode.Alternate); }
		public void FillPolygon(Brush brush, PointF[] pt) { FillPolygon(brush, pt, FillMode.Alternate); }
		public void FillPolygon(Brush brush, Point[] pt, FillMode fillMode) { FillPolygon(brush, ToPointF(pt), fillMode); }

		public void FillPolygon(Brush brush, PointF[] pt, FillMode fillMode) {
			GraphicsPath path = new GraphicsPath(fillMode);
			path.AddPolygon(pt);
			Fill(brush, path);
		}

		/// <summary>
		/// Solid and linear gradient brushes become PDF colours and shadings; any other brush
		/// (hatch, texture, path gradient) is drawn as a picture cut to the shape, as fine as
		/// PatternQuality asks.
		/// </summary>
		private void Fill(Brush brush, GraphicsPath path) {
			// The path stays in user units; the XGraphics maps it through the transform Apply laid
			// down.
			Apply();
			XGraphicsPath xpath = ToXPath(path);
			if (brush is SolidBrush) {
				xg.DrawPath(new XSolidBrush(ToXColor(((SolidBrush)brush).Color)), xpath);
			} else if (brush is LinearGradientBrush) {
				LinearGradientBrush gradient = (LinearGradientBrush)brush;
				RectangleF gradientRect = gradient.Rectangle;
				// The shading axis runs along the brush rectangle's top edge, mapped through the
				// brush's own transform, so a rotated brush gives a rotated axis; only the two
				// LinearColors are used.
				PointF[] ends = { new PointF(gradientRect.Left, gradientRect.Top), new PointF(gradientRect.Right, gradientRect.Top) };
				gradient.Transform.TransformPoints(ends);
				xg.DrawPath(new XLinearGradientBrush(new XPoint(ends[0].X, ends[0].Y), new XPoint(ends[1].X, ends[1].Y),
					ToXColor(gradient.LinearColors[0]), ToXColor(gradient.LinearColors[1])), xpath);
			} else {
				RectangleF bounds = path.GetBounds();
				float[] elements = transform.Elements;
				// Pixels per user unit: the square root of the transform's determinant is its area
				// scale, times PatternQuality/25 but never below 1. With the identity transform
				// and PatternQuality 75 the scale is 3, so a 100 by 50 shape gets a 300 by 150
				// bitmap; PatternQuality 20 gives 0.8, raised to 1.
				double scale = Math.Sqrt(Math.Abs(elements[0] * elements[3] - elements[1] * elements[2])) * Math.Max(1, document.Resources.PatternQuality / 25.0);
				int width = Math.Max(1, (int)Math.Ceiling(bounds.Width * scale)), height = Math.Max(1, (int)Math.Ceiling(bounds.Height * scale));
				// A bitmap over 16 million pixels is not made and nothing is drawn.
				if ((long)width * height > 16000000) { return; }
				using (Bitmap bitmap = new Bitmap(width, height))
				using (System.Drawing.Graphics g = System.Drawing.Graphics.FromImage(bitmap)) {
					// Maps the shape's bounds onto the whole bitmap, so the brush is painted at
					// the same coordinates the shape has.
					g.ScaleTransform(width / bounds.Width, height / bounds.Height);
					g.TranslateTransform(-bounds.X, -bounds.Y);
					g.FillRectangle(brush, bounds);
					g.Flush();
					var stream = new System.IO.MemoryStream();
					bitmap.Save(stream, System.Drawing.Imaging.ImageFormat.Png);
					// The picture fills the bounds and is cut to the shape under its own saved
					// state, so that clip ends with this call.
					XGraphicsState state = xg.Save();
					xg.IntersectClip(xpath);
					xg.DrawImage(XImage.FromStream(stream), bounds.X, bounds.Y, bounds.Width, bounds.Height);
					xg.Restore(state);
				}
			}
		}

		public void DrawLine(Pen pen, Point pt1, Point pt2) { DrawLine(pen, pt1.X, pt1.Y, pt2.X, pt2.Y); }
		public void DrawLine(Pen pen, PointF pt1, PointF pt2) { DrawLine(pen, pt1.X, pt1.Y, pt2.X, pt2.Y); }
		/// <summary>
		/// The cast makes the call resolve to the float overload; without it this overload would
		/// call itself.
		/// </summary>
		public void DrawLine(Pen pen, int x1, int y1, int x2, int y2) { DrawLine(pen, (float)x1, y1, x2, y2); }

		public void DrawLine(Pen pen, float x1, float y1, float x2, float y2) {
			Apply();
			xg.DrawLine(ToXPen(pen), x1, y1, x2, y2);
		}

		public void DrawRectangle(Pen pen, Rectangle rect) { DrawRectangle(pen, rect.X, rect.Y, rect.Width, rect.Height); }
		/// <summary>
		/// The cast picks the float overload for the same reason.
		/// </summary>
		public void DrawRectangle(Pen pen, int x, int y, int width, int height) { DrawRectangle(pen, (float)x, y, width, height); }

		public void DrawRectangle(Pen pen, float x, float y, float width, float height) {
			Apply();
			xg.DrawRectangle(ToXPen(pen), x, y, width, height);
		}

		public void DrawPolygon(Pen pen, Point[] pt) { DrawPolygon(pen, ToPointF(pt)); }

		public void DrawPolygon(Pen pen, PointF[] pt) {
			Apply();
			xg.DrawPolygon(ToXPen(pen), Array.ConvertAll(pt, p => new XPoint(p.X, p.Y)));
		}

		#endregion

		#region 文字

		/// <summary>
		/// A point becomes an empty rectangle with no wrapping or clipping, so Center alignment
		/// centres each line on the point and Far ends it there.
		/// </summary>
		public void DrawString(string s, Font font, Brush brush, PointF pt) { DrawText(s, font, brush, new RectangleF(pt, SizeF.Empty), null, false); }
		public void DrawString(string s, Font font, Brush brush, RectangleF rect) { DrawText(s, font, brush, rect, null, true); }
		public void DrawString(string s, Font font, Brush brush, PointF pt, StringFormat format) { DrawText(s, font, brush, new RectangleF(pt, SizeF.Empty), format, false); }
		public void DrawString(string s, Font font, Brush brush, RectangleF rect, StringFormat format) { DrawText(s, font, brush, rect, format, true); }
		public void DrawString(string s, Font font, Brush brush, float x, float y) { DrawString(s, font, brush, new PointF(x, y)); }
		public void DrawString(string s, Font font, Brush brush, float x, float y, StringFormat format) { DrawString(s, font, brush, new PointF(x, y), format); }

		public float GetTextSize(string text, Font font) {
			// Measures the width of the whole string as one line, with the same font and fallback
			// DrawText would pick.
			return (float)xg.MeasureString(text, document.GetFont(font, text)).Width;
		}

		/// <summary>
		/// Lays text out as System.Drawing's DrawString does: in a rectangle the lines wrap at its
		/// width (unless NoWrap) and are cut to it (unless NoClip); at a point they are placed
		/// around it; Alignment and LineAlignment as in StringFormat.
		/// </summary>
		private void DrawText(string s, Font font, Brush brush, RectangleF rect, StringFormat format, bool inRect) {
			// Null or empty text draws nothing and leaves the clip and transform unapplied.
			if (string.IsNullOrEmpty(s)) { return; }
			Apply();
			// Replaced before the font is chosen, so the fallback check sees the yen sign.
			if (document.Resources.ReplaceYenSign) { s = s.Replace('\\', '\u00A5'); }
			XFont xfont = document.GetFont(font, s);
			StringFormatFlags flags = format == null ? 0 : format.FormatFlags;
			StringAlignment alignment = format == null ? StringAlignment.Near : format.Alignment;
			StringAlignment lineAlignment = format == null ? StringAlignment.Near : format.LineAlignment;
			List<string> lines = new List<string>();
			foreach (string line in s.Replace("\r\n", "\n").Split('\n')) {
				// A width of 0 tells Wrap not to break; each newline still starts a new line.
				Wrap(line, xfont, inRect && (flags & StringFormatFlags.NoWrap) == 0 && rect.Width > 0 ? rect.Width : 0, lines);
			}
			double lineHeight = xfont.GetHeight();
			double height = lineHeight * lines.Count;
			// Example: a rectangle with top 100 and height 50 holding two 12-point-high lines
			// (height 24) starts at 113 when centred and at 126 when aligned far.
			double top = lineAlignment == StringAlignment.Near ? rect.Top
				: lineAlignment == StringAlignment.Center ? rect.Top + (rect.Height - height) / 2 : rect.Bottom - height;
			XGraphicsState state = xg.Save();
			// This clip is pushed on top of Apply's state and popped again at the end of the
			// method.
			if (inRect && (flags & StringFormatFlags.NoClip) == 0) { xg.IntersectClip(new XRect(rect.X, rect.Y, rect.Width, rect.Height)); }
			// Text with any brush other than a solid one is drawn black.
			XBrush xbrush = brush is SolidBrush ? new XSolidBrush(ToXColor(((SolidBrush)brush).Color)) : XBrushes.Black;
			foreach (string line in lines) {
				double width = xg.MeasureString(line, xfont).Width;
				double left = alignment == StringAlignment.Near ? rect.Left
					: alignment == StringAlignment.Center ? rect.Left + (rect.Width - width) / 2 : rect.Right - width;
				// TopLeft makes top the top of the line box, matching the top computed above.
				xg.DrawString(line, xfont, xbrush, left, top, XStringFormats.TopLeft);
				top += lineHeight;
			}
			xg.Restore(state);
		}

		/// <summary>
		/// Breaks a line where it passes the width, at the last place that doesn't split a word of
		/// Latin letters and figures (beside a space or a Japanese character), or inside a word
		/// longer than the width.
		/// </summary>
		private void Wrap(string line, XFont xfont, float width, List<string> lines) {
			// A single character is never broken, even when it is wider than the width.
			while (width > 0 && line.Length > 1 && xg.MeasureString(line, xfont).Width > width) {
				int fit = 1;
				// fit is the longest prefix that fits, but at least 1 so each pass shortens the
				// line.
				while (fit < line.Length && xg.MeasureString(line.Substring(0, fit + 1), xfont).Width <= width) { fit++; }
				int cut = fit;
				// Steps back while the characters on both sides of the cut are ASCII and not
				// spaces. Example: in "hello world" with "hello wo" fitting (fit 8), cut moves to
				// 6, giving "hello" and "world".
				while (cut > 1 && line[cut - 1] < 128 && line[cut - 1] != ' ' && line[cut] < 128 && line[cut] != ' ') { cut--; }
				// The whole prefix is one word, so it is broken where the width runs out.
				if (cut <= 1) { cut = fit; }
				lines.Add(line.Substring(0, cut).TrimEnd(' '));
				line = line.Substring(cut).TrimStart(' ');
			}
			lines.Add(line);
		}

		#endregion

		#region 画像

		public void DrawImage(ImageBinary image, Rectangle rect) {
			Apply();
			xg.DrawImage(document.GetImage(image), rect.X, rect.Y, rect.Width, rect.Height);
		}

		/// <summary>
		/// At a point the picture takes one unit a pixel.
		/// </summary>
		public void DrawImage(ImageBinary image, Point point) {
			Apply();
			XImage ximage = document.GetImage(image);
			// One unit for each pixel, whatever resolution the picture records.
			xg.DrawImage(ximage, point.X, point.Y, ximage.PixelWidth, ximage.PixelHeight);
		}

		#endregion

		#region クリップ

		public void SetClip(GraphicsPath path) { SetClip(path, CombineMode.Replace); }
		public void SetClip(Rectangle rect) { SetClip((RectangleF)rect, CombineMode.Replace); }
		public void SetClip(RectangleF rect) { SetClip(rect, CombineMode.Replace); }
		public void SetClip(Rectangle rect, CombineMode combineMode) { SetClip((RectangleF)rect, combineMode); }

		public void SetClip(RectangleF rect, CombineMode combineMode) {
			GraphicsPath path = new GraphicsPath();
			path.AddRectangle(rect);
			SetClip(path, combineMode);
		}

		/// <summary>
		/// Replace and Intersect keep the exact shapes; the other modes combine them as a
		/// System.Drawing Region and keep its rectangles.
		/// </summary>
		public void SetClip(GraphicsPath path, CombineMode combineMode) {
			// Cloned so the caller's path is left unchanged; mapped into page units so later
			// transform changes do not move the clip.
			path = (GraphicsPath)path.Clone();
			path.Transform(transform);
			if (combineMode == CombineMode.Replace) { clip.Clear(); }
			if (combineMode == CombineMode.Replace || combineMode == CombineMode.Intersect) {
				clip.Add(path);
			} else {
				// The combined region replaces the whole list of shapes.
				using (Region region = new Region(path)) { CombineClip(region, combineMode); }
			}
			applied = false;
		}

		public void SetClip(Region region, CombineMode combineMode) {
			using (Region device = region.Clone()) {
				device.Transform(transform);
				CombineClip(device, combineMode);
			}
			applied = false;
		}

		private void CombineClip(Region device, CombineMode combineMode) {
			// A new Region is infinite; intersecting each stored path rebuilds the current clip,
			// and an empty list stays infinite.
			Region combined = new Region();
			foreach (GraphicsPath path in clip) { combined.Intersect(path); }
			if (combineMode == CombineMode.Replace) { combined.MakeInfinite(); combined.Intersect(device); }
			else if (combineMode == CombineMode.Intersect) { combined.Intersect(device); }
			else if (combineMode == CombineMode.Union) { combined.Union(device); }
			else if (combineMode == CombineMode.Xor) { combined.Xor(device); }
			else if (combineMode == CombineMode.Exclude) { combined.Exclude(device); }
			else { combined.Complement(device); }
			clip.Clear();
			using (var identity = new System.Drawing.Drawing2D.Matrix()) {
				GraphicsPath path = new GraphicsPath();
				// The zero-size rectangle keeps the path non-empty, so an empty region still
				// becomes a clip that hides everything.
				path.AddRectangle(RectangleF.Empty);
				// The identity matrix is used because the region is already in page units.
				foreach (RectangleF scan in combined.GetRegionScans(identity)) { path.AddRectangle(scan); }
				// An infinite region leaves the list empty, which means no clip.
				if (!combined.IsInfinite(measure)) { clip.Add(path); }
			}
			combined.Dispose();
		}

		public void ResetClip() {
			clip.Clear();
			applied = false;
		}

		#endregion

		#region 変換

		/// <summary>
		/// Prepend, as in System.Drawing, applies the new step before the existing transform.
		/// Example: TranslateTransform(10, 0) and then ScaleTransform(2, 2) map (1, 0) to (12, 0).
		/// </summary>
		public void MultiplyTransform(System.Drawing.Drawing2D.Matrix matrix) { MultiplyTransform(matrix, MatrixOrder.Prepend); }
		public void MultiplyTransform(System.Drawing.Drawing2D.Matrix matrix, MatrixOrder order) { transform.Multiply(matrix, order); applied = false; }
		public void RotateTransform(float angle) { RotateTransform(angle, MatrixOrder.Prepend); }
		public void RotateTransform(float angle, MatrixOrder order) { transform.Rotate(angle, order); applied = false; }
		public void ScaleTransform(float sx, float sy) { ScaleTransform(sx, sy, MatrixOrder.Prepend); }
		public void ScaleTransform(float sx, float sy, MatrixOrder order) { transform.Scale(sx, sy, order); applied = false; }
		public void TranslateTransform(float dx, float dy) { TranslateTransform(dx, dy, MatrixOrder.Prepend); }
		public void TranslateTransform(float dx, float dy, MatrixOrder order) { transform.Translate(dx, dy, order); applied = false; }

		#endregion

		#region 変換の下請け

		private static PointF[] ToPointF(Point[] pt) {
			return Array.ConvertAll(pt, p => new PointF(p.X, p.Y));
		}

		private static XColor ToXColor(Color color) {
			// Alpha is kept, so translucent colours stay translucent.
			return XColor.FromArgb(color.A, color.R, color.G, color.B);
		}

		private static XPen ToXPen(Pen pen) {
			XPen xpen = new XPen(ToXColor(pen.Color), pen.Width);
			// Solid and any style not listed keep the XPen's default dash.
			switch (pen.DashStyle) {
				case DashStyle.Dash: xpen.DashStyle = XDashStyle.Dash; break;
				case DashStyle.Dot: xpen.DashStyle = XDashStyle.Dot; break;
				case DashStyle.DashDot: xpen.DashStyle = XDashStyle.DashDot; break;
				case DashStyle.DashDotDot: xpen.DashStyle = XDashStyle.DashDotDot; break;
				case DashStyle.Custom: xpen.DashPattern = Array.ConvertAll(pen.DashPattern, d => (double)d); break;
			}
			// Only StartCap is read, and it sets the cap for both ends.
			xpen.LineCap = pen.StartCap == LineCap.Round ? XLineCap.Round : pen.StartCap == LineCap.Square ? XLineCap.Square : XLineCap.Flat;
			return xpen;
		}

		/// <summary>
		/// The path flattened to polygons, one a figure.
		/// </summary>
		private static XGraphicsPath ToXPath(GraphicsPath path) {
			XGraphicsPath xpath = new XGraphicsPath();
			xpath.FillMode = path.FillMode == FillMode.Winding ? XFillMode.Winding : XFillMode.Alternate;
			// An empty path gives an empty XGraphicsPath.
			if (path.PointCount == 0) { return xpath; }
			GraphicsPath flat = (GraphicsPath)path.Clone();
			// A clone is flattened so curves become line segments and the stored clip path is left
			// unchanged.
			flat.Flatten();
			PointF[] points = flat.PathPoints;
			byte[] types = flat.PathTypes;
			int start = 0;
			for (int i = 1; i <= points.Length; i++) {
				// A point whose type has 0 in the low three bits starts a figure, so each figure
				// runs up to the next start or to the end of the array.
				if (i == points.Length || (types[i] & 0x07) == 0) {
					XPoint[] figure = new XPoint[i - start];
					for (int j = start; j < i; j++) { figure[j - start] = new XPoint(points[j].X, points[j].Y); }
					// One-point figures are dropped.
					if (figure.Length > 1) { xpath.AddPolygon(figure); }
					start = i;
				}
			}
			return xpath;
		}

		#endregion
	}
}
