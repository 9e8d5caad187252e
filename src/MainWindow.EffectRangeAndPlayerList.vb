' Edits the animation effect of the selected design object and manages the player list tab of the
' main window. Each effect handler writes one edited value into TempObject.SelectedItem and passes
' it, with CurrentSelection, to EffectUpdate; the EffectDisable flag suppresses these writes. A
' point box offering "(Select Point)" instead moves the design canvas into pick mode through
' TCRsta, and the colour buttons open the shared TempPU popup. In the player list, PlayList.Tag
' holds the index last committed, CheckChanges gates each move away from it, and PlayUpdate fills
' the player form from the database or clears it.
Imports Awesomium.Core
Imports Microsoft.Win32
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Partial Public Class MainWindow
    Inherits System.Windows.Window

#Region "Effects"

    '-------- TEMPLATE COMMON CHANGE
    Private Sub EffectFromV_UpdateValue() Handles EffectFromV.UpdateValue 'Changes Template Value (Common)
        ' Writes only when EffectDisable is False and an object is selected, so a programmatic
        ' load of these controls does not echo back into the item.
        If EffectDisable = False Then
            If CurrentSelection Is Nothing = False Then
                TempObject.SelectedItem.EffectFrom = EffectFromV.Value
                EffectUpdate(CurrentSelection, TempObject.SelectedItem)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Mirrors EffectFromV_UpdateValue for the end value, writing EffectTo instead of EffectFrom.
    ''' </summary>
    Private Sub EffectToV_UpdateValue() Handles EffectToV.UpdateValue 'Changes Template Value (Common)
        If EffectDisable = False Then
            If CurrentSelection Is Nothing = False Then
                TempObject.SelectedItem.EffectTo = EffectToV.Value
                EffectUpdate(CurrentSelection, TempObject.SelectedItem)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Closing the drop-down applies the choice; the EffectDisable check happens inside
    ''' EffectFromPointVChange.
    ''' </summary>
    Private Sub EffectFromPointV_DropDownClosed(sender As Object, e As EventArgs) Handles EffectFromPointV.DropDownClosed
        If CurrentSelection Is Nothing = False Then
            EffectFromPointVChange()
        End If
    End Sub

    ''' <summary>
    ''' Enter in the editable combo applies typed coordinates through the same path as picking from
    ''' the list.
    ''' </summary>
    Private Sub EffectFromPointV_PreviewKeyUp(sender As Object, e As KeyEventArgs) Handles EffectFromPointV.PreviewKeyUp 'Changes Template Value (Common)
        If e.Key = Key.Enter And CurrentSelection Is Nothing = False Then
            EffectFromPointVChange()
        End If
    End Sub

    ''' <summary>
    ''' Resolves the start point from a listed choice, a typed "x,y" pair, or falls back to the text
    ''' "Original Position".
    ''' </summary>
    Private Sub EffectFromPointVChange()
        If EffectDisable = False Then
            If EffectFromPointV.SelectedIndex > -1 Then
                ' The "(Select Point)" entry stores nothing yet: it sets TCRsta to 4 and gives the
                ' canvas a cross cursor and focus, so the point is taken from the next pick in the
                ' design area.
                If EffectFromPointV.SelectedItem.ToString = "(Select Point)" Then
                    STLog.Text = "Pick a point within the Design Area or press Esc to exit"
                    TCRsta = 4 'Selecting From Point
                    TempCanvasCursor(Cursors.Cross)
                    TempScroll.Focus()
                Else
                    TempObject.SelectedItem.EffectVFrom = EffectFromPointV.SelectedItem.ToString
                    EffectUpdate(CurrentSelection, TempObject.SelectedItem)
                End If
            Else
                ' Nothing selected in the list means the user typed text; a comma splits X from Y.
                Dim Mark As Long = InStr(EffectFromPointV.Text, ",")
                If Mark > 0 Then
                    ' Val reads the leading number of each half and yields 0 for an empty half, so
                    ' ",5" becomes "0,5".
                    Dim XX As Long = Val(Mid(EffectFromPointV.Text, 1, Mark - 1))
                    Dim YY As Long = Val(Mid(EffectFromPointV.Text, Mark + 1))
                    ' Each axis is clamped to -10000..10000 and written back to the box, so
                    ' "15000,-20" is shown and stored as "10000,-20".
                    If XX < -10000 Then XX = -10000
                    If XX > 10000 Then XX = 10000
                    If YY < -10000 Then YY = -10000
                    If YY > 10000 Then YY = 10000
                    EffectFromPointV.Text = XX.ToString & "," & YY.ToString
                    TempObject.SelectedItem.EffectVFrom = EffectFromPointV.Text
                    EffectUpdate(CurrentSelection, TempObject.SelectedItem)
                Else
                    ' Text with no comma at all, such as "abc", is replaced by "Original Position"
                    ' and stored as the start point.
                    EffectFromPointV.Text = "Original Position"
                    TempObject.SelectedItem.EffectVFrom = EffectFromPointV.Text
                    EffectUpdate(CurrentSelection, TempObject.SelectedItem)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same flow as the start point combo, for the end point.
    ''' </summary>
    Private Sub EffectToPointV_DropDownClosed(sender As Object, e As EventArgs) Handles EffectToPointV.DropDownClosed
        If CurrentSelection Is Nothing = False Then
            EffectToPointVChange()
        End If
    End Sub

    Private Sub EffectToPointV_PreviewKeyUp(sender As Object, e As KeyEventArgs) Handles EffectToPointV.PreviewKeyUp 'Changes Template Value (Common)
        If e.Key = Key.Enter And CurrentSelection Is Nothing = False Then
            EffectToPointVChange()
        End If
    End Sub

    ''' <summary>
    ''' Mirrors EffectFromPointVChange for the end point, using TCRsta 5 for canvas picking and
    ''' storing into EffectVTo.
    ''' </summary>
    Private Sub EffectToPointVChange()
        If EffectDisable = False Then
            If EffectToPointV.SelectedIndex > -1 Then
                If EffectToPointV.SelectedItem.ToString = "(Select Point)" Then
                    STLog.Text = "Pick a point within the Design Area or press Esc to exit"
                    TCRsta = 5 'Selecting To Point
                    TempCanvasCursor(Cursors.Cross)
                    TempScroll.Focus()
                Else
                    TempObject.SelectedItem.EffectVTo = EffectToPointV.SelectedItem.ToString
                    EffectUpdate(CurrentSelection, TempObject.SelectedItem)
                End If
            Else
                ' Typed "x,y" is parsed, clamped to -10000..10000 per axis and echoed back,
                ' exactly as for the start point.
                Dim Mark As Long = InStr(EffectToPointV.Text, ",")
                If Mark > 0 Then
                    Dim XX As Long = Val(Mid(EffectToPointV.Text, 1, Mark - 1))
                    Dim YY As Long = Val(Mid(EffectToPointV.Text, Mark + 1))
                    If XX < -10000 Then XX = -10000
                    If XX > 10000 Then XX = 10000
                    If YY < -10000 Then YY = -10000
                    If YY > 10000 Then YY = 10000
                    EffectToPointV.Text = XX.ToString & "," & YY.ToString
                    TempObject.SelectedItem.EffectVTo = EffectToPointV.Text
                    EffectUpdate(CurrentSelection, TempObject.SelectedItem)
                Else
                    ' Without a comma the end point falls back to "Original Position".
                    EffectToPointV.Text = "Original Position"
                    TempObject.SelectedItem.EffectVTo = EffectToPointV.Text
                    EffectUpdate(CurrentSelection, TempObject.SelectedItem)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Opens the shared colour popup for the effect's start colour, in colour-only mode.
    ''' </summary>
    Private Sub EffectFromColourV_Click(sender As Object, e As RoutedEventArgs) Handles EffectFromColourV.Click
        If CurrentSelection Is Nothing = False Then
            ' These four application properties are written before the popup opens, so they hold
            ' the current host, customer folder, temp path and LREncrypt value while the picker is
            ' shown.
            Application.Current.Properties.Item("Path") = Globals.DbHost
            Application.Current.Properties.Item("Customer") = CustomerFolder
            Application.Current.Properties.Item("TempPath") = TempPath.FullName
            Application.Current.Properties.Item("LREncrypt") = LREncrypt
            TempCP.JustColour = True
            ' The popup sits 165 units left of the button, clamped at 0, and is pulled up so its
            ' 205-unit height fits in WinH. With the button at (100, 700) and WinH 800, X becomes
            ' 0 and Y becomes 595.
            Dim ButPos As Point = EffectFromColourV.TransformToVisual(BDMain).Transform(New Point(0, 0))
            TempPUX = ButPos.X - 165
            If TempPUX < 0 Then TempPUX = 0
            TempPUY = ButPos.Y
            If ButPos.Y + 205 > WinH Then TempPUY = WinH - 205
            ' The tag records which end of the effect the popup is editing, since From and To
            ' share one popup.
            TempPU.Tag = "EffectFromColour"
            TempCP.Visibility = Windows.Visibility.Visible
            TempPU.IsOpen = True
            ' The picker's initial colour comes from the stored EffectVFrom value through
            ' DBSetBrush, keyed by the selection's name and "FromBrush".
            TempCP.BrushColour = DBSetBrush(TempObject.SelectedItem.EffectVFrom, CurrentSelection.Name, "FromBrush")
        End If
    End Sub

    ''' <summary>
    ''' Same as the start colour button, but tagged "EffectToColour" and seeded from EffectVTo with
    ''' "ToBrush".
    ''' </summary>
    Private Sub EffectToColourV_Click(sender As Object, e As RoutedEventArgs) Handles EffectToColourV.Click
        If CurrentSelection Is Nothing = False Then
            Application.Current.Properties.Item("Path") = Globals.DbHost
            Application.Current.Properties.Item("Customer") = CustomerFolder
            Application.Current.Properties.Item("TempPath") = TempPath.FullName
            Application.Current.Properties.Item("LREncrypt") = LREncrypt
            TempCP.JustColour = True
            Dim ButPos As Point = EffectToColourV.TransformToVisual(BDMain).Transform(New Point(0, 0))
            TempPUX = ButPos.X - 165
            If TempPUX < 0 Then TempPUX = 0
            TempPUY = ButPos.Y
            If ButPos.Y + 205 > WinH Then TempPUY = WinH - 205
            TempPU.Tag = "EffectToColour"
            TempCP.Visibility = Windows.Visibility.Visible
            TempPU.IsOpen = True
            TempCP.BrushColour = DBSetBrush(TempObject.SelectedItem.EffectVTo, CurrentSelection.Name, "ToBrush")
        End If
    End Sub

    ''' <summary>
    ''' The direction combo means different things per effect type: Scale stores the item text in
    ''' EffectVTo, Spin Move stores the index in EffectTo. Other types store nothing, yet
    ''' EffectUpdate is still called.
    ''' </summary>
    Private Sub EffectDirectionV_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles EffectDirectionV.SelectionChanged
        If EffectDisable = False Then
            If CurrentSelection Is Nothing = False Then
                Select Case TempObject.SelectedItem.EffectType
                    Case "Scale"
                        If EffectDirectionV.SelectedItem Is Nothing = False Then
                            TempObject.SelectedItem.EffectVTo = EffectDirectionV.SelectedItem.ToString
                        End If
                    Case "Spin Move"
                        If EffectDirectionV.SelectedItem Is Nothing = False Then
                            TempObject.SelectedItem.EffectTo = EffectDirectionV.SelectedIndex
                        End If
                End Select
                EffectUpdate(CurrentSelection, TempObject.SelectedItem)
            End If
        End If
    End Sub


#End Region


#Region "PLAYLIST"


    ''' <summary>
    ''' Enter applies the filter: non-empty text switches the button to "X", which marks the filter
    ''' active, and empty text shows "Go". The list is then refilled and the form cleared.
    ''' </summary>
    Private Sub PlayFilter_KeyUp(sender As Object, e As KeyEventArgs) Handles PlayFilter.KeyUp
        If e.Key = Key.Enter Then
            If CheckChanges(Tabs.SelectedIndex) = True Then
                If PlayFilter.Text.Length > 0 Then
                    PlayFilterGo.Content = "X"
                Else
                    PlayFilterGo.Content = "Go"
                End If
                PlayListFillList(0)
                PlayUpdate(-1)
            End If
        End If
    End Sub

    ''' <summary>
    ''' The button toggles between active ("X") and inactive ("Go") whatever the text, then refills
    ''' and clears like the Enter key.
    ''' </summary>
    Private Sub PlayFilterGo_Click(sender As Object, e As RoutedEventArgs) Handles PlayFilterGo.Click
        If CheckChanges(Tabs.SelectedIndex) = True Then
            If PlayFilterGo.Content = "Go" Then
                PlayFilterGo.Content = "X"
            Else
                PlayFilterGo.Content = "Go"
            End If
            PlayListFillList(0)
            PlayUpdate(-1)
        End If
    End Sub

    ''' <summary>
    ''' SelID is passed through to FillList; the button caption, not the text box, decides whether
    ''' filtering applies.
    ''' </summary>
    Private Sub PlayListFillList(ByVal SelID As Long)
        If PlayFilterGo.Content = "X" Then
            Dim SearchText As String
            ' One LIKE fragment is reused for name, screen number and customer name. "Lobby" gives
            ' "WHERE (player.Name LIKE '%Lobby%' OR ScreenNo LIKE '%Lobby%' OR CustName LIKE
            ' '%Lobby%')".
            SearchText = " LIKE '%" & Globals.DBs(PlayFilter.Text) & "%'"
            FillList("PlayList", "WHERE (player.Name" & SearchText & " OR ScreenNo" & SearchText & " OR CustName" & SearchText & ")", SelID)
        Else
            FillList("PlayList", "", SelID)
        End If
    End Sub

    Private Sub PlayList_KeyUp(sender As Object, e As KeyEventArgs) Handles PlayList.KeyUp
        PlayChange()
    End Sub

    Private Sub PlayList_MouseUp(sender As Object, e As MouseButtonEventArgs) Handles PlayList.MouseUp
        PlayChange()
    End Sub

    ''' <summary>
    ''' Reacts only when the selection differs from PlayList.Tag. If CheckChanges refuses, the list
    ''' snaps back to the committed index, so Tag and the shown form stay in step.
    ''' </summary>
    Private Sub PlayChange()
        If PlayList.SelectedIndex <> PlayList.Tag Then
            If CheckChanges(Tabs.SelectedIndex) = True Then
                PlayUpdate(PlayList.SelectedIndex)
                PlayList.Tag = PlayList.SelectedIndex
                ' Marks the apply button for editing an existing player, as opposed to "ADD" set
                ' by PlayAdd_Click.
                PlayApp.Tag = "EDIT"
            Else
                PlayList.SelectedIndex = Val(PlayList.Tag)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Hands the selected row's Tag, PlayerType, PlayerIPAddress and CID to SelPlayCheck.
    ''' </summary>
    Private Sub PlayConnect_Click(sender As Object, e As RoutedEventArgs) Handles PlayConnect.Click
        If PlayList.SelectedIndex > -1 Then
            SelPlayCheck(PlayList.SelectedItem.Tag, PlayList.SelectedItem.PlayerType, PlayList.SelectedItem.PlayerIPAddress, PlayList.SelectedItem.CID)
        End If
    End Sub

    ''' <summary>
    ''' Refills the list, passing the selected row's Tag so FillList can reselect it, or 0 when
    ''' nothing is selected. It does nothing on an empty list.
    ''' </summary>
    Private Sub PlayListOBState_Click(sender As Object, e As RoutedEventArgs) Handles PlayListOBState.Click
        If PlayList.Items.Count > 0 Then
            If PlayList.SelectedIndex > -1 Then
                PlayListFillList(Val(PlayList.SelectedItem.Tag))
            Else
                PlayListFillList(0)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same refill as PlayListOBState_Click, but also runs when the list is empty.
    ''' </summary>
    Private Sub PlayListRefresh_Click(sender As Object, e As RoutedEventArgs) Handles PlayListRefresh.Click
        If PlayList.SelectedIndex > -1 Then
            PlayListFillList(Val(PlayList.SelectedItem.Tag))
        Else
            PlayListFillList(0)
        End If
    End Sub

    ''' <summary>
    ''' Clearing the selection makes PlayUpdate take its blank-form branch; -2 differs from -1 in
    ''' that editability then follows the access level.
    ''' </summary>
    Private Sub PlayAdd_Click(sender As Object, e As RoutedEventArgs) Handles PlayAdd.Click
        If CheckChanges(Tabs.SelectedIndex) = True Then
            PlayList.SelectedIndex = -1
            PlayUpdate(-2)
            PlayApp.Tag = "ADD"
            STLog.Text = "Adding new Player"
        End If
    End Sub

    ''' <summary>
    ''' ItemName comes from PlayName.Tag, which PlayUpdate sets to the loaded name, so the prompt
    ''' shows the stored name even if the box was edited. It falls back to the box text when blank.
    ''' </summary>
    Private Sub PlayDel_Click(sender As Object, e As RoutedEventArgs) Handles PlayDel.Click
        Dim ItemName As String = PlayName.Tag
        If PlayList.Items.Count > 0 Then
            If Val(PlayList.Tag) > -1 Then 'it HAS to be set!
                ' The PID comes from the row at PlayList.Tag, the last committed selection, not
                ' from SelectedIndex.
                Dim ItemNo As Long = PlayList.Items(PlayList.Tag).Tag
                If ItemName = "" Then ItemName = PlayName.Text
                Dim Answer As Long = MsgBox("Delete Player " & ItemName & "?" & vbCrLf & "Schedule and any commands will be DELETED!" & vbCrLf & "Any Devices will be removed from this Player!", vbInformation + vbYesNo, "Delete Player!")
                If Answer = vbYes Then
                    ' Dependents are handled before the player row: schedule and mods rows are
                    ' deleted and playunit rows are detached with PID=0, then the player itself is
                    ' deleted.
                    DBExecute("DELETE FROM schedule WHERE PID=" & ItemNo, "")
                    DBExecute("DELETE FROM mods WHERE PID=" & ItemNo, "")
                    DBExecute("UPDATE playunit SET PID=0 WHERE PID=" & ItemNo, "")
                    DBExecute("DELETE FROM player WHERE PID=" & ItemNo, "")
                    PlayListFillList(0)
                    PlayUpdate(-1)
                    STLog.Text = "Player deleted"
                    ' After the list is refilled and the form cleared, the deletion is recorded
                    ' through BDCChange with code "DPLAY" and the PID.
                    BDCChange("Delete Player " & Globals.DBs(ItemName), "DPLAY", ItemNo)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' SIndex -1 shows a read-only blank form and -2 an editable blank one; any other value loads
    ''' the selected row's player. Which branch runs depends on PlayList.SelectedIndex, not on
    ''' SIndex.
    ''' </summary>
    Private Sub PlayUpdate(ByVal SIndex As Object)
        Dim ShowAll As Boolean
        Dim CID As Long = 0
        ' Editing needs a seventh AccessLevel character above 1, so "2" there enables the form and
        ' "1" leaves it read-only. SIndex -1 always forces read-only.
        If SIndex = -1 Then
            ShowAll = False
        ElseIf Val(Mid(AccessLevel, 7, 1)) > 1 Then
            ShowAll = True
        Else
            ShowAll = False
        End If
        ' Every action button is disabled and the lists unbound first; only a successful load
        ' below turns them back on.
        PlayApp.IsEnabled = ShowAll
        PlayDis.IsEnabled = ShowAll
        PlayUP.IsEnabled = ShowAll
        PlayDoMod.IsEnabled = False
        PlayModReSync.IsEnabled = False
        PlayModRestart.IsEnabled = False
        PlayModUpdate.IsEnabled = False
        PlayModsList.IsEnabled = False
        PlayRefresh.IsEnabled = False
        PlayAddNote.IsEnabled = False
        PlayDelNote.IsEnabled = False
        PlayRefreshNote.IsEnabled = False
        PlayRefreshNote.IsEnabled = False
        PlayModsList.DataContext = Nothing
        PlayNoteList.DataContext = Nothing
        PlayRemote.IsEnabled = False
        PlayFiles.IsEnabled = False
        PlayConnect.IsEnabled = False
        PlaySend.IsEnabled = False
        PlayConnected = False 'temp
        PlayCmdAll.Visibility = Windows.Visibility.Hidden
        PlayCmdAll.IsChecked = False
        PlayDRefresh.Visibility = Windows.Visibility.Hidden
        PlayDComms.Visibility = Windows.Visibility.Hidden
        PlayDemoTID.Tag = -1
        ' Blank form: PlayList.Tag becomes -1, fields get defaults (reboot at 04:00), and
        ' PlaySetupType receives SIndex times 10, i.e. -10 or -20.
        If PlayList.SelectedIndex < 0 Then
            PlayList.Tag = -1
            PlayName.Text = ""
            PlayName.IsEnabled = ShowAll
            ' Ignore is raised around the programmatic ScreenNo change so code testing it can tell
            ' this apart from a user edit; the same pattern recurs for ScreenNo and PlayType
            ' below.
            Ignore = True
            PlayScreenNo.Text = ""
            PlayScreenNo.IsEnabled = ShowAll
            PlayScreenNo.Tag = 0
            Ignore = False
            PlaySNCPU.Text = ""
            PlaySNCPU.IsEnabled = ShowAll
            PlaySNLAN.Text = ""
            PlaySNLAN.IsEnabled = ShowAll
            PlaySNHD.Text = ""
            PlaySNHD.IsEnabled = ShowAll
            PlaySNCPU.Tag = ""
            PlaySID.Text = ""
            PlaySID.IsEnabled = ShowAll
            PlayExpires.SelectedDate = Nothing
            PlayExpires.IsEnabled = ShowAll
            PlayOnStop.IsChecked = False
            PlayOnStop.IsEnabled = ShowAll
            PlayRebootH.Text = "04"
            PlayRebootH.IsEnabled = ShowAll
            PlayRebootM.Text = "00"
            PlayRebootM.IsEnabled = ShowAll
            PlaySentUSB.IsChecked = False
            PlaySentUSB.IsEnabled = ShowAll
            PlayTraining.IsChecked = False
            PlayTraining.IsEnabled = ShowAll
            PlayActPayWarn.Visibility = Windows.Visibility.Collapsed
            PlayNoReboot.IsChecked = False
            PlayNoReboot.IsEnabled = ShowAll
            PlayType.Text = ""
            PlayType.IsEnabled = ShowAll
            PlayState.Text = ""
            PlayState.IsEnabled = ShowAll
            PlayHardware.Text = ""
            PlayHardware.IsEnabled = ShowAll
            PlayNetwork.Text = ""
            PlayNetwork.IsEnabled = ShowAll
            PlayStatus.Text = "Player Status ..."
            PlayIP = ""
            PlayVPN = ""
            PlaySetupType(SIndex * 10)
            PlaySetupScreens(0, "", 0)
            PlayName.Focus()
        Else
            ' Columns are read by position: player.* first, then ActivePayment and CID from
            ' custsite, joined on SID.
            Dim PL As MySql.Data.MySqlClient.MySqlDataReader = DBRead("SELECT player.*,custsite.ActivePayment,custsite.CID FROM player INNER JOIN custsite ON player.SID = custsite.SID WHERE PID=" & PlayList.SelectedItem.Tag)
            If PL Is Nothing = False Then
                PL.Read()
                PlayName.Text = PL.GetValue(1).ToString
                PlayName.IsEnabled = ShowAll
                Ignore = True
                PlayScreenNo.Text = PL.GetValue(2).ToString
                PlayScreenNo.IsEnabled = ShowAll
                PlayScreenNo.Tag = PlayScreenNo.Text
                Ignore = False
                PlaySNCPU.Text = PL.GetValue(3).ToString
                PlaySNCPU.IsEnabled = ShowAll
                PlaySNLAN.Text = PL.GetValue(4).ToString
                PlaySNLAN.IsEnabled = ShowAll
                PlaySNHD.Text = PL.GetValue(5).ToString
                PlaySNHD.IsEnabled = ShowAll
                ' PlaySNCPU.Tag keeps GetPlayerInfo's "User" result for the three serial numbers,
                ' alongside the displayed CPU serial.
                PlaySNCPU.Tag = GetPlayerInfo("User", PL.GetValue(3).ToString, PL.GetValue(4).ToString, PL.GetValue(5).ToString)
                ' An empty expiry column leaves the date picker empty instead of converting it.
                If PL.GetValue(6).ToString = "" Then
                    PlayExpires.SelectedDate = Nothing
                Else
                    PlayExpires.SelectedDate = PL.GetValue(6)
                End If
                PlayExpires.IsEnabled = ShowAll
                PlayOnStop.IsChecked = PL.GetInt16(7)
                PlayOnStop.IsEnabled = ShowAll
                ' The loaded on-stop state is kept in the Tag for later comparison with the
                ' checkbox.
                PlayOnStop.Tag = PlayOnStop.IsChecked
                ' Reboot time is stored as five characters, so "04:30" fills hour "04" and minute
                ' "30" (characters 3–4). Any other length means no reboot: the box is ticked and
                ' both combos cleared.
                If PL.GetString(13).Length = 5 Then
                    PlayNoReboot.IsChecked = False
                    PlayNoReboot.IsEnabled = ShowAll
                    PlayRebootH.Text = PL.GetString(13).Substring(0, 2)
                    PlayRebootH.IsEnabled = ShowAll
                    PlayRebootM.Text = PL.GetString(13).Substring(3, 2)
                    PlayRebootM.IsEnabled = ShowAll
                Else
                    PlayNoReboot.IsChecked = True
                    PlayNoReboot.IsEnabled = ShowAll
                    PlayRebootH.SelectedIndex = -1
                    PlayRebootH.IsEnabled = ShowAll
                    PlayRebootM.SelectedIndex = -1
                    PlayRebootM.IsEnabled = ShowAll
                End If
                Ignore = True
                PlayType.Text = Globals.PTSet(PL.GetInt16(15))
                PlayType.IsEnabled = ShowAll
                Ignore = False
                ' A Recorder never enables Connect.
                If PL.GetInt16(15) <> Globals.Recorder Then
                    PlayConnect.IsEnabled = True
                End If
                ' Columns 16–21 are read only when the row has more than 18 columns; otherwise
                ' state, hardware and USB fields are blanked and disabled.
                If PL.FieldCount > 18 Then
                    PlayState.Text = PL.GetString(16)
                    PlayState.IsEnabled = ShowAll
                    PlayHardware.Text = PL.GetString(17)
                    PlayHardware.IsEnabled = ShowAll
                    PlayNetwork.Text = PL.GetString(21)
                    PlayNetwork.IsEnabled = ShowAll
                    PlaySentUSB.IsChecked = PL.GetInt16(18)
                    PlaySentUSB.IsEnabled = ShowAll
                    ' Training is bit 0 of column 20, so 3 or 1 ticks it and 2 does not. When
                    ' ticked, the checkbox's enabled state is left as it was.
                    If (PL.GetInt16(20) And 1) > 0 Then
                        PlayTraining.IsChecked = True
                    Else
                        PlayTraining.IsChecked = False
                        PlayTraining.IsEnabled = ShowAll
                    End If
                    PlayDemoTID.Tag = PL.GetInt32(19)
                Else
                    PlayState.Text = ""
                    PlayState.IsEnabled = False
                    PlayHardware.Text = ""
                    PlayHardware.IsEnabled = False
                    PlaySentUSB.IsChecked = False
                    PlaySentUSB.IsEnabled = False
                End If
                ' The payment warning is hidden when column 23 is 1, shown when column 22 is 0,
                ' and hidden otherwise.
                If PL.GetInt32(23) = 1 Then
                    PlayActPayWarn.Visibility = Windows.Visibility.Collapsed
                ElseIf PL.GetInt16(22) = 0 Then
                    PlayActPayWarn.Visibility = Windows.Visibility.Visible
                Else
                    PlayActPayWarn.Visibility = Windows.Visibility.Collapsed
                End If
                ' CID from column 11 is used after the reader closes to select the site in
                ' PlaySID.
                CID = Val(PL.GetValue(11))
                PlaySID.IsEnabled = ShowAll
                ' Against the main database a player counts as connected only if column 12 holds a
                ' date whose DateDiff in minutes to now is below 6. Against any other host it is
                ' always treated as connected.
                If Globals.DbHost = Globals.MainDB Then
                    If Globals.DBDate(PL.GetValue(12)) <> "Null" Then
                        If DateDiff(DateInterval.Minute, PL.GetDateTime(12), Now) < 6 Then
                            PlayConnected = True
                        End If
                    End If
                Else
                    PlayConnected = True
                End If
                ' Values still needed are copied out before the reader closes, because the setup
                ' calls below run after PL.Close.
                Dim SOrder As String = PL.GetString(14)
                Dim LoadedPID As Long = PL.GetInt32(0)
                Dim ScreenNoTxt As String = PlayScreenNo.Text
                Dim PI As Integer = PL.GetInt16(15)
                PL.Close()
                PlaySetupType(PI)
                ' The screen text is restored after PlaySetupType, and the index set to one less
                ' than its number, so "3" selects index 2.
                PlayScreenNo.Text = ScreenNoTxt
                PlayScreenNo.SelectedIndex = Val(ScreenNoTxt) - 1
                PlaySetupScreens(Val(PlayScreenNo.Text), SOrder, LoadedPID)
                PlayDoMod.IsEnabled = True
                PlayModReSync.IsEnabled = True
                PlayModRestart.IsEnabled = True
                PlayModUpdate.IsEnabled = True
                PlayModsList.IsEnabled = True
                PlayRefresh.IsEnabled = True
                PlayAddNote.IsEnabled = True
                PlayDelNote.IsEnabled = True
                PlayRefreshNote.IsEnabled = True
                PlayRefreshNotes()
                ' Remote and file access need a connected player; sending additionally requires
                ' the main database.
                If PlayConnected = True Then
                    PlayRemote.IsEnabled = True
                    PlayFiles.IsEnabled = True
                End If
                If Globals.DbHost = Globals.MainDB Then PlaySend.IsEnabled = True
                PlayName.Focus()
            End If
            ' DBTryClose runs for every load attempt, including when DBRead returned Nothing.
            Globals.DBTryClose()
        End If
        ' Loaded name and site are stored in the Tags for comparison; in the blank branch CID
        ' stays 0 for the PlaySID fill.
        PlayName.Tag = PlayName.Text
        FillList("PlaySID", "", CID)
        PlaySID.Tag = PlaySID.Text
        PlayRefreshMods()
        STLog.Text = ""
        ' Device-type players also start DSBW_Start once the form is filled.
        If PlayTypeGet().Contains("Device") Then
            DSBW_Start()
        End If
    End Sub

#End Region

End Class
