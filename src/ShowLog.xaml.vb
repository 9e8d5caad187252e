''' <summary>
''' Log viewer opened by ShowLogNow. The caller either puts the text in Log, or shows Refresh and
''' hands the log over in Tag: the file it names, else Tag's own text, read again on Refresh.
''' </summary>
Public Class ShowLog

    Private Sub ShowLog_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        If Refresh.Visibility = Visibility.Visible Then LogFromTag()
    End Sub

    Private Sub Refresh_Click(sender As Object, e As RoutedEventArgs) Handles Refresh.Click
        LogFromTag()
    End Sub

    Private Sub LogFromTag()
        Dim LogTxt As String = CStr(ShowLogMain.Tag)
        ' File.Exists is False, not an error, for text that is no path.
        If IO.File.Exists(LogTxt) Then
            Log.Text = IO.File.ReadAllText(LogTxt)
        Else
            Log.Text = LogTxt
        End If
    End Sub
End Class
