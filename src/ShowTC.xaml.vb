''' <summary>
''' Terms and conditions shown at log-in. Accept leaves "TCAccept" = "OK", "TCName" and "TCTitle"
''' in application properties and saves the document as RTF to "TCFileName"; any other close
''' leaves TCAccept unset, which cancels the log-in.
''' </summary>
Public Class ShowTC

    Private Sub ShowTC_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' An acceptance from an earlier log-in in this session must not count for this one.
        Application.Current.Properties.Remove("TCAccept")
    End Sub

    Private Sub Accept_Click(sender As Object, e As RoutedEventArgs) Handles Accept.Click
        ' Both are stored as the signer in the TCCID row.
        If TBName.Text.Trim = "" Or TBTitle.Text.Trim = "" Then
            MsgBox("Please enter your Name and Title to accept the Terms and Conditions.", MsgBoxStyle.Exclamation, "Terms and Conditions")
            If TBName.Text.Trim = "" Then TBName.Focus() Else TBTitle.Focus()
            Exit Sub
        End If

        ' The accepted copy is kept where UserLU_Run and UserViewTC look for it. If it can't be
        ' saved, nothing is accepted and the window stays open.
        Try
            Dim content As New Documents.TextRange(RTB.Document.ContentStart, RTB.Document.ContentEnd)
            Using FS As New IO.FileStream(CStr(Application.Current.Properties("TCFileName")), IO.FileMode.Create)
                content.Save(FS, DataFormats.Rtf)
            End Using
        Catch ex As Exception
            MsgBox("The Terms and Conditions could not be saved!" & vbCrLf & ex.Message, MsgBoxStyle.Critical, "Terms and Conditions")
            Exit Sub
        End Try

        Application.Current.Properties("TCName") = TBName.Text.Trim
        Application.Current.Properties("TCTitle") = TBTitle.Text.Trim
        Application.Current.Properties("TCAccept") = "OK"
        ShowTCMain.Close()
    End Sub

    Private Sub Decline_Click(sender As Object, e As RoutedEventArgs) Handles Decline.Click
        ShowTCMain.Close()
    End Sub
End Class
