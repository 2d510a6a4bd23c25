<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmPrintPreview
    Inherits System.Windows.Forms.Form

    'フォームがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Windows フォーム デザイナーで必要です。
    Private components As System.ComponentModel.IContainer

    'メモ: 以下のプロシージャは Windows フォーム デザイナーで必要です。
    'Windows フォーム デザイナーを使用して変更できます。  
    'コード エディターを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        ViewerControl1 = New JalvoRia.VBReport8.ViewerControl()
        SuspendLayout()
        ' 
        ' ViewerControl1
        ' 
        ViewerControl1.Dock = DockStyle.Fill
        ViewerControl1.Enabled = False
        ViewerControl1.Location = New Point(0, 0)
        ViewerControl1.MinimumSize = New Size(64, 64)
        ViewerControl1.Name = "ViewerControl1"
        ViewerControl1.PrintButtonMode = JalvoRia.VBReport8.PrintButtonMode.WhenProgressDialogLoaded
        ViewerControl1.ShowReportFrame = JalvoRia.VBReport8.ReportFrame.Hide
        ViewerControl1.ShowZoomButton = False
        ViewerControl1.Size = New Size(1196, 608)
        ViewerControl1.TabIndex = 0
        ' 
        ' FrmPrintPreview
        ' 
        AutoScaleDimensions = New SizeF(6F, 12F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(1196, 608)
        Controls.Add(ViewerControl1)
        Name = "FrmPrintPreview"
        ShowIcon = False
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterScreen
        Text = "FrmPrintPreview"
        WindowState = FormWindowState.Maximized
        ResumeLayout(False)
    End Sub

    Friend WithEvents ViewerControl1 As JalvoRia.VBReport8.ViewerControl
End Class
