Option Explicit On

Namespace My.Resources

    ''' <summary>
    ''' UICommon's own resources: the CSV and Excel button images, kept as PNG bytes in Resources.resx.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleName()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("UICommon.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property Csv2019() As Global.System.Drawing.Bitmap
            Get
                Return GetBitmap("Csv2019")
            End Get
        End Property

        Friend ReadOnly Property Excel2019() As Global.System.Drawing.Bitmap
            Get
                Return GetBitmap("Excel2019")
            End Get
        End Property

        Private Function GetBitmap(name As String) As Global.System.Drawing.Bitmap
            Dim bytes As Byte() = CType(ResourceManager.GetObject(name), Byte())
            Return New Global.System.Drawing.Bitmap(New Global.System.IO.MemoryStream(bytes))
        End Function
    End Module
End Namespace
