using System.Windows.Forms;

namespace JalvoRia.VBReport8
{
	/// <summary>
	/// The label that follows the cursor over the tree while something is dragged onto the
	/// editor. It is drawn as a transparent window over the tree (the editor gives it a transparent back
	/// colour), so the nodes under it stay visible.
	/// </summary>
	public class TransparentLabel : Label
	{
		protected override CreateParams CreateParams
		{
			get
			{
				CreateParams cp = base.CreateParams;
				cp.ExStyle |= 0x20; // WS_EX_TRANSPARENT
				return cp;
			}
		}
	}
}
