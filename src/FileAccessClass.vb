' Shows the open and save file dialogs for Form1 and hands back the chosen path.
Public Class FileAccessClass
    Public Enum FileJob
        Open
        SaveAs
    End Enum

    ''' <summary>
    ''' Returns the full path chosen in the dialog, or "Cancel" when the user cancels. Export
    ''' appends to the file it saves to, so an existing file is taken without an overwrite prompt.
    ''' </summary>
    Public Shared Function FileString(ByVal Job As FileJob, ByVal Title As String, ByVal Filter As String) As String
        Dim fd As FileDialog
        If Job = FileJob.Open Then
            fd = New OpenFileDialog
        Else
            fd = New SaveFileDialog
            CType(fd, SaveFileDialog).OverwritePrompt = False
        End If
        fd.Title = Title
        fd.Filter = Filter
        If fd.ShowDialog() = DialogResult.Cancel Then Return "Cancel"
        Return fd.FileName
    End Function
End Class
