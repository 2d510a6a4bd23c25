/*
 * Shows a progress window with a page counter, optional message lines and a cancel button. Callers
 * report progress through SetPage and read State to learn whether the run was cancelled. Setting
 * State to true closes the window without asking. Any other close while cancel is false asks for
 * confirmation, and answering no keeps the window open.
 */
namespace JalvoRia.VBReport8
{
	using System;
	using System.Collections.Generic;
	using System.ComponentModel;
	using System.Drawing;
	using System.Windows.Forms;

	internal class ProgressDialog : System.Windows.Forms.Form
	{
		private System.ComponentModel.IContainer components;	// 必要なデザイナ変数です。

		private System.Windows.Forms.ProgressBar progressBar;
		private System.Windows.Forms.Label labelPageNumber;
		private System.Windows.Forms.Button buttonCancel;
		private System.Windows.Forms.Panel progresspanel;

		/// <summary>
		/// Becomes true once stopping is agreed, and while true FormClosing skips its confirmation
		/// prompt.
		/// </summary>
		private bool cancel;
		private string title;

		private List<Label> messageLabels;

		public ProgressDialog()
		{
			// Windows フォーム デザイナ サポートに必要です。
			InitializeComponent();

			title = Properties.Resources.ResourceManager.GetString("ProgressTitle");
		}

		internal bool State
		{
			get { return cancel; }
			set
			{
				// Set before Close so the closing handler sees it and does not prompt.
				cancel = value;
				if (cancel)
				{
					Close();
				}
			}
		}

		internal void SetPage(int max, int now)
		{
			// Maximum is set first, and the value is clamped to it, because ProgressBar rejects a
			// Value above Maximum; for example max 10 and now 12 show 10/10.
			progressBar.Maximum = max;
			progressBar.Value = now > max ? max : now;
			if (now > max) now = max;

			labelPageNumber.Text = String.Format("{0}/{1}", now, max);
		}

		internal void ShowDescription(string[] messages)
		{
			if (messages == null)
			{
				return;
			}

			// Labels are added only on the first call with a non-null array, and later calls do
			// nothing.
			if (messageLabels != null)
			{
				return;
			}

			int count = messages.Length;
			if (count > 0)
			{
				this.messageLabels = new List<Label>();
			}

			int y = 0;
			int labelHeight = 15;
			for (int i = 0; i < count; i++)
			{
				if (!String.IsNullOrEmpty(messages[i]))
				{
					Label label = new Label();
					label.Location = new Point(4, 16 + y);
					label.Size = new Size(288, labelHeight);
					// Each non-empty message takes 16 pixels, so three messages give y = 48, and
					// the form grows and the panel moves down by 48.
					y += labelHeight + 1;
					label.TextAlign = ContentAlignment.MiddleCenter;
					label.Text = messages[i];
					this.messageLabels.Add(label);
					this.Controls.Add(label);
				}
			}
			this.Height += y;
			this.progresspanel.Top += y;
		}

		private void ProgressDialog_Load(object sender, EventArgs e)
		{
			if (this.Owner != null)
			{
				// Centres the dialog over its owner.
				this.Location = new Point(this.Owner.Location.X + ((this.Owner.Width - this.Width) / 2),
										  this.Owner.Location.Y + ((this.Owner.Height - this.Height) / 2));
			}
			else if ((Screen.AllScreens != null) && (Screen.AllScreens[0] != null))
			{
				// Without an owner, centres on the first screen unless that screen reports a zero
				// size.
				if (Screen.AllScreens[0].Bounds.Height != 0)
				{
					if (Screen.AllScreens[0].Bounds.Width != 0)
					{
						Screen screen = Screen.AllScreens[0];
						this.Location = new Point((screen.Bounds.Width - this.Width) / 2, (screen.Bounds.Height - this.Height) / 2);
					}
				}
			}

			// Processes pending window messages so the dialog can paint before work continues.
			Application.DoEvents();
		}

		private void buttonCancel_Click(object sender, EventArgs e)
		{
			string message = Properties.Resources.ResourceManager.GetString("MessageTitle");
			if (MessageBox.Show(this, message, title, MessageBoxButtons.YesNo) == DialogResult.Yes)
			{
				cancel = true;
				Close();
			}
		}

		private void ProgressDialog_FormClosing(object sender, FormClosingEventArgs e)
		{
			if (!cancel)
			{
				string message = Properties.Resources.ResourceManager.GetString("MessageTitle");
				if (MessageBox.Show(this, message, title, MessageBoxButtons.YesNo) == DialogResult.Yes)
				{
					cancel = true;
				}
				else
				{
					e.Cancel = true;
				}
			}
		}

		protected override void Dispose(bool disposing)
		{
			if (disposing && (components != null))
			{
				components.Dispose();
			}
			base.Dispose(disposing);
		}

		#region Windows フォーム デザイナで生成されたコード 
		/// <summary>
		/// デザイナ サポートに必要なメソッドです。このメソッドの内容を
		/// コード エディタで変更しないでください。
		/// </summary>
		private void InitializeComponent()
		{
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(ProgressDialog));
			this.progressBar = new System.Windows.Forms.ProgressBar();
			this.labelPageNumber = new System.Windows.Forms.Label();
			this.buttonCancel = new System.Windows.Forms.Button();
			this.progresspanel = new System.Windows.Forms.Panel();
			this.progresspanel.SuspendLayout();
			this.SuspendLayout();
			// 
			// progressBar
			// 
			resources.ApplyResources(this.progressBar, "progressBar");
			this.progressBar.Name = "progressBar";
			// 
			// labelPageNumber
			// 
			resources.ApplyResources(this.labelPageNumber, "labelPageNumber");
			this.labelPageNumber.Name = "labelPageNumber";
			// 
			// buttonCancel
			// 
			resources.ApplyResources(this.buttonCancel, "buttonCancel");
			this.buttonCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
			this.buttonCancel.Name = "buttonCancel";
			this.buttonCancel.UseVisualStyleBackColor = true;
			this.buttonCancel.Click += new System.EventHandler(this.buttonCancel_Click);
			// 
			// progresspanel
			// 
			resources.ApplyResources(this.progresspanel, "progresspanel");
			this.progresspanel.Controls.Add(this.buttonCancel);
			this.progresspanel.Controls.Add(this.progressBar);
			this.progresspanel.Controls.Add(this.labelPageNumber);
			this.progresspanel.Name = "progresspanel";
			// 
			// ProgressDialog
			// 
			resources.ApplyResources(this, "$this");
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.CancelButton = this.buttonCancel;
			this.Controls.Add(this.progresspanel);
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.Name = "ProgressDialog";
			this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.ProgressDialog_FormClosing);
			this.Load += new System.EventHandler(this.ProgressDialog_Load);
			this.progresspanel.ResumeLayout(false);
			this.ResumeLayout(false);

		}
		#endregion
	}
}
