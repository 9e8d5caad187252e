Imports System.ComponentModel
Imports System.IO
Imports System.Math
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Ink
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Threading
Imports BraleTra.Globals

Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Turns a position text into a point. "x,y" is read as numbers, with Val stopping at the first
    ''' non-numeric character, so "10px,5" gives (10,5). Otherwise horizontal words
    ''' Left/Centre/Right and vertical words Top/Middle/Bottom are matched as substrings of FT. For
    ''' example, "Bottom Right" with Xv 200 and Yv 100 gives (200,100), and an unmatched axis stays
    ''' 0.
    ''' </summary>
    Private Function GetPoint(FT As String, Xv As Double, Yv As Double) As Point

        Dim Val1 As Double = 0
        Dim Val2 As Double = 0

        Dim CP As Long = InStr(FT, ",")
        If CP = 0 Then
            If InStr(FT, "Left") > 0 Then Val1 = 0
            If InStr(FT, "Centre") > 0 Then Val1 = Xv / 2
            If InStr(FT, "Right") > 0 Then Val1 = Xv

            If InStr(FT, "Top") > 0 Then Val2 = 0
            If InStr(FT, "Middle") > 0 Then Val2 = Yv / 2
            If InStr(FT, "Bottom") > 0 Then Val2 = Yv

            ' "Object Centre" also contains "Centre", so X is already half; the exact-match lines
            ' below set both axes explicitly.
            If FT = "Original Position" Then Val1 = 0 : Val2 = 0

            If FT = "Object Centre" Then Val1 = Xv / 2 : Val2 = Yv / 2

        Else
            Val1 = Val(Mid(FT, 1, CP - 1))
            Val2 = Val(Mid(FT, CP + 1))
        End If

        Dim RetVal As New Point
        RetVal.X = Val1
        RetVal.Y = Val2

        Return RetVal

    End Function

    ''' <summary>
    ''' Builds the transform for an element, with rotation about (cX,cY) first and mirroring second.
    ''' Mirror bit 1 flips X and bit 2 flips Y, so Mirror 3 gives scale (-1,-1). It returns Nothing
    ''' when neither applies, so callers can skip setting a transform.
    ''' </summary>
    Private Function GetRender(Rotation As Double, Mirror As Integer, cX As Double, cY As Double) As TransformGroup
        Dim CollectionList As New TransformGroup

        If Rotation <> 0 Then
            Dim RotTrans As New RotateTransform(Rotation, cX, cY)
            CollectionList.Children.Add(RotTrans)
        End If

        Dim ScaleX As Double = 1
        Dim ScaleY As Double = 1
        If (Mirror And 1) Then ScaleX = -1
        If (Mirror And 2) Then ScaleY = -1
        ' The sum is 2 only when both scales are 1, meaning there is no mirroring.
        If ScaleX + ScaleY <> 2 Then
            Dim MirTrans As New ScaleTransform(ScaleX, ScaleY, cX, cY)
            CollectionList.Children.Add(MirTrans)
        End If

        If CollectionList.Children.Count = 0 Then
            Return Nothing
        Else
            Return CollectionList
        End If

    End Function

    Private Function GetRendPID() As Long

        ' RendPID is cached after the first lookup. A result of 0 is looked up again on every
        ' call.
        If RendPID = 0 Then RendPID = DBReturn("SELECT PID FROM player WHERE MainControl=" & RenderM & ";")
        Return RendPID

    End Function

    Private Function GetSource(SU As String) As String

        ' The local content folder, written with forward slashes, is replaced with
        ' DbHost/LocalResourcePrefix, and every remaining backslash becomes a forward slash.
        Return SU.Replace(ContentPath.FullName.Replace("\", "/"), DbHost & "/" & LocalResourcePrefix).Replace("\", "/")

    End Function

    Private Function GetTxt(UL As ListClass) As String

        If UL Is Nothing Then Return "" Else Return UL.ToString

    End Function

    ''' <summary>
    ''' Assigns value to target and returns it, so an assignment can be used inside an expression.
    ''' </summary>
    Private Shared Function InlineAssignHelper(Of T)(ByRef target As T, value As T) As T
        target = value
        Return value
    End Function

    Private Function InDomain() As Boolean

        'Different as 4th Digit different
        Dim Chk = MainDBPart.Split(".")

        If InStr(IPAddress, Chk(0) & "." & Chk(1)) = 1 Then Return True Else Return False

    End Function

    ''' <summary>
    ''' Counts .TTF and .FON files in the shared Fonts folder. It runs the installer elevated only
    ''' when the count exceeds the saved FontCount. The new count is saved even if launching fails,
    ''' so the installer runs again only once more fonts appear.
    ''' </summary>
    Private Sub InstallFonts()

        ' Only run once..kind of - runs the EXE to add the files to the system
        Dim FCount As Long = 0
        Dim FontPath As New DirectoryInfo("\\" & DbHost & "\" & LocalResourcePrefix & "\Fonts")
        If FontPath.Exists Then
            For Each FF In FontPath.GetFiles
                Select Case FF.Extension.ToUpper
                    Case ".TTF", ".FON"
                        FCount += 1
                End Select
            Next
            If My.Settings.FontCount < FCount Then
                Try
                    Dim PRUN As New Process
                    PRUN.StartInfo.UseShellExecute = True
                    PRUN.StartInfo.WindowStyle = System.Diagnostics.ProcessWindowStyle.Hidden
                    PRUN.StartInfo.FileName = "\\" & DbHost & "\" & LocalResourcePrefix & "\Fonts\LorbeFen Add Fonts.exe"
                    PRUN.StartInfo.WorkingDirectory = "\\" & DbHost & "\" & LocalResourcePrefix & "\Fonts\"
                    PRUN.StartInfo.Arguments = "/copy"
                    PRUN.StartInfo.Verb = "runas"
                    PRUN.Start()
                Catch ex As Exception

                End Try
                My.Settings.FontCount = FCount
                My.Settings.Save()
            End If
        End If

    End Sub

    Private Function IsNonAlphanumeric(Txt As Char) As Boolean

        IsNonAlphanumeric = True
        Dim Ch As Integer = Asc(Txt)
        ' Only ASCII 0-9 (48-57), A-Z (65-90) and a-z (97-122) count as alphanumeric, so accented
        ' letters, spaces and symbols all return True.
        If (Ch >= 48 AndAlso Ch <= 57) OrElse (Ch >= 65 AndAlso Ch <= 90) OrElse (Ch >= 97 AndAlso Ch <= 122) Then IsNonAlphanumeric = False

    End Function

    Private Function IsUsingRender(CID As Long, Optional IgnoreUpdate As Boolean = False) As Boolean

        Dim FinalAnswer As Boolean = False

        ' Character 8 of AccessLevel is the render level, so AccessLevel must be at least 9
        ' characters long. The playlist check runs only when connected to the main database.
        If Val(AccessLevel.Substring(8, 1)) > 0 Then
            If DbHost = MainDB Then
                'See if this Playlist has something being sent to the Render machine
                If DBReturn("SELECT PID FROM playlist WHERE CID=" & CID & " AND MainControl<0") > 0 Then FinalAnswer = True
            End If
        End If

        ' UserUpdate passes IgnoreUpdate True so that looking at another user's company does not
        ' change the shared UsingRender flag.
        If IgnoreUpdate = False Then UsingRender = FinalAnswer

        Return FinalAnswer

    End Function

    Private Sub LogIt(SS As String)

        Dim RS As String = LogItDo(SS)
        ' LogItDo returns the text to show; an empty result leaves the status bar as it is.
        If RS.Length > 0 Then DoST("STLog", RS)

    End Sub

    ''' <summary>
    ''' Returns the length of the common leading run, comparing case-sensitively. "abcd" against
    ''' "abxy" gives 2.
    ''' </summary>
    Private Function MatchCount(Tst As String, Chk As String) As Integer

        Dim MC As Integer = 0
        For Loopy = 0 To Math.Min(Tst.Length, Chk.Length) - 1
            If Tst.Substring(Loopy, 1) <> Chk.Substring(Loopy, 1) Then Exit For
            MC += 1
        Next
        Return MC

    End Function

    ''' <summary>
    ''' Measures text with a TextBlock that is never shown. Infinite available size means it wraps
    ''' only at explicit line breaks. Style and weight names such as "Italic" and "Bold" go through
    ''' the WPF converters, which throw on unknown names.
    ''' </summary>
    Private Function MeasureString(Txt As String, FontName As String, FontSize As Double, FontStyle As String, FontWeight As String) As Point

        Dim MeasureBlock As New TextBlock With {
            .FontFamily = New FontFamily(FontName),
            .FontSize = FontSize,
            .FontStyle = DirectCast(New FontStyleConverter().ConvertFromString(FontStyle), FontStyle),
            .FontWeight = DirectCast(New FontWeightConverter().ConvertFromString(FontWeight), FontWeight)
        }
        MeasureBlock.Text = Txt
        MeasureBlock.TextWrapping = TextWrapping.Wrap

        Dim RetVal As New Point
        MeasureBlock.Measure(New Size(Double.PositiveInfinity, Double.PositiveInfinity))
        MeasureBlock.Arrange(New Rect(MeasureBlock.DesiredSize))
        RetVal.X = MeasureBlock.ActualWidth
        RetVal.Y = MeasureBlock.ActualHeight
        Return RetVal

    End Function


    ''' <summary>
    ''' Moves a file by copying with overwrite and then deleting the source. It returns 0 on
    ''' success, -1 if the source is missing, -2 if the copy fails, and -3 if the copy succeeded but
    ''' the delete failed, leaving both files in place.
    ''' </summary>
    Private Function MoveFile(OldName As String, NewName As String) As Integer

        Dim Errored As Integer = 0

        Dim MoveF As New FileInfo(OldName)
        If MoveF.Exists Then
            Try
                MoveF.CopyTo(NewName, True)
                Try '2024-08-07 moved delete to inner try so we can separate errors and ignore error if copy is complete, freeing the file before Delete
                    MoveF.Delete()
                Catch ex As Exception
                    Errored = -3
                End Try
            Catch ex As Exception
                Errored = -2
            End Try
        Else
            Errored = -1
        End If

        Return Errored

    End Function

    Private Function NetworkConnect(NetHost As String) As Boolean

        ' Stores the credentials for MainDB with cmdkey, runs minimized and waits for it to
        ' finish. The result of RunProgram is not passed on.
        RunProgram("cmdkey.exe", "/add:" & MainDB & " /user:" & VPNUser & " /pass:" & VPNPass, True, True)
        Return True

    End Function


    Private Function NetworkDisconnect(NetHost As String) As Boolean

        RunProgram("cmdkey.exe", "/delete:" & MainDB, True, True)
        Return True

    End Function

    ''' <summary>
    ''' Passes host, username, the 16-character account password and the template ID through
    ''' application-wide properties, then opens PlayerWindow as a topmost modal dialog. The
    ''' 16-character prefix matches what UserApp_Click sets as the MySQL password.
    ''' </summary>
    Private Sub PreviewTemplate(TID As Long)

        Try
            Application.Current.Properties("Data") = DbHost
            Application.Current.Properties("User") = UName
            Application.Current.Properties("Pass") = UPass.Substring(0, 16)
            Application.Current.Properties("Temp") = TID
            Dim NewStart As New PlayerWindow
            NewStart.Topmost = True
            NewStart.ShowInTaskbar = False
            NewStart.ShowDialog()
        Catch ex As Exception
            LogIt("FAILED to preview " & TempList.SelectedItem.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Strips a fixed set of separator and symbol characters, including spaces. For example, "a
    ''' b/c:1" becomes "abc1".
    ''' </summary>
    Private Function RemoveIC(PInfo As String) As String

        PInfo = PInfo.Replace("/", "")
        PInfo = PInfo.Replace("\", "")
        PInfo = PInfo.Replace("[", "")
        PInfo = PInfo.Replace("]", "")
        PInfo = PInfo.Replace(":", "")
        PInfo = PInfo.Replace(";", "")
        PInfo = PInfo.Replace("|", "")
        PInfo = PInfo.Replace("=", "")
        PInfo = PInfo.Replace(",", "")
        PInfo = PInfo.Replace("+", "")
        PInfo = PInfo.Replace("*", "")
        PInfo = PInfo.Replace("?", "")
        PInfo = PInfo.Replace("<", "")
        PInfo = PInfo.Replace(">", "")
        PInfo = PInfo.Replace("@", "")
        PInfo = PInfo.Replace("""", "")
        PInfo = PInfo.Replace(" ", "")
        Return PInfo

    End Function


    ''' <summary>
    ''' Strips only the characters Windows rejects in file names. Spaces and other punctuation are
    ''' kept.
    ''' </summary>
    Private Function RemoveFile(PInfo As String) As String

        PInfo = PInfo.Replace("/", "")
        PInfo = PInfo.Replace("\", "")
        PInfo = PInfo.Replace(":", "")
        PInfo = PInfo.Replace("|", "")
        PInfo = PInfo.Replace("*", "")
        PInfo = PInfo.Replace("?", "")
        PInfo = PInfo.Replace("<", "")
        PInfo = PInfo.Replace(">", "")
        PInfo = PInfo.Replace("""", "")
        Return PInfo

    End Function

    ''' <summary>
    ''' FromSeconds throws for NaN or out-of-range values; in that case one second is returned
    ''' instead.
    ''' </summary>
    Private Function ReturnTimespan(Secs As Double) As Timespan

        Dim FT As Timespan
        Try
            FT = Timespan.FromSeconds(Secs)
            Return FT
        Catch ex As Exception
            Return Timespan.FromSeconds(1)
        End Try

    End Function

    ''' <summary>
    ''' Queues a task for the poller and adds a status entry keyed "RP" plus its ID. When the worker
    ''' is already running, its loop picks up the new entry on the next pass.
    ''' </summary>
    Private Sub RPBW_Start(RPID As Integer, Title As String, Cmd As String, PID As Long)

        ' The worker walks and trims the list on its own thread, so each change is locked.
        SyncLock RPBWList
            RPBWList.Add(New ListClass(RPID, Title, Cmd, "RP" & RPID, PID))
        End SyncLock
        STComboAdd("RP" & RPID, Title)
        If PlayBackWorker.IsBusy = False Then PlayBackWorker.RunWorkerAsync()

    End Sub

    ''' <summary>
    ''' Polls queued tasks until the list is empty. Each pass copies the list under lock, reads each
    ''' task's mods row, updates or replaces its status on the UI thread, and marks finished tasks
    ''' with ID 0. Marked tasks are then removed under lock, and the worker waits five seconds
    ''' before refreshing the mods view and polling again.
    ''' </summary>
    Private Sub RPBW_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles PlayBackWorker.DoWork

        Do While RPBWList.Count > 0
            Dim Tasks As ListClass()
            SyncLock RPBWList
                Tasks = RPBWList.ToArray
            End SyncLock
            For Each rp In Tasks
                If rp.ID > 0 Then
                    Dim SQL As String = "SELECT Ok,Command,0 AS Pect,Error,Item,Error FROM mods WHERE MID=" & rp.ID
                    If DbHost = MainDB Then SQL = "SELECT mods.Ok, mods.Pect, rendertask.RTPect, rendertask.RTTitle, rendertask.RTStatus, mods.ErrLog FROM mods LEFT JOIN rendertask ON mods.RTID = rendertask.RTID WHERE mods.MID=" & rp.ID
                    Dim DB = DBReadSingle(SQL)
                    ' An ID of 1 from the read means the task has finished. Any other value means
                    ' it is still in progress and its status is updated.
                    If DB.ID <> 1 Then
                        If DB.Name = "1" Then
                            Me.Dispatcher.BeginInvoke(
                                DispatcherPriority.Normal,
                                Sub()
                                    DoProg("RP" & rp.ID, 1000)
                                End Sub
                            )
                        Else
                            Me.Dispatcher.BeginInvoke(
                                DispatcherPriority.Normal,
                                Sub()
                                    TaskReplace(rp.ID, DB.Name, TitleReplace(rp.Name, DB.Name), PColor(DB.Value, 10, "Green", "Red"), Val(DB.Data), DB.Tag)
                                End Sub
                            )
                        End If
                    Else
                        ' Invoke waits until the UI status entry is replaced before the task is
                        ' marked for removal.
                        Me.Dispatcher.Invoke(
                                DispatcherPriority.Normal,
                                Sub()
                                    TaskReplace(rp.ID, -1, "", "", 0)
                                End Sub
                            )
                        Select Case rp.Data
                            Case "GETV", "SETV"
                                DBExecute("UPDATE mods SET PID=" & rp.Value & " WHERE MID=" & rp.ID, "")
                        End Select
                        ' ID 0 excludes the task from polling and marks it for removal below.
                        rp.ID = 0
                    End If
                End If
                If PlayBackWorker.CancellationPending Then Exit For
            Next
            SyncLock RPBWList
                ' Removal runs from the end of the list so earlier indexes stay valid.
                For x = RPBWList.Count - 1 To 0 Step -1
                    If RPBWList(x).ID = 0 Then RPBWList.RemoveAt(x)
                Next
            End SyncLock
            ' The wait is five 1-second sleeps so cancellation is seen within about a second.
            For x = 1 To 5 'Pause before trying again
                If PlayBackWorker.CancellationPending Then Exit Sub
                Thread.Sleep(1000)
            Next
            Me.Dispatcher.BeginInvoke(
            DispatcherPriority.Normal,
            Sub()
                PlayRefreshMods()
            End Sub
            )
        Loop

    End Sub

    ''' <summary>
    ''' Starts a process with the given window style and optionally waits for it to exit. It returns
    ''' False only when starting or waiting throws. An empty Args leaves the arguments unset.
    ''' </summary>
    Private Function RunProgram(Filename As String, Args As String, WaitTillClose As Boolean, Optional RunMin As Boolean = False) As Boolean

        Try
            Dim BP As New Process
            BP.StartInfo.FileName = Filename
            If RunMin Then
                BP.StartInfo.WindowStyle = System.Diagnostics.ProcessWindowStyle.Minimized
            Else
                BP.StartInfo.WindowStyle = System.Diagnostics.ProcessWindowStyle.Normal
            End If
            If Not Args = "" Then BP.StartInfo.Arguments = Args
            BP.Start()
            If WaitTillClose Then BP.WaitForExit()
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function

    Private Sub SelectUpdate(ChooseSelect As String)
        'See if we need to update the Select Boxes

        CancelSelect = True

        If ChooseSelect = "Both" Or ChooseSelect = "Cust" Then
            Dim iCust As Long = GetID(SelCust.SelectedItem)
            ' The current company is kept, falling back to the user's own. Company 1 sees every
            ' company, while others see only their own.
            If iCust = 0 Then iCust = UCID
            'Always reload this
            If UCID = 1 Then
                FillList("SelCust", "", iCust)
            Else
                FillList("SelCust", "WHERE CID=" & UCID, iCust)
            End If
        End If

        If ChooseSelect = "Both" Or ChooseSelect = "Play" Then

            Dim SPID As Long = 0
            ' SXPID remembers the playlist that was selected before reloading, or -1 if none.
            ' "Both" passes -1 to FillList instead of 0.
            Dim SXPID As Long = -1
            If SelPlay.SelectedItem IsNot Nothing Then SXPID = SelPlay.SelectedItem.ID
            If ChooseSelect = "Both" Then SPID = -1
            If UCID = 1 Then
                FillList("SelPlay", "", SPID)
            Else
                FillList("SelPlay", "WHERE CID=" & UCID, SPID)
            End If
            'Now find the playlist they were previously on and setup everything
            If SXPID = -1 Then
                ' CancelSelect is cleared before choosing a default so this selection is handled
                ' normally. On the main database, a two-item list whose second item starts with
                ' "Virtual" selects that item; otherwise the first item is chosen.
                CancelSelect = False

                'Trying to model for the 'virtual' playlist..start on the real one first
                If DbHost = MainDB Then
                    If SelPlay.Items.Count = 2 Then
                        If SelPlay.Items(1).Name.StartsWith("Virtual", StringComparison.Ordinal) Then
                            SelPlay.SelectedIndex = 1 'Doesn't seem right but this is the Virtual List
                        Else
                            SelPlay.SelectedIndex = 0
                        End If
                    Else
                        SelPlay.SelectedIndex = 0
                    End If
                Else
                    'The NOW boxes face the other way
                    If SelPlay.Items.Count = 2 Then
                        SelPlay.SelectedIndex = 1
                    End If
                End If

            Else
                ' FindSelPlay returns the new index of the previous playlist. -1 means it is gone,
                ' so the first item is selected and handled normally.
                Dim NP = FindSelPlay(SXPID)
                If NP = -1 Then
                    CancelSelect = False
                    SelPlay.SelectedIndex = 0
                Else
                    SelPlay.SelectedIndex = NP
                End If
            End If
        Else
            'Only update the playlist box if it only has one line in it
            If DbHost <> MainDB Then
                If SelPlay.Items.Count = 2 Then SelPlay.SelectedIndex = 1
            End If

        End If
        DoEvents()
        CancelSelect = False

    End Sub

    Private Sub ShowLogNow(Title As String, Log As String, ShowRefresh As Boolean)

        ' With refresh enabled, the log is passed in Tag, the Refresh button is shown and SLog is
        ' moved 29 units down to make room. Otherwise the text is shown directly. The dialog is
        ' modal and owned by this window.
        Dim SL As New ShowLog
        SL.Title = Title
        If ShowRefresh Then
            SL.Tag = Log
            SL.Refresh.Visibility = Visibility.Visible
            SL.SLog.Margin = New Thickness(0, 29, 0, 0)
        Else
            SL.Log.Text = Log
        End If
        SL.Owner = Me
        SL.ShowDialog()

    End Sub

    ''' <summary>
    ''' Adds one media element per "|"-separated file. Z levels count down from the number of
    ''' entries, so "a.jpg|b.mp4|c.png" gives 3, 2 and 1, and the first file is on top. A second
    ''' copy of the first image or video is appended at Z 0. Files matching neither filter still use
    ''' up a level.
    ''' </summary>
    Private Sub SwitcherAdd(SW As SlideShow, Files As String, Width As Double, Height As Double)

        Dim FirstSlide As Object = Nothing
        Dim ZLevel As Integer = (Files.Split("|")).Count
        For Each FL In Files.Split("|")
            If FindExt(FL, Globals.ImageFilters) Then
                SW.Add(SwitcherAddImage(FL, ZLevel, Width, Height, SW.Stretch))
                If FirstSlide Is Nothing Then FirstSlide = SwitcherAddImage(FL, 0, Width, Height, SW.Stretch)
            End If
            If FindExt(FL, Globals.VideoFilters) Then
                SW.Add(SwitcherAddVideo(FL, ZLevel, Width, Height, SW.Stretch))
                If FirstSlide Is Nothing Then FirstSlide = SwitcherAddVideo(FL, 0, Width, Height, SW.Stretch)
            End If
            ZLevel -= 1
        Next
        SW.Add(FirstSlide)

    End Sub

    Private Function SwitcherAddImage(FName As String, ZLevel As Integer, Width As Double, Height As Double, ST As Stretch) As Image

        Dim MediaX As New Image With {
            .Name = "SW" & ZLevel
        }
        MediaX.SetValue(Canvas.LeftProperty, 0.0)
        MediaX.SetValue(Canvas.TopProperty, 0.0)
        MediaX.Width = Width
        MediaX.Height = Height
        MediaX.Tag = FName
        MediaX.SetValue(Panel.ZIndexProperty, ZLevel)
        MediaX.Stretch = ST

        Dim BI As New BitMapImage
        BI.BeginInit()
        ' OnLoad reads the whole image at EndInit so the file is not held open. Freezing lets the
        ' bitmap be used across threads.
        BI.CacheOption = BitmapCacheOption.OnLoad
        BI.UriSource = New Uri(FName)
        BI.EndInit()
        If BI.CanFreeze Then BI.Freeze()
        MediaX.Source = BI
        Return MediaX

    End Function


    Private Function SwitcherAddVideo(FName As String, ZLevel As Integer, Width As Double, Height As Double, ST As Stretch) As MediaElement

        Dim MediaX As New MediaElement With {
            .Name = "SW" & ZLevel
        }
        MediaX.SetValue(Canvas.LeftProperty, 0.0)
        MediaX.SetValue(Canvas.TopProperty, 0.0)
        MediaX.Width = Width
        MediaX.Height = Height
        MediaX.Tag = FName
        MediaX.SetValue(Panel.ZIndexProperty, ZLevel)
        MediaX.Stretch = ST
        ' The video source is only set here; when playback starts is left to the element's own
        ' settings.
        MediaX.Source = New Uri(FName)
        Return MediaX

    End Function

    Private Sub TryRegisterName(Name As String, Obj As Object)

        ' RegisterName throws when the name is already taken. The old registration is then removed
        ' and replaced, so the latest object wins.
        Try
            RegisterName(Name, Obj)
        Catch ex As Exception
            UnregisterName(Name)
            RegisterName(Name, Obj)
        End Try

    End Sub

    ''' <summary>
    ''' Encrypts the UTF-16 bytes of Txt with the key from TxtCD and returns Base64. The output
    ''' depends only on Txt and Key. An 8-character password is 16 bytes and pads to 24, which gives
    ''' 32 Base64 characters, so the 16-character prefix used in UserApp_Click is always available.
    ''' </summary>
    Private Function TxtEC(Txt As String, Key As String) As String
        ' Function to Encode the password/username with a variable key

        Dim DES As TripleDES = TxtCD(Key)
        ' Convert string to byte array
        Dim buffer() As Byte = System.Text.Encoding.Unicode.GetBytes(Txt)
        ' encrypt key
        Dim Desencrypt As ICryptoTransform = DES.CreateEncryptor()
        ' Return Base 64 string
        Return Convert.ToBase64String(Desencrypt.TransformFinalBlock(buffer, 0, buffer.Length))

    End Function

    ''' <summary>
    ''' Reverses TxtEC with the same key. Bad Base64 or a wrong key throws, and UserUpdate catches
    ''' this to leave the password box empty.
    ''' </summary>
    Private Function TxtDC(CTxt As String, Key As String) As String
        ' Function to decrypt the password/username with matching Key

        ' Convert Base64 encrypted value to byte array
        Dim buffer() As Byte = Convert.FromBase64String(CTxt)
        ' The key must be the same username used to encrypt, so renaming a user requires
        ' re-encryption.
        Dim DES As TripleDES = TxtCD(Key)
        Dim TDESDecrypt As ICryptoTransform = DES.CreateDecryptor()
        ' grab decrypted bytes
        Dim DeBuff() As Byte = TDESDecrypt.TransformFinalBlock(buffer, 0, buffer.Length)
        ' Return deencrypted string
        Return System.Text.Encoding.Unicode.GetString(DeBuff)

    End Function

    ''' <summary>
    ''' Builds the TripleDES cipher used by TxtEC and TxtDC. The MD5 of the key's UTF-16 bytes gives
    ''' the 16-byte key.
    ''' </summary>
    Private Function TxtCD(Key As String) As TripleDES

        ' MD5 to reduce Key
        Dim hashmd5 As New MD5CryptoServiceProvider
        TxtCD = New TripleDESCryptoServiceProvider
        TxtCD.Key = hashmd5.ComputeHash(System.Text.Encoding.Unicode.GetBytes(Key))
        ' BlockSize is 64 bits, so the bound is 64/8-1 = 7 and the IV is a new 8-byte array. Every
        ' call therefore uses the same IV.
        TxtCD.IV = New Byte((TxtCD.BlockSize / 8) - 1) {}

    End Function

    ''' <summary>
    ''' When the Digital or Schedule button is disabled, requests for index 2 or 3 are sent to the
    ''' Template tab (4) instead.
    ''' </summary>
    Private Sub UpdateCheckControl(Index As Integer, Optional WH As String = "", Optional ListID As Long = 0)
        'This will check access before Updating

        'If user has no-designer access - undo button, and only allow Template(4) To be seen 
        If DigiC.IsEnabled = False And Index = 2 Then Index = 4
        If ScheC.IsEnabled = False And Index = 3 Then Index = 4
        UpdateControl(Index, WH, ListID)

    End Sub

    ''' <summary>
    ''' Switches to a tab: highlights its button, selects the tab, stores the index in Tabs.Tag and
    ''' loads that tab's lists with nothing or ListID selected. The render monitor is cancelled
    ''' before the new index replaces the old one in Tabs.Tag.
    ''' </summary>
    Private Sub UpdateControl(Index As Integer, Optional WH As String = "", Optional ListID As Long = 0)
        ' Leaving the System tab stops its render monitor; opening it again only refreshes it.
        If Tabs.Tag = 5 And Index <> 5 Then
            If SystRendBW.IsBusy Then
                SystRendBW.CancelAsync()
            End If
        End If


        ' Every navigation button goes back to the login button's background, and only the chosen
        ' one is then set to LightSeaGreen.
        Dim C1 As Brush = Brushes.LightSeaGreen
        CustC.Background = LoginButt.Background
        UserC.Background = LoginButt.Background
        TempC.Background = LoginButt.Background
        DigiC.Background = LoginButt.Background
        DigiC.Background = LoginButt.Background
        ScheC.Background = LoginButt.Background
        ProdC.Background = LoginButt.Background
        PlayC.Background = LoginButt.Background
        SystC.Background = LoginButt.Background
        LogoC.Background = LoginButt.Background

        STPos.Text = BDVersion
        STLog.Text = ""

        MainTab.SelectedIndex = 1
        Tabs.SelectedIndex = Index
        Tabs.Tag = Index

        Select Case Index
            Case 0
                UserC.Background = C1
                UserListFillList(0)
                UserUpdate(-1) 'Nothing selected

            Case 1
                CustC.Background = C1
                CustListFillList(0)
                CustUpdate(-1)

            Case 2
                'This should mean there is only ONE TID
                DigiC.Background = C1
                DigiListFillList(ListID)
                DigiTempListFillList(-1)
                ' The list is filled with the original ListID. Then 0 becomes -1 so DigiUpdate
                ' starts with no selection.
                If ListID = 0 Then ListID = -1 'Need to cancel selection
                DigiUpdate(ListID)
                DigitalA = False

            Case 3
                ScheC.Background = C1
                FillList("SchePlayList", WH, ListID)
                ' A single playlist is selected automatically. With nothing selected, the schedule
                ' form is cleared.
                If SchePlayList.Items.Count = 1 Then SchePlayList.SelectedIndex = 0
                If SchePlayList.SelectedIndex = -1 Then ScheUpdate(-1)

            Case 4
                TempC.Background = C1
                TempListG.Visibility = Visibility.Visible
                FillList("SelectGroupV", "", -1)
                TemplateA = False
                TempListFillList(0) 'Always
                CurrentSelection = Nothing
                ' A template still selected after the refill keeps edit mode; otherwise the
                ' template form is cleared.
                If TempList.SelectedIndex > -1 Then
                    TempList.Tag = TempList.SelectedIndex
                    TempApp.Tag = "EDIT"
                    TemplateA = False
                Else
                    TempUpdate(-1)
                End If
                TCResize.Visibility = Visibility.Collapsed
                TempTB12.IsEnabled = UsingRender
                UpdateProp()

            Case 7
                ProdC.Background = C1
                ProdGroupListFillList(0)
                ProdGroupUpdate(-1)

            Case 6
                'This screen has sub screens to Preview TimeLine Stuff & Params
                PlayC.Background = C1
                PlayListFillList(0)
                ' Each screen's size box, PlaySize1 to PlaySize{MaxScrn}, is filled using the same
                ' WH filter.
                For Scrn = 1 To MaxScrn
                    FillList("PlaySize" & Scrn.ToString, WH, 0)
                Next
                If PlayList.SelectedItem IsNot Nothing Then
                    PlayUpdate(PlayList.SelectedIndex)
                Else
                    PlayUpdate(-1)
                End If
                ' With only one playlist, it is selected and PlayChange is called directly to load
                ' it.
                If PlayList.Items.Count = 1 Then
                    PlayList.SelectedIndex = 0
                    PlayChange()
                End If

            Case 5
                'Date Control
                SystRendTask.Tag = ""
                SystPreviewTask.Tag = ""
                SystUpdate()
                SystC.Background = C1

        End Select

    End Sub


End Class
