' Builds the per-screen part of the player editor and saves which devices belong to which screen.
' PlaySetupType adapts the editor to the chosen player type and fills PlayScreenNo with the
' allowed screen counts. Picking a count calls PlaySetupScreens, which shows one row of size,
' configuration and device-list controls per screen. Screen settings travel as one string: N size
' codes, then N configuration characters from ScrnConfig; PlaySetupScreens parses it and
' PlayGetScreens rebuilds it. Device IDs are edited by double-click and written to playunit by
' PlayUnitListDB, which can also queue reset or wipe commands in mods.
Imports Awesomium.Core
Imports Awesomium.Windows.Controls
Imports DotRas
Imports System.Net.WebRequestMethods
Imports System.Text.RegularExpressions
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.Wpf
Imports MySql.Data.MySqlClient
Imports File = System.IO.File

Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Shows the first PlaySNo screen rows and hides the rest, then loads each visible row from
    ''' PlayTxt. PID is the saved player whose device assignments are loaded, and 0 means none.
    ''' </summary>
    Private Sub PlaySetupScreens(PlaySNo As Integer, PlayTxt As String, PID As Long)
        Dim PType As String = PlayTypeGet()
        Dim DType As String = PTSet(Player)
        ' PlayTxt must hold exactly two characters per screen, otherwise defaults are used. With
        ' PlaySNo = 3, a wrong-length string becomes "444" plus the first three ScrnConfig
        ' characters. An empty string with PlaySNo = 0 passes this check, and every row is then
        ' hidden.
        If PlayTxt.Length <> PlaySNo * 2 Then
            PlayTxt = New String("4"c, PlaySNo) + ScrnConfig.Substring(0, PlaySNo)
        End If
        ' Loops over all MaxScrn rows, not just PlaySNo, so rows left from a larger count get
        ' hidden and emptied.
        For ScreenNo As Integer = 1 To MaxScrn
            ' Each row's controls are found by name plus the screen number. A row's controls must
            ' all exist for every number up to MaxScrn, or the lines below fail on Nothing.
            Dim PlayScrnGridGName As Grid = Me.PlayScrnGrid.FindName("PlayScrnGrid" + ScreenNo.ToString)
            Dim PlaySizeName As ComboBox = Me.PlayScrnGrid.FindName("PlaySize" + ScreenNo.ToString)
            Dim PlayConfigName As ComboBox = Me.PlayScrnGrid.FindName("PlayConfig" + ScreenNo.ToString)
            Dim PlayLabelName As Label = Me.PlayScrnGrid.FindName("PlayLabel" + ScreenNo.ToString)
            Dim PlayUnitListName As ListBox = Me.PlayScrnGrid.FindName("PlayUnitList" + ScreenNo.ToString)
            If ScreenNo <= PlaySNo Then
                PlayScrnGridGName.Visibility = Visibility.Visible
                ' The seventh character of AccessLevel sets whether the row can be edited. A
                ' missing or non-numeric character gives Val = 0, so the row is shown but
                ' disabled.
                If Val(Mid(AccessLevel, 7, 1)) > 1 Then
                    PlayScrnGridGName.IsEnabled = True
                Else
                    PlayScrnGridGName.IsEnabled = False
                End If
                PlaySizeName.Visibility = Visibility.Visible
                If PType = DType Then PlayConfigName.Visibility = Visibility.Visible Else PlayConfigName.Visibility = Visibility.Hidden

                PlayLabelName.Visibility = Visibility.Visible
                PlayUnitListName.Visibility = Visibility.Visible

                ' The configuration choices are rebuilt as "1" to PlaySNo, so their count always
                ' matches the current screen count.
                PlayConfigName.Items.Clear()
                For C3 As Integer = 1 To PlaySNo
                    PlayConfigName.Items.Add(C3.ToString())
                Next
                ' The size code for screen n is character n-1 of PlayTxt, and FindData turns it
                ' into a list position in that row's size combo.
                PlaySizeName.SelectedIndex = FindData("PlaySize" + ScreenNo.ToString, PlayTxt.Substring(ScreenNo - 1, 1))
                ' The configuration character sits at PlayTxt position PlaySNo+n-1. InStr is
                ' 1-based, so a character that is third in ScrnConfig gives index 2. A character
                ' missing from ScrnConfig gives 0-1 = -1, which leaves the row with no selection.
                PlayConfigName.SelectedIndex = InStr(ScrnConfig, PlayTxt.Substring(PlaySNo + ScreenNo - 1, 1)) - 1

            Else
                PlayScrnGridGName.Visibility = Visibility.Hidden
                PlaySizeName.Visibility = Visibility.Hidden
                PlayConfigName.Visibility = Visibility.Hidden
                PlayLabelName.Visibility = Visibility.Hidden
                PlayUnitListName.Visibility = Visibility.Hidden

                ' Hidden rows lose their device entries so stale IDs are not kept for screens
                ' above the count.
                PlayConfigName.Items.Clear()
                PlayUnitListName.Items.Clear()
            End If

            ' Runs for hidden rows as well. Device lists are read from playunit only for
            ' device-type players on the main database with a saved PID.
            If PType.Contains("Device") And DbHost = MainDB And PID > 0 Then
                FillList("PlayUnitList" + ScreenNo.ToString, "WHERE PID=" & PID & " AND ScreenNo=" & ScreenNo.ToString, 0)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Rebuilds the screen string in the layout PlaySetupScreens parses. All size codes come first,
    ''' then all configuration characters.
    ''' </summary>
    Private Function PlayGetScreens() As String
        Dim NewScreens As String = ""
        Dim TmpScreens As String = ""
        ' The screen count comes from PlayScreenNo's position. Index 2 means three screens, and no
        ' selection gives an empty string.
        For ScreenNo As Integer = 1 To PlayScreenNo.SelectedIndex + 1
            Dim PlaySizeName As ComboBox = Me.PlayScrnGrid.FindName("PlaySize" + ScreenNo.ToString)
            Dim PlayConfigName As ComboBox = Me.PlayScrnGrid.FindName("PlayConfig" + ScreenNo.ToString)

            ' Each listed row's size combo needs a selected item whose Data is the size code, or
            ' this line fails.
            NewScreens &= PlaySizeName.SelectedItem.Data
            ' The configuration position is mapped back to its ScrnConfig character. Position 0
            ' gives the first character, and a row with no selection (-1) makes Substring throw.
            TmpScreens += ScrnConfig.Substring(PlayConfigName.SelectedIndex, 1)
        Next
        ' For two screens with sizes "4" and "2" and configuration positions 1 and 0, the result
        ' is "42" followed by ScrnConfig characters 2 and 1.
        Return (NewScreens & TmpScreens)
    End Function

    Private Sub PlayScreenNo_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles PlayScreenNo.SelectionChanged
        ' Ignore is set while code fills the controls, so the screen rows are rebuilt only on a
        ' user selection.
        If Ignore = False Then
            If PlayList.SelectedItem Is Nothing Then
                ' Passing an empty PlayTxt forces the default sizes and configurations for the new
                ' count. PID 0 skips loading devices when no player is selected in PlayList.
                PlaySetupScreens(PlayScreenNo.SelectedIndex + 1, "", 0)
            Else
                PlaySetupScreens(PlayScreenNo.SelectedIndex + 1, "", PlayList.SelectedItem.Tag)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Saves the device IDs shown in the first MaxScreens device lists into playunit for player
    ''' PID. It does this in three steps: mark each listed device with a shared stamp, then wipe and
    ''' detach every row of this player that did not get the stamp.
    ''' </summary>
    Private Sub PlayUnitListDB(PID As Long, MaxScreens As Integer)
        Dim NowTime As String = "", LblName As String = "PlayUnitList"
        ' The stamp joins the user name and the current time to the second. Every row touched in
        ' this call gets it, and rows still under PID without it are treated as removed.
        NowTime = UName & Format(Now, "yyyyMMddHHmmss")

        For ScreenNo = 1 To MaxScreens
            Dim ChgList As ListBox = Main.FindName(LblName & ScreenNo)
            ' Every item in the list must be a TextBlock, because For Each casts each one.
            For Each DevID As TextBlock In ChgList.Items
                Dim DevList As New List(Of ListClass)
                Dim Changes As Boolean = False
                Dim ds As MySqlDataReader = DBRead("SELECT PUID,PID,ScreenNo FROM playunit WHERE DeviceID='" & MySqlHelper.EscapeString(DevID.Text) & "';")
                ' A row is inserted only when DBRead returns Nothing. If the reader comes back
                ' with no rows, nothing is written for that device.
                If ds IsNot Nothing Then
                    While ds.Read
                        ' Rows are copied into a list and the reader is closed before any update
                        ' runs, so no command runs while the reader is open.
                        DevList.Add(New ListClass(ds.GetInt32(0), DevID.Text, ds.GetInt32(1), ds.GetInt32(2)))
                    End While
                    ds.Close()

                    For Each DItem As ListClass In DevList
                        ' Data holds the row's PID and Type holds its ScreenNo. The same player
                        ' and screen only refreshes the stamp. Any change resets ChangeNo to 0 and
                        ' marks the device as changed.
                        If Val(DItem.Data) = PID Then
                            If Val(DItem.Type) = ScreenNo Then
                                DBExecute("UPDATE playunit SET Updated='" & NowTime & "' WHERE PUID=" & DItem.ID, "")
                            Else
                                DBExecute("UPDATE playunit SET ChangeNo=0,ScreenNo=" & ScreenNo & ",Updated='" & NowTime & "' WHERE PUID=" & DItem.ID, "")
                                Changes = True
                            End If
                        Else
                            DBExecute("UPDATE playunit SET ChangeNo=0,PID=" & PID & ",ScreenNo=" & ScreenNo & ",Updated='" & NowTime & "' WHERE PUID=" & DItem.ID, "")
                            Changes = True
                        End If
                    Next
                Else
                    DBExecute("INSERT INTO playunit SET PID=" & PID & ",ScreenNo=" & ScreenNo & ",DeviceID='" & MySqlHelper.EscapeString(DevID.Text) & "',Updated='" & NowTime & "';", "")
                    Changes = True
                End If

                ' Only render-type players get a command when a device moved or was added. A Reset
                ' command is tried first, and the Wipe command is tried only if the Reset insert
                ' fails.
                If Changes AndAlso PlayTypeGet().Contains("Render") Then
                    If DBExecute("INSERT INTO mods SET Type='MOD',Item='RESE" & MySqlHelper.EscapeString(DevID.Text) & "',PID=" & PID & ",Command='Reset " & MySqlHelper.EscapeString(DevID.Text) & "';", "") Then
                        ' RPBW_Start runs only after its mods row was inserted, and it receives
                        ' the label and the four-letter code of that command.
                        RPBW_Start(DBLID, "Reset " & DevID.Text, "RESE", PID)
                    ElseIf DBExecute("INSERT INTO mods SET Type='MOD',Item='WIPE" & MySqlHelper.EscapeString(DevID.Text) & "',PID=" & PID & ",Command='Wipe " & MySqlHelper.EscapeString(DevID.Text) & "';", "") Then
                        RPBW_Start(DBLID, "Wiping " & DevID.Text, "WIPE", PID)
                    End If
                End If
            Next
        Next
        ' This query must run before the detaching update below, which sets PID to 0. After that
        ' update, these rows would no longer match this player.
        Dim dr As MySqlDataReader = DBRead("SELECT PUID,DeviceID,ChangeNo FROM playunit WHERE PID=" & PID & " AND Updated<>'" & NowTime & "';")
        Dim DevList2 As New List(Of String)
        If dr IsNot Nothing Then
            While dr.Read
                ' Only removed devices with a ChangeNo above 0 are queued for a wipe. Rows at 0
                ' are just detached.
                If dr.GetInt32(2) > 0 Then DevList2.Add(dr.GetString(1))
            End While
            dr.Close()
            For Each dt2 In DevList2
                DBExecute("INSERT INTO mods SET Type='MOD',Item='WIPE" & MySqlHelper.EscapeString(dt2) & "',PID=" & PID & ";", "")
            Next
        End If
        ' Detaches every device of this player not listed in this call by setting PID to 0, so it
        ' stays in playunit but belongs to no player.
        DBExecute("UPDATE playunit SET PID=0 WHERE PID=" & PID & " AND Updated<>'" & NowTime & "';", "")
    End Sub

    Private Sub PlayUP_Click(sender As Object, e As RoutedEventArgs) Handles PlayUP.Click
        ' Both values are looked up from the three serial-number boxes, so those boxes must hold
        ' the player's serials when the button is clicked.
        Dim Cust As String = GetPlayerInfo("User", PlaySNCPU.Text, PlaySNLAN.Text, PlaySNHD.Text)
        Dim Pass As String = GetPlayerInfo("Password", PlaySNCPU.Text, PlaySNLAN.Text, PlaySNHD.Text)

        MsgBox("Player Username - " + Cust + vbCrLf + "Player Password  - " + Pass, MsgBoxStyle.Critical, "Reveal Username/Password")
    End Sub

    ''' <summary>
    ''' Returns "" rather than Nothing when no type is selected, so callers can use Contains and =
    ''' on the result safely.
    ''' </summary>
    Private Function PlayTypeGet() As String
        Dim ReturnTxt As String
        If PlayType.SelectedItem Is Nothing Then
            ReturnTxt = ""
        Else
            ReturnTxt = PlayType.SelectedItem.ToString
        End If
        Return ReturnTxt
    End Function

    Private Sub PlayType_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles PlayType.SelectionChanged
        ' PTGet turns the selected type text into the numeric code that PlaySetupType switches on.
        If Ignore = False Then PlaySetupType(PTGet(PlayTypeGet))

    End Sub

    ''' <summary>
    ''' Shows or hides editor parts and rebuilds the command list in PlayDoMod for player type
    ''' PType. It then resizes PlayScreenNo to the number of screens that type allows.
    ''' </summary>
    Private Sub PlaySetupType(ByVal PType As Integer)
        ' The command list and the send-to-all box are reset before every case, so no command from
        ' the previous type remains.
        PlayDoMod.Items.Clear()
        PlayCmdAll.Visibility = Visibility.Hidden
        PlayCmdAll.IsChecked = False
        ' Types that do not set a count get MaxScrn (14) screens.
        Dim NoOfScreen As Integer = Globals.MaxScrn
        Select Case PType
            ' Blank and All only set the controls listed here. Serial boxes, heights and other
            ' controls keep whatever the previous type left.
            Case -20 'Blank
                PlayConfigGrid.Visibility = Visibility.Visible
                PlayEditGrid.Visibility = Visibility.Visible
                PlayModReSync.Visibility = Visibility.Hidden
                PlayModRestart.Visibility = Visibility.Hidden
                PlayModUpdate.Visibility = Visibility.Hidden
                PlayDoMod.IsEnabled = True
                PlayModsList.IsEnabled = True
                PlayRefresh.IsEnabled = True
                PlayAddNote.IsEnabled = True
                PlayDelNote.IsEnabled = True
                PlayRefreshNote.IsEnabled = True
            Case -10 'All
                PlayConfigGrid.Visibility = Visibility.Hidden
                PlayEditGrid.Visibility = Visibility.Hidden
                PlayModReSync.Visibility = Visibility.Hidden
                PlayModRestart.Visibility = Visibility.Hidden
                PlayModUpdate.Visibility = Visibility.Hidden

            Case Demo, DemoRend 'Demo Player
                PlayConfigGrid.Visibility = Visibility.Visible
                PlaySNCPUl.Content = "Select Demo Template"
                PlayDemoTID.Visibility = Visibility.Visible
                ' The demo template list reuses the serial-number label row, and its Tag is passed
                ' to FillList as the value to select.
                FillList("PlayDemoTID", "", PlayDemoTID.Tag)

                PlayDoMod.Items.Add("Delete completed commands")
                PlayScrnSV.Height = 62
                PlayConfigGrid.Height = 183
                PlayDRefresh.Visibility = Visibility.Hidden
                PlayDComms.Visibility = Visibility.Hidden
                PlaySNCPU.Visibility = Visibility.Hidden
                PlaySNCPUl.Visibility = Visibility.Visible
                PlaySNLAN.Visibility = Visibility.Hidden
                PlaySNLANl.Visibility = Visibility.Hidden
                PlaySNHD.Visibility = Visibility.Hidden
                PlaySNHDl.Visibility = Visibility.Hidden
                PlayUP.Visibility = Visibility.Hidden
                PlayExpires.IsEnabled = True
                ' Empty serial boxes get a fixed digit string for types that hide these boxes. A
                ' later type that shows them will then show that string.
                If PlaySNCPU.Text = "" Then PlaySNCPU.Text = "12345678"
                If PlaySNLAN.Text = "" Then PlaySNLAN.Text = "12345678"
                If PlaySNHD.Text = "" Then PlaySNHD.Text = "12345678"

                PlayEditGrid.Visibility = Visibility.Visible
                PlayModReSync.Visibility = Visibility.Hidden
                PlayModRestart.Visibility = Visibility.Hidden
                PlayModUpdate.Visibility = Visibility.Hidden
            Case Proof, USB, USBRend 'USB or Proof/review/confidence monitoring player
                PlayConfigGrid.Visibility = Visibility.Visible

                PlaySNCPUl.Content = "Motherboard serial number"
                PlayDemoTID.Visibility = Visibility.Hidden

                PlayDoMod.Items.Add("Delete completed commands")
                PlayScrnSV.Height = 62
                PlayConfigGrid.Height = 138
                PlayDRefresh.Visibility = Visibility.Hidden
                PlayDComms.Visibility = Visibility.Hidden
                PlaySNCPU.Visibility = Visibility.Hidden
                PlaySNCPUl.Visibility = Visibility.Hidden
                PlaySNLAN.Visibility = Visibility.Hidden
                PlaySNLANl.Visibility = Visibility.Hidden
                PlaySNHD.Visibility = Visibility.Hidden
                PlaySNHDl.Visibility = Visibility.Hidden
                PlayUP.Visibility = Visibility.Hidden
                PlayExpires.IsEnabled = True
                ' Single-screen types start with size position 4 and are limited to one screen
                ' below.
                PlaySize1.SelectedIndex = 4 '42" TV
                PlaySID.SelectedIndex = 0
                If PlaySNCPU.Text = "" Then PlaySNCPU.Text = "12345678"
                If PlaySNLAN.Text = "" Then PlaySNLAN.Text = "12345678"
                If PlaySNHD.Text = "" Then PlaySNHD.Text = "12345678"

                NoOfScreen = 1

                PlayEditGrid.Visibility = Visibility.Visible
                PlayModReSync.Visibility = Visibility.Hidden
                PlayModRestart.Visibility = Visibility.Hidden
                PlayModUpdate.Visibility = Visibility.Hidden

            Case Recorder, RenderM, RenderW
                PlayConfigGrid.Visibility = Visibility.Visible

                PlaySNCPUl.Content = "Motherboard serial number"
                PlayDemoTID.Visibility = Visibility.Hidden

                PlayDoMod.Items.Add("Delete completed commands")
                ' RenderM gets extra commands and Recorder gets no font update. The version update
                ' is offered only on the main database, so the list differs by type and host.
                If PType = RenderM Then PlayDoMod.Items.Add("Force Update of Virtual Players")
                PlayDoMod.Items.Add("Reboot Render Computer")
                If PType = RenderM Then PlayDoMod.Items.Add("Report Connected Workers")
                PlayDoMod.Items.Add("Report Version of Render")
                PlayDoMod.Items.Add("Restart Render Program")
                If PType = RenderM Then PlayDoMod.Items.Add("Sync data to LorbeFen Cloud")
                If PType <> Recorder Then PlayDoMod.Items.Add("Update Fonts")
                If DbHost = MainDB Then PlayDoMod.Items.Add("Update Render to Latest Version")
                PlayScrnSV.Height = 62
                PlayConfigGrid.Height = 183
                PlayDRefresh.Visibility = Visibility.Hidden
                PlayDComms.Visibility = Visibility.Hidden
                PlaySNCPU.Visibility = Visibility.Visible
                PlaySNCPUl.Visibility = Visibility.Visible
                PlaySNLAN.Visibility = Visibility.Visible
                PlaySNLANl.Visibility = Visibility.Visible
                PlaySNHD.Visibility = Visibility.Visible
                PlaySNHDl.Visibility = Visibility.Visible
                PlayUP.Visibility = Visibility.Visible
                PlayExpires.IsEnabled = True
                PlaySize1.SelectedIndex = 4 '42" TV
                ' FindID picks the PlaySID entry whose ID is 1.
                PlaySID.SelectedIndex = FindID("PlaySID", 1)
                NoOfScreen = 1

                ' Send-to-all is offered only for render types, on the main database, when UCID is
                ' 1.
                If PType <> Recorder And DbHost = MainDB And UCID = 1 Then PlayCmdAll.Visibility = Visibility.Visible

                PlayEditGrid.Visibility = Visibility.Visible
                PlayModReSync.Visibility = Visibility.Hidden
                PlayModRestart.Visibility = Visibility.Hidden
                PlayModUpdate.Visibility = Visibility.Hidden
            Case Device, DeviceRend
                PlayConfigGrid.Visibility = Visibility.Visible

                PlaySNCPUl.Content = "Motherboard serial number"
                PlayDemoTID.Visibility = Visibility.Hidden
                PlayDoMod.Items.Add("Copy Log from Device(s)")
                PlayDoMod.Items.Add("Delete completed commands")
                PlayDoMod.Items.Add("Get Values from Device(s)")
                If PType = DeviceRend Then PlayDoMod.Items.Add("Reset Device")
                PlayDoMod.Items.Add("Restart App on Device")
                PlayDoMod.Items.Add("Set Value on Device(s)")
                PlayDoMod.Items.Add("Status of Device(s)")
                PlayDoMod.Items.Add("Update App on Device(s)")
                PlayDoMod.Items.Add("Upload file to Device(s)")
                PlayDoMod.Items.Add("Wipe Device(s)")

                ' The screen area is made taller for device players, which use the per-screen
                ' device lists.
                PlayScrnSV.Height = 107
                PlayConfigGrid.Height = 183
                PlayDRefresh.Visibility = Visibility.Visible
                PlayDComms.Visibility = Visibility.Visible
                PlaySNCPU.Visibility = Visibility.Hidden
                PlaySNCPUl.Visibility = Visibility.Hidden
                PlaySNLAN.Visibility = Visibility.Hidden
                PlaySNLANl.Visibility = Visibility.Hidden
                PlaySNHD.Visibility = Visibility.Hidden
                PlaySNHDl.Visibility = Visibility.Hidden
                PlayUP.Visibility = Visibility.Hidden
                ' Expiry editing is turned off only for device players.
                PlayExpires.IsEnabled = False
                If PlaySNCPU.Text = "" Then PlaySNCPU.Text = "12345678"
                If PlaySNLAN.Text = "" Then PlaySNLAN.Text = "12345678"
                If PlaySNHD.Text = "" Then PlaySNHD.Text = "12345678"

                PlayModReSync.Visibility = Visibility.Hidden
                PlayModRestart.Visibility = Visibility.Hidden
                PlayModUpdate.Visibility = Visibility.Hidden

                ' The edit grid appears only on the main database when UCID is 1. In every other
                ' setup it is hidden for device players.
                If DbHost = MainDB And UCID = 1 Then
                    PlayEditGrid.Visibility = Visibility.Visible
                Else
                    PlayEditGrid.Visibility = Visibility.Hidden
                End If
            Case Else

                PlayConfigGrid.Visibility = Visibility.Visible

                PlaySNCPUl.Content = "Motherboard serial number"
                PlayDemoTID.Visibility = Visibility.Hidden

                PlayDoMod.Items.Add("Apply Database Command")
                PlayDoMod.Items.Add("Backup Player Database to Main")
                If DbHost = MainDB Then PlayDoMod.Items.Add("Change Player Database")
                PlayDoMod.Items.Add("Clear Player Screens (until next half hour)")
                PlayDoMod.Items.Add("Delete completed commands")
                PlayDoMod.Items.Add("Displays, Reset Screen Resolution")
                If DbHost = MainDB Then PlayDoMod.Items.Add("Force Player to update Templates from Main DB and refresh playing Templates")
                PlayDoMod.Items.Add("Identify Player Screens")
                PlayDoMod.Items.Add("Reboot Player Computer")
                PlayDoMod.Items.Add("Report Version of Player")
                PlayDoMod.Items.Add("Restart Player Program")
                PlayDoMod.Items.Add("Resync. Templates (closes all Templates & starts them from fresh)")
                PlayDoMod.Items.Add("Run Command on Player Computer")
                PlayDoMod.Items.Add("Start Displaying Content")
                PlayDoMod.Items.Add("Taskbar, show on Player")
                If DbHost = MainDB Then PlayDoMod.Items.Add("Update Player to Latest Version")
                PlayScrnSV.Height = 62
                PlayConfigGrid.Height = 183
                PlayDRefresh.Visibility = Visibility.Hidden
                PlayDComms.Visibility = Visibility.Hidden
                PlaySNCPU.Visibility = Visibility.Visible
                PlaySNCPUl.Visibility = Visibility.Visible
                PlaySNLAN.Visibility = Visibility.Visible
                PlaySNLANl.Visibility = Visibility.Visible
                PlaySNHD.Visibility = Visibility.Visible
                PlaySNHDl.Visibility = Visibility.Visible
                PlayUP.Visibility = Visibility.Visible
                PlayExpires.IsEnabled = True

                ' The three quick buttons show only when UCID is not 1. On another database with
                ' UCID 1 neither branch runs, so PlayEditGrid and the quick buttons keep their
                ' previous visibility.
                If DbHost = MainDB And UCID = 1 Then
                    PlayCmdAll.Visibility = Visibility.Visible
                    PlayEditGrid.Visibility = Visibility.Visible
                    PlayModReSync.Visibility = Visibility.Hidden
                    PlayModRestart.Visibility = Visibility.Hidden
                    PlayModUpdate.Visibility = Visibility.Hidden
                ElseIf UCID <> 1 Then
                    PlayModReSync.Visibility = Visibility.Visible
                    PlayModRestart.Visibility = Visibility.Visible
                    PlayModUpdate.Visibility = Visibility.Visible
                End If
        End Select
        ' PlayScreenNo is rebuilt only when the allowed count changes, so a user's selection
        ' survives when switching between types with the same count.
        If NoOfScreen <> PlayScreenNo.Items.Count Then
            PlayScreenNo.Items.Clear()
            For C1 = 1 To NoOfScreen
                PlayScreenNo.Items.Add(C1.ToString)
            Next
            ' Setting the index raises PlayScreenNo_SelectionChanged, which builds the single
            ' screen row unless Ignore is set. For multi-screen counts the user must pick a count.
            If NoOfScreen = 1 Then PlayScreenNo.SelectedIndex = 0
        End If
    End Sub

    ''' <summary>
    ''' Adds or edits a device ID in one screen's device list. A double-click on the empty
    ''' ScrollViewer area, or with nothing selected, adds an entry; a double-click on an item edits
    ''' it.
    ''' </summary>
    Private Sub PlayUnitList_DoubleClick(sender As Object, e As MouseButtonEventArgs)
        Dim SenderObject As ListBox = CType(sender, ListBox)
        Dim Txt As String = ""
        Dim hitResults As UIElement = CType(SenderObject.InputHitTest(e.GetPosition(SenderObject)), UIElement)
        Dim Addedit As String = ""
        Dim Title As String = "Enter ID of Device, this MUST match exactly!" & vbCrLf & vbCrLf & "To remove ID, click cancel or delete text."

        If hitResults.GetType().ToString <> "System.Windows.Controls.ScrollViewer" And SenderObject.SelectedItem IsNot Nothing Then
            Txt = SenderObject.SelectedItem.Text
            Addedit = "Edit Device ID"
        Else
            Addedit = "Add Device ID"
        End If
        ' InputBox returns "" when cancelled, so cancelling or clearing the text takes the removal
        ' path below.
        Txt = InputBox(Title, Addedit, Txt)
        If Txt <> "" Then
            ' The device is looked up in playunit with its player, site and customer. ID -1 means
            ' the device is not stored, and then no question is asked.
            Dim ds As ListClass = DBReadSingle("SELECT playunit.PID, customer.Name, playunit.ScreenNo, custsite.Name, player.Name, playunit.LastConnect FROM ((playunit LEFT JOIN player ON playunit.PID = player.PID) LEFT JOIN custsite On player.SID = custsite.SID) LEFT JOIN customer On custsite.CID = customer.CID WHERE playunit.DeviceID='" & MySqlHelper.EscapeString(Txt) & "';")
            If ds.ID <> -1 Then
                ' Asks before moving a device stored under another player, or under any player
                ' when none is selected in PlayList. Answering No clears Txt, so on an edit the
                ' selected entry is removed.
                If PlayList.SelectedItem Is Nothing OrElse Val(PlayList.SelectedItem.Tag) <> ds.ID Then
                    Title = "Do you want to you move Device, it already exists on -" & vbCrLf & vbCrLf
                    Title += "Customer: " + ds.Name & vbCrLf
                    Title += "Site: " + ds.Data & vbCrLf
                    Title += "Player Name: " + ds.Type & vbCrLf
                    Title += "Screen No: " & ds.Value & vbCrLf
                    Title += "Last Connected: " + ds.Tag
                    If MsgBox(Title, MsgBoxStyle.Question Or MsgBoxStyle.YesNo, "Move Device ID " & Txt) = MsgBoxResult.No Then Txt = ""
                End If
            End If
        End If
        If Txt <> "" Then
            If Addedit.Contains("Edit") Then SenderObject.Items.Remove(SenderObject.SelectedItem)
            ' Removes the ID from every screen's list, this one included, before adding it. This
            ' way a device appears only once across all screens.
            For C1 As Integer = 1 To MaxScrn
                Dim LbName As ListBox = PlayScrnGrid.FindName("PlayUnitList" & C1)
                If SenderObject IsNot Nothing Then
                    For c4 As Integer = LbName.Items.Count - 1 To 0 Step -1
                        If LbName.Items.Item(c4).Text = Txt Then LbName.Items.RemoveAt(c4)
                    Next
                End If
            Next
            ' The new entry is a TextBlock, which is the item type PlayUnitListDB and this handler
            ' expect.
            SenderObject.Items.Add(FillListAddTB(Brushes.Transparent.ToString, Txt, -1))
        Else
            ' An edit that ends with no text removes the selected entry. An add with no text
            ' changes nothing.
            If Addedit.Contains("Edit") Then
                Dim LbName As TextBlock = SenderObject.SelectedItem
                Dim CurSel As Long = SenderObject.SelectedIndex
                LbName.Text = Txt
                SenderObject.Items.RemoveAt(CurSel)
            End If
        End If
    End Sub


    ''' <summary>
    ''' Clears the selection when the list loses focus. A later double-click on empty space then
    ''' counts as an add instead of editing an old selection.
    ''' </summary>
    Private Sub PlayUnitList_LostFocus(sender As Object, e As RoutedEventArgs)
        Dim SenderObject As ListBox = CType(sender, ListBox)
        If SenderObject.SelectedItem IsNot Nothing Then
            SenderObject.SelectedIndex = -1
        End If
    End Sub

End Class
