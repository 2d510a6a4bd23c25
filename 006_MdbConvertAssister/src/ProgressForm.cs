/*
 * Shows a fixed, centred dialog with a comment, a count text and a progress bar while the caller
 * runs a long loop on the UI thread. The range and value properties pass straight through to the
 * ProgressBar. Setting stringCount, PerformStep and Show each make the change appear at once, and
 * Show, declared new, does so only when called through a ProgressForm reference.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

namespace AssAccDriveCS
{
    /// <summary>
    /// 処理中の進み具合を表示する小さなウィンドウ。呼び出し側のループはメッセージを処理しないので、
    /// 表示の変わる所で描画を済ませる。
    /// </summary>
    public class ProgressForm : Form
    {
        private Label lblComment = new Label();
        private Label lblCount = new Label();
        private ProgressBar progressBar = new ProgressBar();

        public ProgressForm()
        {
            Text = "処理中";
            ClientSize = new Size(320, 96);
            FormBorderStyle = FormBorderStyle.FixedDialog;
            ControlBox = false;
            StartPosition = FormStartPosition.CenterScreen;
            lblComment.SetBounds(12, 8, 296, 20);
            lblCount.SetBounds(12, 30, 296, 20);
            progressBar.SetBounds(12, 56, 296, 24);
            Controls.AddRange(new Control[] { lblComment, lblCount, progressBar });
        }

        public int ProgressMax { get { return progressBar.Maximum; } set { progressBar.Maximum = value; } }
        public int ProgressMin { get { return progressBar.Minimum; } set { progressBar.Minimum = value; } }
        public int ProgressStep { get { return progressBar.Step; } set { progressBar.Step = value; } }
        public int ProgressValue { get { return progressBar.Value; } set { progressBar.Value = value; } }
        public string Comment { get { return lblComment.Text; } set { lblComment.Text = value; } }

        public string stringCount
        {
            get { return lblCount.Text; }
            // Setting the count pumps pending messages, so the label repaints and the window keeps
            // responding during the caller's loop.
            set { lblCount.Text = value; Application.DoEvents(); }
        }

        public bool IsShowing { get { return Visible; } }

        public void PerformStep()
        {
            progressBar.PerformStep();
            // Update repaints the bar at once instead of waiting for a paint message the busy loop
            // would not process.
            progressBar.Update();
        }

        public new void Show()
        {
            base.Show();
            Application.DoEvents();
        }
    }
}
