' Builds and edits the weekly schedule grid, saves it to the MySQL schedule table, and handles the
' template list's filter, add, copy and delete buttons. The grid has cells named
' "D{day}S{bar:00}T{slot}", with 7 days, rows 1 to the selected playlist's Value, and 48 half-hour
' slots. Mouse handlers paint these cells from the shared ScheSelTxt, ScheSelCol and ScheSelID
' values and set ScheduleA to mark unsaved changes. ScheSaveDB later reads each cell's Tag back
' into one row per day and row. The template handlers gate each action on CheckChanges and track
' the current item through TempList.Tag and TempApp.Tag.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports MySql.Data.MySqlClient

Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Creates a header ("RH") or footer label for one grid column and registers its name so it can
    ''' be found later. With HF "RH", a one-digit DN "3" and SN "5", the name is "RH3S05". ScheDCCol
    ''' reads the day from character index 2 and the bar from index 4 of that name. Long.Parse
    ''' throws if SN is not numeric.
    ''' </summary>
    Private Sub ScheAddLabel(HF As String, LWid As Double, DN As String, SN As String, LM As Double)
        Dim LB As New Label
        If HF = "RH" Then
            LB.Margin = New Thickness(LM, 0, 0, 0)
        Else
            ' Non-header labels go at a fixed top offset and top-align their text, while header
            ' labels bottom-align it.
            LB.Margin = New Thickness(LM, 1181, 0, 0)
        End If
        LB.Width = LWid
        LB.Height = 30
        LB.Name = HF & DN & "S" & Long.Parse(SN).ToString("00")
        LB.FontFamily = New FontFamily("Arial")
        LB.FontSize = 12
        LB.Foreground = Brushes.DimGray
        LB.HorizontalContentAlignment = HorizontalAlignment.Center
        If HF = "RH" Then
            LB.VerticalContentAlignment = VerticalAlignment.Bottom
        Else
            LB.VerticalContentAlignment = VerticalAlignment.Top
        End If
        LB.Padding = New Thickness(0)
        LB.Content = SN
        TryRegisterName(LB.Name, LB)
        LB.HorizontalAlignment = HorizontalAlignment.Left
        LB.VerticalAlignment = VerticalAlignment.Top
        LB.BorderBrush = Brushes.LightGray
        LB.BorderThickness = New Thickness(1)
        AddHandler LB.PreviewMouseDoubleClick, AddressOf ScheDCCol
        ScheControls.Children.Add(LB)

    End Sub

    ''' <summary>
    ''' Paints a cell on mouse click, but only when a value is selected and the cell does not
    ''' already show it.
    ''' </summary>
    Private Sub ScheGridHLmc(sender As Object, e As MouseEventArgs)
        If Not ScheSelTxt = "" Then
            If Not sender.Content.ToString = ScheSelTxt Then
                ScheGridSet(sender)
                ScheduleA = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Drag-painting paints each cell the pointer crosses while the left button is held, under the
    ''' same rules as ScheGridHLmc. The highlight then follows the pointer whether or not a button
    ''' is pressed.
    ''' </summary>
    Private Sub ScheGridHLmm(sender As Object, e As MouseEventArgs)
        If e.LeftButton = MouseButtonState.Pressed Then
            If Not ScheSelTxt = "" Then
                If Not sender.Content.ToString = ScheSelTxt Then
                    ScheGridSet(sender)
                    ScheduleA = True
                End If
            End If

        End If
        ' The highlight is offset 50 right and 29 down from the hovered cell's margin.
        ScheGridHL.Margin = New Thickness(sender.Margin.Left + 50, sender.Margin.Top + 29, 0, 0)
    End Sub

    ''' <summary>
    ''' The sender is late-bound, so any element with these properties works. The Tag takes
    ''' ScheSelID, which ScheSaveDB writes to the database; a negative Tag is saved as 0.
    ''' </summary>
    Private Sub ScheGridSet(sender As Object)
        ScheduleA = True
        sender.BackGround = ScheSelCol
        If ScheSelTxt = "--" Then
            ' The "--" selection clears the cell: it shows the fourth character of the cell's name
            ' in light grey instead of a value.
            sender.Content = Mid(sender.name, 4, 1)
            sender.ForeGround = Brushes.LightGray
        Else
            sender.Content = ScheSelTxt
            sender.ForeGround = Brushes.Black
        End If
        sender.Tag = ScheSelID
    End Sub

    ''' <summary>
    ''' Double-clicking a time label paints that half-hour slot on every day and every row. The
    ''' label text is read as "HH:MM", so "13:30" gives slot 13*2+1 = 27.
    ''' </summary>
    Private Sub ScheDCRow(sender As Object, e As MouseEventArgs)
        Dim S As Label = CType(sender, Label)
        If Not ScheSelTxt = "" Then
            ScheduleA = True
            Dim Hr As Long = Val(S.Content.ToString.Substring(0, 2)) * 2
            If S.Content.ToString.Substring(3, 2) = "30" Then Hr += 1
            For Day As Long = 1 To 7
                ' Loops over rows 1 to the selected playlist's Value, which is the same count
                ' ScheSaveDB saves.
                For Bar As Long = 1 To SchePlayList.SelectedItem.Value
                    S = CType(ScheGrid.FindName("D" & Day & "S" & Bar.ToString("00") & "T" & Hr), Label)
                    ' Cells showing "00" are left alone unless the selection is "--", which clears
                    ' every cell it reaches.
                    If (ScheSelTxt = "--") OrElse S.Content <> "00" Then
                        S.Background = ScheSelCol
                        If ScheSelTxt = "--" Then
                            S.Content = Mid(S.Name, 4, 1)
                            S.Foreground = Brushes.LightGray
                        Else
                            S.Content = ScheSelTxt
                            S.Foreground = Brushes.Black
                        End If
                        S.Tag = ScheSelID
                    End If
                Next
            Next
        End If
    End Sub

    ''' <summary>
    ''' Double-clicking a column label paints all 48 slots of that day and row. The day and row come
    ''' from the label name built in ScheAddLabel.
    ''' </summary>
    Private Sub ScheDCCol(sender As Object, e As MouseEventArgs)
        Dim S As Label = CType(sender, Label)
        If Not ScheSelTxt = "" Then
            ScheduleA = True
            Dim Day As Long = Val(S.Name.Substring(2, 1))
            Dim Bar As Long = Val(S.Name.Substring(4, 2))
            For Hr As Long = 0 To 47
                S = CType(ScheGrid.FindName("D" & Day & "S" & Bar.ToString("00") & "T" & Hr), Label)
                If (ScheSelTxt = "--") OrElse S.Content <> "00" Then
                    S.Background = ScheSelCol
                    If ScheSelTxt = "--" Then
                        S.Content = Mid(S.Name, 4, 1)
                        S.Foreground = Brushes.LightGray
                    Else
                        S.Content = ScheSelTxt
                        S.Foreground = Brushes.Black
                    End If
                    S.Tag = ScheSelID
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Saves the grid one row at a time, per day and row number (SNo): it updates an existing
    ''' record, inserts a new one, or deletes one whose slots are all empty. DBE records any failed
    ''' statement. X records that an existing record received at least one real value, which drives
    ''' the change notifications at the end.
    ''' </summary>
    Private Sub ScheSaveDB()
        STComboAdd("SCHESAVE", "Saving Schedule, please wait ...")
        Dim Day As Long
        Dim Row As Long = 0
        Dim Hr As Long
        Dim PID As Long = GetID(SchePlayList.SelectedItem)
        Dim S, FS As String
        Dim X As Boolean = False
        Dim Blank As Boolean
        Dim COID As Long
        Dim ID As Integer = SchePlayList.SelectedItem.Value
        Dim DBE As Boolean = False
        ' DBTo is the current half-hour slot: 14:45 gives 14*2+1 = 29.
        Dim DBTo As Integer = Now.Hour * 2
        Dim DBVL As Long
        Dim NLat As Long = 0
        If Now.Minute > 29 Then DBTo += 1
        For Day = 1 To 7
            For Row = 1 To ID
                ' DayOfWeek counts Sunday as 0, so Day 1 is Sunday. For today only, the slot's
                ' value is read before saving so it can be compared after the save.
                If Now.DayOfWeek + 1 = Day Then
                    'This currently checks for a change of PID over an hour period 
                    NLat = DBReturn("SELECT T" & DBTo.ToString("00") & " FROM schedule WHERE Day=" & Day & " AND SNo=" & Row & " AND PID=" & PID & ";")
                End If
                S = ""
                FS = ""
                Blank = True
                ' The first HID found becomes the record to keep. A second HID sets DBClean, so
                ' the duplicates are deleted before the update.
                Dim DBR As MySqlDataReader = DBRead("SELECT HID FROM schedule WHERE PID=" & PID & " AND Day=" & Day & " AND SNo=" & Row & ";")
                Dim DBClean As Boolean = False
                If Not DBR Is Nothing Then
                    DBR.Read()
                    COID = DBR.GetInt32(0)
                    If DBR.Read Then
                        DBClean = True
                    End If
                    DBR.Close()
                    ' Negative Tags are written as 0. Any non-negative Tag clears Blank.
                    For Hr = 0 To 47
                        DBVL = ScheGrid.FindName("D" & Day & "S" & Row.ToString("00") & "T" & Hr).Tag
                        If DBVL < 0 Then
                            S += ",T" & Hr.ToString("00") & "=0"
                        Else
                            S += ",T" & Hr.ToString("00") & "=" & DBVL
                            Blank = False
                            X = True
                        End If
                    Next
                    If Blank Then
                        ' A record whose slots are all 0 is deleted rather than updated.
                        S = "DELETE FROM schedule WHERE HID=" & COID & ";"
                    Else
                        If DBClean Then DBExecute("DELETE FROM schedule WHERE PID=" & PID & " AND Day=" & Day & " AND SNo=" & Row & " AND HID<>" & COID & ";", "")
                        S = "UPDATE schedule SET " & Mid(S, 2) & " WHERE HID=" & COID & ";"
                    End If

                Else
                    ' With no existing record, the column list and the value list are built in the
                    ' same pass, so their T00..T47 order matches. An all-empty row is not
                    ' inserted.
                    For Hr = 0 To 47
                        DBVL = ScheGrid.FindName("D" & Day & "S" & Row.ToString("00") & "T" & Hr).Tag
                        FS += "T" & Hr.ToString("00") & ","
                        If DBVL < 0 Then
                            S += "0,"
                        Else
                            S += DBVL & ","
                            Blank = False
                        End If
                    Next
                    If Not Blank Then
                        S = "INSERT INTO schedule (" & FS & "Day,SNo,PID) VALUES(" & S & Day & "," & Row & "," & PID & ");"
                    Else
                        S = ""
                    End If
                End If
                If Not S = "" Then
                    ' DBExecute returning 0 counts as a failure.
                    If DBExecute(S, "") = 0 Then DBE = True
                End If
            Next
            STComboUpdate("SCHESAVE", Day, 7, "", "", False)
        Next
        If Not DBE Then
            ' The later steps run only if every statement succeeded. Records with SNo above the
            ' current row count are removed, which drops rows the playlist no longer has.
            DBExecute("DELETE FROM schedule WHERE PID=" & PID & " AND SNo>" & ID, "")
            ScheduleA = False
            STLog.Text = "Schedule updated"
            If X Then
                Select Case SelPlay.SelectedItem.Type
                    Case Globals.Player
                        ' Only the last row for today is re-read. A mods entry is written only if
                        ' its current slot value changed during the save.
                        Day = Now.DayOfWeek + 1 : Row = ID
                        If Now.DayOfWeek + 1 = Day Then
                            Dim CTime As Long = DBReturn("SELECT T" & DBTo.ToString("00") & " FROM schedule WHERE Day=" & Day & " AND SNo=" & Row & " AND PID=" & PID & ";")
                            If Not NLat = CTime Then
                                DBExecute("INSERT INTO mods SET Type='MOD',Item='SCHE" & Row & "',PID=" & PID & ";", "")
                            End If
                        End If
                    Case Globals.Device, Globals.Demo, Globals.DemoRend, Globals.DeviceRend
                        ' Other player types queue a single "SCHE" change for the playlist,
                        ' skipped if one is already pending.
                        If Not ChangeFind(SchePlayList.SelectedItem.ID, "SCHE") Then ChangeAdd("Sche", New List(Of ListClass)({New ListClass(SchePlayList.SelectedItem.ID, "Schedule", "", "SCHE", SchePlayList.SelectedItem.ID)}))
                End Select
            End If
        Else
            STLog.Text = "Schedule FAILED to update!"
        End If
        STComboRemove("SCHESAVE")
        Globals.DBTryClose()
    End Sub

    ''' <summary>
    ''' Resets the grid zoom to 100 percent and reapplies it.
    ''' </summary>
    Private Sub ScheZoom_ResetValue() Handles ScheZoom.ResetValue
        ScheZoom.Value = 100
        ScheZoom_UpdateValue()
    End Sub
    ''' <summary>
    ''' A value of 150 scales the grid by 1.5 in both directions. The value is saved to user
    ''' settings each time it changes.
    ''' </summary>
    Private Sub ScheZoom_UpdateValue() Handles ScheZoom.UpdateValue
        Dim Z As Double = ScheZoom.Value / 100
        ScheControls.LayoutTransform = New ScaleTransform(Z, Z)
        My.Settings.ZoomScheValue = ScheZoom.Value
        My.Settings.Save()
    End Sub

    ''' <summary>
    ''' Fits the grid width to the viewport, truncating the result: a 900-wide viewport and a
    ''' 1200-wide grid give 75.
    ''' </summary>
    Private Sub ScheAutoZoom_Click(sender As Object, e As RoutedEventArgs) Handles ScheAutoZoom.Click
        ScheZoom.Value = Int((ScheScroll.ViewportWidth / ScheControls.ActualWidth) * 100)
        ScheZoom_UpdateValue()
    End Sub

    ''' <summary>
    ''' Enter applies the filter. The button shows "X" when there is filter text, and that caption
    ''' is what TempListFillList checks.
    ''' </summary>
    Private Sub TempFilter_KeyUp(sender As Object, e As KeyEventArgs) Handles TempFilter.KeyUp
        If e.Key = Key.Enter Then
            If CheckChanges(Tabs.SelectedIndex) Then
                If TempFilter.Text.Length > 0 Then TempFilterGo.Content = "X" Else TempFilterGo.Content = "Go"
                TempListFillList(0)
                TempUpdate(-1)
            End If
        End If
    End Sub

    Private Sub TempFilterGo_Click(sender As Object, e As RoutedEventArgs) Handles TempFilterGo.Click
        If CheckChanges(Tabs.SelectedIndex) Then
            ' Toggles the button's caption, which switches the list between filtered and
            ' unfiltered.
            If TempFilterGo.Content = "Go" Then TempFilterGo.Content = "X" Else TempFilterGo.Content = "Go"
            TempListFillList(0)
            TempUpdate(-1)
        End If
    End Sub

    ''' <summary>
    ''' The filter text passes through Globals.DBs and is wrapped in % wildcards to match any part
    ''' of a template name. SelID is passed to FillList.
    ''' </summary>
    Private Sub TempListFillList(SelID As Long)
        If TempFilterGo.Content = "X" Then
            Dim FilterTxt As String = " LIKE '%" & Globals.DBs(TempFilter.Text) & "%'"
            FillList("TempList", "WHERE Template.Name" & FilterTxt, SelID)
        Else
            FillList("TempList", "", SelID)
        End If
    End Sub

    Private Sub TempList_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles TempList.SelectionChanged
        ' Loading runs on the background worker unless CancelSelect suppresses it.
        If Not (CancelSelect) Then _loadWorker.RunWorkerAsync("LOADTEMP")
    End Sub

    ''' <summary>
    ''' Loads the selected template only if CheckChanges allows leaving the current one. Otherwise
    ''' the selection goes back to the index saved in TempList.Tag.
    ''' </summary>
    Private Sub TempAction()
        If CheckChanges(Tabs.SelectedIndex) Then
            TempList.UpdateLayout()
            Globals.DoEvents()
            ' The list stays disabled while TempUpdate loads the template, so the selection cannot
            ' change mid-load.
            TempList.IsEnabled = False
            TempEnable(False)
            TempUpdate(TempList.SelectedIndex)
            TempList.Tag = TempList.SelectedIndex
            TempApp.Tag = "EDIT"
            TemplateA = False
            TempList.IsEnabled = True
        Else
            TempList.SelectedIndex = Val(TempList.Tag)
        End If
    End Sub

    Private Sub TempListShowAll_Click(sender As Object, e As RoutedEventArgs) Handles TempListShowAll.Click
        If TempList.SelectedItem Is Nothing Then
            TempListFillList(0)
        Else
            ' Refills the list and passes the selected item's Tag to FillList.
            TempListFillList(TempList.SelectedItem.Tag)
        End If
    End Sub

    Private Sub TempCopy_Click(sender As Object, e As RoutedEventArgs) Handles TempCopy.Click
        Dim YN As MsgBoxResult
        Dim RunCopy As Boolean = True
        Dim TCID As Long
        ' `Not` applies only to the host comparison. The copy to the main DB is offered only when
        ' connected elsewhere, with UCID 1, and when the template is not marked as main.
        If Not Globals.DbHost = Globals.MainDB And UCID = 1 And TempIsMain.Visibility <> Visibility.Visible Then
            YN = MsgBox("Do you want to copy this Template to the Main DB?" & vbNewLine & "This does not check for Missing Content Files!", MsgBoxStyle.YesNo + MsgBoxStyle.Question, "Copy to Main DB?")
            If YN = MsgBoxResult.Yes Then
                TCID = GetID(TempCID.SelectedItem)
                Dim OrigHost As String = Globals.DbHost
                STLog.Text = "Connecting to Main DB ..."
                TempEnable(False)
                If DBConnect(Globals.MainDB) Then
                    Globals.DbHost = Globals.MainDB
                    STLog.Text = "Copying Template to Main DB ..."
                    Dim SBG As String = DBGetBrushCheck("BackGround", TempCanvas.Background, -1)
                    Dim CopyOK As Boolean = False
                    ' The copy is named with a "dd-MM-yyyy HH.mm.ss" timestamp. TempSaveDBOverride
                    ' is set only around TempSaveDB so that call runs in override mode against the
                    ' main DB.
                    If DBExecute("INSERT INTO template SET Name='" & Globals.DBs(TempName.Text & " " & Format(Date.Now, "dd-MM-yyyy HH.mm.ss")) & "'" & SBG & ",CID=" & TCID & ",Lck=" & ScreensV.Value & ",STID=" & PortraitV.IsChecked & ";", "") Then
                        TempSaveDBOverride = True
                        TempSaveDB(Globals.DBLID)
                        TempSaveDBOverride = False
                        CopyOK = True
                    Else
                        MsgBox("Cannot Copy Template " & TempName.Text & "!", MsgBoxStyle.Critical, "Cannot Copy!")
                    End If
                    Globals.DBTryClose()
                    If CopyOK Then STLog.Text = "Template Copied to Main DB" Else STLog.Text = "Template FAILED to copy to Main DB!"
                    ' The original host is restored and reconnected whether or not the copy
                    ' succeeded.
                    Globals.DbHost = OrigHost : DBConnect(Globals.DbHost)
                Else
                    MsgBox("Cannot Copy Template to Main DB, Cannot Connect to Main DB!", MsgBoxStyle.Exclamation, "Copy Failed!")
                End If
                TempEnable(True)
                ' After a main-DB copy attempt, the local duplicate below is skipped.
                RunCopy = False
            End If
        End If
        If RunCopy Then
            ' A local copy keeps the loaded contents, adds a timestamp to the name and switches to
            ' ADD mode.
            TempName.Text = TempName.Text & " " & Format(Date.Now, "dd-MM-yyyy HH.mm.ss")
            If UCID > 1 Then 'If User's CustID is above 1, then the Template is automatically copied to this customer, hide it 
                ' The "#" prefix and then the "~" prefix are each removed if they start the name.
                If TempName.Text.IndexOf("#") = 0 Then
                    TempName.Text = TempName.Text.Substring(1).Trim
                End If
                If TempName.Text.IndexOf("~") = 0 Then
                    TempName.Text = TempName.Text.Substring(1).Trim
                End If
                If TempCID.Items.Count = 1 Then TempCID.SelectedIndex = 0
            End If
            TempApp.Tag = "ADD"
            ' Object IDs and the list Tag are set to -1, so the copy holds no IDs from the source
            ' template.
            For Each bOC As ObjectControl In TempObject.Items
                bOC.ID = -1
            Next
            TempList.Tag = -1
            TempList.SelectedIndex = -1 'Prevents TempUpdate from SelectionChanged
            STLog.Text = "Copied Template"
            TemplateA = True
            If TempIsMain.Visibility = Visibility.Visible Then
                TempIsMain.Visibility = Visibility.Collapsed
                TempEnable(True)
                TempDel.IsEnabled = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Clears the selection and calls TempUpdate(-2), then marks the template as a new, unsaved
    ''' one.
    ''' </summary>
    Private Sub TempAdd_Click(sender As Object, e As RoutedEventArgs) Handles TempAdd.Click
        If CheckChanges(Tabs.SelectedIndex) Then
            TempList.SelectedIndex = -1
            TempUpdate(-2)
            TempApp.Tag = "ADD"
            STLog.Text = "Adding new Template"
            TemplateA = True
        End If
    End Sub

    Private Sub TempDel_Click(sender As Object, e As RoutedEventArgs) Handles TempDel.Click
        If TempList.Items.Count > 0 Then
            ' A TempList.Tag of -1 means no saved template is loaded, so nothing is deleted.
            If Val(TempList.Tag) > -1 Then
                Dim YN As MsgBoxResult
                Dim Mess As String
                Mess = "This will Delete ALL Objects and Effects and will remove this Template from ALL Presentation's"
                If LocalPID = 0 Then Mess += vbNewLine & "This will also DELETE this Template from any Players and also DELETE the Template contents!"
                YN = MsgBox("Delete Template " & TempName.Text & "?" & vbNewLine & Mess, MsgBoxStyle.YesNo + MsgBoxStyle.Information, "Delete Template!")
                If YN = MsgBoxResult.Yes Then
                    Dim TID As Long = TempList.Items(TempList.Tag).tag
                    ' CID is read before any rows are removed, because it is needed to find the
                    ' playlists to notify.
                    Dim CID As Long = DBReturn("SELECT CID FROM template WHERE TID=" & TID & ";")
                    DBExecute("DELETE FROM digilist WHERE TID=" & TID, "")
                    TempDelGroup(TID)
                    Dim objDataRead As MySqlDataReader
                    Dim ChangePList As List(Of Long)
                    ' With no LocalPID, every playlist of the template's customer gets a DELT mods
                    ' entry. Otherwise only LocalPID gets one. The PIDs are collected first and
                    ' the reader is closed before any insert runs.
                    If LocalPID = 0 Then
                        objDataRead = DBRead("SELECT PID FROM playlist WHERE CID=" & CID & ";")
                        ChangePList = New List(Of Long)
                        If Not objDataRead Is Nothing Then
                            Do Until objDataRead.Read = False
                                ChangePList.Add(objDataRead.GetInt32(0))
                            Loop
                            objDataRead.Close()
                        End If

                        For Each iP As Long In ChangePList
                            DBExecute("INSERT INTO mods SET Type='MOD',Item='DELT" & TID & "',PID=" & iP & ";", "")
                        Next

                    Else
                        DBExecute("INSERT INTO mods SET Type='MOD',Item='DELT" & TID & "',PID=" & LocalPID & ";", "")
                    End If


                    TempListFillList(0)
                    TempUpdate(-1)
                    STLog.Text = "Template deleted"
                    TemplateA = False
                    Globals.DBTryClose()
                End If
            End If
        End If
    End Sub

End Class
