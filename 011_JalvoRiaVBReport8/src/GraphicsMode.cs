namespace JalvoRia.VBReport8 {
	/// <summary>
	/// How ViewGraphics draws: onto a System.Drawing Graphics, only measuring the drawn area, or
	/// onto a PDF page.
	/// </summary>
	public enum GraphicsMode {
		Graphics,
		Calc,
		Pdf,
	}
}
