Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Partial Public Class MainWindow
    Inherits Window

#Region " Start "
#Region " - Main "
    ''' <summary>
    ''' Checking "no reboot" clears the hour and minute selections. PlayApp_Click then leaves
    ''' RebootTime empty instead of reading those boxes.
    ''' </summary>
    Private Sub PlayNoReboot_Checked(sender As Object, e As RoutedEventArgs) Handles PlayNoReboot.Checked
        PlayRebootH.SelectedIndex = -1
        PlayRebootM.SelectedIndex = -1
    End Sub
    ''' <summary>
    ''' Unchecking puts 04:00 back in the hour and minute boxes, so a reboot time is shown again.
    ''' </summary>
    Private Sub PlayNoReboot_Unchecked(sender As Object, e As RoutedEventArgs) Handles PlayNoReboot.Unchecked
        PlayRebootH.Text = "04"
        PlayRebootM.Text = "00"
    End Sub
    ''' <summary>
    ''' Picking an hour means a reboot is wanted, so the no-reboot box is cleared. The -1 test skips
    ''' the deselection that PlayNoReboot_Checked itself causes; without it, checking the box would
    ''' uncheck it again straight away.
    ''' </summary>
    Private Sub PlayRebootH_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles PlayRebootH.SelectionChanged
        If PlayRebootH.SelectedIndex <> -1 Then
            If PlayNoReboot.IsChecked Then
                PlayNoReboot.IsChecked = False
            End If
        End If
    End Sub
    ''' <summary>
    ''' Works like PlayRebootH_SelectionChanged, but for the minute box, with the same -1 guard.
    ''' </summary>
    Private Sub PlayRebootM_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles PlayRebootM.SelectionChanged
        If PlayRebootM.SelectedIndex <> -1 Then
            If PlayNoReboot.IsChecked Then
                PlayNoReboot.IsChecked = False
            End If
        End If
    End Sub
#End Region

#Region " Apply Changes "
    ''' <summary>
    ''' Validates the form, then inserts or updates the player row, depending on whether PlayApp.Tag
    ''' is "ADD". For the four connecting types it (re)creates the player's database login. It
    ''' writes NOTE and EMAIL rows to mods. After any successful save of a virtual type, it queues
    ''' MOD rows that refresh virtual players and send device stop or go commands when the On Stop
    ''' state changed.
    ''' </summary>
    Private Sub PlayApp_Click(sender As Object, e As RoutedEventArgs) Handles PlayApp.Click
        ' The checks run in order and each failure overwrites Err and Fld, so only the last
        ' failing check is reported. For example, an empty name with no site selected reports
        ' "Player Name is required!" and focuses PlayName.
        Dim Err As String = ""
        Dim Fld As String = ""
        Dim SID As Long = 0
        Dim Check As Boolean = False
        PlayName.Text = PlayName.Text.Trim
        ' The three serial lengths are summed. For example, 8+6+5=19 is rejected, while 8+6+6=20
        ' passes.
        If (PlaySNCPU.Text.Length + PlaySNLAN.Text.Length + PlaySNHD.Text.Length) < 20 Then
            Fld = "PlaySNCPU"
            Err = "Player Motherboard/Network/Harddrive serial numbers combined must be more than or equal to 20 characters!"
        End If
        If PlaySID.SelectedIndex < 0 Then
            Fld = "PlaySID"
            Err = "You must select a Company/Site!"
        End If
        ' Val gives 0 for empty or non-numeric text, so an empty box fails the lower bound of 1.
        If Val(PlayScreenNo.Text) < 1 Or Val(PlayScreenNo.Text) > Globals.MaxScrn Then
            Fld = "PlayScreenNo"
            Err = "No. of Screens must be filled in and be in the range of 1 to " & Globals.MaxScrn & "!"
        End If
        If PlayName.Text = "" Then
            Fld = "PlayName"
            Err = "Player Name is required!"
        End If
        ' InStr is 1-based and returns 0 when the character is absent, so any position above 0
        ' means an "&" was found.
        If InStr(PlayName.Text, "&") > 0 Then
            Fld = "PlayName"
            Err = "Player Name cannot have the & character!"
        End If
        ' SID stays 0 when no site is selected. That case already set Err above, so nothing is
        ' written with it.
        If PlaySID.SelectedIndex > -1 Then
            SID = GetID(PlaySID.SelectedItem)
        End If
        ' BC is stored in the BitCode column: 1 when Training is checked, otherwise 0.
        Dim BC As Integer = 0
        If PlayTraining.IsChecked Then BC += 1
        If Err = "" Then
            DoSTLog("Applying Player Settings ...", True)
            ' The database login name and password are derived from the three serials through
            ' GetPlayerInfo. The GRANT statements below use only their first 16 characters.
            Dim Usr As String = GetPlayerInfo("User", PlaySNCPU.Text, PlaySNLAN.Text, PlaySNHD.Text)
            Dim Pwd As String = GetPlayerInfo("Password", PlaySNCPU.Text, PlaySNLAN.Text, PlaySNHD.Text)
            Dim RebootTime = ""
            Dim UT As Integer = Globals.PTGet(PlayTypeGet)
            Dim NPID As Long = 0
            ' The reboot time is stored as hour and minute joined by a colon. It stays empty when
            ' no reboot is set.
            If Not PlayNoReboot.IsChecked Then RebootTime = Globals.DBs(PlayRebootH.SelectedItem.ToString & ":" & PlayRebootM.SelectedItem.ToString)
            If PlayApp.Tag = "ADD" Then ' Add Player
                ' Duplicates are detected by exact name. DBRead returning Nothing is taken as "no
                ' such player".
                Dim DR = DBRead("SELECT PID,Name FROM player WHERE Name='" & Globals.DBs(PlayName.Text) & "'")
                If DR Is Nothing Then ' Player DOES NOT exists
                    ' The VALUES list follows the column list in the same order. Boolean IsChecked
                    ' values are concatenated as the words True or False.
                    If DBExecute("INSERT INTO player (Name,ScreenNo,SNCPU,SNLAN,SNHD,Expires,OnStop,SID,Reboot,STID,MainControl,State,Hardware,SentUSB,DemoTID,BitCode,Network)" & " VALUES (" & "'" & Globals.DBs(PlayName.Text) & "'," & Val(PlayScreenNo.Text) & ",'" & Globals.DBs(PlaySNCPU.Text) & "','" & Globals.DBs(PlaySNLAN.Text) & "','" & Globals.DBs(PlaySNHD.Text) & "'," & Globals.DBDate(PlayExpires.SelectedDate) & "," & PlayOnStop.IsChecked & "," & SID & ",'" & RebootTime & "','" & PlayGetScreens() & "'," & UT & ",'" & Globals.DBs(PlayState.Text) & "','" & Globals.DBs(PlayHardware.Text) & "'," & PlaySentUSB.IsChecked & "," & GetID(PlayDemoTID.SelectedItem) & "," & BC & ",'" & Globals.DBs(PlayNetwork.Text) & "');", "") Then
                        ' The new row's PID is taken from Globals.DBLID before any further
                        ' statement is run, and used for every follow-up row.
                        NPID = Globals.DBLID
                        ' Only the Player, Recorder, RenderM and RenderW types get a database
                        ' login. If the GRANT returns 0, the save still counts as done and Err
                        ' only adds a warning to the status text.
                        Select Case UT
                            Case Globals.Player, Globals.Recorder, Globals.RenderM, Globals.RenderW
                                If DBExecute("GRANT SELECT,UPDATE,INSERT,DELETE ON lorbefen.* TO '" & Globals.DBs(Usr.Substring(0, 16)) & "'@'%' IDENTIFIED BY '" & Globals.DBs(Pwd.Substring(0, 16)) & "';", "") = 0 Then Err = ", could not create database User!"
                        End Select
                        ' Device units are listed only when the type text contains "Device" and
                        ' the current host is the main database.
                        If (PlayTypeGet.Contains("Device")) And Globals.DbHost = Globals.MainDB Then PlayUnitListDB(NPID, Val(PlayScreenNo.Text))
                        PlayListFillList(NPID)
                        SelectUpdate("Play")
                        DBExecute("INSERT INTO mods SET Type='NOTE',Item='System',PID=" & NPID & ",Ok=1,Updated=NOW(),Error='Player Company is " & Globals.DBs(PlaySID.Text) & "';", "")
                        ' Check opens the post-save block below. Switching the Tag to "EDIT" makes
                        ' the next click update this same row rather than add it again.
                        Check = True : PlayApp.Tag = "EDIT" : STLog.Text = "New Player added" & Err
                        ' The e-mail row is queued only when the screen count differs from the
                        ' value kept in PlayScreenNo.Tag.
                        If Not (CBool(PlayScreenNo.Tag = PlayScreenNo.Text)) Then
                            Dim Note As String = "New Player Detail" & vbTab & vbCrLf & vbTab & vbCrLf
                            Note = Note & "Player Name: " & PlayName.Text & vbTab & vbCrLf
                            Note = Note & "Customer/Site: " & PlaySID.Text & vbTab & vbCrLf
                            Note = Note & "Screen No: " & PlayScreenNo.Text & vbTab & vbCrLf
                            Note = Note & "Player Type: " & PlayType.Text & vbTab & vbCrLf
                            Note = Note & "Player State: " & PlayState.Text & vbTab & vbCrLf
                            DBExecute("INSERT INTO mods SET Type='EMAIL',Item='logs@mailhost.example',Command='New Player Added - " & Globals.DBs(PlayName.Text) & "',Ok=1,Updated=NOW(),Error='" & Globals.DBs(Note) & "';", "")
                        End If
                        ' Records the change with code IPLAY for the new PID.
                        BDCChange("New Player " & Globals.DBs(PlayName.Text), "IPLAY", NPID)

                    Else
                        MsgBox("Cannot Create Player " & PlayName.Text & "!", MsgBoxStyle.Critical, "Cannot Create!")
                    End If
                Else ' Player ALREADY exists 
                    ' Read moves to the first matching row; column 1 is the existing name shown in
                    ' the message.
                    DR.Read()
                    MsgBox("Player already exists as " & DR.GetString(1) & "!", MsgBoxStyle.Critical, "Cannot Add!")
                    DR.Close()
                End If
            Else ' EDIT Player
                ' The row is fetched by the PID of the list item whose index is held in
                ' PlayList.Tag. NPID comes from the item selected now. Only when the two agree, or
                ' no row is found, does PNPlayerOk allow the update.
                Dim DR = DBRead("SELECT PID,Name,SNCPU,SNLAN,SNHD FROM player WHERE PID=" & PlayList.Items(PlayList.Tag).Tag & ";")
                NPID = CLng(Val(PlayList.SelectedItem.Tag)) ' Check that PID not changed!
                Dim PNPlayerOk As Boolean = False
                Dim OldUsr As String = ""
                If DR Is Nothing Then ' Player DOES NOT exists
                    PNPlayerOk = True
                Else
                    DR.Read()
                    If Val(DR.GetValue(0)) = NPID Then PNPlayerOk = True ' Player exists
                    ' The old login name is rebuilt from the stored serials, so a login made from
                    ' earlier serials can be dropped before the new one is granted.
                    If PNPlayerOk Then OldUsr = GetPlayerInfo("User", DR.GetValue(2).ToString, DR.GetValue(3).ToString, DR.GetValue(4).ToString)
                    DR.Close()
                End If
                If PNPlayerOk Then
                    If DBExecute("UPDATE player SET Name='" & Globals.DBs(PlayName.Text) & "',ScreenNo=" & Val(PlayScreenNo.Text) & ",SNCPU='" & Globals.DBs(PlaySNCPU.Text) & "',SNLAN='" & Globals.DBs(PlaySNLAN.Text) & "',SNHD='" & Globals.DBs(PlaySNHD.Text) & "',Expires=" & Globals.DBDate(PlayExpires.SelectedDate) & ",OnStop=" & PlayOnStop.IsChecked & ",SID=" & SID & ",Reboot='" & RebootTime & "',STID='" & PlayGetScreens() & "',MainControl=" & UT & ",State='" & Globals.DBs(PlayState.Text) & "',Hardware='" & Globals.DBs(PlayHardware.Text) & "',SentUSB=" & PlaySentUSB.IsChecked & ",DemoTID=" & GetID(PlayDemoTID.SelectedItem) & ",BitCode=" & BC & ",Network='" & Globals.DBs(PlayNetwork.Text) & "' WHERE PID=" & NPID, "") Then
                        Select Case UT
                            Case Globals.Player, Globals.Recorder, Globals.RenderM, Globals.RenderW
                                ' The drop is attempted only when the old name has at least 16
                                ' characters, the length the GRANT uses.
                                If OldUsr.Length >= 16 Then DBExecute("DROP USER '" & Globals.DBs(OldUsr.Substring(0, 16)) & "'@'%';", "")
                                If DBExecute("GRANT SELECT,UPDATE,INSERT,DELETE ON lorbefen.* TO '" & Globals.DBs(Usr.Substring(0, 16)) & "'@'%' IDENTIFIED BY '" & Globals.DBs(Pwd.Substring(0, 16)) & "';", "") = 0 Then Err = ", could not create database User!"
                        End Select
                        ' A site is marked live when one of its players is saved as Live. Nothing
                        ' here sets IsLive back to 0.
                        If PlayState.Text = "Live" Then DBExecute("UPDATE custsite SET IsLive=1 WHERE SID=" & SID & ";", "")
                        If (PlayTypeGet.Contains("Device")) And Globals.DbHost = Globals.MainDB Then PlayUnitListDB(NPID, Val(PlayScreenNo.Text))
                        PlayListFillList(NPID)
                        SelectUpdate("Play")
                        ' PlaySID.Tag holds the company from before this save. A note records the
                        ' old company, and the Tag is then brought up to date on the next line.
                        If CBool(PlaySID.Text <> PlaySID.Tag) Then DBExecute("INSERT INTO mods SET Type='NOTE',Item='System',PID=" & NPID & ",Ok=1,Updated=NOW(),Error='Player Company was " & Globals.DBs(PlaySID.Tag) & "';", "")
                        Check = True : PlaySID.Tag = PlaySID.Text : STLog.Text = "Player updated" & Err
                        ' The same screen-count test as for a new player; this e-mail gives both
                        ' the old and the new count.
                        If Not (CBool(PlayScreenNo.Tag = PlayScreenNo.Text)) Then
                            Dim Note As String = "Updated Player Detail" & vbTab & vbCrLf & vbTab & vbCrLf
                            Note = Note & "Player Name: " & PlayName.Text & vbTab & vbCrLf
                            Note = Note & "Customer/Site: " & PlaySID.Text & vbTab & vbCrLf
                            Note = Note & "Screen No. Was: " & PlayScreenNo.Tag & vbTab & vbCrLf
                            Note = Note & "Screen No. Now: " & PlayScreenNo.Text & vbTab & vbCrLf
                            Note = Note & "Player Type: " & PlayType.Text & vbTab & vbCrLf
                            Note = Note & "Player State: " & PlayState.Text & vbTab & vbCrLf
                            DBExecute("INSERT INTO mods SET Type='EMAIL',Item='logs@mailhost.example',Command='Updated Player - " & Globals.DBs(PlayName.Text) & "',Ok=1,Updated=NOW(),Error='" & Globals.DBs(Note) & "';", "")
                        End If
                        BDCChange("Update Player " & Globals.DBs(PlayName.Text), "UPLAY", NPID)
                    Else
                        MsgBox("Failed to update Player!", MsgBoxStyle.Critical, "Cannot Update!")
                    End If
                Else
                    MsgBox("Player already exists!", MsgBoxStyle.Critical, "Cannot Update!")
                End If
            End If
            ' This block runs only after a successful add or update.
            If Check Then
            Select Case UT
                ' For virtual types, each recorder gets a UPDA row and the render PC gets a UPVP
                ' row, all carrying NPID in Item.
                Case Globals.Demo, Globals.Device, Globals.USB, Globals.Proof, Globals.DemoRend, Globals.DeviceRend, Globals.USBRend ' Demo
                    Dim DR = DBRead("SELECT PID FROM player WHERE MainControl=" & Globals.Recorder & ";")
                    Dim RecList As New List(Of String)
                    If Not (DR Is Nothing) Then
                        ' PIDs are kept as text in RecList; the loop below converts each back to
                        ' Long.
                        Do While DR.Read : RecList.Add(DR.GetInt32(0)) : Loop
                        DR.Close()
                    End If
                    DBExecute("INSERT INTO mods SET Type='MOD',Item='UPVP" & NPID & "',PID=" & GetRendPID() & ",Command='Update to Virtual Player!';", "")
                    For Each PL As Long In RecList
                        DBExecute("INSERT INTO mods SET Type='MOD',Item='UPDA" & NPID & "',PID=" & PL & ",Command='Update to Virtual Player!';", "")
                    Next
                    ' PlayOnStop.Tag holds the On Stop state from the last save (set after this
                    ' block). Only a change queues anything. Going from off to on queues STOP per
                    ' device plus a note and an e-mail. Going from on to off queues OKGO per
                    ' device plus the same.
                    If PlayOnStop.IsChecked Then
                        If PlayOnStop.Tag = False Then  ' add mod to send command!!!
                            If PlayTypeGet.Contains("Device") Then
                                ' GetDevices returns device IDs separated by "|". One STOP row is
                                ' queued per ID.
                                For Each DN In GetDevices(NPID).Split("|"c)
                                    DBExecute("INSERT INTO mods SET Type='MOD',Item='STOP" & DN & "',PID=" & NPID & ",Command='Device " & DN & " ON STOP!';", "")
                                Next
                                PlayRefreshMods()
                            End If
                            Dim Note = "Player put On Stop by " & UserName.Text
                            DBExecute("INSERT INTO mods SET Type='NOTE',Item='System',PID=" & NPID & ",Ok=1,Updated=NOW(),Error='" & Globals.DBs(Note) & "';", "")
                            Dim Email = "Updated Player Detail" & vbTab & vbCrLf & vbTab & vbCrLf
                            Email = Email & "Player Name: " & PlayName.Text & vbTab & vbCrLf
                            Email = Email & "Customer/Site: " & PlaySID.Text & vbTab & vbCrLf
                            Email = Email & "Screen No.: " & PlayScreenNo.Text & vbTab & vbCrLf
                            Email = Email & "Player Type: " & PlayType.Text & vbTab & vbCrLf
                            Email = Email & "Player State: " & PlayState.Text & vbTab & vbCrLf
                            Email = Email & Note & vbTab & vbCrLf
                            ' The player name is prefixed to the note text only after the note is
                            ' stored, so the prefixed form becomes just the e-mail subject.
                            Note = PlayName.Text & " " & Note
                            DBExecute("INSERT INTO mods SET Type='EMAIL',Item='logs@mailhost.example',Command='" & Globals.DBs(Note) & "',Ok=1,Updated=NOW(),Error='" & Globals.DBs(Email) & "';", "")
                        End If
                    ElseIf PlayOnStop.Tag = True Then
                        If PlayTypeGet.Contains("Device") Then
                            For Each DN In GetDevices(NPID).Split("|"c)
                                DBExecute("INSERT INTO mods SET Type='MOD',Item='OKGO" & DN & "',PID=" & NPID & ",Command='Device " & DN & " OFF STOP!';", "")
                            Next
                            PlayRefreshMods()
                        End If
                        Dim Note = "Player took Off Stop by " & UserName.Text
                        DBExecute("INSERT INTO mods SET Type='NOTE',Item='System',PID=" & NPID & ",Ok=1,Updated=NOW(),Error='" & Globals.DBs(Note) & "';", "")
                        Dim Email = "Updated Player Detail" & vbTab & vbCrLf & vbTab & vbCrLf
                        Email = Email & "Player Name: " & PlayName.Text & vbTab & vbCrLf
                        Email = Email & "Customer/Site: " & PlaySID.Text & vbTab & vbCrLf
                        Email = Email & "Screen No.: " & PlayScreenNo.Text & vbTab & vbCrLf
                        Email = Email & "Player Type: " & PlayType.Text & vbTab & vbCrLf
                        Email = Email & "Player State: " & PlayState.Text & vbTab & vbCrLf
                        Email = Email & Note & vbTab & vbCrLf
                        Note = PlayName.Text & " " & Note
                        DBExecute("INSERT INTO mods SET Type='EMAIL',Item='logs@mailhost.example',Command='" & Globals.DBs(Note) & "',Ok=1,Updated=NOW(),Error='" & Globals.DBs(Email) & "';", "")
                    End If
            End Select
            ' Both Tags are reset to the saved values so the next save compares against this one.
            PlayOnStop.Tag = PlayOnStop.IsChecked
            PlaySNCPU.Tag = PlaySNCPU.Text
            End If
            If Check Then PlayRefreshNotes()
            ' Restores the normal mouse cursor and closes the database connection on every save
            ' attempt, successful or not.
            Globals.DBTryClose() : Mouse.OverrideCursor = Nothing
        Else    ' Error something!  
            ' The control named by Fld is found through Tabs.FindName and focused. The two
            ' combo-box fields also have their lists opened.
            MsgBox(Err, MsgBoxStyle.Critical, "Cannot Apply!") : Tabs.FindName(Fld).Focus()
            If Fld = "PlayScreenNo" Then PlayScreenNo.IsDropDownOpen = True
            If Fld = "PlaySID" Then PlaySID.IsDropDownOpen = True
            STLog.Text = "Player NOT updated!"
        End If
    End Sub
    ''' <summary>
    ''' When CheckChanges allows it, the form is reloaded from the selected list entry and set back
    ''' to edit mode. The status text is updated either way.
    ''' </summary>
    Private Sub PlayDis_Click(sender As Object, e As RoutedEventArgs) Handles PlayDis.Click
        If CheckChanges(Tabs.SelectedIndex) Then
            Call PlayUpdate(PlayList.SelectedIndex())
            PlayApp.Tag = "EDIT"
        End If
        STLog.Text = CheckChangesTxt
    End Sub

#End Region

#Region " Form Setup "
    ''' <summary>
    ''' For Demo types, all size boxes PlaySize1 to PlaySize(MaxScrn) follow the one the user
    ''' changed. CancelSelect stops each of those programmatic changes from re-entering this handler
    ''' and cascading.
    ''' </summary>
    Private Sub PlaySize_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If CancelSelect = False Then
            If PlayTypeGet.Contains("Demo") Then
                CancelSelect = True
                For i = 1 To Globals.MaxScrn
                    ' The sender is matched by name so that the box the user changed is not set
                    ' again.
                    If sender.name <> "PlaySize" & i Then DirectCast(Main.FindName("PlaySize" & i), ComboBox).SelectedIndex = sender.SelectedIndex
                Next
                CancelSelect = False
            End If
        End If
    End Sub
#End Region

#End Region

#Region " Changes "
#End Region
End Class
