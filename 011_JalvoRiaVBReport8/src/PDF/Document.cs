using System;
using System.Collections.Generic;
using System.IO;
using System.Text.RegularExpressions;
using JalvoRia.PDF.Objects;
using JalvoRia.VBReport8;
using PdfSharp.Drawing;
using PdfSharp.Fonts;
using PdfSharp.Pdf;

namespace JalvoRia.PDF {
	/// <summary>
	/// A PDF file being made, handing on to PDFsharp: its pages, metadata, fonts, pictures and
	/// encryption.
	/// </summary>
	public class Document : IDisposable {
		private PdfDocument pdf = new PdfDocument();
		private Resources resources = new Resources();
		private List<XGraphics> pages = new List<XGraphics>();

		static Document() {
			if (GlobalFontSettings.FontResolver == null) { GlobalFontSettings.FontResolver = new FontResolver(); }
		}

		public Resources Resources { get { return resources; } }

		public string Title { set { pdf.Info.Title = value ?? ""; } }
		public string Author { set { pdf.Info.Author = value ?? ""; } }
		public string Subject { set { pdf.Info.Subject = value ?? ""; } }
		public string Creator { set { pdf.Info.Creator = value ?? ""; } }
		public string Producer { set { pdf.Info.Elements.SetString("/Producer", value ?? ""); } }

		/// <summary>
		/// Adds a page of the given size in points (1/72 inch) and returns its Graphics, whose
		/// units are points from the top left corner.
		/// </summary>
		public Drawing.Graphics AddPage(double width, double height) {
			PdfPage page = pdf.AddPage();
			page.Width = XUnit.FromPoint(width);
			page.Height = XUnit.FromPoint(height);
			XGraphics xg = XGraphics.FromPdfPage(page);
			pages.Add(xg);
			return new Drawing.Graphics(xg, this);
		}

		/// <summary>
		/// Encrypts the file with the passwords (RC4 40 or 128 bits, or AES 128 bits) and allows
		/// what the permit names. With PDFEncryptionType.None nothing is encrypted.
		/// </summary>
		public void Encrypt(PDFEncryptionType type, string ownerPassword, string userPassword, PDFPermit permit) {
			if (type == PDFEncryptionType.None) { return; }
			var settings = pdf.SecuritySettings;
			settings.OwnerPassword = string.IsNullOrEmpty(ownerPassword) ? Guid.NewGuid().ToString("N") : ownerPassword;
			settings.UserPassword = userPassword ?? "";
			switch (type) {
				case PDFEncryptionType.RC4_40: pdf.SecurityHandler.SetEncryptionToV1(); break;
				case PDFEncryptionType.RC4_128: pdf.SecurityHandler.SetEncryptionToV2With128Bits(); break;
				default: pdf.SecurityHandler.SetEncryptionToV4UsingAES(false); break;
			}
			settings.PermitPrint = (permit & PDFPermit.Print) != 0;
			settings.PermitModifyDocument = (permit & PDFPermit.Modify) != 0;
			settings.PermitExtractContent = (permit & PDFPermit.Copy) != 0;
			settings.PermitAnnotations = (permit & PDFPermit.Annotate) != 0;
			settings.PermitFormsFill = (permit & PDFPermit.FillForms) != 0;
			settings.PermitAssembleDocument = (permit & PDFPermit.Assemble) != 0;
			settings.PermitFullQualityPrint = (permit & PDFPermit.HighQualityPrint) != 0;
		}

		public void Save(Stream stream) {
			foreach (XGraphics xg in pages) { xg.Dispose(); }
			pages.Clear();
			pdf.Save(stream, false);
		}

		public void Dispose() {
			foreach (XGraphics xg in pages) { xg.Dispose(); }
			pages.Clear();
			pdf.Dispose();
		}

		/// <summary>
		/// A PDFsharp font of the System.Drawing font: its size in points where the font gives
		/// points, else in the page's units; fonts named in EmbedFonts embedded whole, others as
		/// subsets.
		/// </summary>
		internal XFont GetFont(System.Drawing.Font font, string text = null) {
			double size = font.Unit == System.Drawing.GraphicsUnit.Pixel || font.Unit == System.Drawing.GraphicsUnit.World ? font.Size : font.SizeInPoints;
			// Mono's Font.Name is the family fontconfig found; the name asked for is OriginalFontName.
			string family = font.OriginalFontName ?? font.Name;
			Func<string, XPdfFontOptions> options = face => new XPdfFontOptions(PdfFontEncoding.Unicode,
				resources.EmbedFonts != null && Array.Exists(resources.EmbedFonts, name => string.Equals(name, face, StringComparison.OrdinalIgnoreCase)) ? PdfFontEmbedding.EmbedCompleteFontFile : PdfFontEmbedding.TryComputeSubset);
			XFont xfont = new XFont(family, size, (XFontStyleEx)(int)font.Style, options(family));
			// Text with characters the (Latin) face lacks, such as Japanese, is set in IPA Gothic,
			// embedded whole only when EmbedFonts names that face itself.
			if (text != null && Array.Exists(GlyphHelper.GlyphIndicesFromString(text, xfont), pair => pair.GlyphIndex == 0 && pair.CodePoint >= ' ')) {
				string fallback = FontResolver.FixedPitch(family) ? "MS Gothic" : "MS PGothic";
				xfont = new XFont(fallback, size, (XFontStyleEx)(int)font.Style, options(fallback));
			}
			return xfont;
		}

		/// <summary>
		/// The picture as PDFsharp reads it: a JPEG kept as it is unless another type is asked
		/// for, any other picture turned to PNG, or to JPEG when JPEG is asked for.
		/// </summary>
		internal XImage GetImage(ImageBinary image) {
			bool jpeg = resources.ImageType == ImageObject.ImageType.JPEG;
			byte[] data = image.Data;
			if (image.IsJpeg ? !(jpeg || resources.ImageType == ImageObject.ImageType.Default) : (jpeg || !image.IsPng || resources.DisableTransparent)) {
				data = image.Convert(jpeg, resources.Quality, resources.DisableTransparent);
			}
			try {
				return XImage.FromStream(new MemoryStream(data));
			} catch (InvalidOperationException) when (data == image.Data) {
				// PDFsharp reads no 16-bit PNG: the picture is drawn again as an 8-bit one.
				return XImage.FromStream(new MemoryStream(image.Convert(jpeg, resources.Quality, resources.DisableTransparent)));
			}
		}
	}

	/// <summary>
	/// The settings for what goes into the PDF: pictures, fonts and patterns.
	/// </summary>
	public class Resources {
		public ImageObject.ImageType ImageType = ImageObject.ImageType.Default;
		public bool DisableTransparent;
		/// <summary>JPEG quality, 0 to 100.</summary>
		public int Quality = 75;
		/// <summary>Fineness of hatch patterns, which are drawn as pictures: 0 to 100.</summary>
		public int PatternQuality = 75;
		public string[] EmbedFonts;
		/// <summary>Backslashes are written as yen signs, as a Japanese font shows them.</summary>
		public bool ReplaceYenSign;
	}

	/// <summary>
	/// PDFsharp's font resolver: Japanese font names map to Debian's IPA Gothic (fonts-ipafont-gothic),
	/// fixed-pitch names (ＭＳ ゴシック, ＭＳ 明朝) to IPAGothic and the others to the proportional
	/// IPAPGothic, bold and italic simulated; Latin names (Arial, Times New Roman, Courier New, ...)
	/// to their metric-compatible Liberation Sans, Serif or Mono (fonts-liberation2).
	/// </summary>
	internal class FontResolver : IFontResolver {
		private static readonly string[] folders = { "/usr/share/fonts/opentype/ipafont-gothic/", "/usr/share/fonts/truetype/ipafont-gothic/", "/usr/share/fonts/truetype/", "/usr/share/fonts/truetype/liberation2/", "/usr/share/fonts/truetype/liberation/" };

		internal static bool FixedPitch(string name) {
			return name == "MS ゴシック" || name == "MS 明朝" || name == "MS Gothic" || name == "MS Mincho" || Regex.IsMatch(name, "^(Courier|Consolas|Lucida Console)|Mono$");
		}

		public FontResolverInfo ResolveTypeface(string familyName, bool isBold, bool isItalic) {
			string name = familyName.Replace("ＭＳ", "MS").Replace("　", " ").Replace("Ｐ", "P");
			if (!Regex.IsMatch(name, "[^ -~]|Gothic|Mincho|Meiryo|^IPA|^Yu |^HG")) {
				string face = FixedPitch(name) ? "LiberationMono-" : Regex.IsMatch(name, "Times|Georgia|Cambria|Century|Garamond|Palatino|(?<!Sans )Serif") ? "LiberationSerif-" : "LiberationSans-";
				return new FontResolverInfo(face + (isBold ? "Bold" : "") + (isItalic ? "Italic" : "") + (isBold || isItalic ? "" : "Regular"));
			}
			return new FontResolverInfo(FixedPitch(name) ? "ipag" : "ipagp", isBold, isItalic);
		}

		public byte[] GetFont(string faceName) {
			foreach (string folder in folders) {
				if (File.Exists(folder + faceName + ".ttf")) { return File.ReadAllBytes(folder + faceName + ".ttf"); }
			}
			string gothic = "/usr/share/fonts/truetype/fonts-japanese-gothic.ttf";
			if (File.Exists(gothic)) { return File.ReadAllBytes(gothic); }
			throw new FileNotFoundException("IPA Gothic (Debian fonts-ipafont-gothic) is not installed.", faceName + ".ttf");
		}
	}
}
