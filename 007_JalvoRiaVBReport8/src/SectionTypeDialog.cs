using System;
using System.Drawing;
using System.Windows.Forms;

namespace JalvoRia.VBReport8
{
	/// <summary>
	/// Asks which section a section report's sheet gets: report header (InfoKind 3), detail (2)
	/// or report footer (4). SetEnable takes the kind already on the sheet, which cannot be
	/// chosen again; 0 or -1 means the sheet has no section yet.
	/// </summary>
	public class SectionTypeDialog : Form
	{
		private RadioButton headerRadioButton = new RadioButton();
		private RadioButton detailRadioButton = new RadioButton();
		private RadioButton footerRadioButton = new RadioButton();

		public SectionTypeDialog()
		{
			this.Text = "セクションの種類";
			this.FormBorderStyle = FormBorderStyle.FixedDialog;
			this.MaximizeBox = this.MinimizeBox = this.ShowInTaskbar = false;
			this.StartPosition = FormStartPosition.CenterParent;
			this.ClientSize = new Size(240, 150);
			AddRadioButton(headerRadioButton, "レポートヘッダ", 12);
			AddRadioButton(detailRadioButton, "明細", 40);
			AddRadioButton(footerRadioButton, "レポートフッタ", 68);
			DialogButtons.Add(this, 110);
		}

		private void AddRadioButton(RadioButton radioButton, string text, int y)
		{
			radioButton.Text = text;
			radioButton.Location = new Point(20, y);
			radioButton.Size = new Size(200, 24);
			this.Controls.Add(radioButton);
		}

		/// <summary>
		/// Disables the kind already present and selects the first kind left.
		/// </summary>
		public void SetEnable(int kind)
		{
			headerRadioButton.Enabled = kind != 3;
			detailRadioButton.Enabled = kind != 2;
			footerRadioButton.Enabled = kind != 4;
			RadioButton first = headerRadioButton.Enabled ? headerRadioButton : detailRadioButton;
			first.Checked = true;
		}

		/// <summary>
		/// The chosen section as an InfoKind: 3 header, 2 detail, 4 footer.
		/// </summary>
		public int SectionType
		{
			get { return headerRadioButton.Checked ? 3 : footerRadioButton.Checked ? 4 : 2; }
		}
	}

	/// <summary>
	/// The OK and Cancel buttons of the designer's small dialogs.
	/// </summary>
	internal static class DialogButtons
	{
		internal static void Add(Form form, int y)
		{
			Button ok = new Button();
			ok.Text = "OK";
			ok.DialogResult = DialogResult.OK;
			ok.Location = new Point(form.ClientSize.Width - 170, y);
			ok.Size = new Size(75, 26);
			Button cancel = new Button();
			cancel.Text = "キャンセル";
			cancel.DialogResult = DialogResult.Cancel;
			cancel.Location = new Point(form.ClientSize.Width - 88, y);
			cancel.Size = new Size(75, 26);
			form.Controls.Add(ok);
			form.Controls.Add(cancel);
			form.AcceptButton = ok;
			form.CancelButton = cancel;
		}
	}
}
