Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports Awesomium.Core
Imports DotRas
Imports Microsoft.Win32
Imports MySql.Data.MySqlClient

Partial Public Class MainWindow
    Inherits Window

#Region "Main"

#Region "System"

    ''' <summary>
    ''' The System screen opens only when CheckChanges lets the user leave the current tab.
    ''' UpdateControl is then called with 5, an empty string and 0.
    ''' </summary>
    Private Sub SystC_Click(sender As Object, e As RoutedEventArgs) Handles SystC.Click
        If CheckChanges(Tabs.SelectedIndex) Then UpdateControl(5, "", 0)
    End Sub

    ''' <summary>
    ''' Logs the user off. Pending changes go through ChangeCheck, the three workers are asked to
    ''' cancel, the mapped share is released, the connection string is cleared and the login tab is
    ''' shown with the password emptied. SelPlayEnd repeats the same reset when falling back to the
    ''' previous connection fails, so the two blocks should be kept in step.
    ''' </summary>
    Private Sub LogoC_Click(sender As Object, e As RoutedEventArgs) Handles LogoC.Click
        If CheckChanges(Tabs.SelectedIndex) Then
            If Globals.ChangeList.Count > 0 Then ChangeCheck()
            ' CancelAsync only requests cancellation, so a worker may still be finishing after
            ' this handler returns.
            If PlayBackWorker.IsBusy Then PlayBackWorker.CancelAsync()
            If ContListWorker.IsBusy Then ContListWorker.CancelAsync()
            If CPBW.IsBusy Then CPBW.CancelAsync()
            ' The share path is built from the current DbHost, so it has to be released before
            ' DbHost or the connection string changes.
            If NetworkConn Then NetworkDisconnect("\\" & Globals.DbHost & "\" & Globals.LocalResourcePrefix)
            STLog.Text = ""
            STLogin.Text = "Please login ... "
            STPos.Text = ""
            STDB.Text = "Disconnected"
            Globals.DbConnectionString = ""
            MainTab.SelectedIndex = 0
            UserName.Focus()
            UserName.SelectAll()
            Password.Password = ""
            SelCust.Items.Clear()
            DigitalA = False
            ScheduleA = False
            TemplateA = False
        End If
    End Sub

    Private Sub ChanC_Click(sender As Object, e As RoutedEventArgs) Handles ChanC.Click
        ChangeApply(True)
    End Sub

    ''' <summary>
    ''' Each character of AccLvl is a digit level for one area, in the order User, Cust, Digi, Sche,
    ''' Temp, Syst, Play, (eighth: AccessContent only), Prod. Each area's buttons are switched off
    ''' first and then turned back on by level: 1 gives the main button, 2 adds App and Dis, 3 adds
    ''' Add, and 4 adds Del. The return value picks the area to show first, or -1 when none is set.
    ''' AccLvl needs at least nine characters, or Substring(8, 1) throws.
    ''' </summary>
    Private Function MainEnable(AccLvl As String) As Long
        Dim Cnt As Integer
        Dim Access As Integer
        Dim Str As String
        Dim ret As Integer = -1
        For Cnt = 1 To AccLvl.Length
            ' Val of a non-digit character gives 0, so such a character counts as no access.
            Access = Val(Mid(AccLvl, Cnt, 1))
            Select Case Cnt
                Case 1
                    Str = "User"
                Case 2
                    Str = "Cust"
                Case 3
                    Str = "Digi"
                Case 4
                    Str = "Sche"
                Case 5
                    Str = "Temp"
                Case 6
                    Str = "Syst"
                Case 7
                    Str = "Play"
                Case 8
                    ' And -1 keeps every bit, so any nonzero digit in the eighth place turns
                    ' AccessContent on.
                    If (Access And -1) <> 0 Then
                        AccessContent = True
                    Else
                        AccessContent = False
                    End If
                    ' An empty Str skips the button block, so the eighth digit only sets the flag,
                    ' and characters after the ninth are ignored.
                    Str = ""
                Case 9
                    Str = "Prod"
                Case Else
                    Str = ""
            End Select
            If Str <> "" Then
                ' Everything for the area is disabled first, so the level checks below only ever
                ' enable buttons. The GroupAdd and GroupDel pair exists only for Prod.
                SetButton(Str & "C", False)
                SetButton(Str & "Add", False)
                SetButton(Str & "Del", False)
                SetButton(Str & "App", False)
                SetButton(Str & "Dis", False)
                SetButton(Str & "Copy", False)
                SetButton(Str & "CopyObject", False)
                If Str = "Prod" Then
                    SetButton(Str & "GroupAdd", False)
                    SetButton(Str & "GroupDel", False)
                End If
                ' For Prod the main button follows UsingRender rather than being forced on.
                ' ImportExport is tagged READ here, and level 3 changes the tag to ADD.
                If Access > 0 Then
                    If Str = "Prod" Then
                        SetButton(Str & "C", UsingRender)
                        SetButton(Str & "ImportExport", True)
                        ProdImportExport.Tag = "READ"
                    Else
                        SetButton(Str & "C", True)
                    End If
                End If
                If Access > 1 Then
                    SetButton(Str & "App", True)
                    SetButton(Str & "Dis", True)
                End If
                If Access > 2 Then
                    SetButton(Str & "Add", True)
                    If Str = "Prod" Then
                        SetButton(Str & "GroupAdd", True)
                        SetButton(Str & "ImportExport", True)
                        ProdImportExport.Tag = "ADD"
                    End If
                    SetButton(Str & "Copy", False)
                    SetButton(Str & "CopyObject", False)
                End If
                If Access > 3 Then
                    SetButton(Str & "Del", True)
                    If Str = "Prod" Then
                        SetButton(Str & "GroupDel", True)
                    End If
                End If
            End If
        Next
        ' Val reads the leading run of digits of the whole string. The selectors are therefore
        ' disabled only when that run is all zeros; for example, "000000001" gives 1 and leaves
        ' them enabled. SelCust is enabled only when UCID is 1.
        If Val(AccLvl) = 0 Then
            SelCust.IsEnabled = False
            SelPlay.IsEnabled = False
        Else
            If UCID = 1 Then
                SelCust.IsEnabled = True
            Else
                SelCust.IsEnabled = False
            End If
            SelPlay.IsEnabled = True
        End If
        ' On any host other than MainDB the System button stays off whatever the level.
        If Globals.DbHost <> Globals.MainDB Then SetButton("SystC", False)
        LogoC.IsEnabled = True

        ' The checks run in reverse priority, and the last match wins. The order from highest to
        ' lowest is Cust (1), User (0), Temp (4), Digi (2), Sche (3), Prod (returns 7), Play (6),
        ' Syst (5). For example, "001100000" returns 2 because Digi is checked after Sche.
        If Val(AccLvl.Substring(5, 1)) > 0 Then ret = 5
        If Val(AccLvl.Substring(6, 1)) > 0 Then ret = 6
        If Val(AccLvl.Substring(8, 1)) > 0 Then ret = 7
        If Val(AccLvl.Substring(3, 1)) > 0 Then ret = 3
        If Val(AccLvl.Substring(2, 1)) > 0 Then ret = 2
        If Val(AccLvl.Substring(4, 1)) > 0 Then ret = 4
        If Val(AccLvl.Substring(0, 1)) > 0 Then ret = 0
        If Val(AccLvl.Substring(1, 1)) > 0 Then ret = 1

        Return ret
    End Function

#Region "Update"

    ''' <summary>
    ''' Compares the installer on the MainDB share with the timestamp stored in settings.
    ''' LastWriteTime formatted as yyyyMMddHHmmss becomes a 14-digit number, so a later write always
    ''' compares greater. On success the file is copied next to the program and UpgradeBD is set for
    ''' UG_End.
    ''' </summary>
    Private Sub UG_Run(sender As Object, e As DoWorkEventArgs)
        Dim SFile As New System.IO.FileInfo("\\" & Globals.MainDB & "\Setup\BDInstaller.exe")
        If SFile.Exists Then
            Dim Setting As Long
            ' On first use (setting 0) the current timestamp is stored. The installer already
            ' present at that point is therefore never offered; only a file written later triggers
            ' the copy.
            If My.Settings.BDInstaller = 0 Then
                Setting = Long.Parse(SFile.LastWriteTime.ToString("yyyyMMddHHmmss"))
                My.Settings.BDInstaller = Setting
                My.Settings.Save()
            Else
                Setting = Long.Parse(SFile.LastWriteTime.ToString("yyyyMMddHHmmss"))
            End If
            If Setting > My.Settings.BDInstaller Then
                Dim DFile As New System.IO.FileInfo(My.Application.Info.DirectoryPath & "\BDInstaller.exe")
                ' Any failure is swallowed before the setting is advanced, so the next run retries
                ' the copy.
                Try
                    If DFile.Exists Then DFile.Delete()
                    SFile.CopyTo(DFile.FullName, True)
                    My.Settings.BDInstaller = Long.Parse(SFile.LastWriteTime.ToString("yyyyMMddHHmmss"))
                    My.Settings.UpgradeBD = True
                    My.Settings.Save()
                Catch ex As Exception
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Offers the upgrade when UG_Run has flagged one and the local copy exists. Nothing here
    ''' resets UpgradeBD, so answering No brings the prompt back on later runs.
    ''' </summary>
    Private Sub UG_End(sender As Object, e As RunWorkerCompletedEventArgs)
        If My.Settings.UpgradeBD Then
            Dim SFile As New System.IO.FileInfo(My.Application.Info.DirectoryPath & "\BDInstaller.exe")
            If SFile.Exists Then
                If MsgBox("An Upgrade to BraleTra is available, do you want to upgrade?" & vbNewLine & vbNewLine _
                          & "If you upgrade, this program will close and run the BraleTra Setup program, after the upgrade this program will restart.", MsgBoxStyle.Question + MsgBoxStyle.YesNo, "Upgrade BraleTra?") = MsgBoxResult.Yes Then
                    Try
                        ' The close happens only after Process.Start succeeds; a failed launch
                        ' leaves the window open and shows the message.
                        Process.Start(SFile.FullName)
                        DoCloseVPN = False
                        Me.Close()
                    Catch ex As Exception
                        STLog.Text = "Failed to run BraleTra Installer program, close this program and restart to try again, if you still have problems then please contact LorbeFen Support on 01632 960000"
                    End Try
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Opens the help PDF for the current BDVersion from the MainDB Setup\Help share through the
    ''' shell's default handler. Nothing happens if no file exists for that version. Dispose only
    ''' releases the Process object; the viewer keeps running.
    ''' </summary>
    Private Sub WhatsNew_Click(sender As Object, e As RoutedEventArgs)
        Dim Fn As New System.IO.FileInfo("\\" & Globals.MainDB & "\Setup\Help\Whats New " & BDVersion & ".pdf")
        If Fn.Exists Then
            Dim Proc As New Process() With {
                .StartInfo = New ProcessStartInfo() With {
                    .FileName = Fn.FullName,
                    .UseShellExecute = True
                }
            }
            Proc.Start()
            Proc.Dispose()
        End If
    End Sub

#End Region

#End Region

#Region "Common"

    ''' <summary>
    ''' Acts only when CancelSelect is False and the index differs from Tag, which holds the last
    ''' accepted customer. Pending changes are checked first, then the tab is refreshed. For UCID 1
    ''' the player list is refilled for the new CID. If that list has exactly two entries and the
    ''' second name starts with "Virtual" (ordinal, case-sensitive), the second entry is selected
    ''' automatically.
    ''' </summary>
    Private Sub SelCust_DropDownClosed(sender As Object, e As EventArgs) Handles SelCust.DropDownClosed
        If CancelSelect = False Then
            If SelCust.SelectedIndex <> SelCust.Tag Then
                ChangeCheck()
                SelCust.Tag = SelCust.SelectedIndex
                DigiC.Tag = 0
                UpdateControl(Tabs.SelectedIndex)
                _targetCid = SelCust.SelectedItem.ID
                If UCID = 1 Then
                    FillList("SelPlay", "WHERE CID=" & _targetCid)
                    If SelPlay.Items.Count = 2 Then
                        If SelPlay.Items.Item(1).Name.StartsWith("Virtual", StringComparison.Ordinal) Then SelPlay.SelectedIndex = 1
                    End If
                End If
                ' SelPlay must have a selected item here, because its Type is read without a null
                ' check.
                EnableDigiSche(Val(SelPlay.SelectedItem.Type))
                ProdEnable(_targetCid)
            End If
        End If
    End Sub

    ''' <summary>
    ''' For UCID 1 with a non-first customer selected, a double-click jumps back to the customer
    ''' whose CID is 1. The index is found by looking up that customer's name, and the index is
    ''' stored in Tag, SelectedIndex and DigiC.Tag. The player list is then refilled with -1 as the
    ''' selection.
    ''' </summary>
    Private Sub SelCust_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles SelCust.MouseDoubleClick
        If CancelSelect = False Then
            If SelCust.SelectedIndex > 0 And UCID = 1 Then
                ChangeCheck()
                SelCust.Tag = FindTxt("SelCust", Globals.DBReturnStrDo("SELECT Name FROM customer WHERE CID=1;"))
                SelCust.SelectedIndex = SelCust.Tag
                DigiC.Tag = SelCust.Tag
                UpdateControl(Tabs.SelectedIndex, , SelCust.Tag)
                If UCID = 1 Then FillList("SelPlay", , -1)
                EnableDigiSche(Val(SelPlay.SelectedItem.Type))
                ProdEnable(GetID(SelCust.SelectedItem))
            End If
        End If
    End Sub

    Private Sub SelCust_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles SelCust.SelectionChanged
        If SelCust.SelectedItem IsNot Nothing Then
            ' The folder name is "Z", then the ID padded to six digits, a space, and the item
            ' text. For example, ID 42 with text "Shop" gives "Z000042 Shop".
            CustomerFolder = "Z" & GetID(SelCust.SelectedItem).ToString("000000") & " " & SelCust.SelectedItem.ToString
        End If
    End Sub

    ''' <summary>
    ''' For UCID 1 a double-click on any entry except the first resets the player selection to index
    ''' 0 and reconnects through SelPlayCheck.
    ''' </summary>
    Private Sub SelPlay_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles SelPlay.MouseDoubleClick
        If CancelSelect = False Then
            If SelPlay.SelectedIndex > 0 And UCID = 1 Then
                SelPlay.SelectedIndex = 0
                SelPlayCheck(SelPlay.SelectedItem.ID, Val(SelPlay.SelectedItem.Type), SelPlay.SelectedItem.Data, SelPlay.SelectedItem.Value)
                ProdEnable(GetID(SelCust.SelectedItem))
            End If
        End If
    End Sub

    Private Sub SelPlay_DropDownClosed(sender As Object, e As EventArgs) Handles SelPlay.DropDownClosed
        If CancelSelect = False Then
            If SelPlay.SelectedItem IsNot Nothing Then
                SelPlayCheck(SelPlay.SelectedItem.ID, Val(SelPlay.SelectedItem.Type), SelPlay.SelectedItem.Data, SelPlay.SelectedItem.Value)
                ProdEnable(GetID(SelCust.SelectedItem))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Routes by player type. For Globals.Player, PID 0 returns to MainDB. Otherwise Data is split
    ''' on ":": the first part becomes DbHost, and the second part is appended to Globals.MainDBPart
    ''' to form VPNAddress. For example, "hostA:7" gives DbHost hostA and VPNAddress MainDBPart
    ''' &amp; "7".
    ''' </summary>
    Private Sub SelPlayCheck(PID As Long, Type As Integer, IPAddress As String, CID As Long)
        ChangeCheck()
        If Type = Globals.Player Then

            Dim DBOLD As String = Globals.DbHost

            If PID = 0 Then
                Globals.DbHost = Globals.MainDB
                VPNAddress = ""
                My.Settings.LastText = SelPlay.SelectedItem.Name
                My.Settings.Save()
                ChangeDesigner(Type)
                UpdateCheckControl(Tabs.SelectedIndex)
                DoST("DB", "Connected to " & SelPlay.SelectedItem.Name.Replace(" that Uploads to your Player", ""))
            Else
                Dim sIP() As String = IPAddress.Split(":")
                If sIP.Count > 1 Then
                    VPNAddress = Globals.MainDBPart & sIP(1)
                Else
                    VPNAddress = ""
                End If
                Globals.DbHost = sIP(0)
                ' UCID 1 users who are currently on MainDB go straight to the remote address
                ' instead of the direct host.
                If UCID = 1 And VPNAddress <> "" And DBOLD = Globals.MainDB Then Globals.DbHost = VPNAddress
                ' An empty result skips the age check. Otherwise DateDiff counts minute boundaries
                ' since LastConnect, and anything over five refuses the connection and restores
                ' both the host and the selection.
                Dim Results As String = DBReturnStr("SELECT LastConnect FROM player WHERE PID=" & PID)
                If Results <> "" Then
                    If DateDiff(DateInterval.Minute, DateTime.Parse(Results), Now) > 5 Then
                        MsgBox("Sorry, Player has not connected within the last five minutes!", MsgBoxStyle.Exclamation, "Cannot connect!")
                        Globals.DbHost = DBOLD
                        SelPlay.SelectedIndex = SelPlay.Tag
                    End If
                End If
            End If
            ' Only a host change starts the load worker with "SELPLAY". The window stays disabled
            ' with a wait cursor until SelPlayEnd undoes both. Choosing a player on the same host
            ' does not reconnect.
            If DBOLD <> Globals.DbHost Then

                IsEnabled = False
                Mouse.OverrideCursor = Cursors.Wait
                _loadWorker.RunWorkerAsync("SELPLAY")
            End If
        ElseIf Type = Globals.Recorder OrElse Type = Globals.RenderM OrElse Type = Globals.RenderW Then
            ' Recorder and render types are refused without changing the selection or the host.
            MsgBox("You cannot connect to LorbeFen Renders, they have no functionality.", MsgBoxStyle.Information, "Cannot Connect")
        Else
            Mouse.OverrideCursor = Cursors.Wait
            Globals.DoEvents()
            ' Any other type is served from MainDB directly, without the worker. The player and
            ' customer selections are synced to PID and CID, and their Tags record them as
            ' accepted.
            Globals.DbHost = Globals.MainDB

            If SelPlay.SelectedItem.ID <> PID Then SelPlay.SelectedIndex = GetIndex(PID, "SelPlay")
            SelPlay.Tag = SelPlay.SelectedIndex
            SelCust.SelectedIndex = GetIndex(CID, "SelCust")
            SelCust.Tag = SelCust.SelectedIndex
            DigiC.Tag = 0

            If Not SelPlay.SelectedItem Is Nothing Then
                My.Settings.LastHost = Globals.MainDB
                My.Settings.LastText = SelPlay.SelectedItem.Name
                My.Settings.Save()
            End If
            ChangeDesigner(Type)
            UpdateCheckControl(Tabs.SelectedIndex)
            DoST("DB", "Connected to " & SelPlay.SelectedItem.Name.Replace(" that Uploads to your Player", ""))
            Mouse.OverrideCursor = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Runs on the load worker and connects to whatever DbHost SelPlayCheck or SelPlayEnd last set.
    ''' </summary>
    Private Sub SelPlayRun()
        DBConnect(Globals.DbHost)
    End Sub

    ''' <summary>
    ''' Success is judged from the status text: InStr returns 0 when " Not " is absent. On success,
    ''' Tag and the settings record the new player, both lists are refreshed, and UCID 1 users on a
    ''' non-MainDB host get customer index 1.
    ''' </summary>
    Private Sub SelPlayEnd()
        Mouse.OverrideCursor = Nothing
        IsEnabled = True
        If InStr(STDB.Text, " Not ") = 0 Then
            SelPlay.Tag = SelPlay.SelectedIndex

            My.Settings.LastHost = SelPlay.SelectedItem.Data
            My.Settings.LastText = SelPlay.SelectedItem.Name
            My.Settings.Save()

            SelectUpdate("Both")
            If Globals.DbHost <> Globals.MainDB And UCID = 1 Then
                SelCust.SelectedIndex = 1
                SelCust.Tag = 1
            End If

            ChangeDesigner(Val(SelPlay.SelectedItem.Type))
            UpdateCheckControl(Tabs.SelectedIndex)
        Else
            ' VPNAddress is cleared before the remote retry. A second failure therefore reaches
            ' the plain failure branch instead of offering the retry again.
            If Globals.DbHost <> Globals.MainDB And VPNAddress <> "" Then
                Dim ans As MsgBoxResult = MsgBox("Cannot connect to Player. " & vbNewLine _
                        & "Do you want to try connecting remotely?" & vbNewLine _
                        & "Using this type of connection will degrade the speed of the Designer!", MsgBoxStyle.Question + MsgBoxStyle.YesNo, "Connect Remotely?")
                If ans = MsgBoxResult.Yes Then
                    Globals.DbHost = VPNAddress
                    VPNAddress = ""
                    IsEnabled = False
                    Mouse.OverrideCursor = Cursors.Wait
                    _loadWorker.RunWorkerAsync("SELPLAY")
                Else
                    ' Declining reverts the selection to Tag and points the connection back at
                    ' that item's Data.
                    SelPlay.SelectedIndex = SelPlay.Tag
                    Globals.DBSetConn(SelPlay.SelectedItem.Data)
                End If
            Else
                MsgBox("Connection to " & SelPlay.SelectedItem.ToString & " Failed, reverting to previous connection!", MsgBoxStyle.Information, "Connection Failure!")
                SelPlay.SelectedIndex = SelPlay.Tag
                ' If even the previous connection cannot be restored, the user is logged off with
                ' the same reset as LogoC_Click.
                Try
                    Globals.DBSetConn(SelPlay.SelectedItem.Data)
                Catch ex As Exception
                    MsgBox("Sorry, cannot connect to previous connection!" & vbNewLine & "After clicking OK will log you off, please try to log back in.", MsgBoxStyle.Exclamation, "Connection Failure!")
                    If NetworkConn Then NetworkDisconnect("\\" & Globals.DbHost & "\" & Globals.LocalResourcePrefix)
                    STLog.Text = ""
                    STLogin.Text = "Please login ... "
                    STPos.Text = ""
                    STDB.Text = "Disconnected"
                    Globals.DbConnectionString = ""
                    MainTab.SelectedIndex = 0
                    UserName.Focus()
                    UserName.SelectAll()
                    Password.Password = ""
                    SelCust.Items.Clear()
                    DigitalA = False
                    ScheduleA = False
                    TemplateA = False
                End Try
            End If
        End If
        ' This runs on every path, including right after a remote retry has been started, so the
        ' status names the selected item before the outcome is known.
        If SelPlay.SelectedItem IsNot Nothing Then DoST("DB", "Connected to " & SelPlay.SelectedItem.ToString)
    End Sub

#End Region

#Region "Background Tasks"

    ''' <summary>
    ''' Cancels all three workers. It then removes every TextBar that is not an error, walking
    ''' backwards so each removal leaves the indexes still to visit unchanged. Error bars stay so
    ''' their logs remain readable. Every child of STComboSP is cast to TextBar.
    ''' </summary>
    Private Sub STStop_Click(sender As Object, e As RoutedEventArgs) Handles STStop.Click
        If STComboSP.Children.Count > 0 Then
            If PlayBackWorker.IsBusy Then PlayBackWorker.CancelAsync()
            If ContListWorker.IsBusy Then ContListWorker.CancelAsync()
            If CPBW.IsBusy Then CPBW.CancelAsync()
            If STComboSP.Children.Count = 1 Then
                STCombo.ToolTip = "Cancelling Background Task!"
            Else
                STCombo.ToolTip = "Cancelling Background Tasks!"
            End If
            Dim Cnt As Integer
            For Cnt = STComboSP.Children.Count - 1 To 0 Step -1
                Dim T As TextBar = STComboSP.Children(Cnt)
                If Not T.IsError Then
                    STComboSP.Children.Remove(T)
                End If
            Next
            ' STCombo then mirrors the last remaining bar, or is cleared when none remain.
            If STComboSP.Children.Count = 0 Then
                STCombo.Tag = ""
                STCombo.Text = ""
                STCombo.Value = 0
                STCombo.ErrLog = ""
            Else
                Dim T As TextBar = STComboSP.Children(STComboSP.Children.Count - 1)
                STCombo.Tag = T.Tag
                STCombo.Text = T.Text
                STCombo.Value = T.Value
                STCombo.ErrLog = T.ErrLog
                STCombo.IsError = T.IsError
            End If
        End If
    End Sub

#End Region

#End Region

#Region "Users"

    ''' <summary>
    ''' Enter applies the typed text. The button shows "X" while a non-empty filter is active and
    ''' "Go" otherwise, and the list is refilled before UserUpdate(-1).
    ''' </summary>
    Private Sub UserFilter_KeyUp(sender As Object, e As KeyEventArgs) Handles UserFilter.KeyUp
        If e.Key = Key.Enter Then
            If CheckChanges(Tabs.SelectedIndex) Then
                If UserFilter.Text.Length > 0 Then
                    UserFilterGo.Content = "X"
                Else
                    UserFilterGo.Content = "Go"
                End If
                UserListFillList()
                UserUpdate(-1)
            End If
        End If
    End Sub

    ''' <summary>
    ''' The button toggles: "Go" applies the filter and becomes "X"; "X" turns it off and becomes
    ''' "Go". The text box keeps its text, so the list shows every user again.
    ''' </summary>
    Private Sub UserFilterGo_Click(sender As Object, e As RoutedEventArgs) Handles UserFilterGo.Click
        If CheckChanges(Tabs.SelectedIndex) Then
            If UserFilterGo.Content = "Go" Then
                UserFilterGo.Content = "X"
            Else
                UserFilterGo.Content = "Go"
            End If
            UserListFillList()
            UserUpdate(-1)
        End If
    End Sub

    ''' <summary>
    ''' While the button shows "X", the same LIKE pattern is ORed across six columns, with the text
    ''' passed through Globals.DBs before embedding. For example, "ann" gives "WHERE (UserName LIKE
    ''' '%ann%' OR FullName LIKE '%ann%' ... )".
    ''' </summary>
    Private Sub UserListFillList(Optional SelID As Long = 0)
        If UserFilterGo.Content = "X" Then
            Dim SQL As String = " LIKE '%" & Globals.DBs(UserFilter.Text) & "%'"
            FillList("UserList", "WHERE (UserName" & SQL & " OR FullName" & SQL & " OR Phone" & SQL & " OR Mobile" & SQL & " OR Email" & SQL & " OR Name" & SQL & ")", SelID)
        Else
            FillList("UserList", , SelID)
        End If
    End Sub

    Private Sub UserList_KeyUp(sender As Object, e As KeyEventArgs) Handles UserList.KeyUp
        UserChange()
    End Sub

    Private Sub UserList_MouseUp(sender As Object, e As MouseButtonEventArgs) Handles UserList.MouseUp
        UserChange()
    End Sub

    ''' <summary>
    ''' Tag holds the last accepted index. When CheckChanges refuses, the selection snaps back to
    ''' it, so a key or mouse event cannot silently leave unsaved edits. UserApp.Tag is set to
    ''' "EDIT" here and to "ADD" in UserAdd_Click.
    ''' </summary>
    Private Sub UserChange()
        If UserList.SelectedIndex <> UserList.Tag Then
            If CheckChanges(Tabs.SelectedIndex) Then
                UserUpdate(UserList.SelectedIndex)
                UserList.Tag = UserList.SelectedIndex
                UserApp.Tag = "EDIT"
            Else
                UserList.SelectedIndex = Val(UserList.Tag)
            End If
        End If
    End Sub

    Private Sub UserAdd_Click(sender As Object, e As RoutedEventArgs) Handles UserAdd.Click
        If CheckChanges(Tabs.SelectedIndex) Then
            ' Clearing the selection and calling UserUpdate with -2 (distinct from the -1 the
            ' filter handlers pass) starts a blank entry. UserList.Tag is left as it was.
            UserList.SelectedIndex = -1
            UserUpdate(-2)
            UserApp.Tag = "ADD"
            STLog.Text = "Adding new User"
        End If
    End Sub

#End Region

End Class
