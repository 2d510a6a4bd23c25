<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class UcExcel
    Inherits System.Windows.Forms.UserControl

    'UserControl はコンポーネント一覧をクリーンアップするために dispose をオーバーライドします。
    <System.Diagnostics.DebuggerNonUserCode()>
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
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.svDialog = New System.Windows.Forms.SaveFileDialog()
        Me.btnExcel = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'btnExcel
        '
        Me.btnExcel.BackColor = System.Drawing.Color.LightGray
        Me.btnExcel.BackgroundImage = My.Resources.Resources.Excel2019
        Me.btnExcel.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.btnExcel.Location = New System.Drawing.Point(0, 0)
        Me.btnExcel.Margin = New System.Windows.Forms.Padding(0)
        Me.btnExcel.Name = "btnExcel"
        Me.btnExcel.Size = New System.Drawing.Size(29, 27)
        Me.btnExcel.TabIndex = 0
        Me.btnExcel.UseVisualStyleBackColor = False
        '
        'UcExcel
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.btnExcel)
        Me.Name = "UcExcel"
        Me.Size = New System.Drawing.Size(30, 26)
        Me.ResumeLayout(False)

    End Sub
    Private WithEvents btnExcel As System.Windows.Forms.Button
    Friend WithEvents svDialog As System.Windows.Forms.SaveFileDialog
End Class
