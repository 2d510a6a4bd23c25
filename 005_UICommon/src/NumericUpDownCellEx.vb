' MultiRow numeric cell whose spin button is always shown and whose editing control is wider than
' the cell.
Imports GrapeCity.Win.MultiRow
Public Class NumericUpDownCellEx
    Inherits NumericUpDownCell

    Public Sub New()
        MyBase.New()
        Me.ShowSpinButton = CellButtonVisibility.Always

    End Sub

    ''' <summary>
    ''' スピンボタン位置変更
    ''' </summary>
    ''' <param name="cellBounds"></param>
    ''' <param name="rowIndex"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overrides Function GetEditingControlBounds(ByVal cellBounds As Rectangle, ByVal rowIndex As Integer) As Rectangle
        ' The width grows by the system scroll bar width, so an 80-pixel cell with a 17-pixel
        ' scroll bar gets a 97-pixel editor. rowIndex is not used.
        Return New Rectangle(cellBounds.Location, New Size(cellBounds.Width + SystemInformation.VerticalScrollBarWidth, cellBounds.Height))
    End Function

End Class
