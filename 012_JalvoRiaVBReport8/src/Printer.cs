/*
 * Public facade over a ViewerControl's print settings: each property reads or writes the member of
 * the viewer given to the constructor, with Name mapped to PrinterName. It holds no state of its
 * own, so a value set here and the viewer's value are one and the same. Name is read-only and
 * ForceCollate is write-only.
 */
using System.Drawing.Printing;
using System.ComponentModel;

namespace JalvoRia.VBReport8 {
  /// <summary>
  /// プリントクラス
  /// </summary>
  public class Printer {
    ViewerControl viewerControl;
    /// <summary>
    /// The viewer is stored as given; a null argument only fails when a property is first used.
    /// </summary>
    public Printer(ViewerControl viewer) {
      viewerControl = viewer;
    }
    /// <summary>
    /// 表裏一致用のプロパティ
    /// </summary>
    public Duplex Duplex {
      get {
        return viewerControl.Duplex;
      }
      set {
        viewerControl.Duplex = value;
      }
    }
    /// <summary>
    /// 印刷部数
    /// </summary>
    public short Copies {
      get { return viewerControl.Copies; }
      set { viewerControl.Copies = value; }
    }

    /// <summary>
    /// カラーモードプロパティ
    /// </summary>
    public bool ColorMode {
      get {
        return viewerControl.ColorMode;
      }
      set {
        viewerControl.ColorMode = value;
      }
    }
    /// <summary>
    /// 解像度
    /// </summary>
    public System.Drawing.Printing.PrinterResolution PrinterResolution {
      get {
        return viewerControl.PrinterResolution;
      }
      set {
        viewerControl.PrinterResolution = value;
      }
    }
    /// <summary>
    /// 用紙のソース
    /// </summary>
    public PaperSource PaperSource {
      get {
        return viewerControl.PaperSource;
      }
      set {
        viewerControl.PaperSource = value;
      }
    }
    /// <summary>
    /// プリンタ名
    /// </summary>
    public string Name {
      get {
        return viewerControl.PrinterName;
      }
    }
    /// <summary>
    /// 印刷ページ数
    /// </summary>
    public int JobPages {
      get {
        return viewerControl.JobPages;
      }
      set {
        viewerControl.JobPages = value;
      }
    }
    /// <summary>
    /// 強制ソート
    /// </summary>
    public bool ForceCollate {
      set {
        viewerControl.ForceCollate = value;
      }
    }
    /// <summary>
    /// 印字可能領域チェック
    /// </summary>
    [EditorBrowsable(EditorBrowsableState.Never)]
    public bool IgnoreInvalidArea {
		    // Hidden from IntelliSense by EditorBrowsable(Never) but still callable, forwarding
		    // straight to the viewer.
		    get{return viewerControl.IgnoreInvalidArea;}
		    set{viewerControl.IgnoreInvalidArea = value;}
    }
  }
}
