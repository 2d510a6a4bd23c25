/*
 * Hosts a preview area inside a UserControl that owns a docked vertical and a docked horizontal
 * scroll bar, which it shows, hides and sizes from a content size the caller passes to
 * SetScrollInfo. Callers read ScrollPosition as the current offset into the content and ViewBounds
 * as the area left after visible bars are taken off. Scroll bar events and the mouse wheel only
 * move bar values and call Invalidate, so drawing the content happens in a later paint. The
 * vScroll and hScroll flags record bar visibility as last decided by SetScrollInfo and gate the
 * wheel handler.
 */
using System;
using System.ComponentModel;
using System.Windows.Forms;
using System.Drawing;

namespace JalvoRia.VBReport8 {
  ///<summary>プレビュー画面とスクロールバーを持つコンテイナクラス</summary>
  internal class  PreviewControl : System.Windows.Forms.UserControl {
    private bool vScroll, hScroll;
    private const int scrollMargin = 18;
    private System.Windows.Forms.VScrollBar vScrollBar;
    private System.Windows.Forms.HScrollBar hScrollBar;
    private System.ComponentModel.IContainer components;

    public PreviewControl() {
      this.InitializeComponent();

      // Together these styles make all painting happen in the paint message into an off-screen
      // buffer, which keeps the repaint after each scroll step from flickering.
      this.SetStyle(ControlStyles.UserPaint, true);
      this.SetStyle(ControlStyles.AllPaintingInWmPaint, true);
      this.SetStyle(ControlStyles.DoubleBuffer, true);
    }

    /// <summary>
    /// Starts from Bounds, which is in the parent's coordinates, and trims the room taken by bars
    /// that SetScrollInfo left shown; e.g. Bounds 486×332 with both 17-pixel bars shown gives
    /// 469×315.
    /// </summary>
    public Rectangle ViewBounds {
      get {
        Rectangle ret = this.Bounds;

        if (vScroll == true) {
          ret.Width = ret.Width - vScrollBar.Size.Width;
        }
        if (hScroll == true) {
          ret.Height = ret.Height - hScrollBar.Size.Height;
        }

        return ret;
      }
    }

    /// <summary>
    /// Decides visibility in two passes: first each axis against the full control size, then each
    /// against the size minus the other bar, since showing one bar shrinks the room for the other.
    /// Example: control 486×332, content 480×400; the first pass shows only the vertical bar, then
    /// 486−17=469 is less than 480, so the horizontal bar is shown too.
    /// </summary>
    public void SetScrollInfo(int width, int height) {
      Size size = new System.Drawing.Size(width, height);

      // Old positions are kept to decide further down whether the view was scrolled to the end.
      int vCurrent = this.vScrollBar.Value;
      int hCurrent = this.hScrollBar.Value;
      if (this.Width >= size.Width) {
        // A hidden bar is reset to 0 so that axis starts at the origin when the bar shows again.
        hScrollBar.Value = 0;
        hScrollBar.Hide();
        hScroll = false;
      } else {
        hScrollBar.Show();
        hScroll = true;
      }
      if (this.Height >= size.Height) {
        vScrollBar.Value = 0;
        vScrollBar.Hide();
        vScroll = false;
      } else {
        vScrollBar.Show();
        vScroll = true;
      }
      if (hScroll == true) {
        if (this.Height - this.hScrollBar.Size.Height >= size.Height) {
          vScrollBar.Value = 0;
          vScrollBar.Hide();
          vScroll = false;
        } else {
          vScrollBar.Show();
          vScroll = true;
        }
      }
      if (vScroll == true) {
        if (this.Width - this.vScrollBar.Size.Width >= size.Width) {
          hScrollBar.Value = 0;
          hScrollBar.Hide();
          hScroll = false;
         } else {
          hScrollBar.Show();
          hScroll = true;
        }
      }
      // Last reachable positions under the old range, taken before Maximum and LargeChange change;
      // a WinForms bar's largest user-reachable Value is Maximum − LargeChange + 1.
      int vOldEnd = vScrollBar.Maximum - vScrollBar.LargeChange + 1;
      int hOldEnd = hScrollBar.Maximum - hScrollBar.LargeChange + 1;
      this.vScrollBar.Maximum = size.Height;
      this.hScrollBar.Maximum = size.Width;
      // LargeChange becomes the visible extent on that axis, clamped at zero, so the thumb
      // reflects the visible share of the content.
      if (hScrollBar.Visible == true) {
        vScrollBar.LargeChange =
            this.Height - this.hScrollBar.Height < 0 ? 0 : this.Height - this.hScrollBar.Height;
     } else {
        vScrollBar.LargeChange = this.Height < 0 ? 0 : this.Height;
      }
      if (vScrollBar.Visible == true) {
       hScrollBar.LargeChange = this.Width - this.vScrollBar.Width < 0 ? 0 : this.Width - this.vScrollBar.Width;
      } else {
        hScrollBar.LargeChange = this.Width < 0 ? 0 : this.Width;
      }
      // A view at or past the old end is pinned to the new end, so it stays at the bottom after a
      // resize; e.g. old Maximum 1000, LargeChange 300, Value 701 is at the end, and with new
      // Maximum 1200 and LargeChange 300 Value becomes 901. A view at 0 is left alone.
      if (vCurrent != 0) {
        if (vOldEnd <= vCurrent) {
          if (vScrollBar.LargeChange != 0) {
            vScrollBar.Value = vScrollBar.Maximum - vScrollBar.LargeChange + 1;
          }
        }
      }
      if (hCurrent != 0) {
        if (hOldEnd <= hCurrent) {
          if (hScrollBar.LargeChange != 0) {
            hScrollBar.Value = hScrollBar.Maximum - hScrollBar.LargeChange + 1;
          }
        }
      }
      // Arrow steps are a quarter of the visible extent, e.g. 300 gives 75; skipped when
      // LargeChange is 0.
      if (vScrollBar.LargeChange != 0) {
        vScrollBar.SmallChange = vScrollBar.LargeChange / 4;
      }
      if (hScrollBar.LargeChange != 0) {
       hScrollBar.SmallChange = hScrollBar.LargeChange / 4;
      }
    }

    internal Point ScrollPosition {
      get {
        return new Point(this.hScrollBar.Value, this.vScrollBar.Value);
      }
    }

    /// <summary>
    /// Width comes from the vertical bar and height from the horizontal bar, each plus one pixel,
    /// whether or not the bars are visible.
    /// </summary>
    public Size GetScrollBarSize {
      get {
        return new Size(this.vScrollBar.Size.Width + 1, this.hScrollBar.Size.Height + 1 );
      }
    }

    /// <summary>
    /// Repaints only for steps that move the view: page steps always, arrow steps and thumb drags
    /// only when NewValue differs from the current Value; EndScroll, First, Last and ThumbPosition
    /// notifications return without repainting.
    /// </summary>
    private void vScrollBar_Scroll(object sender, System.Windows.Forms.ScrollEventArgs e) {
      switch (e.Type) {
        case ScrollEventType.EndScroll:
        case ScrollEventType.First:
        case ScrollEventType.Last:
        case ScrollEventType.ThumbPosition:
          return;
        case ScrollEventType.LargeDecrement:
        case ScrollEventType.LargeIncrement:
          Invalidate();
          return;
        case ScrollEventType.SmallDecrement:
        case ScrollEventType.SmallIncrement:
        case ScrollEventType.ThumbTrack:
          if (e.NewValue != vScrollBar.Value) {
            Invalidate();
          }
          return;
      }
    }

    /// <summary>
    /// Same filtering as vScrollBar_Scroll, applied to the horizontal bar.
    /// </summary>
    private void hScrollBar_Scroll(object sender, System.Windows.Forms.ScrollEventArgs e) {
      switch (e.Type) {
        case ScrollEventType.EndScroll:
        case ScrollEventType.First:
        case ScrollEventType.Last:
        case ScrollEventType.ThumbPosition:
          return;
        case ScrollEventType.LargeDecrement:
        case ScrollEventType.LargeIncrement:
          Invalidate();
          return;
        case ScrollEventType.SmallDecrement:
        case ScrollEventType.SmallIncrement:
        case ScrollEventType.ThumbTrack:
          if (e.NewValue != hScrollBar.Value) {
            Invalidate();
          }
          return;
      }
    }

    /// <summary>
    /// Picks the bar under the pointer if it is shown, otherwise the vertical bar when shown,
    /// otherwise the horizontal one, then moves it by one SmallChange per wheel message whatever
    /// the size of Delta.
    /// </summary>
    private void PreviewControl_MouseWheel(object sender, System.Windows.Forms.MouseEventArgs e) {
      if (vScroll == false && hScroll == false) {
        return;
      }
      Rectangle vrectangle = new Rectangle(vScrollBar.Location.X, vScrollBar.Location.Y,
        vScrollBar.Size.Width, vScrollBar.Size.Height);
      Rectangle hrectangle = new Rectangle(hScrollBar.Location.X, hScrollBar.Location.Y,
          hScrollBar.Size.Width, hScrollBar.Size.Height);
      ScrollBar bar;
      int visibleExtent;

      if (vrectangle.Contains(e.X, e.Y) == true && vScroll == true) {
        bar = vScrollBar;
        visibleExtent = Height - hScrollBar.Height;
      } else if (hrectangle.Contains(e.X, e.Y) == true && hScroll == true) {
        bar = hScrollBar;
        visibleExtent = Width - vScrollBar.Width;
      } else if (vScroll == true) {
        bar = vScrollBar;
        visibleExtent = Height - hScrollBar.Height;
      } else {
        bar = hScrollBar;
        visibleExtent = Width - vScrollBar.Width;
      }
      if (e.Delta < 0) {
        // Scrolling down is clamped at Maximum − visibleExtent + 1, the same end SetScrollInfo
        // uses when LargeChange equals the visible extent.
        if (bar.Value + bar.SmallChange > bar.Maximum - visibleExtent +1) {
          bar.Value = bar.Maximum - visibleExtent + 1;
        } else {
          bar.Value += bar.SmallChange;
        }
      } else {
        // Scrolling up is clamped at 0 so Value never goes below the bar's minimum of 0.
        if (bar.Value < bar.SmallChange) {
          bar.Value = 0;
        } else {
          bar.Value -= bar.SmallChange;
        }
      }
      Invalidate();
    }

    // Control からのオーバーライド
    protected override void Dispose( bool disposing ) {
      if( disposing ) {
        if (components != null) {
          components.Dispose();
        }
      }
      base.Dispose( disposing );
    }

    private void InitializeComponent() {
      this.vScrollBar = new System.Windows.Forms.VScrollBar();
      this.hScrollBar = new System.Windows.Forms.HScrollBar();
      this.SuspendLayout();
      // 
      // vScrollBar
      // 
      this.vScrollBar.Dock = System.Windows.Forms.DockStyle.Right;
      this.vScrollBar.Location = new System.Drawing.Point(469, 0);
      this.vScrollBar.Name = "vScrollBar";
      this.vScrollBar.Size = new System.Drawing.Size(17, 332);
      this.vScrollBar.TabIndex = 0;
      this.vScrollBar.Scroll += new System.Windows.Forms.ScrollEventHandler(this.vScrollBar_Scroll);
      // 
      // hScrollBar
      // 
      this.hScrollBar.Dock = System.Windows.Forms.DockStyle.Bottom;
      this.hScrollBar.Location = new System.Drawing.Point(0, 315);
      this.hScrollBar.Name = "hScrollBar";
      this.hScrollBar.Size = new System.Drawing.Size(469, 17);
      this.hScrollBar.TabIndex = 1;
      this.hScrollBar.Scroll += new System.Windows.Forms.ScrollEventHandler(this.hScrollBar_Scroll);
      // 
      // PreviewControl
      // 
      this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
      this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
      this.BackColor = System.Drawing.Color.DarkGray;
      this.Controls.Add(this.hScrollBar);
      this.Controls.Add(this.vScrollBar);
      this.Name = "PreviewControl";
      this.Size = new System.Drawing.Size(486, 332);
      this.MouseWheel += new System.Windows.Forms.MouseEventHandler(this.PreviewControl_MouseWheel);
      this.ResumeLayout(false);
    }
  }
}
