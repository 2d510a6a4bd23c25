<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class UcCalendar
    Inherits System.Windows.Forms.UserControl

    'UserControl は Dispose をオーバーライドしてコンポーネントの一覧をクリーンアップします。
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

    'Windows フォーム デザイナで必要です。
    Private components As System.ComponentModel.IContainer

    'メモ: 以下のプロシージャは Windows フォーム デザイナで必要です。
    'Windows フォーム デザイナを使用して変更できます。  
    'コード エディタを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.btnDay_0_0 = New System.Windows.Forms.Button()
        Me.btnDay_0_1 = New System.Windows.Forms.Button()
        Me.btnDay_0_2 = New System.Windows.Forms.Button()
        Me.btnDay_0_3 = New System.Windows.Forms.Button()
        Me.btnDay_0_6 = New System.Windows.Forms.Button()
        Me.btnDay_0_5 = New System.Windows.Forms.Button()
        Me.btnDay_0_4 = New System.Windows.Forms.Button()
        Me.btnDay_1_6 = New System.Windows.Forms.Button()
        Me.btnDay_1_5 = New System.Windows.Forms.Button()
        Me.btnDay_1_4 = New System.Windows.Forms.Button()
        Me.btnDay_1_3 = New System.Windows.Forms.Button()
        Me.btnDay_1_2 = New System.Windows.Forms.Button()
        Me.btnDay_1_1 = New System.Windows.Forms.Button()
        Me.btnDay_1_0 = New System.Windows.Forms.Button()
        Me.btnDay_2_6 = New System.Windows.Forms.Button()
        Me.btnDay_2_5 = New System.Windows.Forms.Button()
        Me.btnDay_2_4 = New System.Windows.Forms.Button()
        Me.btnDay_2_3 = New System.Windows.Forms.Button()
        Me.btnDay_2_2 = New System.Windows.Forms.Button()
        Me.btnDay_2_1 = New System.Windows.Forms.Button()
        Me.btnDay_2_0 = New System.Windows.Forms.Button()
        Me.btnDay_3_6 = New System.Windows.Forms.Button()
        Me.btnDay_3_5 = New System.Windows.Forms.Button()
        Me.btnDay_3_4 = New System.Windows.Forms.Button()
        Me.btnDay_3_3 = New System.Windows.Forms.Button()
        Me.btnDay_3_2 = New System.Windows.Forms.Button()
        Me.btnDay_3_1 = New System.Windows.Forms.Button()
        Me.btnDay_3_0 = New System.Windows.Forms.Button()
        Me.btnDay_4_6 = New System.Windows.Forms.Button()
        Me.btnDay_4_5 = New System.Windows.Forms.Button()
        Me.btnDay_4_4 = New System.Windows.Forms.Button()
        Me.btnDay_4_3 = New System.Windows.Forms.Button()
        Me.btnDay_4_2 = New System.Windows.Forms.Button()
        Me.btnDay_4_1 = New System.Windows.Forms.Button()
        Me.btnDay_4_0 = New System.Windows.Forms.Button()
        Me.btnDay_5_6 = New System.Windows.Forms.Button()
        Me.btnDay_5_5 = New System.Windows.Forms.Button()
        Me.btnDay_5_4 = New System.Windows.Forms.Button()
        Me.btnDay_5_3 = New System.Windows.Forms.Button()
        Me.btnDay_5_2 = New System.Windows.Forms.Button()
        Me.btnDay_5_1 = New System.Windows.Forms.Button()
        Me.btnDay_5_0 = New System.Windows.Forms.Button()
        Me.pnlDays = New System.Windows.Forms.Panel()
        Me.lblYM = New System.Windows.Forms.Label()
        Me.lblWeekDay_0 = New System.Windows.Forms.Label()
        Me.lblWeekDay_1 = New System.Windows.Forms.Label()
        Me.lblWeekDay_3 = New System.Windows.Forms.Label()
        Me.lblWeekDay_2 = New System.Windows.Forms.Label()
        Me.lblWeekDay_5 = New System.Windows.Forms.Label()
        Me.lblWeekDay_4 = New System.Windows.Forms.Label()
        Me.lblWeekDay_6 = New System.Windows.Forms.Label()
        Me.btnPrevMonth = New System.Windows.Forms.Button()
        Me.btnNextMonth = New System.Windows.Forms.Button()
        Me.pnlWeekDay = New System.Windows.Forms.Panel()
        Me.pnlHeader = New System.Windows.Forms.Panel()
        Me.pnlDays.SuspendLayout()
        Me.pnlWeekDay.SuspendLayout()
        Me.pnlHeader.SuspendLayout()
        Me.SuspendLayout()
        '
        'btnDay_0_0
        '
        Me.btnDay_0_0.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.btnDay_0_0.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.btnDay_0_0.Location = New System.Drawing.Point(0, 0)
        Me.btnDay_0_0.Name = "btnDay_0_0"
        Me.btnDay_0_0.Size = New System.Drawing.Size(30, 25)
        Me.btnDay_0_0.TabIndex = 0
        Me.btnDay_0_0.UseVisualStyleBackColor = True
        '
        'btnDay_0_1
        '
        Me.btnDay_0_1.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.btnDay_0_1.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.btnDay_0_1.Location = New System.Drawing.Point(29, 0)
        Me.btnDay_0_1.Name = "btnDay_0_1"
        Me.btnDay_0_1.Size = New System.Drawing.Size(30, 25)
        Me.btnDay_0_1.TabIndex = 1
        Me.btnDay_0_1.UseVisualStyleBackColor = True
        '
        'btnDay_0_2
        '
        Me.btnDay_0_2.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.btnDay_0_2.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.btnDay_0_2.Location = New System.Drawing.Point(58, 0)
        Me.btnDay_0_2.Name = "btnDay_0_2"
        Me.btnDay_0_2.Size = New System.Drawing.Size(30, 25)
        Me.btnDay_0_2.TabIndex = 2
        Me.btnDay_0_2.UseVisualStyleBackColor = True
        '
        'btnDay_0_3
        '
        Me.btnDay_0_3.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.btnDay_0_3.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.btnDay_0_3.Location = New System.Drawing.Point(87, 0)
        Me.btnDay_0_3.Name = "btnDay_0_3"
        Me.btnDay_0_3.Size = New System.Drawing.Size(30, 25)
        Me.btnDay_0_3.TabIndex = 3
        Me.btnDay_0_3.UseVisualStyleBackColor = True
        '
        'btnDay_0_6
        '
        Me.btnDay_0_6.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.btnDay_0_6.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.btnDay_0_6.Location = New System.Drawing.Point(174, 0)
        Me.btnDay_0_6.Name = "btnDay_0_6"
        Me.btnDay_0_6.Size = New System.Drawing.Size(30, 25)
        Me.btnDay_0_6.TabIndex = 6
        Me.btnDay_0_6.UseVisualStyleBackColor = True
        '
        'btnDay_0_5
        '
        Me.btnDay_0_5.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.btnDay_0_5.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.btnDay_0_5.Location = New System.Drawing.Point(145, 0)
        Me.btnDay_0_5.Name = "btnDay_0_5"
        Me.btnDay_0_5.Size = New System.Drawing.Size(30, 25)
        Me.btnDay_0_5.TabIndex = 5
        Me.btnDay_0_5.UseVisualStyleBackColor = True
        '
        'btnDay_0_4
        '
        Me.btnDay_0_4.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.btnDay_0_4.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.btnDay_0_4.Location = New System.Drawing.Point(116, 0)
        Me.btnDay_0_4.Name = "btnDay_0_4"
        Me.btnDay_0_4.Size = New System.Drawing.Size(30, 25)
        Me.btnDay_0_4.TabIndex = 4
        Me.btnDay_0_4.UseVisualStyleBackColor = True
        '
        'btnDay_1_6
        '
        Me.btnDay_1_6.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.btnDay_1_6.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.btnDay_1_6.Location = New System.Drawing.Point(174, 24)
        Me.btnDay_1_6.Name = "btnDay_1_6"
        Me.btnDay_1_6.Size = New System.Drawing.Size(30, 25)
        Me.btnDay_1_6.TabIndex = 13
        Me.btnDay_1_6.UseVisualStyleBackColor = True
        '
        'btnDay_1_5
        '
        Me.btnDay_1_5.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.btnDay_1_5.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.btnDay_1_5.Location = New System.Drawing.Point(145, 24)
        Me.btnDay_1_5.Name = "btnDay_1_5"
        Me.btnDay_1_5.Size = New System.Drawing.Size(30, 25)
        Me.btnDay_1_5.TabIndex = 12
        Me.btnDay_1_5.UseVisualStyleBackColor = True
        '
        'btnDay_1_4
        '
        Me.btnDay_1_4.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.btnDay_1_4.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.btnDay_1_4.Location = New System.Drawing.Point(116, 24)
        Me.btnDay_1_4.Name = "btnDay_1_4"
        Me.btnDay_1_4.Size = New System.Drawing.Size(30, 25)
        Me.btnDay_1_4.TabIndex = 11
        Me.btnDay_1_4.UseVisualStyleBackColor = True
        '
        'btnDay_1_3
        '
        Me.btnDay_1_3.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.btnDay_1_3.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.btnDay_1_3.Location = New System.Drawing.Point(87, 24)
        Me.btnDay_1_3.Name = "btnDay_1_3"
        Me.btnDay_1_3.Size = New System.Drawing.Size(30, 25)
        Me.btnDay_1_3.TabIndex = 10
        Me.btnDay_1_3.UseVisualStyleBackColor = True
        '
        'btnDay_1_2
        '
        Me.btnDay_1_2.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.btnDay_1_2.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.btnDay_1_2.Location = New System.Drawing.Point(58, 24)
        Me.btnDay_1_2.Name = "btnDay_1_2"
        Me.btnDay_1_2.Size = New System.Drawing.Size(30, 25)
        Me.btnDay_1_2.TabIndex = 9
        Me.btnDay_1_2.UseVisualStyleBackColor = True
        '
        'btnDay_1_1
        '
        Me.btnDay_1_1.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.btnDay_1_1.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.btnDay_1_1.Location = New System.Drawing.Point(29, 24)
        Me.btnDay_1_1.Name = "btnDay_1_1"
        Me.btnDay_1_1.Size = New System.Drawing.Size(30, 25)
        Me.btnDay_1_1.TabIndex = 8
        Me.btnDay_1_1.UseVisualStyleBackColor = True
        '
        'btnDay_1_0
        '
        Me.btnDay_1_0.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.btnDay_1_0.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.btnDay_1_0.Location = New System.Drawing.Point(0, 24)
        Me.btnDay_1_0.Name = "btnDay_1_0"
        Me.btnDay_1_0.Size = New System.Drawing.Size(30, 25)
        Me.btnDay_1_0.TabIndex = 7
        Me.btnDay_1_0.UseVisualStyleBackColor = True
        '
        'btnDay_2_6
        '
        Me.btnDay_2_6.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.btnDay_2_6.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.btnDay_2_6.Location = New System.Drawing.Point(174, 48)
        Me.btnDay_2_6.Name = "btnDay_2_6"
        Me.btnDay_2_6.Size = New System.Drawing.Size(30, 25)
        Me.btnDay_2_6.TabIndex = 20
        Me.btnDay_2_6.UseVisualStyleBackColor = True
        '
        'btnDay_2_5
        '
        Me.btnDay_2_5.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.btnDay_2_5.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.btnDay_2_5.Location = New System.Drawing.Point(145, 48)
        Me.btnDay_2_5.Name = "btnDay_2_5"
        Me.btnDay_2_5.Size = New System.Drawing.Size(30, 25)
        Me.btnDay_2_5.TabIndex = 19
        Me.btnDay_2_5.UseVisualStyleBackColor = True
        '
        'btnDay_2_4
        '
        Me.btnDay_2_4.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.btnDay_2_4.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.btnDay_2_4.Location = New System.Drawing.Point(116, 48)
        Me.btnDay_2_4.Name = "btnDay_2_4"
        Me.btnDay_2_4.Size = New System.Drawing.Size(30, 25)
        Me.btnDay_2_4.TabIndex = 18
        Me.btnDay_2_4.UseVisualStyleBackColor = True
        '
        'btnDay_2_3
        '
        Me.btnDay_2_3.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.btnDay_2_3.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.btnDay_2_3.Location = New System.Drawing.Point(87, 48)
        Me.btnDay_2_3.Name = "btnDay_2_3"
        Me.btnDay_2_3.Size = New System.Drawing.Size(30, 25)
        Me.btnDay_2_3.TabIndex = 17
        Me.btnDay_2_3.UseVisualStyleBackColor = True
        '
        'btnDay_2_2
        '
        Me.btnDay_2_2.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.btnDay_2_2.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.btnDay_2_2.Location = New System.Drawing.Point(58, 48)
        Me.btnDay_2_2.Name = "btnDay_2_2"
        Me.btnDay_2_2.Size = New System.Drawing.Size(30, 25)
        Me.btnDay_2_2.TabIndex = 16
        Me.btnDay_2_2.UseVisualStyleBackColor = True
        '
        'btnDay_2_1
        '
        Me.btnDay_2_1.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.btnDay_2_1.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.btnDay_2_1.Location = New System.Drawing.Point(29, 48)
        Me.btnDay_2_1.Name = "btnDay_2_1"
        Me.btnDay_2_1.Size = New System.Drawing.Size(30, 25)
        Me.btnDay_2_1.TabIndex = 15
        Me.btnDay_2_1.UseVisualStyleBackColor = True
        '
        'btnDay_2_0
        '
        Me.btnDay_2_0.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.btnDay_2_0.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.btnDay_2_0.Location = New System.Drawing.Point(0, 48)
        Me.btnDay_2_0.Name = "btnDay_2_0"
        Me.btnDay_2_0.Size = New System.Drawing.Size(30, 25)
        Me.btnDay_2_0.TabIndex = 14
        Me.btnDay_2_0.UseVisualStyleBackColor = True
        '
        'btnDay_3_6
        '
        Me.btnDay_3_6.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.btnDay_3_6.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.btnDay_3_6.Location = New System.Drawing.Point(174, 72)
        Me.btnDay_3_6.Name = "btnDay_3_6"
        Me.btnDay_3_6.Size = New System.Drawing.Size(30, 25)
        Me.btnDay_3_6.TabIndex = 27
        Me.btnDay_3_6.UseVisualStyleBackColor = True
        '
        'btnDay_3_5
        '
        Me.btnDay_3_5.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.btnDay_3_5.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.btnDay_3_5.Location = New System.Drawing.Point(145, 72)
        Me.btnDay_3_5.Name = "btnDay_3_5"
        Me.btnDay_3_5.Size = New System.Drawing.Size(30, 25)
        Me.btnDay_3_5.TabIndex = 26
        Me.btnDay_3_5.UseVisualStyleBackColor = True
        '
        'btnDay_3_4
        '
        Me.btnDay_3_4.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.btnDay_3_4.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.btnDay_3_4.Location = New System.Drawing.Point(116, 72)
        Me.btnDay_3_4.Name = "btnDay_3_4"
        Me.btnDay_3_4.Size = New System.Drawing.Size(30, 25)
        Me.btnDay_3_4.TabIndex = 25
        Me.btnDay_3_4.UseVisualStyleBackColor = True
        '
        'btnDay_3_3
        '
        Me.btnDay_3_3.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.btnDay_3_3.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.btnDay_3_3.Location = New System.Drawing.Point(87, 72)
        Me.btnDay_3_3.Name = "btnDay_3_3"
        Me.btnDay_3_3.Size = New System.Drawing.Size(30, 25)
        Me.btnDay_3_3.TabIndex = 24
        Me.btnDay_3_3.UseVisualStyleBackColor = True
        '
        'btnDay_3_2
        '
        Me.btnDay_3_2.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.btnDay_3_2.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.btnDay_3_2.Location = New System.Drawing.Point(58, 72)
        Me.btnDay_3_2.Name = "btnDay_3_2"
        Me.btnDay_3_2.Size = New System.Drawing.Size(30, 25)
        Me.btnDay_3_2.TabIndex = 23
        Me.btnDay_3_2.UseVisualStyleBackColor = True
        '
        'btnDay_3_1
        '
        Me.btnDay_3_1.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.btnDay_3_1.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.btnDay_3_1.Location = New System.Drawing.Point(29, 72)
        Me.btnDay_3_1.Name = "btnDay_3_1"
        Me.btnDay_3_1.Size = New System.Drawing.Size(30, 25)
        Me.btnDay_3_1.TabIndex = 22
        Me.btnDay_3_1.UseVisualStyleBackColor = True
        '
        'btnDay_3_0
        '
        Me.btnDay_3_0.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.btnDay_3_0.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.btnDay_3_0.Location = New System.Drawing.Point(0, 72)
        Me.btnDay_3_0.Name = "btnDay_3_0"
        Me.btnDay_3_0.Size = New System.Drawing.Size(30, 25)
        Me.btnDay_3_0.TabIndex = 21
        Me.btnDay_3_0.UseVisualStyleBackColor = True
        '
        'btnDay_4_6
        '
        Me.btnDay_4_6.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.btnDay_4_6.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.btnDay_4_6.Location = New System.Drawing.Point(174, 96)
        Me.btnDay_4_6.Name = "btnDay_4_6"
        Me.btnDay_4_6.Size = New System.Drawing.Size(30, 25)
        Me.btnDay_4_6.TabIndex = 34
        Me.btnDay_4_6.UseVisualStyleBackColor = True
        '
        'btnDay_4_5
        '
        Me.btnDay_4_5.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.btnDay_4_5.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.btnDay_4_5.Location = New System.Drawing.Point(145, 96)
        Me.btnDay_4_5.Name = "btnDay_4_5"
        Me.btnDay_4_5.Size = New System.Drawing.Size(30, 25)
        Me.btnDay_4_5.TabIndex = 33
        Me.btnDay_4_5.UseVisualStyleBackColor = True
        '
        'btnDay_4_4
        '
        Me.btnDay_4_4.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.btnDay_4_4.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.btnDay_4_4.Location = New System.Drawing.Point(116, 96)
        Me.btnDay_4_4.Name = "btnDay_4_4"
        Me.btnDay_4_4.Size = New System.Drawing.Size(30, 25)
        Me.btnDay_4_4.TabIndex = 32
        Me.btnDay_4_4.UseVisualStyleBackColor = True
        '
        'btnDay_4_3
        '
        Me.btnDay_4_3.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.btnDay_4_3.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.btnDay_4_3.Location = New System.Drawing.Point(87, 96)
        Me.btnDay_4_3.Name = "btnDay_4_3"
        Me.btnDay_4_3.Size = New System.Drawing.Size(30, 25)
        Me.btnDay_4_3.TabIndex = 31
        Me.btnDay_4_3.UseVisualStyleBackColor = True
        '
        'btnDay_4_2
        '
        Me.btnDay_4_2.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.btnDay_4_2.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.btnDay_4_2.Location = New System.Drawing.Point(58, 96)
        Me.btnDay_4_2.Name = "btnDay_4_2"
        Me.btnDay_4_2.Size = New System.Drawing.Size(30, 25)
        Me.btnDay_4_2.TabIndex = 30
        Me.btnDay_4_2.UseVisualStyleBackColor = True
        '
        'btnDay_4_1
        '
        Me.btnDay_4_1.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.btnDay_4_1.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.btnDay_4_1.Location = New System.Drawing.Point(29, 96)
        Me.btnDay_4_1.Name = "btnDay_4_1"
        Me.btnDay_4_1.Size = New System.Drawing.Size(30, 25)
        Me.btnDay_4_1.TabIndex = 29
        Me.btnDay_4_1.UseVisualStyleBackColor = True
        '
        'btnDay_4_0
        '
        Me.btnDay_4_0.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.btnDay_4_0.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.btnDay_4_0.Location = New System.Drawing.Point(0, 96)
        Me.btnDay_4_0.Name = "btnDay_4_0"
        Me.btnDay_4_0.Size = New System.Drawing.Size(30, 25)
        Me.btnDay_4_0.TabIndex = 28
        Me.btnDay_4_0.UseVisualStyleBackColor = True
        '
        'btnDay_5_6
        '
        Me.btnDay_5_6.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.btnDay_5_6.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.btnDay_5_6.Location = New System.Drawing.Point(174, 120)
        Me.btnDay_5_6.Name = "btnDay_5_6"
        Me.btnDay_5_6.Size = New System.Drawing.Size(30, 25)
        Me.btnDay_5_6.TabIndex = 41
        Me.btnDay_5_6.UseVisualStyleBackColor = True
        '
        'btnDay_5_5
        '
        Me.btnDay_5_5.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.btnDay_5_5.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.btnDay_5_5.Location = New System.Drawing.Point(145, 120)
        Me.btnDay_5_5.Name = "btnDay_5_5"
        Me.btnDay_5_5.Size = New System.Drawing.Size(30, 25)
        Me.btnDay_5_5.TabIndex = 40
        Me.btnDay_5_5.UseVisualStyleBackColor = True
        '
        'btnDay_5_4
        '
        Me.btnDay_5_4.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.btnDay_5_4.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.btnDay_5_4.Location = New System.Drawing.Point(116, 120)
        Me.btnDay_5_4.Name = "btnDay_5_4"
        Me.btnDay_5_4.Size = New System.Drawing.Size(30, 25)
        Me.btnDay_5_4.TabIndex = 39
        Me.btnDay_5_4.UseVisualStyleBackColor = True
        '
        'btnDay_5_3
        '
        Me.btnDay_5_3.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.btnDay_5_3.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.btnDay_5_3.Location = New System.Drawing.Point(87, 120)
        Me.btnDay_5_3.Name = "btnDay_5_3"
        Me.btnDay_5_3.Size = New System.Drawing.Size(30, 25)
        Me.btnDay_5_3.TabIndex = 38
        Me.btnDay_5_3.UseVisualStyleBackColor = True
        '
        'btnDay_5_2
        '
        Me.btnDay_5_2.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.btnDay_5_2.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.btnDay_5_2.Location = New System.Drawing.Point(58, 120)
        Me.btnDay_5_2.Name = "btnDay_5_2"
        Me.btnDay_5_2.Size = New System.Drawing.Size(30, 25)
        Me.btnDay_5_2.TabIndex = 37
        Me.btnDay_5_2.UseVisualStyleBackColor = True
        '
        'btnDay_5_1
        '
        Me.btnDay_5_1.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.btnDay_5_1.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.btnDay_5_1.Location = New System.Drawing.Point(29, 120)
        Me.btnDay_5_1.Name = "btnDay_5_1"
        Me.btnDay_5_1.Size = New System.Drawing.Size(30, 25)
        Me.btnDay_5_1.TabIndex = 36
        Me.btnDay_5_1.UseVisualStyleBackColor = True
        '
        'btnDay_5_0
        '
        Me.btnDay_5_0.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.btnDay_5_0.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.btnDay_5_0.Location = New System.Drawing.Point(0, 120)
        Me.btnDay_5_0.Name = "btnDay_5_0"
        Me.btnDay_5_0.Size = New System.Drawing.Size(30, 25)
        Me.btnDay_5_0.TabIndex = 35
        Me.btnDay_5_0.UseVisualStyleBackColor = True
        '
        'pnlDays
        '
        Me.pnlDays.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.pnlDays.Controls.Add(Me.btnDay_5_6)
        Me.pnlDays.Controls.Add(Me.btnDay_5_5)
        Me.pnlDays.Controls.Add(Me.btnDay_5_4)
        Me.pnlDays.Controls.Add(Me.btnDay_5_3)
        Me.pnlDays.Controls.Add(Me.btnDay_5_2)
        Me.pnlDays.Controls.Add(Me.btnDay_5_1)
        Me.pnlDays.Controls.Add(Me.btnDay_5_0)
        Me.pnlDays.Controls.Add(Me.btnDay_4_6)
        Me.pnlDays.Controls.Add(Me.btnDay_4_5)
        Me.pnlDays.Controls.Add(Me.btnDay_4_4)
        Me.pnlDays.Controls.Add(Me.btnDay_4_3)
        Me.pnlDays.Controls.Add(Me.btnDay_4_2)
        Me.pnlDays.Controls.Add(Me.btnDay_4_1)
        Me.pnlDays.Controls.Add(Me.btnDay_4_0)
        Me.pnlDays.Controls.Add(Me.btnDay_3_6)
        Me.pnlDays.Controls.Add(Me.btnDay_3_5)
        Me.pnlDays.Controls.Add(Me.btnDay_3_4)
        Me.pnlDays.Controls.Add(Me.btnDay_3_3)
        Me.pnlDays.Controls.Add(Me.btnDay_3_2)
        Me.pnlDays.Controls.Add(Me.btnDay_3_1)
        Me.pnlDays.Controls.Add(Me.btnDay_3_0)
        Me.pnlDays.Controls.Add(Me.btnDay_2_6)
        Me.pnlDays.Controls.Add(Me.btnDay_2_5)
        Me.pnlDays.Controls.Add(Me.btnDay_2_4)
        Me.pnlDays.Controls.Add(Me.btnDay_2_3)
        Me.pnlDays.Controls.Add(Me.btnDay_2_2)
        Me.pnlDays.Controls.Add(Me.btnDay_2_1)
        Me.pnlDays.Controls.Add(Me.btnDay_2_0)
        Me.pnlDays.Controls.Add(Me.btnDay_1_6)
        Me.pnlDays.Controls.Add(Me.btnDay_1_5)
        Me.pnlDays.Controls.Add(Me.btnDay_1_4)
        Me.pnlDays.Controls.Add(Me.btnDay_1_3)
        Me.pnlDays.Controls.Add(Me.btnDay_1_2)
        Me.pnlDays.Controls.Add(Me.btnDay_1_1)
        Me.pnlDays.Controls.Add(Me.btnDay_1_0)
        Me.pnlDays.Controls.Add(Me.btnDay_0_6)
        Me.pnlDays.Controls.Add(Me.btnDay_0_5)
        Me.pnlDays.Controls.Add(Me.btnDay_0_4)
        Me.pnlDays.Controls.Add(Me.btnDay_0_3)
        Me.pnlDays.Controls.Add(Me.btnDay_0_2)
        Me.pnlDays.Controls.Add(Me.btnDay_0_1)
        Me.pnlDays.Controls.Add(Me.btnDay_0_0)
        Me.pnlDays.Location = New System.Drawing.Point(0, 60)
        Me.pnlDays.Name = "pnlDays"
        Me.pnlDays.Size = New System.Drawing.Size(204, 145)
        Me.pnlDays.TabIndex = 50
        '
        'lblYM
        '
        Me.lblYM.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.lblYM.Font = New System.Drawing.Font("MS UI Gothic", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.lblYM.Location = New System.Drawing.Point(30, 0)
        Me.lblYM.Name = "lblYM"
        Me.lblYM.Size = New System.Drawing.Size(145, 25)
        Me.lblYM.TabIndex = 44
        Me.lblYM.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblWeekDay_0
        '
        Me.lblWeekDay_0.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.lblWeekDay_0.Location = New System.Drawing.Point(0, 0)
        Me.lblWeekDay_0.Name = "lblWeekDay_0"
        Me.lblWeekDay_0.Size = New System.Drawing.Size(30, 25)
        Me.lblWeekDay_0.TabIndex = 44
        Me.lblWeekDay_0.Text = "日"
        Me.lblWeekDay_0.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblWeekDay_1
        '
        Me.lblWeekDay_1.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.lblWeekDay_1.Location = New System.Drawing.Point(29, 0)
        Me.lblWeekDay_1.Name = "lblWeekDay_1"
        Me.lblWeekDay_1.Size = New System.Drawing.Size(30, 25)
        Me.lblWeekDay_1.TabIndex = 45
        Me.lblWeekDay_1.Text = "月"
        Me.lblWeekDay_1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblWeekDay_3
        '
        Me.lblWeekDay_3.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.lblWeekDay_3.Location = New System.Drawing.Point(87, 0)
        Me.lblWeekDay_3.Name = "lblWeekDay_3"
        Me.lblWeekDay_3.Size = New System.Drawing.Size(30, 25)
        Me.lblWeekDay_3.TabIndex = 47
        Me.lblWeekDay_3.Text = "水"
        Me.lblWeekDay_3.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblWeekDay_2
        '
        Me.lblWeekDay_2.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.lblWeekDay_2.Location = New System.Drawing.Point(58, 0)
        Me.lblWeekDay_2.Name = "lblWeekDay_2"
        Me.lblWeekDay_2.Size = New System.Drawing.Size(30, 25)
        Me.lblWeekDay_2.TabIndex = 46
        Me.lblWeekDay_2.Text = "火"
        Me.lblWeekDay_2.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblWeekDay_5
        '
        Me.lblWeekDay_5.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.lblWeekDay_5.Location = New System.Drawing.Point(145, 0)
        Me.lblWeekDay_5.Name = "lblWeekDay_5"
        Me.lblWeekDay_5.Size = New System.Drawing.Size(30, 25)
        Me.lblWeekDay_5.TabIndex = 49
        Me.lblWeekDay_5.Text = "金"
        Me.lblWeekDay_5.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblWeekDay_4
        '
        Me.lblWeekDay_4.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.lblWeekDay_4.Location = New System.Drawing.Point(116, 0)
        Me.lblWeekDay_4.Name = "lblWeekDay_4"
        Me.lblWeekDay_4.Size = New System.Drawing.Size(30, 25)
        Me.lblWeekDay_4.TabIndex = 48
        Me.lblWeekDay_4.Text = "木"
        Me.lblWeekDay_4.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblWeekDay_6
        '
        Me.lblWeekDay_6.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.lblWeekDay_6.Location = New System.Drawing.Point(174, 0)
        Me.lblWeekDay_6.Name = "lblWeekDay_6"
        Me.lblWeekDay_6.Size = New System.Drawing.Size(30, 25)
        Me.lblWeekDay_6.TabIndex = 50
        Me.lblWeekDay_6.Text = "土"
        Me.lblWeekDay_6.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'btnPrevMonth
        '
        Me.btnPrevMonth.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.btnPrevMonth.FlatAppearance.BorderSize = 0
        Me.btnPrevMonth.Font = New System.Drawing.Font("ＭＳ Ｐゴシック", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.btnPrevMonth.ForeColor = System.Drawing.Color.Black
        Me.btnPrevMonth.Location = New System.Drawing.Point(0, 0)
        Me.btnPrevMonth.Name = "btnPrevMonth"
        Me.btnPrevMonth.Size = New System.Drawing.Size(30, 25)
        Me.btnPrevMonth.TabIndex = 42
        Me.btnPrevMonth.Text = "◀"
        Me.btnPrevMonth.UseVisualStyleBackColor = True
        '
        'btnNextMonth
        '
        Me.btnNextMonth.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.btnNextMonth.FlatAppearance.BorderSize = 0
        Me.btnNextMonth.Font = New System.Drawing.Font("ＭＳ Ｐゴシック", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.btnNextMonth.ForeColor = System.Drawing.Color.Black
        Me.btnNextMonth.Location = New System.Drawing.Point(174, 0)
        Me.btnNextMonth.Name = "btnNextMonth"
        Me.btnNextMonth.Size = New System.Drawing.Size(30, 25)
        Me.btnNextMonth.TabIndex = 43
        Me.btnNextMonth.Text = "▶"
        Me.btnNextMonth.UseVisualStyleBackColor = True
        '
        'pnlWeekDay
        '
        Me.pnlWeekDay.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.pnlWeekDay.Controls.Add(Me.lblWeekDay_0)
        Me.pnlWeekDay.Controls.Add(Me.lblWeekDay_1)
        Me.pnlWeekDay.Controls.Add(Me.lblWeekDay_6)
        Me.pnlWeekDay.Controls.Add(Me.lblWeekDay_2)
        Me.pnlWeekDay.Controls.Add(Me.lblWeekDay_5)
        Me.pnlWeekDay.Controls.Add(Me.lblWeekDay_3)
        Me.pnlWeekDay.Controls.Add(Me.lblWeekDay_4)
        Me.pnlWeekDay.Location = New System.Drawing.Point(0, 34)
        Me.pnlWeekDay.Name = "pnlWeekDay"
        Me.pnlWeekDay.Size = New System.Drawing.Size(204, 25)
        Me.pnlWeekDay.TabIndex = 52
        '
        'pnlHeader
        '
        Me.pnlHeader.Controls.Add(Me.btnNextMonth)
        Me.pnlHeader.Controls.Add(Me.btnPrevMonth)
        Me.pnlHeader.Controls.Add(Me.lblYM)
        Me.pnlHeader.Location = New System.Drawing.Point(0, 0)
        Me.pnlHeader.Name = "pnlHeader"
        Me.pnlHeader.Size = New System.Drawing.Size(204, 25)
        Me.pnlHeader.TabIndex = 44
        '
        'UcCalendar
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Inherit
        Me.Controls.Add(Me.pnlDays)
        Me.Controls.Add(Me.pnlWeekDay)
        Me.Controls.Add(Me.pnlHeader)
        Me.MinimumSize = New System.Drawing.Size(204, 205)
        Me.Name = "UcCalendar"
        Me.Size = New System.Drawing.Size(204, 205)
        Me.pnlDays.ResumeLayout(False)
        Me.pnlWeekDay.ResumeLayout(False)
        Me.pnlHeader.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents btnDay_0_0 As Button
    Friend WithEvents btnDay_0_1 As Button
    Friend WithEvents btnDay_0_2 As Button
    Friend WithEvents btnDay_0_3 As Button
    Friend WithEvents btnDay_0_6 As Button
    Friend WithEvents btnDay_0_5 As Button
    Friend WithEvents btnDay_0_4 As Button
    Friend WithEvents btnDay_1_6 As Button
    Friend WithEvents btnDay_1_5 As Button
    Friend WithEvents btnDay_1_4 As Button
    Friend WithEvents btnDay_1_3 As Button
    Friend WithEvents btnDay_1_2 As Button
    Friend WithEvents btnDay_1_1 As Button
    Friend WithEvents btnDay_1_0 As Button
    Friend WithEvents btnDay_2_6 As Button
    Friend WithEvents btnDay_2_5 As Button
    Friend WithEvents btnDay_2_4 As Button
    Friend WithEvents btnDay_2_3 As Button
    Friend WithEvents btnDay_2_2 As Button
    Friend WithEvents btnDay_2_1 As Button
    Friend WithEvents btnDay_2_0 As Button
    Friend WithEvents btnDay_3_6 As Button
    Friend WithEvents btnDay_3_5 As Button
    Friend WithEvents btnDay_3_4 As Button
    Friend WithEvents btnDay_3_3 As Button
    Friend WithEvents btnDay_3_2 As Button
    Friend WithEvents btnDay_3_1 As Button
    Friend WithEvents btnDay_3_0 As Button
    Friend WithEvents btnDay_4_6 As Button
    Friend WithEvents btnDay_4_5 As Button
    Friend WithEvents btnDay_4_4 As Button
    Friend WithEvents btnDay_4_3 As Button
    Friend WithEvents btnDay_4_2 As Button
    Friend WithEvents btnDay_4_1 As Button
    Friend WithEvents btnDay_4_0 As Button
    Friend WithEvents btnDay_5_6 As Button
    Friend WithEvents btnDay_5_5 As Button
    Friend WithEvents btnDay_5_4 As Button
    Friend WithEvents btnDay_5_3 As Button
    Friend WithEvents btnDay_5_2 As Button
    Friend WithEvents btnDay_5_1 As Button
    Friend WithEvents btnDay_5_0 As Button
    Friend WithEvents pnlDays As Panel
    Friend WithEvents lblYM As Label
    Friend WithEvents lblWeekDay_0 As Label
    Friend WithEvents lblWeekDay_1 As Label
    Friend WithEvents lblWeekDay_3 As Label
    Friend WithEvents lblWeekDay_2 As Label
    Friend WithEvents lblWeekDay_5 As Label
    Friend WithEvents lblWeekDay_4 As Label
    Friend WithEvents lblWeekDay_6 As Label
    Friend WithEvents btnPrevMonth As Button
    Friend WithEvents btnNextMonth As Button
    Friend WithEvents pnlWeekDay As Panel
    Friend WithEvents pnlHeader As Panel
End Class
