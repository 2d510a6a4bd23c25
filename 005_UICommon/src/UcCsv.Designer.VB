<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class UcCsv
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
        Me.btnCsv = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'btnCsv
        '
        Me.btnCsv.BackColor = System.Drawing.Color.LightGray
        Me.btnCsv.BackgroundImage = My.Resources.Resources.Csv2019
        Me.btnCsv.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.btnCsv.Location = New System.Drawing.Point(0, 0)
        Me.btnCsv.Margin = New System.Windows.Forms.Padding(0)
        Me.btnCsv.Name = "btnCsv"
        Me.btnCsv.Size = New System.Drawing.Size(29, 27)
        Me.btnCsv.TabIndex = 0
        Me.btnCsv.UseVisualStyleBackColor = False
        '
        'UcCsv
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.btnCsv)
        Me.Name = "UcCsv"
        Me.Size = New System.Drawing.Size(30, 26)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents svDialog As SaveFileDialog
    Private WithEvents btnCsv As Button
End Class
