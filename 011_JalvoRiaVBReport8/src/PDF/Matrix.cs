namespace JalvoRia.PDF.Drawing {
	/// <summary>
	/// The transformation of a PDF Graphics, held as a System.Drawing matrix.
	/// </summary>
	public class Matrix {
		private System.Drawing.Drawing2D.Matrix matrix;

		public Matrix(System.Drawing.Drawing2D.Matrix matrix) {
			this.matrix = matrix.Clone();
		}

		public System.Drawing.Drawing2D.Matrix TransformMatrix {
			get { return matrix.Clone(); }
		}
	}
}
