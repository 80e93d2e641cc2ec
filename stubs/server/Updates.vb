' Stand-in for the update site www.updates.example: the version file the program reads at start
' (myPlayer/myPlayer2.xml), giving the latest version from the catalogue's <release version>.
Friend Module Updates
    Friend Function VersionFile(ByVal req As Request) As Answer
        Return New Answer("<?xml version=""1.0""?>" & vbLf & "<myPlayer><version>" & Catalogue.Attr(Catalogue.Data.Element("release"), "version") & "</version></myPlayer>" & vbLf, "text/xml")
    End Function
End Module
