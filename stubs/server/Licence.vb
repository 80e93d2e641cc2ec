' Stand-in for the licence service (Auth/appauth.aspx on the vendor hosts). It knows no
' registration key: every key given is refused as unknown ("[unknown_regkey]"); a request without
' a key has nothing to check and gets an empty answer. The program therefore stays Lite.
Friend Module Licence
    Friend Function Check(ByVal req As Request) As Answer
        If req.Param("reg") <> "" Then Return New Answer("[unknown_regkey]", "text/plain")
        Return New Answer("", "text/plain")
    End Function
End Module
