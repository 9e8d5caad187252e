Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports MySql.Data.MySqlClient

Partial Public Class MainWindow
    Inherits Window

#Region " Player Commands "

    Private Sub PlayDoMod_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles PlayDoMod.SelectionChanged
        ' PlaySetupType clearing the list, and the reset below, raise this with nothing selected.
        If PlayDoMod.SelectedItem Is Nothing Then Exit Sub
        Dim Cmd As String = PlayDoMod.SelectedItem.ToString
        PlayDoMod.SelectedIndex = -1
        PlayModSend(Cmd, PlayCmdAll.IsChecked = True)
    End Sub

    ' One-click forms of three PlayDoMod commands, for company users who do not see PlayDoMod.
    Private Sub PlayModReSync_Click(sender As Object, e As RoutedEventArgs) Handles PlayModReSync.Click
        PlayModSend("Resync. Templates (closes all Templates & starts them from fresh)", False)
    End Sub

    Private Sub PlayModRestart_Click(sender As Object, e As RoutedEventArgs) Handles PlayModRestart.Click
        PlayModSend("Restart Player Program", False)
    End Sub

    Private Sub PlayModUpdate_Click(sender As Object, e As RoutedEventArgs) Handles PlayModUpdate.Click
        PlayModSend("Update Player to Latest Version", False)
    End Sub

    Private Sub PlayDComms_Click(sender As Object, e As RoutedEventArgs) Handles PlayDComms.Click
        PlayModSend("Copy Log from Device(s)", False)
    End Sub

    ''' <summary>
    ''' Queues Cmd, a PlayDoMod item, as MOD rows in mods for the selected player, or for every
    ''' player of its type when AllOfType. Item is the command's code followed by its argument;
    ''' device commands get one row per device of the player (code, device ID, then argument).
    ''' The selected player's rows are followed with RPBW_Start.
    ''' </summary>
    Private Sub PlayModSend(Cmd As String, AllOfType As Boolean)
        If PlayList.SelectedItem Is Nothing Then Exit Sub
        Dim PID As Long = Val(PlayList.SelectedItem.Tag)
        Dim Code As String = "", Arg As String = "", Txt As String = Cmd, PerDevice As Boolean = False
        Select Case Cmd
            Case "Apply Database Command" : Code = "SQLC"
            Case "Backup Player Database to Main" : Code = "BACK"
            Case "Change Player Database" : Code = "CHDB"
            Case "Clear Player Screens (until next half hour)" : Code = "CLRS"
            Case "Copy Log from Device(s)" : Code = "LOGS" : PerDevice = True
            Case "Delete completed commands" : Code = ""
            Case "Displays, Reset Screen Resolution" : Code = "DISP"
            Case "Force Player to update Templates from Main DB and refresh playing Templates" : Code = "TMPA"
            Case "Force Update of Virtual Players" : Code = "UPVP"
            Case "Get Values from Device(s)" : Code = "GETV" : PerDevice = True
            Case "Identify Player Screens" : Code = "IDEN"
            Case "Reboot Player Computer", "Reboot Render Computer" : Code = "REBO"
            Case "Report Connected Workers" : Code = "WORK"
            Case "Report Version of Player", "Report Version of Render" : Code = "VERS"
            Case "Reset Device" : Code = "RESE" : PerDevice = True
            Case "Restart App on Device" : Code = "REST" : PerDevice = True
            Case "Restart Player Program", "Restart Render Program" : Code = "REST"
            Case "Resync. Templates (closes all Templates & starts them from fresh)" : Code = "RSYN"
            Case "Run Command on Player Computer" : Code = "RUNC"
            Case "Set Value on Device(s)" : Code = "SETV" : PerDevice = True
            Case "Start Displaying Content" : Code = "SHOW"
            Case "Status of Device(s)" : Code = "STAT" : PerDevice = True
            Case "Sync data to LorbeFen Cloud" : Code = "SYNC"
            Case "Taskbar, show on Player" : Code = "TASK"
            Case "Update App on Device(s)" : Code = "UPGR" : PerDevice = True
            Case "Update Fonts" : Code = "FONT"
            Case "Update Player to Latest Version", "Update Render to Latest Version" : Code = "UPGR"
            Case "Upload file to Device(s)" : Code = "FILE" : PerDevice = True
            Case "Wipe Device(s)" : Code = "WIPE" : PerDevice = True
            Case Else : Exit Sub
        End Select

        Dim Target As String = "Player " & PlayName.Text
        If AllOfType Then Target = "every " & Globals.PTSet(PlayList.SelectedItem.PlayerType) & " Player"
        If MsgBox(Cmd & " on " & Target & "?", MsgBoxStyle.Question + MsgBoxStyle.YesNo, "Player Command") = MsgBoxResult.No Then Exit Sub

        ' Commands that carry an argument ask for it; cancelling sends nothing.
        Select Case Code
            Case "SQLC"
                Arg = InputBox("Database command to apply on the Player:", Cmd)
                If Arg = "" Then Exit Sub
            Case "RUNC"
                Arg = InputBox("Command to run on the Player computer:", Cmd)
                If Arg = "" Then Exit Sub
            Case "CHDB"
                Arg = InputBox("Database host the Player is to use:", Cmd)
                If Arg = "" Then Exit Sub
            Case "FILE"
                Arg = GetFile("", "Select file to upload...", "")
                If Arg = "" Then Exit Sub
                Arg = "|" & GetSource(Arg)
            Case "SETV"
                ' InputCombo offers the device settings and returns e.g. "RestartTime:04:00".
                Application.Current.Properties("ICLabel") = "Setting"
                Application.Current.Properties("ICData") = "Select Setting|Allow Super User|Change Player Type|Change when Device Restarts|Change consecutive Fail value|Change consecutive Go value|Change consecutive Stop value|Change Hardware OK key value|Change Hardware Back key value|Change Interval between Checks|Change When Device Updates"
                Dim IC As New InputCombo With {.Owner = Me}
                IC.ShowDialog()
                If Application.Current.Properties("ICCancel") = True Then Exit Sub
                Arg = "|" & Application.Current.Properties("ICResult")
                Txt = Application.Current.Properties("ICText")
        End Select

        Dim PIDs As New List(Of Long) From {PID}
        If AllOfType Then
            For Each R As DataRow In PlayDBTable("SELECT PID FROM player WHERE MainControl=@Type AND PID<>@PID;", "@Type", PlayList.SelectedItem.PlayerType, "@PID", PID).Rows
                PIDs.Add(R(0))
            Next
        End If
        For Each P As Long In PIDs
            If Cmd = "Delete completed commands" Then
                TempSaveDBExecute(PlayDBCommand("DELETE FROM mods WHERE Type='MOD' AND Ok=1 AND PID=@PID;", "@PID", P))
            ElseIf Code = "UPVP" Then
                ' The render PC's own update of one virtual player, as PlayApp_Click queues it.
                For Each R As DataRow In PlayDBTable("SELECT PID FROM player WHERE MainControl IN (@Demo,@DemoRend,@USB,@USBRend,@Device,@DeviceRend,@Proof);", "@Demo", Globals.Demo, "@DemoRend", Globals.DemoRend, "@USB", Globals.USB, "@USBRend", Globals.USBRend, "@Device", Globals.Device, "@DeviceRend", Globals.DeviceRend, "@Proof", Globals.Proof).Rows
                    PlayModQueue(P, Code, Code & R(0), "Update to Virtual Player!", False)
                Next
            ElseIf PerDevice Then
                For Each DN As String In GetDevices(P).Split("|"c)
                    If DN <> "" Then PlayModQueue(P, Code, Code & DN & Arg, Txt & " - " & DN, P = PID)
                Next
            Else
                PlayModQueue(P, Code, Code & Arg, Txt, P = PID)
            End If
        Next
        PlayRefreshMods()
    End Sub

    ''' <summary>
    ''' One MOD row for player PID. Get and Set Value go to the render PC, which talks to the
    ''' devices; RPBW_DoWork moves the done row back to PID.
    ''' </summary>
    Private Sub PlayModQueue(PID As Long, Code As String, Item As String, Command As String, Track As Boolean)
        Dim QPID As Long = PID
        If Code = "GETV" Or Code = "SETV" Then QPID = GetRendPID()
        If TempSaveDBExecute(PlayDBCommand("INSERT INTO mods SET Type='MOD',Command=@Command,Item=@Item,PID=@PID;", "@Command", Command, "@Item", Item, "@PID", QPID)) <> 0 And Track Then
            RPBW_Start(Globals.DBLID, Command & " on " & PlayName.Text, Code, PID)
        End If
    End Sub

    Private Sub PlayRefresh_Click(sender As Object, e As RoutedEventArgs) Handles PlayRefresh.Click
        PlayRefreshMods()
    End Sub

    ''' <summary>
    ''' As SystRendTask_MouseDoubleClick: a command whose render task runs is offered for
    ''' cancelling; any other shows its result and log. Row columns as PlayRefreshMods fills them.
    ''' </summary>
    Private Sub PlayModsList_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles PlayModsList.MouseDoubleClick
        If PlayModsList.SelectedItem Is Nothing Then Exit Sub
        Dim MID As Long = Val(GetDataColumn(PlayModsList.SelectedItem, 0, "0"))
        Dim TaskTitle As String = GetDataColumn(PlayModsList.SelectedItem, 1, "No title")
        Dim Log As String = GetDataColumn(PlayModsList.SelectedItem, 4)
        ' Render tasks and command logs are kept on the main database only.
        If Globals.DbHost = Globals.MainDB Then
            Dim DT As DataTable = PlayDBTable("SELECT mods.RTID,rendertask.RTStatus,mods.ErrLog FROM mods LEFT JOIN rendertask ON mods.RTID = rendertask.RTID WHERE mods.MID=@MID;", "@MID", MID)
            If DT.Rows.Count > 0 Then
                Dim RTID As Long = Val(DT.Rows(0)(0).ToString)
                Dim RTStatus As String = DT.Rows(0)(1).ToString
                If RTID > 0 And Not TaskTitle.Contains("Cancelling Render Task") And (RTStatus = "Running" Or RTStatus = "Restarted" Or RTStatus = "Cancelling") Then
                    If MsgBox("Cancel Command " & TaskTitle & "?", MsgBoxStyle.Question + MsgBoxStyle.YesNo, "Cancel Command?") = MsgBoxResult.Yes Then
                        TempSaveDBExecute(PlayDBCommand("UPDATE rendertask SET RTStatus='Cancelling' WHERE (RTStatus='Running' OR RTStatus='Waiting') AND MID=@MID;", "@MID", MID))
                        TempSaveDBExecute(PlayDBCommand("INSERT INTO mods SET Type='MOD',Item=@Item,Command=@Command,PID=@PID;", "@Item", "RTCC" & RTID, "@Command", "Cancelling Render Task " & TaskTitle, "@PID", GetRendPID()))
                        PlayRefreshMods()
                    End If
                    Exit Sub
                End If
                If DT.Rows(0)(2).ToString <> "" Then Log &= If(Log = "", "", vbCrLf & vbCrLf) & DT.Rows(0)(2).ToString
            End If
        End If
        If Log <> "" Then ShowLogNow(TaskTitle, Log, False)
    End Sub

#End Region

#Region " Player Notes "

    Private Sub PlayAddNote_Click(sender As Object, e As RoutedEventArgs) Handles PlayAddNote.Click
        If PlayList.SelectedItem Is Nothing Then Exit Sub
        Dim Note As String = InputBox("Note to add to Player " & PlayName.Text & ":", "Add Note")
        If Note = "" Then Exit Sub
        ' As the notes PlayApp_Click writes, with the user in place of 'System'.
        If TempSaveDBExecute(PlayDBCommand("INSERT INTO mods SET Type='NOTE',Item=@Item,PID=@PID,Ok=1,Updated=NOW(),Error=@Error;", "@Item", UName, "@PID", Val(PlayList.SelectedItem.Tag), "@Error", Note)) <> 0 Then PlayRefreshNotes()
    End Sub

    Private Sub PlayDelNote_Click(sender As Object, e As RoutedEventArgs) Handles PlayDelNote.Click
        If PlayNoteList.SelectedItem Is Nothing Then Exit Sub
        If MsgBox("Delete the selected Note?", vbInformation + vbYesNo, "Delete Note!") = vbYes Then
            If TempSaveDBExecute(PlayDBCommand("DELETE FROM mods WHERE MID=@MID;", "@MID", Val(GetDataColumn(PlayNoteList.SelectedItem, 0, "0")))) <> 0 Then PlayRefreshNotes()
        End If
    End Sub

    Private Sub PlayRefreshNote_Click(sender As Object, e As RoutedEventArgs) Handles PlayRefreshNote.Click
        PlayRefreshNotes()
    End Sub

    ''' <summary>
    ''' Shows the whole text of a note or e-mail. Row columns as PlayRefreshNotes fills them.
    ''' </summary>
    Private Sub PlayNoteList_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles PlayNoteList.MouseDoubleClick
        If PlayNoteList.SelectedItem Is Nothing Then Exit Sub
        Dim Title As String = "Note by " & GetDataColumn(PlayNoteList.SelectedItem, 3)
        If GetDataColumn(PlayNoteList.SelectedItem, 1) = "EMAIL" Then Title = "E-mail to " & GetDataColumn(PlayNoteList.SelectedItem, 3) & " - " & GetDataColumn(PlayNoteList.SelectedItem, 4)
        ShowLogNow(Title, GetDataColumn(PlayNoteList.SelectedItem, 5), False)
    End Sub

    ''' <summary>
    ''' E-mails the player's details with a message, as PlayApp_Click e-mails changes, and keeps it
    ''' among the player's notes.
    ''' </summary>
    Private Sub PlaySend_Click(sender As Object, e As RoutedEventArgs) Handles PlaySend.Click
        If PlayList.SelectedItem Is Nothing Then Exit Sub
        Dim Msg As String = InputBox("Message to send with the details of Player " & PlayName.Text & ":", "Send Player Details")
        If Msg = "" Then Exit Sub
        Dim Email As String = "Player Detail" & vbTab & vbCrLf & vbTab & vbCrLf
        Email = Email & "Player Name: " & PlayName.Text & vbTab & vbCrLf
        Email = Email & "Customer/Site: " & PlaySID.Text & vbTab & vbCrLf
        Email = Email & "Screen No.: " & PlayScreenNo.Text & vbTab & vbCrLf
        Email = Email & "Player Type: " & PlayType.Text & vbTab & vbCrLf
        Email = Email & "Player State: " & PlayState.Text & vbTab & vbCrLf
        Email = Email & "Sent by " & UserName.Text & ": " & Msg & vbTab & vbCrLf
        If TempSaveDBExecute(PlayDBCommand("INSERT INTO mods SET Type='EMAIL',Item=@Item,Command=@Command,PID=@PID,Ok=1,Updated=NOW(),Error=@Error;", "@Item", "logs@mailhost.example", "@Command", "Player Details - " & PlayName.Text, "@PID", Val(PlayList.SelectedItem.Tag), "@Error", Email)) <> 0 Then
            STLog.Text = "Player details sent"
            PlayRefreshNotes()
        End If
    End Sub

#End Region

#Region " Player Computer "

    Private Sub PlayFolder_Click(sender As Object, e As RoutedEventArgs) Handles PlayFolder.Click
        ' The selected company's content folder.
        RunProgram("explorer", "\\" & Globals.DbHost & "\" & Globals.LocalResourcePrefix & "\" & CustomerFolder, False, False)
    End Sub

    Private Sub PlayFiles_Click(sender As Object, e As RoutedEventArgs) Handles PlayFiles.Click
        Dim Host As String = PlayHost()
        If Host <> "" Then RunProgram("explorer", "\\" & Host & "\" & Globals.LocalResourcePrefix, False, False)
    End Sub

    Private Sub PlayRemote_Click(sender As Object, e As RoutedEventArgs) Handles PlayRemote.Click
        Dim Host As String = PlayHost()
        If Host <> "" Then RunProgram("mstsc", "/v:" & Host, False, False)
    End Sub

    ''' <summary>
    ''' The selected player's computer: the database host when connected to the player, otherwise
    ''' the host part of its IPAddress (host[:vpn-octet]).
    ''' </summary>
    Private Function PlayHost() As String
        Dim Host As String = ""
        If PlayList.SelectedItem IsNot Nothing Then
            If Globals.DbHost <> Globals.MainDB Then
                Host = Globals.DbHost
            ElseIf PlayList.SelectedItem.PlayerIPAddress IsNot Nothing Then
                Host = PlayList.SelectedItem.PlayerIPAddress.Split(":")(0)
            End If
        End If
        If Host = "" Then STLog.Text = "Player has no IP Address!"
        Return Host
    End Function

#End Region

#Region " System Tabs "

    Private Sub SystTabs_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles SystTabs.SelectionChanged
        ' Selection changes of the grids and lists on the pages bubble up to here too; the pages
        ' count only while the System tab is open (UpdateControl sets Tabs.Tag).
        If e.Source IsNot SystTabs OrElse Val(Tabs.Tag) <> 5 Then Exit Sub
        If SystTabs.SelectedItem Is SystRendT Then
            SystRendTaskRefresh_Click(Nothing, Nothing)
        Else
            ' As UpdateControl on leaving the System tab.
            If SystRendBW.IsBusy Then SystRendBW.CancelAsync()
            If SystTabs.SelectedItem Is SystContT Then SystRefresh_Click(Nothing, Nothing)
        End If
    End Sub

#End Region

#Region " Player Database "

    ''' <summary>
    ''' A command for SQL with PV as name, value pairs, e.g. ("@PID", 12); run it with
    ''' TempSaveDBExecute.
    ''' </summary>
    Private Function PlayDBCommand(SQL As String, ParamArray PV() As Object) As MySqlCommand
        Dim CMD As New MySqlCommand(SQL)
        For P As Integer = 0 To PV.Length - 2 Step 2
            CMD.Parameters.AddWithValue(PV(P), PV(P + 1))
        Next
        Return CMD
    End Function

    ''' <summary>
    ''' The rows SQL selects, read on a connection of its own; no rows on failure.
    ''' </summary>
    Private Function PlayDBTable(SQL As String, ParamArray PV() As Object) As DataTable
        Dim DT As New DataTable
        Try
            Using Conn As New MySqlConnection(Globals.DbConnectionString)
                Dim CMD As MySqlCommand = PlayDBCommand(SQL, PV)
                CMD.Connection = Conn
                Dim DA As New MySqlDataAdapter(CMD)
                DA.Fill(DT)
            End Using
        Catch ex As Exception
            LogIt("FAILED - " & SQL & " with " & ex.Message)
        End Try
        Return DT
    End Function

#End Region

End Class
