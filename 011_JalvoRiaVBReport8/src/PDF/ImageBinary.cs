using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;

namespace JalvoRia.PDF {
	/// <summary>
	/// The bytes of a picture (JPEG, PNG, BMP, GIF, TIFF, EMF), read as a System.Drawing image
	/// for the screen or handed to the PDF (the bytes tell the type; the one given is not kept).
	/// </summary>
	public class ImageBinary {
		private byte[] data;
		private Image image;

		public ImageBinary(byte[] data, Type imageType) {
			this.data = data;
		}

		public byte[] Data { get { return data; } }

		/// <summary>
		/// The first bytes tell a JPEG (FF D8).
		/// </summary>
		public bool IsJpeg { get { return data.Length > 2 && data[0] == 0xFF && data[1] == 0xD8; } }

		public bool IsPng { get { return data.Length > 4 && data[0] == 0x89 && data[1] == 'P' && data[2] == 'N' && data[3] == 'G'; } }

		public Image ReadImage() {
			CloseImage();
			image = Image.FromStream(new MemoryStream(data));
			return image;
		}

		public void CloseImage() {
			if (image != null) { image.Dispose(); }
			image = null;
		}

		/// <summary>
		/// The picture in another format (JPEG at the given quality, or PNG), with transparent parts
		/// laid on white when transparency is off.
		/// </summary>
		internal byte[] Convert(bool jpeg, int quality, bool disableTransparent) {
			Image source = ReadImage();
			Bitmap bitmap = new Bitmap(source.Width, source.Height);
			using (System.Drawing.Graphics g = System.Drawing.Graphics.FromImage(bitmap)) {
				if (jpeg || disableTransparent) { g.Clear(Color.White); }
				g.DrawImage(source, 0, 0, source.Width, source.Height);
			}
			CloseImage();
			MemoryStream stream = new MemoryStream();
			if (jpeg) {
				ImageCodecInfo codec = Array.Find(ImageCodecInfo.GetImageEncoders(), c => c.FormatID == ImageFormat.Jpeg.Guid);
				EncoderParameters parameters = new EncoderParameters(1);
				parameters.Param[0] = new EncoderParameter(Encoder.Quality, (long)Math.Max(1, Math.Min(100, quality)));
				bitmap.Save(stream, codec, parameters);
			} else {
				bitmap.Save(stream, ImageFormat.Png);
			}
			bitmap.Dispose();
			return stream.ToArray();
		}
	}
}
