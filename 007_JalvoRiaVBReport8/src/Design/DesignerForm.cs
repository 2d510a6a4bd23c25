using System;
using System.Drawing;
using System.Windows.Forms;

namespace JalvoRia.VBReport8.Design
{
	/// <summary>
	/// The window CellEditor opens for a CellDesigner's Cells: a CellInfoEditor on the design and
	/// its data set, with undo, redo, OK and cancel. The editor works on a copy of the book, so
	/// cancel leaves the designer's Cells as it was; OK puts the edited book into them.
	/// </summary>
	public class DesignerForm : Form
	{
		private CellInfoEditor cellInfoEditor = new CellInfoEditor();
		private Button undoButton = new Button();
		private Button redoButton = new Button();
		private Cells cells;
		private bool isShow;

		public DesignerForm()
		{
			this.Text = "セル情報エディタ";
			this.ClientSize = new Size(640, 760);
			this.StartPosition = FormStartPosition.CenterScreen;
			Panel panel = new Panel();
			panel.Dock = DockStyle.Bottom;
			panel.Height = 40;
			AddButton(panel, undoButton, "元に戻す", 8, delegate { cellInfoEditor.Undo(); });
			AddButton(panel, redoButton, "やり直し", 96, delegate { cellInfoEditor.Redo(); });
			AddButton(panel, new Button(), "OK", 464, delegate { Finish(DialogResult.OK); });
			AddButton(panel, new Button(), "キャンセル", 552, delegate { Finish(DialogResult.Cancel); });
			cellInfoEditor.Dock = DockStyle.Fill;
			cellInfoEditor.EditModified += delegate { UpdateButtons(); };
			this.Controls.Add(cellInfoEditor);
			this.Controls.Add(panel);
			UpdateButtons();
		}

		private static void AddButton(Panel panel, Button button, string text, int x, EventHandler click)
		{
			button.Text = text;
			button.Location = new Point(x, 7);
			button.Size = new Size(80, 26);
			button.Click += click;
			panel.Controls.Add(button);
		}

		private void UpdateButtons()
		{
			undoButton.Enabled = cellInfoEditor.CanUndo;
			redoButton.Enabled = cellInfoEditor.CanRedo;
		}

		private void Finish(DialogResult result)
		{
			if (result == DialogResult.OK)
				cells = cellInfoEditor.GetCellInfos();
			this.DialogResult = result;
			this.Close();
		}

		/// <summary>
		/// True from the moment the form is shown until it closes. CellEditor waits on it.
		/// </summary>
		public bool IsShow
		{
			get { return isShow; }
		}

		public Cells Cells
		{
			get { return cells; }
			set
			{
				cells = value;
				CellInfo book = value.BookInfo;
				if (book == null)
				{
					// A new design: the editor starts it with a book and a sheet (and the three
					// sections of a section report).
					cellInfoEditor.ReportType = value.ReportType;
					cellInfoEditor.Clear();
					value.BookInfo = cellInfoEditor.GetCellInfos().BookInfo;
				}
				else
					value.BookInfo = (CellInfo)book.Clone();
				cellInfoEditor.SetCellInfos(value);
				cellInfoEditor.SetDataset(value.DataSource);
				value.BookInfo = book;
			}
		}

		protected override void OnLoad(EventArgs e)
		{
			isShow = true;
			base.OnLoad(e);
		}

		protected override void OnFormClosed(FormClosedEventArgs e)
		{
			isShow = false;
			base.OnFormClosed(e);
		}
	}
}
