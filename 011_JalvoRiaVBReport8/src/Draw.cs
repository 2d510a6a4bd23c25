using System.Drawing;

namespace JalvoRia.VBReport8 {
	/// <summary>
	/// The page renderer: draws one page of a report's ViewData through ViewGraphics.
	/// </summary>
	public class Draw {
		public void DrawGradation2(Rectangle rc, Point[] pt, uint kind, int per1, int per2, Color c1, Color c2) {
		}
	}
}
