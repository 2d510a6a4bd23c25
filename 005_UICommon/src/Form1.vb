''' <summary>
''' Declares an empty form class that adds no members or behavior of its own.
''' </summary>
Public Class Form1

End Class
