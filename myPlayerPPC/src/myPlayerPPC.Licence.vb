Partial Public Class myPlayerPPC

    ''' <summary>
    ''' Registers this run with the licence server and takes from its answer what the rest of the
    ''' program reads: the edition, the key's status, the country, a restriction notice
    ''' ("message|title"), a private message, a notification page not yet read and whether an
    ''' update is mandatory. Without an answer the program stays as it is (Lite).
    ''' </summary>
    Friend Sub logExecution()

        Dim sr As IO.StreamReader = Nothing

        Try

            If _deviceGuid = "" Then _deviceGuid = getDeviceGuid()

            Dim url As String = "http://www.vendor.example/Auth/appauth.aspx" & _
                "?devId=" & _deviceGuid & _
                "&devInfo=" & _deviceInfo & _
                "&devEmail=" & _deviceEmail & _
                "&app=" & _applicationName & "&ver=" & _version & "&key=" & _key & "&reg=" & _options.registrationKey

            Dim [request] As Net.HttpWebRequest = Net.HttpWebRequest.Create(url)
            Dim [response] As Net.HttpWebResponse = [request].GetResponse
            sr = New IO.StreamReader([response].GetResponseStream)
            Dim strResp As String = sr.ReadToEnd
            sr.Close()
            [response].Close()

            _regKeyStatus = ""
            If strResp.IndexOf("[unknown_regkey]") > -1 Then _regKeyStatus = "unknown_regkey"
            If strResp.IndexOf("[duplicate_regkey]") > -1 Then _regKeyStatus = "duplicate_regkey"
            If (strResp.IndexOf("[version_out_of_date]") > -1) Or (strResp.IndexOf("[unverified_version]") > -1) Then
                _updateMandatory = True
            End If

            _applicationType = getLicenceValue(strResp, "apptype", _applicationType)
            _deviceId = CInt(getLicenceValue(strResp, "id", _deviceId.ToString))
            _IPCountry = getLicenceValue(strResp, "country", "")
            _restrictionInfo = getLicenceValue(strResp, "restriction", "")
            _privateMessage = getLicenceValue(strResp, "message", "")
            Dim notification As String = getLicenceValue(strResp, "notification", "")
            If Not _notesRead.Contains(notification) Then _notificationURL = notification

        Catch ex As Exception
            'the program carries on as Lite when the server cannot be reached
        Finally
            If Not sr Is Nothing Then
                sr.Close()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' The value of "[name=value]" in the licence server's answer, or the default when absent.
    ''' </summary>
    Private Function getLicenceValue(ByVal answer As String, ByVal name As String, ByVal defaultValue As String) As String
        Dim pos As Integer = answer.IndexOf("[" & name & "=")
        If pos = -1 Then Return defaultValue
        Dim value As String = answer.Substring(pos + name.Length + 2)
        Return value.Substring(0, value.IndexOf("]"))
    End Function

    ''' <summary>
    ''' This device's reference: the machine's name hashed to 32 hex digits, the same on every run.
    ''' </summary>
    Private Function getDeviceGuid() As String
        Dim md5 As New Security.Cryptography.MD5CryptoServiceProvider
        Dim hash As Byte() = md5.ComputeHash(System.Text.Encoding.UTF8.GetBytes(Environment.MachineName))
        Return BitConverter.ToString(hash).Replace("-", "")
    End Function

End Class
