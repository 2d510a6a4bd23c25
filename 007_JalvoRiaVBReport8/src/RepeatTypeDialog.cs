using System;
using System.Drawing;
using System.Windows.Forms;

namespace JalvoRia.VBReport8
{
	/// <summary>
	/// Asks how a block of cells dropped on a simple grid is set up: RepeatKind 0 repeats it
	/// horizontally, 1 vertically, 2 sets each cell up on its own, and 3 takes only the top-left
	/// cell. The caller disables the choices the block does not allow.
	/// </summary>
	public class RepeatTypeDialog : Form
	{
		private RadioButton[] radioButtons = new RadioButton[4];

		public RepeatTypeDialog()
		{
			this.Text = "範囲の設定";
			this.FormBorderStyle = FormBorderStyle.FixedDialog;
			this.MaximizeBox = this.MinimizeBox = this.ShowInTaskbar = false;
			this.StartPosition = FormStartPosition.CenterParent;
			this.ClientSize = new Size(260, 180);
			string[] texts = { "水平繰返し", "垂直繰返し", "個別設定", "1セルのみ設定" };
			for (int i = 0; i < radioButtons.Length; i++)
			{
				radioButtons[i] = new RadioButton();
				radioButtons[i].Text = texts[i];
				radioButtons[i].Location = new Point(20, 12 + i * 28);
				radioButtons[i].Size = new Size(220, 24);
				this.Controls.Add(radioButtons[i]);
			}
			DialogButtons.Add(this, 140);
		}

		public bool HorizontalRadioButtonEnabled
		{
			set { radioButtons[0].Enabled = value; }
		}

		public bool VerticalRadioButtonEnabled
		{
			set { radioButtons[1].Enabled = value; }
		}

		public bool EachRadioButtonEnabled
		{
			set { radioButtons[2].Enabled = value; }
		}

		/// <summary>
		/// 0 horizontal repeat, 1 vertical repeat, 2 each cell, 3 one cell.
		/// </summary>
		public int RepeatKind
		{
			get { return Array.FindIndex(radioButtons, r => r.Checked); }
		}

		protected override void OnLoad(EventArgs e)
		{
			// The first choice left enabled is selected; "one cell" is always allowed.
			Array.Find(radioButtons, r => r.Enabled).Checked = true;
			base.OnLoad(e);
		}
	}
}
