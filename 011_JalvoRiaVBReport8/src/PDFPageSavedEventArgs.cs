/*
 * Carries a page number and a total page count to PDFPageSaved handlers, along with a Stop flag
 * that a handler can set.
 */
namespace JalvoRia.VBReport8
{
  using System;

  public class PDFPageSavedEventArgs: EventArgs
	{
		private readonly Int32 pageNumber;
    private readonly Int32 totalPage;

    private Boolean stop;

    public PDFPageSavedEventArgs (Int32 pageNumber, Int32 totalPage) {
			this.pageNumber = pageNumber;
      this.totalPage  = totalPage;
		}

    public Int32 PageNumber
    {
      get { return this.pageNumber; }
    }

    public Int32 TotalPage
    {
      get { return this.totalPage; }
    }

    /// <summary>
    /// Stop is the only mutable member; it starts false because the constructor never sets it.
    /// </summary>
    public Boolean Stop
    {
      get { return this.stop; }
      set { this.stop = value; }
    }

	}

  /// <summary>
  /// CellReport.PDFPageSaved: raised after each page of a PDF is drawn.
  /// </summary>
  public delegate void PDFPageSavedEventHandler(object sender, PDFPageSavedEventArgs e);
}
