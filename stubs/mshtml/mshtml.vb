' Plain stand-in for mshtml, the browser's HTML renderer reached through COM, which can't be had
' here. It holds only the members that WindowTrad calls; no page is rendered, so a document holds no
' element.

Public Class HTMLDocumentClass

    Public Function getElementById(v As String) As IHTMLElement
        Return Nothing
    End Function
End Class

Public Interface IHTMLElement
    Property innerText As String
End Interface
