''' <summary>
''' Holds one language code string in its only property, Code.
''' </summary>
Public Class DetectedLanguage
    Public Property Code As String
End Class
