''' <summary>
''' Holds one code string in its only property, Code.
''' </summary>
Public Class Language
    Public Property Code As String
End Class
