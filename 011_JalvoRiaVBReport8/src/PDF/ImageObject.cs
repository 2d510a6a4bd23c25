namespace JalvoRia.PDF.Objects {
	/// <summary>
	/// An image of the PDF.
	/// </summary>
	public class ImageObject {
		/// <summary>
		/// How pictures are stored in the PDF: Default keeps a JPEG as it is and stores any other
		/// picture without loss; JPEG stores every picture as JPEG; the others store without loss.
		/// </summary>
		public enum ImageType {
			Default,
			JPEG,
			GIF,
			PNG,
			TIFF,
		}
	}
}
