' Turns the GrapeCity combo box into a code/value list, where sub-item 0 of each item holds a code
' and sub-item 1 holds the display value. The constructor maps value and text to those indexes and
' fixes a list-only style. InitListColumn builds the matching columns, the Add overloads fill
' items in the same order, and SelectedCode and SelectedValue select items by either sub-item.
Imports GrapeCity.Win.Editors

Public Class GcComboBoxEx
    Inherits GrapeCity.Win.Editors.GcComboBox

    'F4、Alt+↑、Alt+↓のドロップダウンは無効
    Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
        ' F4 is tested by KeyCode, so it is blocked with any modifier, while Alt+Up and Alt+Down
        ' are tested by KeyData, so only those exact combinations are blocked.
        If e.KeyCode = Keys.F4 Then
            e.Handled = True
        ElseIf e.KeyData = (Keys.Alt Or Keys.Up) OrElse e.KeyData = (Keys.Alt Or Keys.Down) Then
            e.Handled = True
        Else
            MyBase.OnKeyDown(e)
        End If
    End Sub

    '編集不可をコントロール起動後ももう一度適応する
    Protected Overrides Sub OnDropDownOpening(e As DropDownOpeningEventArgs)
        If Me.ReadOnly Then
            e.Cancel = True
        Else
            MyBase.OnDropDownOpening(e)
        End If
    End Sub

    'ListColumnのデザイン時記述を無効化
    Private Function ShouldSerializeListColumn() As Boolean
        ' The designer looks this method up by name, and False makes it skip writing ListColumn,
        ' so the alias below is not saved alongside ListColumns.
        Return False
    End Function

    '独自のListColumnプロパティを定義（使わなくても良いかも）
    Public ReadOnly Property ListColumn As ListColumnCollection
        Get
            Return ListColumns
        End Get
    End Property

    Public Sub New(components As System.ComponentModel.IContainer)
        MyBase.New(components)

        DropDown.AllowResize = False
        UseCompatibleDrawing = True

        ValueSubItemIndex = 0
        TextSubItemIndex = 1

        ListHeaderPane.Visible = False
        Me.DropDownStyle = ComboBoxStyle.DropDownList

    End Sub

    Public Sub InitListColumn()

        ' Two or more existing columns are left as they are, so calling this again or after
        ' designer setup doesn't rebuild them.
        If Me.ListColumn.Count >= 2 Then
            Exit Sub
        End If

        Dim listColVal As ListColumn = New ListColumn("value")
        listColVal.Width = DropDown.Size.Width + 500
        listColVal.DefaultSubItem.ContentAlignment = ContentAlignment.MiddleLeft

        Dim listColCode As ListColumn = New ListColumn("code")
        listColCode.Width = 0
        listColCode.Visible = False

        ListColumns.Clear()
        ' The code column comes first and the value column second, which matches sub-item indexes
        ' 0 and 1 used by Add, SelectedCode and SelectedValue.
        ListColumns.AddRange(New ListColumn() {listColCode, listColVal})

    End Sub

    Public Sub Add(code As String, value As String)
        Items.Add(New ListItem(New Object() {code, value}))
    End Sub

    Public Sub Add(code As String, value As String, delFlg As Integer)
        Dim lstItm As ListItem = New ListItem(New Object() {code, value})
        ' Only delFlg 1 paints the row silver; any other value keeps the default color.
        If delFlg = 1 Then
            lstItm.BackColor = Color.Silver
        End If

        Items.Add(lstItm)
    End Sub

    Public Sub Add(items() As ListItem)
        Me.Items.AddRange(items)
    End Sub

    Public Property SelectedCode As String
        Get
            Dim lstItm As ListItem = SelectedItem

            If lstItm Is Nothing Then
                Return String.Empty
            End If

            Return CStr(lstItm.SubItems(0).Value)
        End Get
        Set(value As String)
            ' This is a linear search: the first item with a matching code is selected, and if
            ' none matches the selection is cleared to -1.
            For i As Integer = 0 To Items.Count - 1
                If CStr(Items.Item(i).SubItems(0).Value) = value Then
                    SelectedIndex = i
                    Exit Property
                End If
            Next
            SelectedIndex = -1
        End Set
    End Property

    Public Property SelectedValue As String
        Get
            Dim lstItm As ListItem = SelectedItem

            If lstItm Is Nothing Then
                Return String.Empty
            End If

            Return CStr(lstItm.SubItems(1).Value)
        End Get
        Set(value As String)
            For i As Integer = 0 To Items.Count - 1
                ' Compares the display text, so with duplicate values the first such item wins.
                If CStr(Items.Item(i).SubItems(1).Value) = value Then
                    SelectedIndex = i
                    Exit Property
                End If
            Next
            SelectedIndex = -1
        End Set
    End Property

End Class
