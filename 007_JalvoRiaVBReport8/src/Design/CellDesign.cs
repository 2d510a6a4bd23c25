/*
 * Lets the Cells collection, a DataSet and an Excel file type be set on a component at design
 * time, and returns the loaded CellInfo of a workbook at run time. Setting DataSource passes the
 * DataSet to the Cells and stores a name taken from it. The Cells property opens CellEditor in the
 * property grid. CellEditor shows a DesignerForm and waits until the form closes. On OK it marks
 * the Cells modified and notifies the designer, and the next read of Cells clears that flag.
 */
using System;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using System.Drawing;


namespace JalvoRia.VBReport8.Design 
{
	[ToolboxBitmap(typeof(CellDesigner), "Design.bmp")]
	public class CellDesigner : System.ComponentModel.Component
	{
		private Cells cells = new Cells();
		private System.Data.DataSet dataSet;
		private ReportType reportType;

		public CellDesigner() { InitializeComponent() ; }
		public CellDesigner(System.ComponentModel.IContainer container) {
            container.Add(this);
            InitializeComponent();
        }


		[System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Content)]
		[System.ComponentModel.Editor(typeof(JalvoRia.VBReport8.Design.CellEditor), typeof(System.Drawing.Design.UITypeEditor))]
		[System.ComponentModel.Description("セル情報エディタ起動します。")]
		[System.ComponentModel.Browsable(true)]
		[System.ComponentModel.Category("セル")]
		public Cells Cells 
		{
			// Reading the property resets the Modify flag that CellEditor sets after an OK edit,
			// so the flag lasts only until the next read.
			get { 
				if(cells.Modify){
					cells.Modify = false ;
				}
				return cells ;
			}
		}

		[System.ComponentModel.Category("データ")]
		[System.ComponentModel.Description("データセットを設定、取得します。")]
		[System.ComponentModel.AttributeProvider(typeof(System.ComponentModel.IListSource))]
		[System.ComponentModel.DefaultValue(null)]
		public object DataSource 
		{
			get { return dataSet ; }
			set  {
				// Any value that is not a DataSet throws InvalidCastException here, while null is
				// stored and leaves DataSetName unchanged.
				dataSet = (System.Data.DataSet)value ;
				cells.DataSource = (System.Data.DataSet)value ;
				if( value != null){   
					// The name is the DataSet's ToString text cut before the first "[" and
					// trimmed, so a text of "Orders [1]" gives "Orders".
					string name = cells.DataSource.ToString() ;
					int idx = name.IndexOf("[") ;
					if( idx >= 0) {
						name = name.Substring(0, idx) ;
					}
					cells.DataSetName = name.Trim() ;
				} 
			}
		}

		[System.ComponentModel.Description("Excel ファイル種別を設定します。")]
		[System.ComponentModel.Browsable(true)]
		[System.ComponentModel.Category("全般")]
		public ExcelFileType ExcelFileType
		{
			get { return cells.FileType;}
			set { cells.FileType = value ;
			}
		}

		public CellInfo GetCellInfo() 
		{
			if(cells != null) {
				return cells.BookInfo ;
			}
			return null ;
		}

		public CellInfo GetCellInfo(string fileName) 
		{
			if(cells != null) {
				// The DataSet is given to the Cells before loading and again to the loaded book's
				// CellValue afterwards, and the stream overload keeps the same order.
				cells.DataSource = dataSet ;
				cells.LoadFile(fileName) ;
				cells.BookInfo.CellValue.DataSource = dataSet ;
				return cells.BookInfo ;
			}
			return null ;
		}

		public CellInfo GetCellInfo(System.IO.Stream stream) 
		{
			if(cells != null) {
				cells.DataSource = dataSet ;
				cells.LoadStream(stream) ;
				cells.BookInfo.CellValue.DataSource = dataSet ;
				return cells.BookInfo ;
			}
			return null ;
		}
		#region Component Designer generated code


		/// <summary> 
		/// 必要なデザイナ変数です。
		/// </summary>
		private System.ComponentModel.IContainer components = null;
		protected override void Dispose( bool disposing ) {
            
			if( disposing ) {
                
				if (components != null) {
					components.Dispose();
				}

			}
			base.Dispose( disposing );
		}
		/// <summary> 
		/// デザイナ サポートに必要なメソッドです。
		/// このメソッドの内容をコード エディタで変更しないでください。
		/// </summary>
		private void InitializeComponent() {
			this.components = new System.ComponentModel.Container();
		}
		#endregion
	}

	class Win32WindowWrapper : IWin32Window
	{
		[DllImport("user32.dll")]
		private static extern IntPtr GetActiveWindow();

		public IntPtr Handle
		{
			// The owner is whatever window is active when Show is called, usually the designer.
			// user32 is missing under Mono: there the active form, else the first open one, stands for the active window.
			get { try { return GetActiveWindow(); } catch (EntryPointNotFoundException) { Form form = Form.ActiveForm ?? (Application.OpenForms.Count > 0 ? Application.OpenForms[0] : null); return form == null ? IntPtr.Zero : form.Handle; } }
		}
	}
	#region Editor


	class CellEditor : System.Drawing.Design.UITypeEditor
	{
		DesignerForm designerForm = new DesignerForm();
		public CellEditor()
		{
		}
		public override System.Drawing.Design.UITypeEditorEditStyle GetEditStyle(System.ComponentModel.ITypeDescriptorContext context) {
			return System.Drawing.Design.UITypeEditorEditStyle.Modal; 
		}
		public override Object EditValue(System.ComponentModel.ITypeDescriptorContext context, IServiceProvider provider, Object value)
		{
			// Editing again while the form is still open only brings it to the front and returns
			// the value unchanged.
			if(designerForm.IsShow){
				designerForm.Activate();
				return value ;
			}
			designerForm = new DesignerForm();
			designerForm.Cells = (Cells)value ;
			// Showing the form modelessly and pumping messages with DoEvents makes this call wait
			// like a modal dialog while the designer keeps processing its messages.
			designerForm.Show(new Win32WindowWrapper() );
			while(designerForm.IsShow){
				Application.DoEvents();
			}
			// Only an OK result hands back the form's Cells, sets Modify and raises
			// OnComponentChanged, and any other result returns the value that was passed in.
			if(designerForm.DialogResult == DialogResult.OK){
                
				value = designerForm.Cells;
				(value as Cells).Modify = true;
				context.OnComponentChanged();
			}
			return value;
		}
	}

	#endregion

}
