''' <summary>
''' Holds one text string in its only property, Text.
''' </summary>
Public Class Translation
    Public Property Text As String
End Class
