using System.Windows.Forms;

namespace JalvoRia.VBReport8
{
	/// <summary>
	/// The label that follows the cursor over the tree while something is dragged onto the
	/// editor. Its background is not painted, so the nodes under it stay visible.
	/// </summary>
	public class TransparentLabel : Label
	{
		public TransparentLabel()
		{
			this.SetStyle(ControlStyles.SupportsTransparentBackColor, true);
			this.AutoSize = true;
		}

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
