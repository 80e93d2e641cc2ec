' Stand-in images: every picture the stand-in pages name, http://<host>/images/<kind>/<id>.png, is
' drawn on request from the catalogue element <kind id="<id>">: a small PNG in its colour with its
' name (or title) written on it. Nothing is stored.
Friend Module Images
    ''' <summary>The address of the picture of catalogue element kind/id on the content server.</summary>
    Friend Function Url(ByVal kind As String, ByVal id As String) As String
        Return "http://203.0.113.10/images/" & kind & "/" & id & ".png"
    End Function

    Friend Function Picture(ByVal req As Request) As Answer
        Dim parts As String() = req.Path.Substring(req.Path.IndexOf("/images/") + 8).Split("/"c)
        If parts.Length <> 2 OrElse Not parts(1).EndsWith(".png") Then Return Nothing
        Dim item As XElement = Catalogue.Find(parts(0), parts(1).Substring(0, parts(1).Length - 4))
        If item Is Nothing Then Return Nothing
        Dim text As String = Catalogue.Attr(item, "name")
        If text = "" Then text = Catalogue.Attr(item, "title")
        If text = "" Then text = Catalogue.Attr(item, "subtitle")
        Dim colour As String = Catalogue.Attr(item, "colour")
        If colour = "" Then colour = "#404040"
        Dim size As New Size(132, 74)
        If parts(0) = "logo" Then size = New Size(280, 70)
        Using bmp As New Bitmap(size.Width, size.Height), g As Graphics = Graphics.FromImage(bmp),
              font As New Font(FontFamily.GenericSansSerif, size.Height \ 5, FontStyle.Bold), ms As New MemoryStream
            g.Clear(ColorTranslator.FromHtml(colour))
            Dim format As New StringFormat With {.Alignment = StringAlignment.Center, .LineAlignment = StringAlignment.Center}
            g.DrawString(text, font, Brushes.White, New RectangleF(0, 0, size.Width, size.Height), format)
            bmp.Save(ms, Imaging.ImageFormat.Png)
            Return New Answer(ms.ToArray(), "image/png")
        End Using
    End Function
End Module
