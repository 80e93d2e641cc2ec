' Stand-in for the outside open-file dialog library the program imports (namespace OFDlg).
' Only the members the program calls, handing on to Windows Forms' own dialogs and DriveInfo.
Namespace OpenFileDialogEx
    Public Class OpenFileDialogEx
        Public Filter As String = ""
        Public FileName As String = ""
        Private _title As String = ""
        Private _showFiles As Boolean = True

        ' The program passes True to pick a file ("Select an application") and False to pick a
        ' folder ("Select a folder").
        Public Sub initOFDlg(ByVal title As String, ByVal showFiles As Boolean)
            _title = title
            _showFiles = showFiles
        End Sub

        Public Function ShowDialog() As DialogResult
            Dim result As DialogResult
            If _showFiles Then
                Using dlg As New OpenFileDialog
                    dlg.Title = _title
                    ' The program gives a bare pattern such as "*.exe"; Windows Forms wants
                    ' "description|pattern".
                    If Filter <> "" Then dlg.Filter = If(Filter.Contains("|"), Filter, Filter & "|" & Filter)
                    result = dlg.ShowDialog()
                    If result = DialogResult.OK Then FileName = dlg.FileName
                End Using
            Else
                Using dlg As New FolderBrowserDialog
                    dlg.Description = _title
                    result = dlg.ShowDialog()
                    If result = DialogResult.OK Then FileName = dlg.SelectedPath
                End Using
            End If
            Return result
        End Function
    End Class

    Public Class MemoryStatus
        ' Size and free space of the drive holding path, the drive being the one with the longest
        ' root the full path starts with; both stay as given when none does.
        Public Shared Sub GetStorageInfo(ByVal path As String, ByRef total As Long, ByRef available As Long)
            Dim full As String = IO.Path.GetFullPath(path).TrimEnd(IO.Path.DirectorySeparatorChar) & IO.Path.DirectorySeparatorChar
            Dim found As DriveInfo = Nothing
            Dim foundRoot As String = ""
            For Each d As DriveInfo In DriveInfo.GetDrives()
                Dim root As String = d.Name.TrimEnd(IO.Path.DirectorySeparatorChar) & IO.Path.DirectorySeparatorChar
                If full.StartsWith(root, StringComparison.OrdinalIgnoreCase) AndAlso root.Length > foundRoot.Length Then found = d : foundRoot = root
            Next
            If found IsNot Nothing Then
                total = found.TotalSize
                available = found.AvailableFreeSpace
            End If
        End Sub
    End Class
End Namespace
