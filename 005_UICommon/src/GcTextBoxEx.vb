''' <summary>
''' Extends the GrapeCity text box only to block F4 with any modifier and the exact Alt+Up and
''' Alt+Down combinations; all other keys go to the base handler.
''' </summary>
Public Class GcTextBoxEx
    Inherits GrapeCity.Win.Editors.GcTextBox

    'F4のコンボボックスは無効
    Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
        If e.KeyCode = Keys.F4 Then
            e.Handled = True
        ElseIf e.KeyData = (Keys.Alt Or Keys.Up) OrElse e.KeyData = (Keys.Alt Or Keys.Down) Then
            e.Handled = True
        Else
            MyBase.OnKeyDown(e)
        End If
    End Sub

    Public Sub New(components As System.ComponentModel.IContainer)
        MyBase.New(components)
    End Sub




End Class
