' Helpers on the main window that check for unsaved edits, recognise content and Z folders, copy
' and delete local resource files, and update status text. CheckChanges picks an editor by its CSI
' code and compares the selected record with its database row. If anything differs it asks the
' user whether to discard, clears the matching pending-change flag and sets CheckChangesTxt.
' CheckIsZFolder stores what it finds in ZFolderIs and ZFileIs for later callers. The file helpers
' return codes or paths instead of throwing, and the delete helpers ignore per-file errors so one
' failure does not stop the rest.
Imports System.IO
Imports MySql.Data.MySqlClient
Imports Renci.SshNet
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Threading
Imports DotRas
Imports System.Management
Imports System.Media
Imports System.Text
Imports Awesomium.Core
Imports System.IO.Packaging
Imports System.Windows.Markup
Imports System.Windows.Media.Animation
Imports System.Windows.Media.TextFormatting
Imports System.Data.SqlClient
Imports System.Windows.Forms.VisualStyles.VisualStyleElement.Window
Imports Renci
Imports Ionic.Zip
Imports Microsoft.Web.WebView2.Core
Imports WebViewEventArgs = Microsoft.Web.WebView2.Core.CoreWebView2WebResourceRequestedEventArgs
Imports Microsoft.Win32
Partial Public Class MainWindow
    Inherits Window
    ''' <summary>
    ''' Returns True when the caller may go on, meaning either nothing changed or the user agreed to
    ''' discard. It returns False only when changes exist and the user says No. Outside MainTab
    ''' index 1, res stays False, so the result is "Nothing to discard" and True.
    ''' </summary>
    Private Function CheckChanges(CSI As Long) As Boolean
        Dim res As Boolean = False
        If MainTab.SelectedIndex = 1 Then
            Select Case CSI
                Case 0 'User
                    ' The list's Tag holds the index of the loaded item. A value of -1 means
                    ' nothing is loaded, and then only a pending ADD counts as a change.
                    If Val(UserList.Tag) > -1 Then
                        Dim cDR As MySqlDataReader = DBRead("SELECT * FROM user WHERE UID='" & GetID(UserList.Items(UserList.Tag)) & "'")
                        If cDR.HasRows Then
                            cDR.Read()
                            If cDR.GetValue(1).ToString <> UserUser.Text Then res = True
                            Dim ck As Boolean = cDR.GetBoolean(8)
                            If ck <> UserMC.IsChecked Then res = True
                            ' Full name and password are compared with the values kept in each
                            ' control's Tag when the record was loaded, not with the database row.
                            If UserFull.Tag <> UserFull.Text Then res = True
                            If UserPass.Tag <> UserPass.Password Then res = True
                            If cDR.GetValue(3).ToString <> UserPhone.Text Then res = True
                            If cDR.GetValue(4).ToString <> UserMobile.Text Then res = True
                            If cDR.GetValue(5).ToString <> UserEmail.Text Then res = True
                            If Val(cDR.GetValue(6)) <> GetID(UserCust.SelectedItem) Then res = True
                            If cDR.GetValue(9).ToString <> UserNotes.Text Then res = True
                            ' Builds the rights string from the seven AL slider values, then a 1
                            ' or 0 for UserSpecial1, then the RenderSlider value. Sliders
                            ' 1,0,2,0,0,1,0 with the box checked and render 3 give "102001013".
                            Dim cR As String = AL1.Value.ToString + AL2.Value.ToString + AL3.Value.ToString + AL4.Value.ToString + AL5.Value.ToString + AL6.Value.ToString + AL7.Value.ToString
                            Dim n As Integer = 0 : If UserSpecial1.IsChecked Then n += 1
                            cR += n & RenderSlider.Value.ToString
                            Dim Cv As String = cDR.GetValue(7)
                            ' Only the first Cv.Length characters of the built string are
                            ' compared. A stored value of seven characters therefore checks the AL
                            ' sliders alone.
                            If Cv <> cR.Substring(0, Cv.Length) Then res = True
                            cDR.Close()
                        End If
                        ' DBTryClose runs whether or not a row was found. The reader itself is
                        ' closed only after a row was read.
                        DBTryClose()
                    Else
                        If UserApp.Tag = "ADD" Then res = True
                    End If
                Case 1 'Customer
                    If Val(CustList.Tag) > -1 Then
                        Dim cDR As MySqlDataReader = DBRead("SELECT * FROM customer WHERE CID='" & GetID(CustList.Items(CustList.Tag)) & "'")
                        If cDR.HasRows Then
                            cDR.Read()
                            If cDR.GetValue(1).ToString <> CustName.Text Then res = True
                            If cDR.GetValue(2).ToString <> CustURL.Text Then res = True
                            If cDR.GetInt16(3) <> GetID(CustLicType.SelectedItem) Then res = True
                            cDR.Close()
                        End If
                        DBTryClose()
                    Else
                        If CustApp.Tag = "ADD" Then res = True
                    End If
                ' Sites use the code -2, so the discard step below neither hides a change marker
                ' nor resets a flag for them.
                Case -2  'Site
                    If Val(SiteList.Tag) > -1 Then
                        Dim cDR As MySqlDataReader = DBRead("SELECT * FROM custsite WHERE SID='" & GetID(SiteList.Items(SiteList.Tag)) & "'")
                        If cDR.HasRows Then
                            cDR.Read()
                            If cDR.GetValue(1).ToString <> SiteName.Text Then res = True
                            If cDR.GetValue(2).ToString <> SiteAdd1.Text Then res = True
                            If cDR.GetValue(3).ToString <> SiteAdd2.Text Then res = True
                            If cDR.GetValue(4).ToString <> SiteAdd3.Text Then res = True
                            If cDR.GetValue(5).ToString <> SiteAdd4.Text Then res = True
                            If cDR.GetValue(6).ToString <> SitePostCode.Text Then res = True
                            Dim ck As Boolean = cDR.GetBoolean(9)
                            If ck <> SiteHQ.IsChecked Then res = True
                            If cDR.GetValue(7).ToString <> SitePhone.Text Then res = True
                            ' The picker date goes through DBDate with its quotes removed, so it
                            ' can match the column's plain text.
                            If cDR.GetValue(8).ToString <> DBDate(SiteInstall.SelectedDate).Replace("'", "") Then res = True
                            If cDR.GetValue(23).ToString <> SiteEmail.Text Then res = True
                            If cDR.GetValue(16).ToString <> SiteComment.Text Then res = True
                            cDR.Close()
                        End If
                        DBTryClose()
                    Else
                        If SiteApp.Tag = "ADD" Then res = True
                    End If
                ' Digital, Schedule, Template and Wall query nothing here. They rely on flags that
                ' are set elsewhere while editing.
                Case 2 'Digital
                    res = DigitalA
                Case 3 'Schedule
                    res = ScheduleA
                Case 4 'Template / Package
                    DisableControlsCheck()
                    ' While TempIsMain is shown, the template never counts as changed, whatever
                    ' TemplateA holds.
                    If TempIsMain.Visibility = Visibility.Visible Then res = False Else res = TemplateA
                Case 5 'Product
                    res = False
                Case 6 'Player
                    ' Players are compared only while the edit grid is visible. The PID comes from
                    ' the selected item's Tag and goes into the query unquoted.
                    If Val(PlayList.Tag) > -1 And PlayEditGrid.Visibility = Visibility.Visible Then
                        Dim cDR As MySqlDataReader = DBRead("SELECT * FROM player WHERE PID=" & PlayList.Items(PlayList.Tag).Tag)
                        If cDR IsNot Nothing Then
                            If cDR.HasRows Then
                                cDR.Read()
                                If cDR.GetValue(1).ToString <> PlayName.Text Then res = True
                                If Val(cDR.GetValue(2)) <> Val(PlayScreenNo.Text) Then res = True
                                If cDR.GetValue(3).ToString <> PlaySNCPU.Text Then res = True
                                If cDR.GetValue(4).ToString <> PlaySNLAN.Text Then res = True
                                If cDR.GetValue(5).ToString <> PlaySNHD.Text Then res = True
                                ' A change is flagged when exactly one of the picker and the
                                ' column is empty, or when both hold different values.
                                If PlayExpires.SelectedDate IsNot Nothing Then
                                    If cDR.IsDBNull(6) Then
                                        If IsDate(PlayExpires.SelectedDate) Then res = True
                                    Else
                                        Dim n As DateTime = cDR.GetDateTime(6)
                                        If n <> PlayExpires.SelectedDate Then res = True
                                    End If
                                Else
                                    If Not (cDR.IsDBNull(6)) Then res = True
                                End If
                                Dim ck As Boolean = cDR.GetBoolean(7)
                                If ck <> PlayOnStop.IsChecked Then res = True
                                If Val(cDR.GetValue(11)) <> GetID(PlaySID.SelectedItem) Then res = True
                                Dim RebootTime As String = ""
                                If PlayNoReboot.IsChecked = False Then
                                    ' An empty hour or minute selection is first filled with 04 or
                                    ' 00, and then "HH:MM" is built. When PlayNoReboot is checked,
                                    ' the expected value is an empty string.
                                    If PlayRebootH.SelectedIndex = -1 Then PlayRebootH.Text = "04"
                                    If PlayRebootM.SelectedIndex = -1 Then PlayRebootM.Text = "00"
                                    RebootTime = PlayRebootH.SelectedItem.ToString & ":" & PlayRebootM.SelectedItem.ToString
                                End If
                                If cDR.GetValue(13).ToString <> RebootTime Then res = True
                                If cDR.GetString(14) <> PlayGetScreens() Then res = True
                                If cDR.GetInt16(15) <> PTGet(PlayTypeGet()) Then res = True
                                ' The state and hardware columns are compared only when the row
                                ' has more than 17 fields.
                                If cDR.FieldCount > 17 Then
                                    If cDR.GetString(16) <> PlayState.Text Then res = True
                                    If cDR.GetString(17) <> PlayHardware.Text Then res = True
                                End If
                                cDR.Close()
                            End If
                        End If
                        ' For device players with no other change, each device ID in the list for
                        ' screen z must be stored in playunit under screen z. The first mismatch
                        ' ends both loops. Backslashes and quotes are doubled so the ID stays a
                        ' literal in the query.
                        If Not res And PlayTypeGet.Contains("Device") Then
                            For z As Integer = 1 To Val(PlayScreenNo.Text)
                                Dim vL As ListBox = Main.FindName("PlayUnitList" & z)
                                For Each vT As TextBlock In vL.Items
                                    If DBReturn("SELECT ScreenNo FROM playunit WHERE PID=" & PlayList.Items(PlayList.Tag).Tag & " AND DeviceID='" & vT.Text.Replace("\", "\\").Replace("'", "''") & "';") <> z Then res = True : Exit For
                                Next
                                If res Then Exit For
                            Next
                        End If
                        DBTryClose()
                    Else
                        If PlayApp.Tag = "ADD" Then res = True
                    End If
                Case 7 'Wall
                    res = ProductA
            End Select
        End If
        ' For Digital, Schedule and Template, the change marker is hidden before the prompt.
        If res Then
            Select Case CSI
                Case 2 : DigiChan.Visibility = Visibility.Collapsed
                Case 3 : ScheChan.Visibility = Visibility.Collapsed
                Case 4 : TempChan.Visibility = Visibility.Collapsed
            End Select
            Dim rs As MsgBoxResult = MsgBox("Do you want to discard changes?", MsgBoxStyle.YesNo + MsgBoxStyle.Question, "Discard Changes?")
            ' A Yes answer clears the pending flag for codes 2, 3, 4 and 7. The row-compared
            ' editors have no flag to reset.
            If rs = MsgBoxResult.Yes Then
                CheckChangesTxt = "Changes discarded"
                res = True
                Select Case CSI
                    Case 2 : DigitalA = False
                    Case 3 : ScheduleA = False
                    Case 4 : TemplateA = False
                    Case 7 : ProductA = False
                End Select
            Else
                CheckChangesTxt = "Changes not discarded"
                res = False
            End If
        Else
            CheckChangesTxt = "Nothing to discard"
            res = True
        End If
        Return res
    End Function
    ''' <summary>
    ''' True when the file's parent directory is neither a Z folder nor ContentPath itself. Any
    ''' exception, for example from a malformed path, gives False.
    ''' </summary>
    Private Function CheckIsContent(fURI As String) As Boolean
        Dim res As Boolean = True
        Try
            With New FileInfo(fURI).Directory
                ' Folders named Z plus six digits and the content root itself are not content.
                If Globals.IsZFolderName(.Name) Then res = False
                If ContentPath.FullName = .FullName Then res = False
            End With
        Catch ex As Exception : res = False : End Try
        Return res
    End Function
    ''' <summary>
    ''' Obj may be an ImageBrush, whose source text comes from DBGetBrush, or a String. Any other
    ''' type leaves cV empty and gives False.
    ''' </summary>
    Private Function CheckIsZFolder(Obj As Object, ByVal CFolder As String) As Boolean
        Dim res As Boolean = False
        Dim cV As String = ""
        If Obj IsNot Nothing Then
            Select Case Obj.GetType.ToString
                Case "System.Windows.Media.ImageBrush" : cV = DBGetBrush(Obj)
                Case "System.String" : cV = Obj.ToString
            End Select
            If cV.Length > 7 Then
                ' InStr is 1-based and returns 0 when the marker is missing, so n is greater than
                ' 4 only when it was found.
                Dim n As Integer = InStr(cV.ToLower, Globals.LocalResourcePrefix & "/z") + 4
                If n > 4 Then
                    Dim z As String = Mid(cV, n)
                    z = z.ToLower
                    ' The text at n must be at least seven characters long, with six digits after
                    ' its first character.
                    If z.Length >= 7 AndAlso IsNumeric(z.Substring(1, 6)) Then
                        ' It counts only when it points to a Z folder other than CFolder.
                        ' ZFolderIs gets the text from n up to the next slash, and ZFileIs gets
                        ' everything after that slash.
                        If InStr(z, CFolder.ToLower) = 0 Then
                            res = True
                            ZFolderIs = Mid(cV, n, InStr(n + 1, cV, "/") - n)
                            ZFileIs = Mid(cV, InStr(n + 1, cV, "/") + 1)
                        End If
                    End If
                End If
            End If
        Else
            ' With no object, CFolder itself is tested. It must be longer than seven characters,
            ' start with Z and have six digits after that.
            If CFolder.Length > 7 AndAlso (CFolder.ToUpper.Substring(0, 1) = "Z" And IsNumeric(CFolder.Substring(1, 6))) Then res = True
        End If
        Return res
    End Function
    ''' <summary>
    ''' Returns bit flags for the character classes present: 1 for digits, 2 for A–Z, 4 for a–z and
    ''' 8 for hyphen or underscore. Each bit is added only once. "Ab-1" gives 15. Any other
    ''' character, such as a space, resets the result to 0 and stops, and an empty string also gives
    ''' 0.
    ''' </summary>
    Private Function CheckTxt(CTxt As String) As Long
        Dim CT As Integer = 0
        For z = 1 To CTxt.Length
            Dim n As Integer = Asc(CTxt(z - 1))
            If n >= 48 And n <= 57 Then
                If (CT And 1) = 0 Then CT += 1
            ElseIf n > 64 And n < 91 Then
                If (CT And 2) = 0 Then CT += 2
            ElseIf n > 96 And n < 123 Then
                If (CT And 4) = 0 Then CT += 4
            ElseIf n = 45 Or n = 95 Then
                If (CT And 8) = 0 Then CT += 8
            Else : CT = 0 : Exit For : End If
        Next
        Return CT
    End Function
    ''' <summary>
    ''' Returns 0 on success, -1 when the source is missing and -2 when folder creation or the copy
    ''' fails. An existing target is overwritten. A failed folder creation leaves -2 even if the
    ''' copy then succeeds.
    ''' </summary>
    Private Function CopyFile(OldName As String, NewName As String) As Integer
        Dim res As Integer = 0
        Dim OFile As New FileInfo(OldName)
        If OFile.Exists Then
            Dim NPath As New DirectoryInfo(New FileInfo(NewName).DirectoryName)
            If Not NPath.Exists Then
                Try : NPath.Create() : Catch ex As Exception
                    res = -2
                End Try
            End If
            Try : OFile.CopyTo(NewName, True)
            Catch ex As Exception : res = -2 : End Try
        Else
            res = -1
        End If
        Return res
    End Function
    ''' <summary>
    ''' Copies a file from the share root \\DbHost\LocalResourcePrefix into its CFolder subfolder
    ''' and returns the destination path. It returns "" when the source is missing or any step
    ''' fails. Only Source.Name is kept, so subfolders in sFileName are dropped at the destination.
    ''' </summary>
    Private Function CopyLRFile(sFileName As String, ByVal CFolder As String) As String
        Dim cv As Boolean = False
        Dim res As String = ""
        Dim Out As String = "\\" & DbHost & "\" & LocalResourcePrefix & "\" & CFolder & "\"
        Try
            Dim Source As New FileInfo("\\" & DbHost & "\" & LocalResourcePrefix & "\" & sFileName)
            If Source.Exists Then
                Out += Source.Name
                Dim Dest As New FileInfo(Out)
                ' An existing copy is reused unless the source is newer or the lengths differ. The
                ' copy is checked by time and size, not by content.
                If Dest.Exists Then
                    If Source.LastWriteTime > Dest.LastWriteTime Then cv = True
                    If Source.Length <> Dest.Length Then cv = True
                    If Not (cv) Then res = Dest.FullName
                Else
                    cv = True
                End If
                If cv Then
                    Try
                        Directory.CreateDirectory(Dest.DirectoryName)
                        Source.CopyTo(Out, True)
                        res = Dest.FullName
                    Catch ex As Exception : res = "" : End Try
                End If
            End If
        Catch ex As Exception : res = "" : End Try
        Return res
    End Function
    ''' <summary>
    ''' True when the file is gone afterwards, whether it was deleted or never existed. False when
    ''' Delete throws.
    ''' </summary>
    Private Function DeleteFile(DFile As FileInfo) As Boolean
        Dim res As Boolean
        Try
            If DFile.Exists Then DFile.Delete()
            res = True
        Catch ex As Exception : res = False : End Try
        Return res
    End Function
    ''' <summary>
    ''' Deletes only the files directly in Fold. Subfolders are not touched, and failures are
    ''' ignored.
    ''' </summary>
    Private Sub DeleteFiles(Fold As DirectoryInfo)
        For Each vFI As FileInfo In Fold.GetFiles()
            Try
                If vFI.Exists Then vFI.Delete()
            Catch ex As Exception

            End Try
        Next
    End Sub
    ''' <summary>
    ''' Empties and removes each subfolder of ContentPath except Fonts, and also skips Z folders
    ''' unless AllFiles is True. The folder delete fails silently if nested folders or locked files
    ''' remain. Files directly in ContentPath stay, and the log line is written in every case.
    ''' </summary>
    Private Sub DeleteLRFiles(AllFiles As Boolean)
        For Each DirI As DirectoryInfo In ContentPath.GetDirectories()
            Dim CL As Boolean = True
            If Not (AllFiles) AndAlso Globals.IsZFolderName(DirI.Name) Then CL = False
            If DirI.Name = "Fonts" Then CL = False
            If CL Then
                For Each FileI As FileInfo In DirI.GetFiles()
                    Try : FileI.Delete() : Catch ex As Exception : End Try
                Next
                Try : DirI.Delete() : Catch ex As Exception : End Try
            End If
        Next
        LogIt("DELETED " & Globals.LocalResourcePrefix & " Content Files!")
    End Sub
    ''' <summary>
    ''' Reads fixed positions in the form yyyy-MM-dd HH:mm:ss, ignoring the separator characters.
    ''' Short or non-numeric input gives a fixed fallback value, so such entries still sort.
    ''' </summary>
    Private Function DeviceSortDate(DateTime As String) As Date
        Dim res As Date
        Try
            res = New Date(DateTime.Substring(0, 4), DateTime.Substring(5, 2), DateTime.Substring(8, 2), DateTime.Substring(11, 2), DateTime.Substring(14, 2), DateTime.Substring(17, 2))
        Catch ex As Exception
            res = New Date(2000, 1, 1, 0, 0, 0)
        End Try
        Return res
    End Function
    ''' <summary>
    ''' A DBNull becomes "", and any other value is converted to String implicitly. SVal must not be
    ''' Nothing, since GetType is called on it.
    ''' </summary>
    Private Function DoNull(SVal As Object) As String
        Dim res As String
        If SVal.GetType.ToString = "System.DBNull" Then
            res = ""
        Else
            res = SVal
        End If
        Return res
    End Function
    ''' <summary>
    ''' Returns Txt unchanged.
    ''' </summary>
    Private Function DoQ(ByVal Txt As String) As String
        Dim res As String = Txt
        Return res
    End Function
    ''' <summary>
    ''' Sets one of three status fields, picked by key. Calls from other threads are queued with
    ''' BeginInvoke, so the text may change after this returns. Unknown keys do nothing.
    ''' </summary>
    Private Sub DoST(STControl As String, ByVal Txt As String)
        Select Case STControl
            Case "Log", "STLog"
                If STLog.Dispatcher.CheckAccess Then
                    STLog.Text = Txt
                Else
                    Me.Dispatcher.BeginInvoke(DispatcherPriority.Normal, Sub() STLog.Text = Txt)
                End If
            Case "Login"
                If STLogin.Dispatcher.CheckAccess Then
                    STLogin.Text = Txt
                Else
                    Me.Dispatcher.BeginInvoke(DispatcherPriority.Normal, Sub() STLogin.Text = Txt)
                End If
            Case "DB"
                If STDB.Dispatcher.CheckAccess Then
                    STDB.Text = Txt
                Else
                    Me.Dispatcher.BeginInvoke(DispatcherPriority.Normal, Sub() STDB.Text = Txt)
                End If
        End Select
    End Sub
    ''' <summary>
    ''' Sets STLog directly, so it must run on the UI thread. The DoEvents calls let the new text
    ''' and cursor paint before the caller goes on with blocking work. Busy keeps the wait cursor
    ''' for the whole application until this is called with False.
    ''' </summary>
    Private Sub DoSTLog(Txt As String, ByVal Busy As Boolean)
        STLog.Text = Txt
        DoEvents()
        If Busy Then
            Mouse.OverrideCursor = Cursors.Wait
        Else
            Mouse.OverrideCursor = Nothing
        End If
        DoEvents()
    End Sub
End Class
