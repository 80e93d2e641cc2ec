' Stand-in data: the catalogue (catalogue.xml beside this file) that every stand-in answer is
' rendered from, and the server state that only tests set (billing credit).
Friend Module Catalogue
    Friend Data As XElement

    ''' <summary>Billing credit in bytes: 0, unpaid, unless a test sets it (TestControl).</summary>
    Friend Credit As Long = 0

    Friend Sub Load(ByVal file As String)
        Data = XElement.Load(file)
    End Sub

    ''' <summary>The first catalogue element named kind whose id is id, Nothing when none.</summary>
    Friend Function Find(ByVal kind As String, ByVal id As String) As XElement
        Return Data.Descendants(kind).FirstOrDefault(Function(e) Attr(e, "id") = id)
    End Function

    ''' <summary>An attribute's value, "" when the element lacks it.</summary>
    Friend Function Attr(ByVal e As XElement, ByVal name As String) As String
        If e Is Nothing OrElse e.Attribute(name) Is Nothing Then Return ""
        Return e.Attribute(name).Value
    End Function
End Module
