Friend Class DownloadThread
End Class
