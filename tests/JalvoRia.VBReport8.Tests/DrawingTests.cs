/*
 * Writes pictures and shapes into new .xls books with XlsCore, saves them, and reads them back on
 * a fresh XlsCore through GetShapeInfo and GetImageData. One test also opens the saved compound
 * file with OpenMcdf and walks the drawing-group records of the Workbook stream to check the
 * picture store. Another test draws two-colour gradations into a bitmap and samples pixel colours.
 * Each test instance works in its own temporary folder, which Dispose removes.
 */
using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;
using JalvoRia.VBReport8;
using JalvoRia.VBReport8.Xls;
using JalvoRia.Xls;
using OpenMcdf;
using Xunit;

namespace JalvoRia.VBReport8.Tests
{
    /// <summary>
    /// Pictures and shapes (the Office-drawing layer) through XlsCore.
    /// </summary>
    public class DrawingTests : IDisposable
    {
        /// <summary>
        /// Passed to every XlsCore created here.
        /// </summary>
        private const int ComponentKey = 800912677;
        private readonly string dir = Path.Combine(Path.GetTempPath(), "drawing-" + Guid.NewGuid().ToString("N"));

        public DrawingTests()
        {
            Directory.CreateDirectory(dir);
        }

        public void Dispose()
        {
            Directory.Delete(dir, true);
        }

        private static DrawValue Value(uint fill, uint line)
        {
            // Only the fill and line colours vary; the other fields are the same for every picture
            // and shape in these tests.
            return new DrawValue { fillColor = fill, lineColor = line, lineWeight = 9525, arrowStyleS = 0xFFFF, arrowStyleE = 0xFFFF, arrowSizeS = 0xFFFF, arrowSizeE = 0xFFFF, fontName = "IPAGothic", fontPoint = 1100, textAlign = 0xFFFF };
        }

        private string Picture(string name, ImageFormat format)
        {
            string file = Path.Combine(dir, name);
            // A 40 × 30 bitmap filled with one colour and saved in the given format.
            using (Bitmap bitmap = new Bitmap(40, 30))
            using (Graphics g = Graphics.FromImage(bitmap))
            {
                g.Clear(Color.Orange);
                bitmap.Save(file, format);
            }
            return file;
        }

        /// <summary>An enhanced metafile: header, one rectangle, end of file.</summary>
        private string Metafile()
        {
            string file = Path.Combine(dir, "picture.emf");
            int[] header = { 1, 88, 0, 0, 40, 30, 0, 0, 1058, 794, 0x464D4520, 0x10000, 132, 3, 1, 0, 0, 0, 1024, 768, 270, 203 };
            int[] records = { 43, 24, 2, 2, 38, 28, 14, 20, 0, 16, 20 };
            // Each int is written as four little-endian bytes, the header values first and then
            // the records.
            using (BinaryWriter w = new BinaryWriter(File.Create(file)))
            {
                foreach (int i in header.Concat(records))
                    w.Write(i);
            }
            return file;
        }

        /// <summary>
        /// New position and text objects are made before each call, so no field from the previous
        /// shape carries over. The tests pass isFirst as true for a sheet's first shape and false
        /// for the shapes after it.
        /// </summary>
        private static SHAPEDATA NextShape(XlsCore core, bool isFirst, ref SHAPEPOSITION position, ref TEXTBOXINFO text)
        {
            int type = 0;
            SHAPEDATA shape = new SHAPEDATA();
            position = new SHAPEPOSITION();
            text = new TEXTBOXINFO();
            core.GetShapeInfo(ref type, ref shape, ref position, ref text, isFirst);
            return shape;
        }

        [Fact]
        public void PicturesAreSavedAndReadBack()
        {
            string[] files = { Picture("p.png", ImageFormat.Png), Picture("p.jpg", ImageFormat.Jpeg), Picture("p.bmp", ImageFormat.Bmp), Metafile() };
            string book = Path.Combine(dir, "pictures.xls");
            XlsCore core = new XlsCore(ComponentKey);
            // One sheet; the test treats a result of 0 from CreateBook as success.
            Assert.Equal(0, core.CreateBook(book, 1, (xlsVersion)0));
            for (int i = 0; i < files.Length; i++)
            {
                // Picture i covers B(2+6i):D(6+6i), so the four pictures start on rows 2, 8, 14
                // and 20.
                core.Cell("B" + (2 + i * 6) + ":D" + (6 + i * 6)).AddImage(files[i], -1, -1, -1, -1, -1, -1, Value(0, 0), 0, -1);
                Assert.Equal(ErrorNo.NoError, core.ErrorNo);
            }
            core.CloseBook(true);

            XlsCore read = new XlsCore(ComponentKey);
            Assert.Equal(0, read.ReadBook(book));
            SHAPEPOSITION position = null;
            TEXTBOXINFO text = null;
            for (int i = 0; i < files.Length; i++)
            {
                Assert.Equal(i + 1, NextShape(read, i == 0, ref position, ref text).blipNo);
                // sy is the zero-based top row, so the pictures read 1, 7, 13 and 19.
                Assert.Equal(1 + i * 6, position.sy);
                byte[] bytes = File.ReadAllBytes(files[i]);
                // A BMP file is kept as a DIB, without its 14-byte file header.
                Assert.Equal(i == 2 ? bytes.Skip(14) : bytes, read.GetImageData(i + 1));
            }
            read.CloseBook(false);

            // The BLIP store counts its four pictures, each labelled with its own type (PNG, JPEG, DIB, EMF).
            byte[] group;
            // Reopens the saved file as a compound file to read its Workbook stream.
            using (RootStorage root = RootStorage.OpenRead(book))
            using (CfbStream stream = root.OpenStream("Workbook"))
            {
                MemoryStream all = new MemoryStream();
                stream.CopyTo(all);
                group = DrawingGroup(all.ToArray());
            }
            // The BLIP store is expected 40 bytes into the joined drawing-group data. Its record
            // type sits at byte 2, and its instance, the picture count, is the upper 12 bits of
            // its first ushort.
            int store = 8 + 8 + 24;
            Assert.Equal(0xF001, BitConverter.ToUInt16(group, store + 2));
            Assert.Equal(4, BitConverter.ToUInt16(group, store) >> 4);
            int bse = store + 8;
            // Each entry has an 8-byte header whose bytes 4-7 give the body's length. The byte
            // right after the header is compared with the expected type, then the walk steps over
            // both header and body.
            foreach (byte type in new byte[] { 6, 5, 7, 2 })
            {
                Assert.Equal(type, group[bse + 8]);
                bse += 8 + BitConverter.ToInt32(group, bse + 4);
            }
        }

        /// <summary>Whether the gradation red to blue of the type is redder than blue near one edge, the centre and the other edge of its way.</summary>
        private static bool[] Reds(int type)
        {
            // Draws a 100 × 100 gradation from red at 0 to blue at 100. The type's 0xE0 bits
            // choose the sampled line: if they equal 0x20 the pixels are taken down column 50,
            // otherwise along row 50, in both cases at 3, 48 and 96.
            using (Bitmap bitmap = new Bitmap(100, 100))
            using (Graphics g = Graphics.FromImage(bitmap))
            {
                Gradation gradation = new Gradation();
                gradation.Add(0, Color.Red);
                gradation.Add(100, Color.Blue);
                gradation.SetType(type);
                gradation.Draw(new Draw(new ViewGraphics(g, GraphicsMode.Graphics)), new Rectangle(0, 0, 100, 100), null);
                return new[] { 3, 48, 96 }.Select(p => (type & 0xE0) == 0x20 ? bitmap.GetPixel(50, p) : bitmap.GetPixel(p, 50)).Select(c => c.R > c.B).ToArray();
            }
        }

        [Fact]
        public void HorizontalGradationFromOrToTheCentreRunsAsTheVerticalOne()
        {
            // 0x200000 is expected redder than blue at both ends and bluer in the middle, and
            // 0x300000 the reverse; the 0x60 results must match the 0x20 ones.
            Assert.Equal(new[] { true, false, true }, Reds(0x60 | 0x200000));
            Assert.Equal(new[] { false, true, false }, Reds(0x60 | 0x300000));
            Assert.Equal(Reds(0x60 | 0x200000), Reds(0x20 | 0x200000));
            Assert.Equal(Reds(0x60 | 0x300000), Reds(0x20 | 0x300000));
        }

        /// <summary>MSODRAWINGGROUP and its CONTINUE records joined.</summary>
        private static byte[] DrawingGroup(byte[] workbook)
        {
            // Walks records laid out as a 2-byte id, a 2-byte length and a body. The bodies of
            // 0xEB records, and of 0x3C records once joining has begun, are joined; the first
            // other record after that ends the walk. The result is empty if no 0xEB record is
            // found.
            MemoryStream group = new MemoryStream();
            for (int pos = 0; pos < workbook.Length; )
            {
                int id = BitConverter.ToUInt16(workbook, pos), length = BitConverter.ToUInt16(workbook, pos + 2);
                // A 0x3C record is taken only after the group has started; an earlier one is
                // skipped.
                if (id == 0xEB || (id == 0x3C && group.Length > 0))
                    group.Write(workbook, pos + 4, length);
                else if (group.Length > 0)
                    break;
                pos += 4 + length;
            }
            return group.ToArray();
        }

        [Fact]
        public void ShapesKeepTheirDrawValueOnTwoSheets()
        {
            string book = Path.Combine(dir, "shapes.xls");
            XlsCore core = new XlsCore(ComponentKey);
            Assert.Equal(0, core.CreateBook(book, 2, (xlsVersion)0));
            // Sheet 0 gets a shape of type 1 and a text box of type 202; sheet 1 gets a line of
            // type 20 with weight 38100 and dash 1.
            core.Cell("B2:D6").AddShape(1, -1, -1, -1, -1, -1, -1, Value(0x0000FF, 0x00FF00), 0, -1);
            core.Cell("B8:E12").AddTextBox(202, "テキスト box", -1, -1, -1, -1, -1, -1, Value(0xCCFFCC, 0), 0, -1);
            core.SheetNo = 1;
            DrawValue line = Value(0, 0xFF0000);
            line.lineWeight = 38100;
            line.lineDash = 1;
            core.Cell("C3:F9").AddLine(20, -1, -1, -1, -1, -1, -1, line, 0, -1);
            Assert.Equal(ErrorNo.NoError, core.ErrorNo);
            core.CloseBook(true);

            XlsCore read = new XlsCore(ComponentKey);
            Assert.Equal(0, read.ReadBook(book));
            SHAPEPOSITION position = null;
            TEXTBOXINFO text = null;
            SHAPEDATA shape = NextShape(read, true, ref position, ref text);
            // figureNo >> 4 gives back the type number passed when the shape was added.
            Assert.Equal(new[] { 1, 0x0000FF, 0x00FF00 }, new[] { shape.figureNo >> 4, (int)shape.fillColor, (int)shape.lineColor });
            shape = NextShape(read, false, ref position, ref text);
            Assert.Equal(new[] { 202, 0xCCFFCC }, new[] { shape.figureNo >> 4, (int)shape.fillColor });
            Assert.Equal("テキスト box", text.textData.s);
            read.SheetNo = 1;
            shape = NextShape(read, true, ref position, ref text);
            // sx and sy are zero-based, so the line's top-left cell C3 reads as 2, 2.
            Assert.Equal(new[] { 20, 0xFF0000, 38100, 1, 2, 2 }, new[] { shape.figureNo >> 4, (int)shape.lineColor, shape.lineWidth, shape.lineDash, (int)position.sx, (int)position.sy });
            read.CloseBook(false);
        }
    }
}
