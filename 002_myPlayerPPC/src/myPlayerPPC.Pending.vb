Partial Public Class myPlayerPPC
End Class
