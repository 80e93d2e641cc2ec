Partial Public Class myPlayerPPC
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Loads _baseURL: shows the loading animation and starts a LoadingThread, whose LoadComplete
    ''' and ErrorMessage come back through loadCompleteEvent and errorMessageEvent. A load still
    ''' running is dropped. A new page goes onto _pageHistory, where navigateBack takes it off
    ''' again; a refresh of the page does not, and counts in _refreshRetryCount instead.
    ''' </summary>
    Friend Sub loadPage(ByVal refresh As Boolean)
        If InvokeRequired Then
            ' InitThread calls this from its worker; the panels belong to the UI thread.
            Invoke(New loadPageDelegate(AddressOf loadPage), New Object() {refresh})
        Else
            Try
                If lThread IsNot Nothing Then lThread.terminate = True
                If refresh Then
                    _refreshRetryCount += 1
                Else
                    _refreshRetryCount = 0
                    _pageHistory.Add(_baseURL)
                End If

                loadingAnimation("Loading ...")

                lThread = New LoadingThread
                Dim loadWorker As New Thread(New ThreadStart(AddressOf lThread.execThread))
                AddHandler lThread.LoadComplete, AddressOf loadCompleteEvent
                AddHandler lThread.ErrorMessage, AddressOf errorMessageEvent
                lThread.initThread(Me, _baseURL, _options)
                loadWorker.Start()
            Catch ex As Exception
                showError(ex.ToString)
            End Try
        End If
    End Sub
End Class
