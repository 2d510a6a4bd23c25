/*
 * Sends report drawing calls to one of three targets, chosen by the graphicsMode field: a
 * System.Drawing preview surface, a JalvoRia PDF graphics object, or a Calc pass. The Calc pass
 * draws nothing and only grows a bounding rectangle of what would have been drawn. Each public
 * draw, clip and transform method switches on the mode. In Calc mode a shape becomes corner or
 * vertex points, which are mapped through the preview Graphics transform, cut to its clip bounds
 * and united into rcBounds. Calc mode therefore still needs a live preview Graphics, and its clip
 * and transform calls go to that Graphics.
 */
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Imaging;
using System.Text;
using JalvoRia.PDF;
using JalvoRia.PDF.Drawing;
using JalvoRia.PDF.Objects;
using System.IO;
using System.Runtime.InteropServices;

namespace JalvoRia.VBReport8 {
    /// <summary>
    /// プレビュー画面やPDF出力の描画を行う。
    /// </summary>
    public class ViewGraphics {
        /// <summary>
        /// プレビュー画面に描画するGraphicsオブジェクト
        /// </summary>
        private System.Drawing.Graphics viewGraphics = null;
        /// <summary>
        /// PDF出力の際に描画するGraphicsオブジェクト
        /// </summary>
        private JalvoRia.PDF.Drawing.Graphics pdfGraphics = null;
        /// <summary>
        /// グラフィックの描画方式
        /// </summary>
        private GraphicsMode graphicsMode;

        /// <summary>
        /// プレビューの描画の可否判定で使用するRectangleF構造体
        /// </summary>
        private System.Drawing.RectangleF rcBounds = new System.Drawing.RectangleF(0, 0, 0, 0);
        /// <summary>
        /// Stays false until the first Calc-mode shape is measured, and CalculateDrawArea reads it
        /// to choose between replacing and uniting rcBounds. Nothing in this class sets it back, so
        /// the bounds keep growing for the life of the instance.
        /// </summary>
        private bool hasBounds = false;
        /// <summary>
        /// Only the constructor that takes a document sets this. The ImageType setter copies its
        /// value into this document's resources when the document is non-null.
        /// </summary>
        private JalvoRia.PDF.Document document = null;
        // PDFの色を画像のImageType型で決定する
        private ImageObject.ImageType imageType = ImageObject.ImageType.Default;

        /// <summary>
        /// 透過部分のマスク処理を無効化するかのDisable
        /// </summary>
        private bool disableTransParent = false;
        /// <summary>
        /// A single measurable range starting at index 0. MeasureCharacterRanges rewrites its
        /// Length to the whole string on each call, so one region covers all the text. This array
        /// and the format below are shared by every call on the instance, so two measurements
        /// running at the same time would overwrite each other's range.
        /// </summary>
        private System.Drawing.CharacterRange[] characterRanges = new System.Drawing.CharacterRange[1] { new System.Drawing.CharacterRange(0, 1) };
        /// <summary>
        /// MeasureTrailingSpaces makes trailing blanks count toward the measured width, so a string
        /// ending in spaces reports its full extent rather than stopping at the last visible glyph.
        /// </summary>
        private System.Drawing.StringFormat stringFormat = new System.Drawing.StringFormat(System.Drawing.StringFormatFlags.MeasureTrailingSpaces);
        /// <summary>
        /// A 65536 by 65536 layout box is used for measurement, large enough that ordinary report
        /// text is neither wrapped nor cut by the box.
        /// </summary>
        private System.Drawing.RectangleF rcLayout = new System.Drawing.RectangleF(0, 0, 65536, 65536);

        /// <summary>
        /// 描画を行う際、ずらしを行うオフセットの値
        /// </summary>
        private System.Drawing.Point offset = new Point();

        /// <summary>
        /// Win32 text output used by the variation-selector path of the DrawString overloads. It
        /// draws at integer device-context coordinates with whatever font is currently selected
        /// into that context.
        /// </summary>
        [DllImport("gdi32.dll", CharSet = CharSet.Auto)]
        private static extern bool TextOut(
           IntPtr hdc,          // デバイスコンテキストのハンドル
           int nXStart,         // 描画を開始する位置のX座標
           int nYStart,         // 描画を開始する位置のY座標
           string lpString,     // 描画文字列
           int cbString         // 文字列の長さ
  );
        /// <summary>
        /// Returns the object that was selected before. The DrawString overloads use this return
        /// value both to install a font and to put the previous one back.
        /// </summary>
        [DllImport("gdi32.dll")]
        public static extern IntPtr SelectObject(
          IntPtr hdc,
          IntPtr hgdiobj
            );
        /// <summary>
        /// Sets the device context's background mode. It is used only on the TextOut path, before
        /// text is written.
        /// </summary>
        [DllImport("gdi32.dll")]
        static extern int SetBkMode(
            IntPtr hdc,
            int iBkMode
            );
        /// <summary>
        /// Deletes a GDI object such as a font handle.
        /// </summary>
        [DllImport("gdi32.dll")]
        static extern bool DeleteObject(
            IntPtr hObject
            );



        /// <summary>
        /// Whether a string goes through TextOut: its first code carries a variation selector and
        /// gdi32 is there (Windows). An empty string, or Mono, draws with DrawString.
        /// </summary>
        private static bool UsesTextOut(string s) {
            // The order of the tests matters. The Length check keeps the UVSString indexer off an
            // empty string, and the platform check runs before any UVSString is built. For
            // example, a string that starts with a base character plus a selector returns true on
            // Win32NT, while the same string on another platform returns false and is drawn by
            // GDI+.
            return s.Length > 0 && Environment.OSVersion.Platform == PlatformID.Win32NT && UVSString.IsCodeWithUVS(new UVSString(s)[0]);
        }

        /// <summary>
        /// Both targets start null, so the Graphics or PDFGraphics property must be assigned before
        /// any drawing call is made in the matching mode.
        /// </summary>
        public ViewGraphics() {
            graphicsMode = GraphicsMode.Graphics;
            viewGraphics = null;
            pdfGraphics = null;
            imageType = ImageObject.ImageType.Default;
        }

        /// <summary>
        /// Setup for preview only. This suits Graphics and Calc modes, which both work on g. PDF
        /// calls made before PDFGraphics is assigned would reach a null PDF target.
        /// </summary>
        public ViewGraphics(System.Drawing.Graphics g, GraphicsMode graphicsMode) {
            this.graphicsMode = graphicsMode;
            viewGraphics = g;
            pdfGraphics = null;
            imageType = ImageObject.ImageType.Default;
        }

        /// <summary>
        /// doc is dereferenced below, so this overload needs a non-null document. The preview
        /// Graphics is still kept because Calc-mode measurement, MeasureCharacterRanges and the
        /// Transform getter's fallback all read it.
        /// </summary>
        public ViewGraphics(System.Drawing.Graphics g, JalvoRia.PDF.Drawing.Graphics pg,
                            JalvoRia.PDF.Document doc, GraphicsMode graphicsMode) {
            this.graphicsMode = graphicsMode;
            viewGraphics = g;
            pdfGraphics = pg;
            document = doc;
            imageType = ImageObject.ImageType.Default;

            // Seeds the document's resources with the default image type and with the transparency
            // flag, which is false at this point. Later ImageType assignments keep the resources
            // in step.
            document.Resources.ImageType = imageType;
            document.Resources.DisableTransparent = disableTransParent;
        }

        /// <summary>
        /// オフセットの値。初期値は0を返す。
        /// </summary>
        public System.Drawing.Point Offset {
            // Offset is read only by the TextOut branches of DrawString, where it is added to the
            // truncated start position. The GDI+ and PDF paths use their coordinates unshifted.
            get {
                return offset;
            }
            set {
                offset = value;
            }
        }

        /// <summary>
        /// グラフィックの描画方式
        /// </summary>
        public GraphicsMode GraphicsMode {
            // Switching the mode affects every later call. Calc-mode calls still use the preview
            // Graphics, so it must stay assigned when switching to Calc.
            get { return graphicsMode; }
            set { graphicsMode = value; }
        }

        /// <summary>
        /// プレビュー画面に描画するGraphicsオブジェクトを返す。
        /// </summary>
        public System.Drawing.Graphics Graphics {
            // Calc mode, MeasureCharacterRanges and GetTextArea read this object too, so it is
            // needed even when the output target is the PDF.
            get { return viewGraphics; }
            set { viewGraphics = value; }
        }

        /// <summary>
        /// PDF出力の際に描画するGraphicsオブジェクトを返す
        /// </summary>
        public JalvoRia.PDF.Drawing.Graphics PDFGraphics {
            // Only the Pdf branches of the methods in this class touch this object.
            get { return pdfGraphics; }
            set { pdfGraphics = value; }
        }

        /// <summary>
        /// 画像の色を設定する
        /// </summary>
        public ImageObject.ImageType ImageType {
            // This property is write-only. The value is kept locally and, when a document was
            // given at construction, copied into that document's resources.
            set {
                imageType = value;
                if (document != null) { document.Resources.ImageType = imageType; }
            }
        }

        /// <summary>
        /// 描画グラフィックの変換情報を表すオブジェクト
        /// </summary>
        public System.Drawing.Drawing2D.Matrix Transform {
            // Preview and Calc modes both read the preview Graphics transform, while Pdf unwraps
            // the PDF matrix. Any other mode value falls through to the preview transform, which
            // then needs viewGraphics to be set.
            get {
                switch (graphicsMode) {
                    case GraphicsMode.Graphics:
                    case GraphicsMode.Calc:
                        return viewGraphics.Transform;
                    case GraphicsMode.Pdf:
                        return pdfGraphics.Transform.TransformMatrix;
                }
                return viewGraphics.Transform;
            }
            set {
                // The Pdf branch wraps the System.Drawing matrix in a new PDF matrix. Mode values
                // without a case leave the switch without changing anything.
                switch (graphicsMode) {
                    case GraphicsMode.Graphics:
                    case GraphicsMode.Calc:
                        viewGraphics.Transform = value;
                        break;
                    case GraphicsMode.Pdf:
                        pdfGraphics.Transform = new JalvoRia.PDF.Drawing.Matrix(value);
                        break;
                }
            }
        }

        /// <summary>
        /// 描画のサイズを返す。
        /// </summary>
        public System.Drawing.RectangleF Bounds {
            // The union of every area measured in Calc mode, in page coordinates after transform
            // and clipping. It stays at 0,0,0,0 until the first shape is measured.
            get { return rcBounds; }
        }

        /// <summary>
        /// Graphics.FillRectangle
        /// </summary>
        /// <param name="brush"></param>
        /// <param name="rect"></param>
        public void FillRectangle(System.Drawing.Brush brush, System.Drawing.Rectangle rect) {
            // Calc mode records the rectangle's four corners, so under a rotated transform the
            // result is the axis-aligned box around the turned corners rather than the raw
            // rectangle.
            switch (graphicsMode) {
                case GraphicsMode.Graphics:
                    viewGraphics.FillRectangle(brush, rect);
                    break;
                case GraphicsMode.Calc:
                    CalculateDrawArea(GetRectPoints(rect));
                    break;
                case GraphicsMode.Pdf:
                    pdfGraphics.FillRectangle(brush, rect);
                    break;
            }
        }

        /// <summary>
        /// Graphics.FillRectangle
        /// </summary>
        /// <param name="brush"></param>
        /// <param name="rect"></param>
        public void FillRectangle(System.Drawing.Brush brush, System.Drawing.RectangleF rect) {
            switch (graphicsMode) {
                case GraphicsMode.Graphics:
                    viewGraphics.FillRectangle(brush, rect);
                    break;
                case GraphicsMode.Calc:
                    CalculateDrawArea(GetRectPoints(rect));
                    break;
                case GraphicsMode.Pdf:
                    pdfGraphics.FillRectangle(brush, rect);
                    break;
            }
        }

        /// <summary>
        /// Graphics.FillRectangle
        /// </summary>
        /// <param name="brush"></param>
        /// <param name="x"></param>
        /// <param name="y"></param>
        /// <param name="width"></param>
        /// <param name="height"></param>
        public void FillRectangle(System.Drawing.Brush brush, int x, int y, int width, int height) {
            // This overload turns the width and height into the far corner before measuring. For
            // example, x=10, y=20, width=30, height=40 gives corners from 10,20 to 40,60.
            switch (graphicsMode) {
                case GraphicsMode.Graphics:
                    viewGraphics.FillRectangle(brush, x, y, width, height);
                    break;
                case GraphicsMode.Calc:
                    CalculateDrawArea(GetRectPoints(x, y, x + width, y + height));
                    break;
                case GraphicsMode.Pdf:
                    pdfGraphics.FillRectangle(brush, x, y, width, height);
                    break;
            }
        }

        /// <summary>
        /// Graphics.FillRectangle
        /// </summary>
        /// <param name="brush"></param>
        /// <param name="x"></param>
        /// <param name="y"></param>
        /// <param name="width"></param>
        /// <param name="height"></param>
        public void FillRectangle(System.Drawing.Brush brush, float x, float y, float width, float height) {
            // The same corner conversion, done in floating point. A negative width or height puts
            // the far corner before the origin; GetDrawArea later orders the corners again, so the
            // measured box still has a positive size.
            switch (graphicsMode) {
                case GraphicsMode.Graphics:
                    viewGraphics.FillRectangle(brush, x, y, width, height);
                    break;
                case GraphicsMode.Calc:
                    CalculateDrawArea(GetRectPoints(x, y, x + width, y + height));
                    break;
                case GraphicsMode.Pdf:
                    pdfGraphics.FillRectangle(brush, x, y, width, height);
                    break;
            }
        }

        /// <summary>
        /// Graphics.FillPolygon
        /// </summary>
        /// <param name="brush"></param>
        /// <param name="pt"></param>
        public void FillPolygon(System.Drawing.Brush brush, System.Drawing.Point[] pt) {
            // Calc mode measures the polygon's own vertices, so the box covers all of them.
            // CalculateDrawArea skips a null point array.
            switch (graphicsMode) {
                case GraphicsMode.Graphics:
                    viewGraphics.FillPolygon(brush, pt);
                    break;
                case GraphicsMode.Calc:
                    CalculateDrawArea(pt);
                    break;
                case GraphicsMode.Pdf:
                    pdfGraphics.FillPolygon(brush, pt);
                    break;
            }
        }

        /// <summary>
        /// Graphics.FillPolygon
        /// </summary>
        /// <param name="brush"></param>
        /// <param name="pt"></param>
        public void FillPolygon(System.Drawing.Brush brush, System.Drawing.PointF[] pt) {
            switch (graphicsMode) {
                case GraphicsMode.Graphics:
                    viewGraphics.FillPolygon(brush, pt);
                    break;
                case GraphicsMode.Calc:
                    CalculateDrawArea(pt);
                    break;
                case GraphicsMode.Pdf:
                    pdfGraphics.FillPolygon(brush, pt);
                    break;
            }
        }

        /// <summary>
        /// Graphics.FillPolygon
        /// </summary>
        /// <param name="brush"></param>
        /// <param name="pt"></param>
        /// <param name="fillMode"></param>
        public void FillPolygon(System.Drawing.Brush brush, System.Drawing.Point[] pt, FillMode fillMode) {
            // The fill mode reaches only the preview and PDF targets. The Calc box does not depend
            // on it, because the vertices are the same under either fill rule.
            switch (graphicsMode) {
                case GraphicsMode.Graphics:
                    viewGraphics.FillPolygon(brush, pt, fillMode);
                    break;
                case GraphicsMode.Calc:
                    CalculateDrawArea(pt);
                    break;
                case GraphicsMode.Pdf:
                    pdfGraphics.FillPolygon(brush, pt, fillMode);
                    break;
            }
        }

        /// <summary>
        /// Graphics.FillPolygon
        /// </summary>
        /// <param name="brush"></param>
        /// <param name="pt"></param>
        /// <param name="fillMode"></param>
        public void FillPolygon(System.Drawing.Brush brush, System.Drawing.PointF[] pt, FillMode fillMode) {
            switch (graphicsMode) {
                case GraphicsMode.Graphics:
                    viewGraphics.FillPolygon(brush, pt, fillMode);
                    break;
                case GraphicsMode.Calc:
                    CalculateDrawArea(pt);
                    break;
                case GraphicsMode.Pdf:
                    pdfGraphics.FillPolygon(brush, pt, fillMode);
                    break;
            }
        }

        /// <summary>
        /// Graphics.DrawLine
        /// </summary>
        /// <param name="pen"></param>
        /// <param name="pt1"></param>
        /// <param name="pt2"></param>
        public void DrawLine(System.Drawing.Pen pen, System.Drawing.Point pt1, System.Drawing.Point pt2) {
            // A line whose two ends coincide becomes a one-unit filled square in the pen colour.
            // It then leaves a dot on screen or PDF, and in Calc mode it records a 1x1 area
            // instead of a zero-size one. Routing through FillRectangle keeps the mode switch in
            // one place. The pen width plays no part in the dot.
            if (pt1.X == pt2.X && pt1.Y == pt2.Y) {
                FillRectangle(new System.Drawing.SolidBrush(pen.Color), new System.Drawing.Rectangle(pt1.X, pt1.Y, 1, 1));
                return;
            }
            switch (graphicsMode) {
                case GraphicsMode.Graphics:
                    viewGraphics.DrawLine(pen, pt1, pt2);
                    break;
                case GraphicsMode.Calc:
                    CalculateDrawArea(GetRectPoints(pt1.X, pt1.Y, pt2.X, pt2.Y));
                    break;
                case GraphicsMode.Pdf:
                    pdfGraphics.DrawLine(pen, pt1, pt2);
                    break;
            }
        }

        /// <summary>
        /// Graphics.DrawLine
        /// </summary>
        /// <param name="pen"></param>
        /// <param name="pt1"></param>
        /// <param name="pt2"></param>
        public void DrawLine(System.Drawing.Pen pen,
                             System.Drawing.PointF pt1,
                             System.Drawing.PointF pt2) {
            // The same zero-length test on float points. Equality must be exact, so ends that
            // differ by any fraction take the normal line path.
            if (pt1.X == pt2.X && pt1.Y == pt2.Y) {
                FillRectangle(new System.Drawing.SolidBrush(pen.Color), new System.Drawing.RectangleF(pt1.X, pt1.Y, 1, 1));
                return;
            }
            switch (graphicsMode) {
                case GraphicsMode.Graphics:
                    viewGraphics.DrawLine(pen, pt1, pt2);
                    break;
                case GraphicsMode.Calc:
                    CalculateDrawArea(GetRectPoints(pt1.X, pt1.Y, pt2.X, pt2.Y));
                    break;
                case GraphicsMode.Pdf:
                    pdfGraphics.DrawLine(pen, pt1, pt2);
                    break;
            }
        }

        /// <summary>
        /// Graphics.DrawLine
        /// </summary>
        /// <param name="pen"></param>
        /// <param name="x"></param>
        /// <param name="y"></param>
        /// <param name="width"></param>
        /// <param name="height"></param>
        public void DrawLine(System.Drawing.Pen pen, int x, int y, int width, int height) {
            // Here the last two arguments are passed on as the second end point, not as a size;
            // GetRectPoints receives them unchanged. For example, x=0, y=0, width=50, height=10
            // measures the box from 0,0 to 50,10. This overload has no zero-length check.
            switch (graphicsMode) {
                case GraphicsMode.Graphics:
                    viewGraphics.DrawLine(pen, x, y, width, height);
                    break;
                case GraphicsMode.Calc:
                    CalculateDrawArea(GetRectPoints(x, y, width, height));
                    break;
                case GraphicsMode.Pdf:
                    pdfGraphics.DrawLine(pen, x, y, width, height);
                    break;
            }
        }

        /// <summary>
        /// Graphics.DrawLine
        /// </summary>
        /// <param name="pen"></param>
        /// <param name="x"></param>
        /// <param name="y"></param>
        /// <param name="width"></param>
        /// <param name="height"></param>
        public void DrawLine(System.Drawing.Pen pen, float x, float y, float width, float height) {
            // The float version of the same end-point convention. The measured box spans the two
            // given points, and the pen width does not enter it.
            switch (graphicsMode) {
                case GraphicsMode.Graphics:
                    viewGraphics.DrawLine(pen, x, y, width, height);
                    break;
                case GraphicsMode.Calc:
                    CalculateDrawArea(GetRectPoints(x, y, width, height));
                    break;
                case GraphicsMode.Pdf:
                    pdfGraphics.DrawLine(pen, x, y, width, height);
                    break;
            }
        }

        /// <summary>
        /// Graphics.DrawRectangle
        /// </summary>
        /// <param name="pen"></param>
        /// <param name="rect"></param>
        public void DrawRectangle(System.Drawing.Pen pen, System.Drawing.Rectangle rect) {
            // Calc mode measures the corners of the outline from rect.X,rect.Y to
            // rect.Right,rect.Bottom. The pen width is not added.
            switch (graphicsMode) {
                case GraphicsMode.Graphics:
                    viewGraphics.DrawRectangle(pen, rect);
                    break;
                case GraphicsMode.Calc:
                    CalculateDrawArea(GetRectPoints(rect));
                    break;
                case GraphicsMode.Pdf:
                    pdfGraphics.DrawRectangle(pen, rect);
                    break;
            }
        }

        /// <summary>
        /// Graphics.DrawRectangle
        /// </summary>
        /// <param name="pen"></param>
        /// <param name="x"></param>
        /// <param name="y"></param>
        /// <param name="width"></param>
        /// <param name="height"></param>
        public void DrawRectangle(System.Drawing.Pen pen, int x, int y, int width, int height) {
            switch (graphicsMode) {
                case GraphicsMode.Graphics:
                    viewGraphics.DrawRectangle(pen, x, y, width, height);
                    break;
                case GraphicsMode.Calc:
                    CalculateDrawArea(GetRectPoints(x, y, x + width, y + height));
                    break;
                case GraphicsMode.Pdf:
                    pdfGraphics.DrawRectangle(pen, x, y, width, height);
                    break;
            }
        }

        /// <summary>
        /// Graphics.DrawRectangle
        /// </summary>
        /// <param name="pen"></param>
        /// <param name="x"></param>
        /// <param name="y"></param>
        /// <param name="width"></param>
        /// <param name="height"></param>
        public void DrawRectangle(System.Drawing.Pen pen, float x, float y, float width, float height) {
            switch (graphicsMode) {
                case GraphicsMode.Graphics:
                    viewGraphics.DrawRectangle(pen, x, y, width, height);
                    break;
                case GraphicsMode.Calc:
                    CalculateDrawArea(GetRectPoints(x, y, x + width, y + height));
                    break;
                case GraphicsMode.Pdf:
                    pdfGraphics.DrawRectangle(pen, x, y, width, height);
                    break;
            }
        }

        /// <summary>
        /// Graphics.DrawPolygon
        /// </summary>
        /// <param name="pen"></param>
        /// <param name="pt"></param>
        public void DrawPolygon(System.Drawing.Pen pen, System.Drawing.Point[] pt) {
            // In Calc mode, outlined and filled polygons with the same vertices record the same
            // box.
            switch (graphicsMode) {
                case GraphicsMode.Graphics:
                    viewGraphics.DrawPolygon(pen, pt);
                    break;
                case GraphicsMode.Calc:
                    CalculateDrawArea(pt);
                    break;
                case GraphicsMode.Pdf:
                    pdfGraphics.DrawPolygon(pen, pt);
                    break;
            }
        }

        /// <summary>
        /// Graphics.DrawPolygon
        /// </summary>
        public void DrawPolygon(System.Drawing.Pen pen, System.Drawing.PointF[] pt) {
            switch (graphicsMode) {
                case GraphicsMode.Graphics:
                    viewGraphics.DrawPolygon(pen, pt);
                    break;
                case GraphicsMode.Calc:
                    CalculateDrawArea(pt);
                    break;
                case GraphicsMode.Pdf:
                    pdfGraphics.DrawPolygon(pen, pt);
                    break;
            }
        }

        /// <summary>
        /// Graphics.DrawString
        /// </summary>
        /// <param name="s"></param>
        /// <param name="font"></param>
        /// <param name="brush"></param>
        /// <param name="pt"></param>
        public void DrawString(string s, System.Drawing.Font font, System.Drawing.Brush brush, System.Drawing.PointF pt) {
            // On the TextOut path the HDC is taken from the Graphics, and a GDI font handle made
            // from font is selected into it; hFont receives the font that was selected before. The
            // coordinates are truncated to int and shifted by Offset. ReleaseHdc must follow,
            // because the Graphics can't be used for GDI+ drawing while its HDC is held.
            GraphicsMode mode = graphicsMode;
            switch (mode) {
                case GraphicsMode.Graphics:
                    if (UsesTextOut(s)) {
                        var hdc = viewGraphics.GetHdc();
                        var hFont = SelectObject(hdc, font.ToHfont());

                        // Mode 1 is the GDI TRANSPARENT background, so the area behind the glyphs
                        // keeps what was already drawn there.
                        SetBkMode(hdc, 1);
                        TextOut(hdc,
                           (int)pt.X + offset.X,
                           (int)pt.Y + offset.Y,
                           s,
                           s.Length);

                        // Putting the earlier font back returns the handle made by ToHfont, and
                        // that returned handle is the one deleted. The device context is therefore
                        // never left holding a deleted font.
                        DeleteObject(SelectObject(hdc, hFont));

                        viewGraphics.ReleaseHdc(hdc);
                    } else {
                        // Strings without a leading variation selector, and every string off
                        // Windows, are drawn by GDI+ with the given brush. The TextOut branch
                        // above does not take the brush.
                        viewGraphics.DrawString(s, font, brush, pt);
                    }
                    break;
                case GraphicsMode.Calc:
                    // GetTextArea measures at the origin with a default format, and adding pt
                    // moves the box to the drawing position. For example, text measured at 40x12
                    // and drawn at 5,8 gives 5,8,40,12 before the transform is applied.
                    System.Drawing.RectangleF drawRect = GetTextArea(s, font, null);
                    drawRect.X += pt.X;
                    drawRect.Y += pt.Y;
                    CalculateDrawArea(GetRectPoints(drawRect));
                    break;
                case GraphicsMode.Pdf:
                    pdfGraphics.DrawString(s, font, brush, pt);
                    break;
            }
        }

        /// <summary>
        /// Graphics.DrawString
        /// </summary>
        /// <param name="s"></param>
        /// <param name="font"></param>
        /// <param name="brush"></param>
        /// <param name="rect"></param>
        public void DrawString(string s, System.Drawing.Font font, System.Drawing.Brush brush, System.Drawing.RectangleF rect) {
            GraphicsMode mode = graphicsMode;
            switch (mode) {
                case GraphicsMode.Graphics:
                    // TextOut starts at the rectangle's top-left corner only, and the rectangle's
                    // size does not bound the text on this path.
                    if (UsesTextOut(s)) {
                        var hdc = viewGraphics.GetHdc();
                        var hFont = SelectObject(hdc, font.ToHfont());

                        SetBkMode(hdc, 1);
                        TextOut(hdc,
                           (int)rect.X + offset.X,
                           (int)rect.Y + offset.Y,
                           s,
                           s.Length);

                        DeleteObject(SelectObject(hdc, hFont));

                        viewGraphics.ReleaseHdc(hdc);
                    } else {
                        viewGraphics.DrawString(s, font, brush, rect);
                    }
                    break;
                case GraphicsMode.Calc:
                    System.Drawing.RectangleF drawRect = GetTextArea(s, font, null);
                    drawRect.X += rect.X;
                    drawRect.Y += rect.Y;
                    // The measured text is cut to the layout rectangle, so only the part inside
                    // rect is recorded, and text wholly outside leaves rcBounds unchanged. For
                    // example, text measured at 0,0,120,12 and moved to rect 10,10,100,20 becomes
                    // 10,10,120,12, which is cut to 10,10,100,12.
                    if (!drawRect.IntersectsWith(rect)) return;
                    drawRect.Intersect(rect);
                    CalculateDrawArea(GetRectPoints(drawRect));
                    break;
                case GraphicsMode.Pdf:
                    pdfGraphics.DrawString(s, font, brush, rect);
                    break;
            }
        }

        /// <summary>
        /// Graphics.DrawString
        /// </summary>
        /// <param name="s"></param>
        /// <param name="font"></param>
        /// <param name="brush"></param>
        /// <param name="pt"></param>
        /// <param name="format"></param>
        public void DrawString(string s, System.Drawing.Font font, System.Drawing.Brush brush, System.Drawing.PointF pt,
                               System.Drawing.StringFormat format) {
            GraphicsMode mode = graphicsMode;
            switch (mode) {
                case GraphicsMode.Graphics:

                    // The format is not applied on the TextOut path. Alignment and flags affect
                    // only the GDI+ and PDF paths and the Calc measurement.
                    if (UsesTextOut(s)) {
                        var hdc = viewGraphics.GetHdc();
                        var hFont = SelectObject(hdc, font.ToHfont());

                        SetBkMode(hdc, 1);
                        TextOut(hdc,
                           (int)pt.X + offset.X,
                           (int)pt.Y + offset.Y,
                           s,
                           s.Length);

                        DeleteObject(SelectObject(hdc, hFont));

                        viewGraphics.ReleaseHdc(hdc);
                    } else {
                        viewGraphics.DrawString(s, font, brush, pt, format);
                    }
                    break;
                case GraphicsMode.Calc:
                    // The text is measured with a copy of format. With Far alignment the width
                    // comes back negative, so the box extends left of pt, and CalculateDrawArea
                    // orders the corners again.
                    System.Drawing.RectangleF drawArea = GetTextArea(s, font, format);
                    drawArea.X += pt.X;
                    drawArea.Y += pt.Y;
                    CalculateDrawArea(GetRectPoints(drawArea));
                    break;
                case GraphicsMode.Pdf:
                    pdfGraphics.DrawString(s, font, brush, pt, format);
                    break;
            }
        }

        /// <summary>
        /// Graphics.DrawString
        /// </summary>
        /// <param name="s"></param>
        /// <param name="font"></param>
        /// <param name="brush"></param>
        /// <param name="rect"></param>
        /// <param name="format"></param>
        public void DrawString(string s, System.Drawing.Font font, System.Drawing.Brush brush, System.Drawing.RectangleF rect,
                               System.Drawing.StringFormat format) {
            // The TextOut path again ignores the format and the rectangle's size; only rect.X and
            // rect.Y position the text.
            GraphicsMode mode = graphicsMode;
            switch (mode) {
                case GraphicsMode.Graphics:

                    if (UsesTextOut(s)) {
                        var hdc = viewGraphics.GetHdc();
                        var hFont = SelectObject(hdc, font.ToHfont());

                        SetBkMode(hdc, 1);
                        TextOut(hdc,
                           (int)rect.X + offset.X,
                           (int)rect.Y + offset.Y,
                           s,
                           s.Length);

                        DeleteObject(SelectObject(hdc, hFont));

                        viewGraphics.ReleaseHdc(hdc);
                    } else {
                        viewGraphics.DrawString(s, font, brush, rect, format);
                    }
                    break;
                case GraphicsMode.Calc:
                    System.Drawing.RectangleF drawArea = GetTextArea(s, font, format);
                    // With Far alignment the text is anchored at the rectangle's right edge.
                    // GetTextArea returns a negative width, so the box reaches left from that
                    // edge. GetDrawArea then gives the box a positive size before the intersection
                    // test, because IntersectsWith and Intersect assume one. For example, a
                    // measured width of 50 with rect X 10 and width 100 gives X 110 and width -50,
                    // and GetDrawArea turns that into X 60, width 50. Any other alignment is
                    // anchored at rect.X.
                    drawArea.X += (format != null && format.Alignment == System.Drawing.StringAlignment.Far) ? rect.Right : rect.X;
                    drawArea.Y += rect.Y;
                    drawArea = GetDrawArea(GetRectPoints(drawArea));
                    if (!drawArea.IntersectsWith(rect)) return;
                    drawArea.Intersect(rect);
                    CalculateDrawArea(GetRectPoints(drawArea));
                    break;
                case GraphicsMode.Pdf:
                    pdfGraphics.DrawString(s, font, brush, rect, format);
                    break;
            }
        }

        /// <summary>
        /// Graphics.DrawString
        /// </summary>
        /// <param name="s"></param>
        /// <param name="font"></param>
        /// <param name="brush"></param>
        /// <param name="x"></param>
        /// <param name="y"></param>
        public void DrawString(string s, System.Drawing.Font font, System.Drawing.Brush brush, float x, float y) {
            GraphicsMode mode = graphicsMode;
            switch (mode) {
                case GraphicsMode.Graphics:

                    // The cast truncates toward zero, so x=3.9 starts TextOut at 3 plus Offset.X.
                    if (UsesTextOut(s)) {
                        var hdc = viewGraphics.GetHdc();
                        var hFont = SelectObject(hdc, font.ToHfont());

                        SetBkMode(hdc, 1);
                        TextOut(hdc,
                           (int)x + offset.X,
                           (int)y + offset.Y,
                           s,
                           s.Length);

                        DeleteObject(SelectObject(hdc, hFont));

                        viewGraphics.ReleaseHdc(hdc);
                    } else {
                        viewGraphics.DrawString(s, font, brush, x, y);
                    }
                    break;
                case GraphicsMode.Calc:
                    // No format is passed here, so the measurement uses a default StringFormat
                    // with Near alignment.
                    System.Drawing.RectangleF drawRect = GetTextArea(s, font, null);
                    drawRect.X += x;
                    drawRect.Y += y;
                    CalculateDrawArea(GetRectPoints(drawRect));
                    break;
                case GraphicsMode.Pdf:
                    pdfGraphics.DrawString(s, font, brush, x, y);
                    break;
            }
        }

        /// <summary>
        /// Graphics.DrawString
        /// </summary>
        /// <param name="s"></param>
        /// <param name="font"></param>
        /// <param name="brush"></param>
        /// <param name="x"></param>
        /// <param name="y"></param>
        /// <param name="format"></param>
        public void DrawString(string s, System.Drawing.Font font, System.Drawing.Brush brush, float x, float y, StringFormat format) {
            GraphicsMode mode = graphicsMode;
            switch (mode) {
                case GraphicsMode.Graphics:

                    if (UsesTextOut(s)) {
                        var hdc = viewGraphics.GetHdc();
                        var hFont = SelectObject(hdc, font.ToHfont());

                        SetBkMode(hdc, 1);
                        TextOut(hdc,
                           (int)x + offset.X,
                           (int)y + offset.Y,
                           s,
                           s.Length);

                        DeleteObject(SelectObject(hdc, hFont));

                        viewGraphics.ReleaseHdc(hdc);
                    } else {
                        viewGraphics.DrawString(s, font, brush, x, y, format);
                    }
                    break;
                case GraphicsMode.Calc:
                    // With a format, the measurement follows its flags and alignment, and a
                    // Far-aligned format yields a box to the left of x.
                    System.Drawing.RectangleF drawArea = GetTextArea(s, font, format);
                    drawArea.X += x;
                    drawArea.Y += y;
                    CalculateDrawArea(GetRectPoints(drawArea));
                    break;
                case GraphicsMode.Pdf:
                    pdfGraphics.DrawString(s, font, brush, x, y, format);
                    break;
            }
        }

        /// <summary>
        /// 画像データを指定位置に描画する。ViewGraphics.DrawImage(byte[],Type,Point)を呼び出す。
        /// </summary>
        /// <param name="imageData"></param>
        /// <param name="iType"></param>
        /// <param name="x"></param>
        /// <param name="y"></param>
        public void DrawImage(byte[] imageData, System.Type iType, int x, int y) {
            // Delegates to the Point overload, so in Calc mode this call also decodes the image to
            // learn its size.
            DrawImage(imageData, iType, new Point(x, y));
        }

        /// <summary>
        /// 画像データをImageBinaryに変換させて、指定した矩形に描画する。
        /// </summary>
        /// <param name="imageData"></param>
        /// <param name="iType"></param>
        /// <param name="rectangle"></param>
        public void DrawImage(byte[] imageData, System.Type iType, System.Drawing.Rectangle rectangle) {
            // Preview mode decodes the bytes, draws the image scaled into rectangle and closes the
            // ImageBinary at once. Calc mode needs no decoding, because the rectangle already
            // gives the area. The Pdf branch hands the ImageBinary to the PDF graphics and does
            // not close it here.
            JalvoRia.PDF.ImageBinary imageBinary = null;
            switch (graphicsMode) {
                case GraphicsMode.Graphics:
                    imageBinary = new PDF.ImageBinary(imageData, iType);
                    viewGraphics.DrawImage(imageBinary.ReadImage(), rectangle);
                    imageBinary.CloseImage();
                    break;
                case GraphicsMode.Calc:
                    CalculateDrawArea(GetRectPoints(rectangle));
                    break;
                case GraphicsMode.Pdf:
                    imageBinary = new PDF.ImageBinary(imageData, iType);
                    pdfGraphics.DrawImage(imageBinary, rectangle);
                    break;
            }
        }

        /// <summary>
        /// 画像データをImageBinaryに変換させて、指定した位置に描画する。
        /// </summary>
        /// <param name="imageData"></param>
        /// <param name="iType"></param>
        /// <param name="point"></param>
        public void DrawImage(byte[] imageData, System.Type iType, System.Drawing.Point point) {
            JalvoRia.PDF.ImageBinary imageBinary = null;
            switch (graphicsMode) {
                case GraphicsMode.Graphics:
                    imageBinary = new PDF.ImageBinary(imageData, iType);
                    viewGraphics.DrawImage(imageBinary.ReadImage(), point);
                    imageBinary.CloseImage();
                    break;
                case GraphicsMode.Calc:
                    // Calc mode has only a position, so the image is decoded to read its width and
                    // height. For example, a 20x10 image at point 5,5 measures from 5,5 to 25,15.
                    // The ImageBinary is closed right after.
                    imageBinary = new PDF.ImageBinary(imageData, iType);
                    Image img = imageBinary.ReadImage();
                    CalculateDrawArea(GetRectPoints(point.X, point.Y, point.X + img.Width, point.Y + img.Height));
                    img = null;
                    imageBinary.CloseImage();
                    break;
                case GraphicsMode.Pdf:
                    imageBinary = new PDF.ImageBinary(imageData, iType);
                    pdfGraphics.DrawImage(imageBinary, point);
                    break;
            }
        }

        /// <summary>
        /// 画像を引数で指定した大きさにリサイズしてPNGのバイナリを返す。
        /// </summary>
        /// <param name="imageBinary"></param>
        /// <param name="width"></param>
        /// <param name="height"></param>
        /// <returns></returns>
        public static byte[] ResizeEmfToBmpBinary(byte[] imageBinary, int width, int height) {
            // Decodes the bytes with GDI+, scales the image to width by height with the Bitmap
            // copy constructor, and encodes the result as PNG whatever the source format was.
            MemoryStream ms = new MemoryStream(imageBinary);
            Bitmap srcImage = new Bitmap(ms);
            Bitmap dstImage = new Bitmap(srcImage, width, height);

            MemoryStream converted = new MemoryStream();
            dstImage.Save(converted, System.Drawing.Imaging.ImageFormat.Png);

            // ToArray copies the buffer, so the returned bytes survive the closing of converted.
            byte[] ret = converted.ToArray();

            converted.Close();
            converted.Dispose();

            dstImage.Dispose();
            // srcImage is disposed before its source stream is closed, because a Bitmap read from
            // a stream needs that stream open for as long as the bitmap lives.
            srcImage.Dispose();

            ms.Close();
            ms.Dispose();

            return ret;
        }

        /// <summary>
        /// テキストの大きさを返す。
        /// </summary>
        /// <param name="text"></param>
        /// <param name="font"></param>
        /// <returns></returns>
        public float GetTextSize(string text, Font font) {
            // Only the PDF target measures here. Graphics mode, Calc mode and any other mode value
            // return 0, so callers in those modes get no width from this method.
            switch (graphicsMode) {
                case GraphicsMode.Graphics:
                    break;
                case GraphicsMode.Pdf:
                    return pdfGraphics.GetTextSize(text, font);
            }
            return 0;
        }

        /// <summary>
        /// Graphics.SetClip
        /// </summary>
        /// <param name="path"></param>
        public void SetClip(System.Drawing.Drawing2D.GraphicsPath path) {
            // Calc mode also sets the clip on the preview Graphics, because CalculateDrawArea cuts
            // every measured area to that Graphics' ClipBounds.
            switch (graphicsMode) {
                case GraphicsMode.Graphics:
                    viewGraphics.SetClip(path);
                    break;
                case GraphicsMode.Calc:
                    viewGraphics.SetClip(path);
                    break;
                case GraphicsMode.Pdf:
                    pdfGraphics.SetClip(path);
                    break;
            }
        }

        /// <summary>
        /// Graphics.SetClip
        /// </summary>
        /// <param name="rect"></param>
        public void SetClip(System.Drawing.Rectangle rect) {
            switch (graphicsMode) {
                case GraphicsMode.Graphics:
                    viewGraphics.SetClip(rect);
                    break;
                case GraphicsMode.Calc:
                    viewGraphics.SetClip(rect);
                    break;
                case GraphicsMode.Pdf:
                    pdfGraphics.SetClip(rect);
                    break;
            }
        }

        /// <summary>
        /// Graphics.SetClip
        /// </summary>
        /// <param name="rect"></param>
        public void SetClip(System.Drawing.RectangleF rect) {
            // A RectangleF clip. In Calc mode it narrows the ClipBounds that later measurements
            // are cut to.
            switch (graphicsMode) {
                case GraphicsMode.Graphics:
                    viewGraphics.SetClip(rect);
                    break;
                case GraphicsMode.Calc:
                    viewGraphics.SetClip(rect);
                    break;
                case GraphicsMode.Pdf:
                    pdfGraphics.SetClip(rect);
                    break;
            }
        }

        /// <summary>
        /// Graphics.SetClip
        /// </summary>
        /// <param name="region"></param>
        /// <param name="combineMode"></param>
        public void SetClip(System.Drawing.Region region, CombineMode combineMode) {
            // The region is combined with the current clip according to combineMode. The same
            // combination on the preview Graphics bounds later Calc measurements.
            switch (graphicsMode) {
                case GraphicsMode.Graphics:
                    viewGraphics.SetClip(region, combineMode);
                    break;
                case GraphicsMode.Calc:
                    viewGraphics.SetClip(region, combineMode);
                    break;
                case GraphicsMode.Pdf:
                    pdfGraphics.SetClip(region, combineMode);
                    break;
            }
        }

        /// <summary>
        /// Graphics.SetClip
        /// </summary>
        /// <param name="path"></param>
        /// <param name="combineMode"></param>
        public void SetClip(System.Drawing.Drawing2D.GraphicsPath path, CombineMode combineMode) {
            switch (graphicsMode) {
                case GraphicsMode.Graphics:
                    viewGraphics.SetClip(path, combineMode);
                    break;
                case GraphicsMode.Calc:
                    viewGraphics.SetClip(path, combineMode);
                    break;
                case GraphicsMode.Pdf:
                    pdfGraphics.SetClip(path, combineMode);
                    break;
            }
        }

        /// <summary>
        /// Graphics.SetClip
        /// </summary>
        /// <param name="rect"></param>
        /// <param name="combineMode"></param>
        public void SetClip(System.Drawing.Rectangle rect, CombineMode combineMode) {
            switch (graphicsMode) {
                case GraphicsMode.Graphics:
                    viewGraphics.SetClip(rect, combineMode);
                    break;
                case GraphicsMode.Calc:
                    viewGraphics.SetClip(rect, combineMode);
                    break;
                case GraphicsMode.Pdf:
                    pdfGraphics.SetClip(rect, combineMode);
                    break;
            }
        }

        /// <summary>
        /// Graphics.SetClip
        /// </summary>
        /// <param name="rect"></param>
        /// <param name="combineMode"></param>
        public void SetClip(System.Drawing.RectangleF rect, System.Drawing.Drawing2D.CombineMode combineMode) {
            switch (graphicsMode) {
                case GraphicsMode.Graphics:
                    viewGraphics.SetClip(rect, combineMode);
                    break;
                case GraphicsMode.Calc:
                    viewGraphics.SetClip(rect, combineMode);
                    break;
                case GraphicsMode.Pdf:
                    pdfGraphics.SetClip(rect, combineMode);
                    break;
            }
        }

        /// <summary>
        /// Graphics.ResetClip
        /// </summary>
        /// <param name="region"></param>
        /// <param name="combineMode"></param>
        public void ResetClip(System.Drawing.Region region, CombineMode combineMode) {
            // In preview and Calc modes, the clip is set from region combined by combineMode, so
            // passing a saved region with Replace restores it. The PDF target ignores both
            // arguments and clears its clip.
            switch (graphicsMode) {
                case GraphicsMode.Graphics:
                    viewGraphics.SetClip(region, combineMode);
                    break;
                case GraphicsMode.Calc:
                    viewGraphics.SetClip(region, combineMode);
                    break;
                case GraphicsMode.Pdf:
                    pdfGraphics.ResetClip();
                    break;
            }
        }

        /// <summary>
        /// Graphics.MultiplyTransform
        /// </summary>
        /// <param name="matrix"></param>
        public void MultiplyTransform(System.Drawing.Drawing2D.Matrix matrix) {
            // In Calc mode, transform changes go to the preview Graphics, so ConvertPagePoints
            // maps later shapes with the same matrix that real drawing would use.
            switch (graphicsMode) {
                case GraphicsMode.Graphics:
                    viewGraphics.MultiplyTransform(matrix);
                    break;
                case GraphicsMode.Calc:
                    viewGraphics.MultiplyTransform(matrix);
                    break;
                case GraphicsMode.Pdf:
                    pdfGraphics.MultiplyTransform(matrix);
                    break;
            }
        }

        /// <summary>
        /// Graphics.MultiplyTransform
        /// </summary>
        /// <param name="matrix"></param>
        /// <param name="order"></param>
        public void MultiplyTransform(System.Drawing.Drawing2D.Matrix matrix, MatrixOrder order) {
            // MatrixOrder chooses whether the matrix is applied before (Prepend) or after (Append)
            // the current transform. It is passed unchanged to whichever target the mode selects.
            switch (graphicsMode) {
                case GraphicsMode.Graphics:
                    viewGraphics.MultiplyTransform(matrix, order);
                    break;
                case GraphicsMode.Calc:
                    viewGraphics.MultiplyTransform(matrix, order);
                    break;
                case GraphicsMode.Pdf:
                    pdfGraphics.MultiplyTransform(matrix, order);
                    break;
            }
        }

        /// <summary>
        /// Graphics.RotateTransform
        /// </summary>
        /// <param name="angle"></param>
        public void RotateTransform(float angle) {
            // The angle is in degrees, as in System.Drawing. In Calc mode a rotated shape records
            // the axis-aligned box around its turned corners. For example, a 10x10 square at the
            // origin turned 45 degrees measures about 14.1 wide and 14.1 high.
            switch (graphicsMode) {
                case GraphicsMode.Graphics:
                    viewGraphics.RotateTransform(angle);
                    break;
                case GraphicsMode.Calc:
                    viewGraphics.RotateTransform(angle);
                    break;
                case GraphicsMode.Pdf:
                    pdfGraphics.RotateTransform(angle);
                    break;
            }
        }

        /// <summary>
        /// Graphics.RotateTransform
        /// </summary>
        /// <param name="angle"></param>
        /// <param name="order"></param>
        public void RotateTransform(float angle, MatrixOrder order) {
            switch (graphicsMode) {
                case GraphicsMode.Graphics:
                    viewGraphics.RotateTransform(angle, order);
                    break;
                case GraphicsMode.Calc:
                    viewGraphics.RotateTransform(angle, order);
                    break;
                case GraphicsMode.Pdf:
                    pdfGraphics.RotateTransform(angle, order);
                    break;
            }
        }

        /// <summary>
        /// Scale factors multiply coordinates. From an identity transform, ScaleTransform(2, 2)
        /// makes a 10x10 rectangle at 5,5 measure 10,10,20,20 in Calc mode.
        /// </summary>
        public void ScaleTransform(float sx, float sy) {
            switch (graphicsMode) {
                case GraphicsMode.Graphics:
                    viewGraphics.ScaleTransform(sx, sy);
                    break;
                case GraphicsMode.Calc:
                    viewGraphics.ScaleTransform(sx, sy);
                    break;
                case GraphicsMode.Pdf:
                    pdfGraphics.ScaleTransform(sx, sy);
                    break;
            }
        }

        /// <summary>
        /// Graphics.ScaleTransform
        /// </summary>
        /// <param name="sx"></param>
        /// <param name="sy"></param>
        /// <param name="order"></param>
        public void ScaleTransform(float sx, float sy, System.Drawing.Drawing2D.MatrixOrder order) {
            // With Prepend the scale acts on world coordinates before the existing transform; with
            // Append it scales the result of that transform.
            switch (graphicsMode) {
                case GraphicsMode.Graphics:
                    viewGraphics.ScaleTransform(sx, sy, order);
                    break;
                case GraphicsMode.Calc:
                    viewGraphics.ScaleTransform(sx, sy, order);
                    break;
                case GraphicsMode.Pdf:
                    pdfGraphics.ScaleTransform(sx, sy, order);
                    break;
            }
        }

        /// <summary>
        /// Graphics.TranslateTransform
        /// </summary>
        /// <param name="dx"></param>
        /// <param name="dy"></param>
        public void TranslateTransform(float dx, float dy) {
            // From an identity transform, TranslateTransform(100, 50) sets the Elements offsets to
            // 100 and 50, so a shape at 0,0 is recorded at 100,50.
            switch (graphicsMode) {
                case GraphicsMode.Graphics:
                    viewGraphics.TranslateTransform(dx, dy);
                    break;
                case GraphicsMode.Calc:
                    viewGraphics.TranslateTransform(dx, dy);
                    break;
                case GraphicsMode.Pdf:
                    pdfGraphics.TranslateTransform(dx, dy);
                    break;
            }
        }

        /// <summary>
        /// Graphics.TranslateTransform
        /// </summary>
        /// <param name="dx"></param>
        /// <param name="dy"></param>
        /// <param name="order"></param>
        public void TranslateTransform(float dx, float dy, System.Drawing.Drawing2D.MatrixOrder order) {
            // Append applies the shift after the existing transform, so it moves in page units
            // rather than in scaled or rotated units.
            switch (graphicsMode) {
                case GraphicsMode.Graphics:
                    viewGraphics.TranslateTransform(dx, dy, order);
                    break;
                case GraphicsMode.Calc:
                    viewGraphics.TranslateTransform(dx, dy, order);
                    break;
                case GraphicsMode.Pdf:
                    pdfGraphics.TranslateTransform(dx, dy, order);
                    break;
            }
        }

        /// <summary>
        /// Graphics.MeasureCharacterRanges
        /// UVSを含む文字列用
        /// </summary>
        /// <param name="value"></param>
        /// <param name="font"></param>
        /// <returns></returns>
        public System.Drawing.RectangleF MeasureCharacterRanges(string value, System.Drawing.Font font) {
            // Wraps the string in a UVSString, so the overload below does the reduction and the
            // measuring.
            return MeasureCharacterRanges(new JalvoRia.VBReport8.UVSString(value), font);
        }

        /// <summary>
        /// Graphics.MeasureCharacterRanges
        /// UVSを含む文字列用
        /// </summary>
        /// <param name="value"></param>
        /// <param name="font"></param>
        /// <returns></returns>
        public System.Drawing.RectangleF MeasureCharacterRanges(JalvoRia.VBReport8.UVSString value, System.Drawing.Font font) {
            StringBuilder builder = new StringBuilder();
            // For each code, only the first element of the array that GetCodeWithUVS returns is
            // kept and rebuilt as UTF-16 text, and the measurement runs on that rebuilt string.
            foreach (uint code in value) {
                uint[] codes = UVSString.GetCodeWithUVS(code);
                builder.Append(UVSString.ConvertFromUtf32(codes[0]));
            }
            String str = builder.ToString();
            // The shared range is widened to the rebuilt string's full UTF-16 length, so
            // regions[0] covers the whole string. Surrogate pairs count as two units here; for
            // example, three characters outside the BMP give a Length of 6.
            characterRanges[0].Length = str.Length;
            stringFormat.SetMeasurableCharacterRanges(characterRanges);
            Region[] regions = viewGraphics.MeasureCharacterRanges(
               str,
               font,
               rcLayout,
               stringFormat);
            // Measurement always uses the preview Graphics, whatever the mode, and the bounds are
            // read in its current coordinate space. Every region is then disposed, because each
            // Region holds a GDI+ handle.
            RectangleF ret = regions[0].GetBounds(viewGraphics);

            foreach (Region region in regions) {
                region.Dispose();
            }

            return ret;
        }

        /// <summary>
        /// The integer entry point widens each Point to a PointF and runs the float version, so
        /// both share one clipping and union path.
        /// </summary>
        private void CalculateDrawArea(System.Drawing.Point[] points) {
            if (points == null) { return; }

            System.Drawing.PointF[] drawPoints = new System.Drawing.PointF[points.Length];
            for (int i = 0; i < points.Length; i++) {
                drawPoints[i] = new System.Drawing.PointF(points[i].X, points[i].Y);
            }
            CalculateDrawArea(drawPoints);
        }

        private void CalculateDrawArea(System.Drawing.PointF[] points) {
            if (points == null) { return; }

            // The transform and clip bounds are read fresh on each call, so clip and transform
            // calls made before a draw call shape the area that call records.
            float[] affine = viewGraphics.Transform.Elements;
            System.Drawing.RectangleF clipBounds = viewGraphics.ClipBounds;
            //変換行列に対応したページ上での位置座標を取得
            System.Drawing.PointF[] pagePoints = ConvertPagePoints(points, affine);
            //PagePointsから、ページ上の描画領域を計算する
            System.Drawing.RectangleF drawArea = GetDrawArea(pagePoints);
            // A shape wholly outside the clip adds nothing. Otherwise only its clipped part is
            // united, so shapes running past the clip do not grow the bounds beyond it.
            if (!drawArea.IntersectsWith(clipBounds)) return;
            drawArea.Intersect(clipBounds);
            // The first measured area replaces rcBounds rather than being united. Union with the initial 0,0,0,0
            // rectangle would otherwise always pull the origin into the result. For example, a
            // first shape at 100,100 of size 10x10 gives bounds of 100,100,10,10 rather than
            // 0,0,110,110.
            if (!hasBounds) {
                rcBounds = drawArea;
                hasBounds = true;
            } else {
                rcBounds = System.Drawing.RectangleF.Union(rcBounds, drawArea);
            }
        }

        private System.Drawing.PointF[] GetRectPoints(System.Drawing.Rectangle rect) {
            // Gives the corners from X,Y to Right,Bottom, where Right is X plus Width. For
            // example, 10,20 sized 30x40 gives 10,20 to 40,60.
            return GetRectPoints(rect.X, rect.Y, rect.Right, rect.Bottom);
        }

        private System.Drawing.PointF[] GetRectPoints(System.Drawing.RectangleF rect) {
            return GetRectPoints(rect.X, rect.Y, rect.Right, rect.Bottom);
        }

        /// <summary>
        /// Returns the four corners in the order top-left, top-right, bottom-right, bottom-left.
        /// All four are needed because a rotation can move any of them to the edge of the box.
        /// </summary>
        private System.Drawing.PointF[] GetRectPoints(float sx, float sy, float ex, float ey) {
            System.Drawing.PointF[] points = new System.Drawing.PointF[4];
            points[0] = new System.Drawing.PointF(sx, sy);
            points[1] = new System.Drawing.PointF(ex, sy);
            points[2] = new System.Drawing.PointF(ex, ey);
            points[3] = new System.Drawing.PointF(sx, ey);
            return points;
        }

        /// <summary>
        /// affineの変換を空間内の全てのポイントに適応する
        /// </summary>
        /// <param name="worldPoints"></param>
        /// <param name="affine"></param>
        /// <returns></returns>
        private System.Drawing.PointF[] ConvertPagePoints(System.Drawing.PointF[] worldPoints, float[] affine) {
            // Each point goes through ConvertPagePoint with the Elements array read here from the
            // preview Graphics' current transform.
            System.Drawing.PointF[] ret = new System.Drawing.PointF[worldPoints.Length];
            float[] transform = viewGraphics.Transform.Elements;

            for (int i = 0; i < ret.Length; i++) {
                ret[i] = ConvertPagePoint(worldPoints[i].X, worldPoints[i].Y, transform);
            }
            return ret;
        }

        /// <summary>
        /// affineの変換
        /// </summary>
        /// <param name="wx"></param>
        /// <param name="wy"></param>
        /// <param name="affine"></param>
        /// <returns></returns>
        private System.Drawing.PointF ConvertPagePoint(float wx, float wy, float[] affine) {
            // Elements holds m11, m12, m21, m22, dx and dy, so x' = x*m11 + y*m21 + dx and y' =
            // x*m12 + y*m22 + dy. For example, Elements 2,0,0,2,10,20 map the point 3,4 to 16,28.
            return new System.Drawing.PointF(wx * affine[0] + wy * affine[2] + 1 * affine[4],
               wx * affine[1] + wy * affine[3] + 1 * affine[5]);
        }

        /// <summary>
        /// 範囲を計算する。
        /// </summary>
        /// <param name="pagePoints"></param>
        /// <returns></returns>
        private System.Drawing.RectangleF GetDrawArea(System.Drawing.PointF[] pagePoints) {
            // Starting at the opposite extremes lets the first point set all four bounds. A single
            // point gives a zero-size box at that point, and an empty array gives a box whose size
            // overflows to negative infinity.
            float minX = System.Single.MaxValue,
                  minY = System.Single.MaxValue,
                  maxX = System.Single.MinValue,
                  maxY = System.Single.MinValue;

            foreach (System.Drawing.PointF pos in pagePoints) {
                minX = (minX > pos.X) ? pos.X : minX;
                minY = (minY > pos.Y) ? pos.Y : minY;
                maxX = (maxX < pos.X) ? pos.X : maxX;
                maxY = (maxY < pos.Y) ? pos.Y : maxY;
            }
            // The corners are ordered here, so a negative width from Far alignment or from
            // reversed line ends becomes a box with a positive size.
            return new System.Drawing.RectangleF(minX, minY, maxX - minX, maxY - minY);
        }

        /// <summary>
        /// テキストの領域を計算する。
        /// </summary>
        /// <param name="message"></param>
        /// <param name="font"></param>
        /// <param name="format"></param>
        /// <returns></returns>
        private System.Drawing.RectangleF GetTextArea(string message, System.Drawing.Font font, StringFormat format) {
            // The caller's format is cloned, so this method can dispose its own copy without
            // touching the caller's. With no format, a default StringFormat is used.
            StringFormat fmt = null;
            if (format == null) {
                fmt = new StringFormat();
            } else {
                fmt = (StringFormat)format.Clone();
            }
            // The transform and clip are saved and then reset, so the text is measured in
            // untransformed units at the origin. The caller then adds the position, and
            // CalculateDrawArea applies the transform. Both are restored below before returning.
            System.Drawing.Drawing2D.Matrix mat = viewGraphics.Transform;
            Region clip = viewGraphics.Clip;

            viewGraphics.ResetTransform();
            viewGraphics.ResetClip();

            var uvsstr = new UVSString(message);
            // Strings containing variation selectors are rebuilt from the first element of each
            // GetCodeWithUVS result, as MeasureCharacterRanges does, so both measurements see the
            // same characters.
            if (uvsstr.IsContainedUVS()) {
                StringBuilder builder = new StringBuilder();

                foreach (var code in uvsstr) {
                    uint[] codes = UVSString.GetCodeWithUVS(code);
                    builder.Append(UVSString.ConvertFromUtf32(codes[0]));
                }

                message = builder.ToString();
            }

            // 65536 is the maximum layout width, so lines wrap only past that width or at explicit
            // line breaks; the height grows with the number of lines.
            System.Drawing.SizeF size = viewGraphics.MeasureString(message, font, 65536, fmt);

            System.Drawing.RectangleF drawArea = new System.Drawing.RectangleF(0, 0, size.Width, size.Height);
            // Far alignment gives a negative width, so the box runs left from the anchor the
            // caller adds. For example, a measured width of 50 gives a Width of -50.
            if (fmt.Alignment == System.Drawing.StringAlignment.Far) { drawArea.Width = -drawArea.Width; }

            viewGraphics.Transform = mat;
            viewGraphics.Clip = clip;
            fmt.Dispose();
            fmt = null;

            return drawArea;
        }
    }
}
