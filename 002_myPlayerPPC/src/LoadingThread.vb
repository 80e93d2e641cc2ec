Friend Class LoadingThread
    Friend terminate As Boolean = False
End Class
