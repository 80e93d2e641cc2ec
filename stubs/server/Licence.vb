' Stand-in for the licence service (Auth/appauth.aspx on the vendor hosts). It knows no
' registration key: every key given is refused as unknown ("[unknown_regkey]"); a request without
' a key has nothing to check. Every answer gives the edition Lite, the country of the catalogue's
' site/@country and the notification page of the current release (Site.vb), so the program stays
' Lite.
Friend Module Licence
    Friend Function Check(ByVal req As Request) As Answer
        Dim answer As String = "[apptype=Lite][country=" & Catalogue.Attr(Catalogue.Data.Element("site"), "country") & "][notification=" & Site.NotificationUrl() & "]"
        If req.Param("reg") <> "" Then answer = "[unknown_regkey]" & answer
        Return New Answer(answer, "text/plain")
    End Function
End Module
