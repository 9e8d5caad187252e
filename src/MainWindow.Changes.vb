Imports System.Runtime.InteropServices
Imports System.ComponentModel
Imports System.Net.Mail
Imports System.Security.Cryptography
Imports System.Security.Permissions
Imports System.Text
Imports System.Net.Sockets
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports System.Windows.Automation.Peers
Imports System.Windows.Threading
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.Wpf
Imports MySql.Data.MySqlClient
Imports System.IO
Imports System.Windows.Ink
Imports Microsoft.VisualBasic.FileIO.FileSystem
Imports System.Windows.Baml2006
Imports System.Windows.Markup
Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Adds the new entries of Cmds to the shared Globals.ChangeList, then shows the alert named
    ''' Type &amp; "Chan" (for example "Temp" gives TempChan). If that alert is not found, nothing
    ''' is added. An entry is skipped when ChangeFind already holds its ID and Type. Only when the
    ''' list grew is the alert shown, the 20-second hide timer started and ChanC made visible.
    ''' </summary>
    Private Sub ChangeAdd(Type As String, Cmds As List(Of ListClass))
        Dim AL As Alert = CType(Main.FindName(Type & "Chan"), Alert)
        Dim Count As Integer
        If AL IsNot Nothing Then
            Count = Globals.ChangeList.Count
            For Each Item As ListClass In Cmds
                If Not ChangeFind(Item.ID, Item.Type) Then
                    Globals.ChangeList.Add(Item)
                End If
            Next
            If Count <> Globals.ChangeList.Count Then
                ' The USB check below runs after this one, so for a USB or USBRend player its text
                ' replaces this one.
                If Type = "Temp" Then
                    AL.Desc = "This will only save to the Template Maker. You are editing a live Template, if you want your changes to go across to your screens, click the UPLOAD button"
                End If
                ' SelPlay must have a selected item here, because its Type is read late-bound.
                Dim PlayType As Object = SelPlay.SelectedItem.Type
                If (PlayType = Globals.USB OrElse PlayType = Globals.USBRend) AndAlso Type = "Temp" Then
                    AL.Desc = "This will only save to the Template Maker. If you want to change your content file, click the Presentation button, select the Presentation, that this is part off then click the Apply button"
                End If
                AL.Visibility = Visibility.Visible
                ' Each call makes its own timer, tagged with the alert prefix. ChangeAddHide
                ' collapses that alert and stops the timer after its first tick.
                Dim HideTimer As New DispatcherTimer
                AddHandler HideTimer.Tick, AddressOf ChangeAddHide
                HideTimer.Interval = New TimeSpan(0, 0, 20)
                HideTimer.Tag = Type
                HideTimer.Start()
                ChanC.Visibility = Visibility.Visible
            End If
        End If
    End Sub

    Private Sub ChangeAddHide(sender As Object, e As EventArgs)
        Dim HideTimer As DispatcherTimer = CType(sender, DispatcherTimer)
        ' The tag set in ChangeAdd rebuilds the control name, so each timer hides only the alert
        ' it was started for.
        Dim AL As Alert = CType(Main.FindName(HideTimer.Tag & "Chan"), Alert)
        If AL IsNot Nothing Then
            AL.Visibility = Visibility.Collapsed
        End If
        HideTimer.Stop()
    End Sub

    ''' <summary>
    ''' Lists every pending change in the InputList dialog and waits for its answer. On Yes it
    ''' queues a mods row per change and, when RunTask is set, starts RPBW_Start for each one. After
    ''' Yes the list is always cleared. After No it is kept only when RunTask is true.
    ''' </summary>
    Private Sub ChangeApply(RunTask As Boolean)
        DigiChan.Visibility = Visibility.Collapsed
        ProdChan.Visibility = Visibility.Collapsed
        ScheChan.Visibility = Visibility.Collapsed
        TempChan.Visibility = Visibility.Collapsed
        ' Both answers are reset first, so closing the dialog without pressing a button reads as
        ' No and as an unticked box.
        Application.Current.Properties("ListResult") = "NO"
        Application.Current.Properties("ListCheck") = "NO"
        Dim InputDialog As New InputList
        Dim Done As String = ""
        Dim ScheduleChanged As Boolean = False
        Dim DigiIDs As New List(Of Long)
        Dim TempIDs As New List(Of Long)
        InputDialog.Title = "Do you want to upload changes now?"
        InputDialog.ListLabel.Content = "Upload Changes"
        InputDialog.Yes.ToolTip = "Send changes to your screens"
        If RunTask Then
            InputDialog.No.ToolTip = "Don't send changes to your screens, but keep these changes"
        Else
            InputDialog.ExtraLabel.Content = "If you click No your changes will be discarded!"
            InputDialog.No.ToolTip = "Don't send changes to your screens and discard these changes"
        End If
        For Each Item As ListClass In Globals.ChangeList
            ' Done holds keys such as "|TEMP5|". The pipes keep TEMP5 from matching TEMP51, so
            ' each Type and ID pair is listed once.
            If Not Done.Contains("|" & Item.Type & Item.ID & "|") Then
                Done = Done & "|" & Item.Type & Item.ID & "|"
                Select Case Item.Type
                    Case "TEMP"
                        InputDialog.Add("Template " & Item.Name, False, False)
                        If TempIDs.IndexOf(Item.ID) = -1 Then
                            TempIDs.Add(Item.ID)
                        End If
                    Case "DIGI"
                        InputDialog.Add("Presentation " & Item.Name, False, False)
                        If DigiIDs.IndexOf(Item.ID) = -1 Then
                            DigiIDs.Add(Item.ID)
                        End If
                    Case "SCHE"
                        InputDialog.Add("Schedule", False, False)
                        ' Columns 1 to 48 of each schedule row are read as presentation IDs. A
                        ' value of 0 or less is an empty slot and is not collected.
                        Dim Reader As MySqlDataReader = DBRead("SELECT * FROM schedule WHERE PID=" & Item.ID)
                        If Reader IsNot Nothing Then
                            While Reader.Read()
                                For Col As Integer = 1 To 48
                                    If Reader.GetInt32(Col) > 0 AndAlso DigiIDs.IndexOf(Reader.GetInt32(Col)) = -1 Then
                                        DigiIDs.Add(Reader.GetInt32(Col))
                                    End If
                                Next
                            End While
                            Reader.Close()
                        End If
                        ScheduleChanged = True
                End Select
            End If
        Next
        ' Every template of a collected presentation is added to the dialog with the second flag
        ' set. Templates already in TempIDs are skipped, so none is listed twice.
        For Each DigiID As Long In DigiIDs
            Dim Reader As MySqlDataReader = DBRead("SELECT digilist.TID,template.Name FROM digilist LEFT JOIN template ON digilist.TID = template.TID WHERE DID=" & DigiID)
            If Reader IsNot Nothing Then
                While Reader.Read()
                    If TempIDs.IndexOf(Reader.GetInt32(0)) = -1 Then
                        InputDialog.Add("Template " & Reader.GetString(1), True, False)
                        TempIDs.Add(Reader.GetInt32(0))
                    End If
                End While
                Reader.Close()
            End If
        Next
        ' The box is shown only for UCID 1. Its state comes back as "ListCheck".
        If UCID = 1 Then
            InputDialog.Check.Content = "Force All Templates to be Rended again"
            InputDialog.Check.Visibility = Visibility.Visible
        End If
        InputDialog.Owner = Me
        InputDialog.ShowDialog()
        If Application.Current.Properties("ListResult") = "YES" Then
            ' With more than one change and no schedule change, a template entry is removed when
            ' any presentation using it is already in DigiIDs. The loop runs from the end, so
            ' removing an item does not shift the indexes still to be visited.
            If Globals.ChangeList.Count > 1 And Not ScheduleChanged Then
                For Index As Integer = Globals.ChangeList.Count - 1 To 0 Step -1
                    Dim Item As ListClass = Globals.ChangeList(Index)
                    If Item.Type = "TEMP" Then
                        Dim Reader As MySqlDataReader = DBRead("SELECT DISTINCT DID FROM digilist WHERE TID=" & Item.ID)
                        If Reader IsNot Nothing Then
                            While Reader.Read()
                                If DigiIDs.IndexOf(Reader.GetInt32(0)) > -1 Then
                                    Globals.ChangeList.Remove(Item)
                                    Exit While
                                End If
                            End While
                            Reader.Close()
                        End If
                    End If
                Next
            End If
            For Each Item As ListClass In Globals.ChangeList
                ' A ticked box turns the last letter into F for non-template entries. For example,
                ' "DIGI".Substring(0, 3) & "F" gives "DIGF" and SCHE gives SCHF. TEMP entries are
                ' never changed.
                If Application.Current.Properties("ListCheck") = "YES" And Item.Type <> "TEMP" Then
                    Item.Type = Item.Type.Substring(0, 3) & "F"
                End If
                Select Case Item.Type
                    Case "DIGI", "DIGF"
                        ' When a schedule changed, presentation and template entries get no mods
                        ' row. Only the schedule entries are queued.
                        If Not ScheduleChanged Then
                            ' RPBW_Start runs only when the insert returns non-zero and RunTask is
                            ' set. It is given Globals.DBLID, which DBExecute leaves after the
                            ' insert.
                            If DBExecute("INSERT INTO mods SET Type='MOD',Command='Updating Presentation " & Globals.DBs(Item.Name) & "',Item='" & Item.Type & Item.ID & "',PID=" & Item.Value & ";", "") <> 0 Then
                                If RunTask Then
                                    RPBW_Start(Globals.DBLID, "Updating Presentation " & Globals.DBs(Item.Name), Item.Type, Item.Value)
                                End If
                            End If
                        End If
                    Case "SCHE", "SCHF"
                        If DBExecute("INSERT INTO mods SET Type='MOD',Command='Updating Schedule',Item='" & Item.Type & "',PID=" & Item.Value & ";", "") <> 0 Then
                            If RunTask Then
                                RPBW_Start(Globals.DBLID, "Updating Schedule", Item.Type, Item.Value)
                            End If
                        End If
                    Case "TEMP"
                        If Not ScheduleChanged AndAlso DBExecute("INSERT INTO mods SET Type='MOD',Command='Updating Template " & Globals.DBs(Item.Name) & "',Item='" & Item.Type & Item.ID & "',PID=" & Item.Value & ";", "") <> 0 Then
                            If RunTask Then
                                RPBW_Start(Globals.DBLID, "Updating Template " & Globals.DBs(Item.Name), Item.Type, Item.Value)
                            End If
                        End If
                End Select
            Next
            Globals.ChangeList.Clear()
            ChanC.Visibility = Visibility.Collapsed
            Return
        End If
        ' On No with RunTask false the changes are discarded. With RunTask true the list and ChanC
        ' stay, so the changes can be applied later.
        If Not RunTask Then
            Globals.ChangeList.Clear()
            ChanC.Visibility = Visibility.Collapsed
        End If
    End Sub

    ''' <summary>
    ''' Offers the upload dialog, with No discarding, whenever changes are pending. Whatever the
    ''' answer, the list is empty when this returns.
    ''' </summary>
    Private Sub ChangeCheck()
        If Globals.ChangeList.Count > 0 Then
            ChangeApply(False)
        End If
        Globals.ChangeList.Clear()
    End Sub

    ''' <summary>
    ''' A change is the same only when both ID and Type match. The same ID under another type counts
    ''' as a separate change.
    ''' </summary>
    Private Function ChangeFind(ID As Long, Cmd As String) As Boolean
        Dim Found As Boolean = False
        For Each Item As ListClass In Globals.ChangeList
            If Item.ID = ID And Item.Type = Cmd Then
                Found = True
                Exit For
            End If
        Next
        Return Found
    End Function

    ''' <summary>
    ''' Hides the alert at once instead of waiting for its 20-second timer. That timer still ticks
    ''' later and collapses it again.
    ''' </summary>
    Private Sub ChangeHide(AL As Alert, e As System.Windows.Input.MouseButtonEventArgs)
        AL.Visibility = Visibility.Collapsed
    End Sub

    Private Sub ChangeDesigner(Type As Integer)
        Tabs.Background = Brushes.White
        ' On the main database host, the Play controls follow the 7th character of AccessLevel.
        If Globals.DbHost = Globals.MainDB Then
            MainConn.Visibility = Visibility.Visible
            LocalPID = 0
            UserEmailCopy.Visibility = Visibility.Visible
            DigiWarning.Content = ""
            ScheWarning.Content = ""
            ' A value above 1 shows every edit button. A value of 1 only enables PlayC and leaves
            ' the edit buttons as they were. A value of 0 disables PlayC. For example, "0000002"
            ' gives full editing.
            If Val(Mid(AccessLevel, 7, 1)) > 1 Then
                PlayC.IsEnabled = True
                PlayEditGrid.Visibility = Visibility.Visible
                PlayAdd.Visibility = Visibility.Visible
                PlayApp.Visibility = Visibility.Visible
                PlayDel.Visibility = Visibility.Visible
                PlayDis.Visibility = Visibility.Visible
                PlayDoMod.Visibility = Visibility.Visible
                PlayDoModL.Visibility = Visibility.Visible
            ElseIf Val(Mid(AccessLevel, 7, 1)) > 0 Then
                PlayC.IsEnabled = True
            Else
                PlayC.IsEnabled = False
            End If
            ' FontsInstalled records which host the fonts were loaded for, so FontWorker is
            ' started only when the host changes.
            If FontsInstalled <> "MAIN" Then
                If Not FontWorker.IsBusy Then
                    FontWorker.RunWorkerAsync()
                End If
                FontsInstalled = "MAIN"
            End If
        Else
            MainConn.Visibility = Visibility.Collapsed
            ' On a local host, LocalPID comes from the player table. A non-zero MainControl on
            ' that player shows the warnings that edits are temporary.
            LocalPID = DBReturn("SELECT PID FROM player;")
            UserEmailCopy.Visibility = Visibility.Collapsed
            If DBReturn("SELECT MainControl FROM player WHERE PID=" & LocalPID & ";") = 0 Then
                DigiWarning.Content = ""
                ScheWarning.Content = ""
            Else
                DigiWarning.Content = "(Player is updated from LorbeFen Main Database, alterations will be temporary)"
                ScheWarning.Content = "(Alterations will be temporary)"
            End If
            ' Locally, PlayC is enabled only when Type equals Globals.Player.
            If Type = Globals.Player Then
                PlayC.IsEnabled = True
            Else
                PlayC.IsEnabled = False
            End If
            PlayEditGrid.Visibility = Visibility.Collapsed
            PlayAdd.Visibility = Visibility.Collapsed
            PlayApp.Visibility = Visibility.Collapsed
            PlayDel.Visibility = Visibility.Collapsed
            PlayDis.Visibility = Visibility.Collapsed
            ' Only UCID 1 sees PlayDoMod and its label on a local host. Every other Play edit
            ' button is always hidden there.
            If UCID = 1 Then
                PlayDoMod.Visibility = Visibility.Visible
                PlayDoModL.Visibility = Visibility.Visible
            Else
                PlayDoMod.Visibility = Visibility.Collapsed
                PlayDoModL.Visibility = Visibility.Collapsed
            End If
            If FontsInstalled <> "LOCAL" Then
                If Not FontWorker.IsBusy Then
                    FontWorker.RunWorkerAsync()
                End If
                FontsInstalled = "LOCAL"
            End If
        End If
        ' Runs for both hosts, after the Play controls are set.
        EnableDigiSche(Type)
    End Sub
End Class
