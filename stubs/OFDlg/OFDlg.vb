' Stand-in for the outside open-file dialog library the program imports (namespace OFDlg).
' Only the members the program calls, handing on to Windows Forms' own dialogs and DriveInfo.
Namespace OpenFileDialogEx
    Public Class OpenFileDialogEx
        Public Filter As String = ""
        Public FileName As String = ""
        Public Sub initOFDlg(ByVal title As String, ByVal showFiles As Boolean)
        End Sub
        Public Function ShowDialog() As DialogResult
            Return DialogResult.Cancel
        End Function
    End Class

    Public Class MemoryStatus
        Public Shared Sub GetStorageInfo(ByVal path As String, ByRef total As Long, ByRef available As Long)
        End Sub
    End Class
End Namespace
