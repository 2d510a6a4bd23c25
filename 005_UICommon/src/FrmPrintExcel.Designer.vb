<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmPrintExcel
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
        Label1 = New Label()
        SuspendLayout()
        ' 
        ' ViewerControl1
        ' 
        ViewerControl1.Dock = DockStyle.Fill
        ViewerControl1.Location = New Point(0, 0)
        ViewerControl1.MinimumSize = New Size(64, 64)
        ViewerControl1.Name = "ViewerControl1"
        ViewerControl1.ShowNextButton = False
        ViewerControl1.ShowPrevButton = False
        ViewerControl1.ShowPrintButton = False
        ViewerControl1.ShowZoomButton = False
        ViewerControl1.Size = New Size(152, 64)
        ViewerControl1.TabIndex = 0
        ViewerControl1.Visible = False
        ' 
        ' Label1
        ' 
        Label1.AutoSize = True
        Label1.Font = New Font("MS UI Gothic", 14.25F, FontStyle.Bold, GraphicsUnit.Point, CByte(128))
        Label1.Location = New Point(-4, 0)
        Label1.Name = "Label1"
        Label1.Size = New Size(151, 19)
        Label1.TabIndex = 1
        Label1.Text = "Excel保存中・・・"
        ' 
        ' FrmPrintExcel
        ' 
        AutoScaleDimensions = New SizeF(6F, 12F)
        AutoScaleMode = AutoScaleMode.Font
        BackColor = Color.FromArgb(CByte(192), CByte(255), CByte(192))
        ClientSize = New Size(152, 22)
        ControlBox = False
        Controls.Add(Label1)
        Controls.Add(ViewerControl1)
        Name = "FrmPrintExcel"
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterScreen
        ResumeLayout(False)
        PerformLayout()
    End Sub

    Friend WithEvents ViewerControl1 As JalvoRia.VBReport8.ViewerControl
    Friend WithEvents Label1 As Label
End Class
