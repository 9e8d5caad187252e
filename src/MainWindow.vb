' Handles the presentation part of the main window: applying, discarding and pushing out
' presentation changes, and editing the ordered sign list by keyboard and by drag and drop.
' Database work goes through DBRead and DBExecute with SQL built from strings, and names are
' passed through Globals.DBs. Outgoing work is queued as rows in the mods table, often followed by
' RPBW_Start with the ID from Globals.DBLID, and which rows are written depends on the selected
' player's Type. Drag and drop shares DragM, DigiSignSel and DigiSignSelInd across the mouse,
' hit-test, drag-over and drop handlers, so the drag-over hit test must set the index that the
' drop then uses.
Imports System.Windows.Markup
Imports System.IO
Imports System.IO.Ports
Imports MySql.Data.MySqlClient
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Point in DigiSignList where the left button went down; both the drag threshold and the hit
    ''' test that picks the dragged item measure from it.
    ''' </summary>
    Private DragM As Point
    ''' <summary>
    ''' Status text shown in STLog after CheckChanges runs in DigiDis_Click.
    ''' </summary>
    Private CheckChangesTxt As String

    ''' <summary>
    ''' Offers to push the presentation list out to affected screens. For a DeviceRend player it
    ''' finds the selected customer's players whose schedule uses any listed presentation and queues
    ''' one SCHF schedule update per player. For a USBRend player it queues a DIGF content build for
    ''' every listed presentation. Other player types do nothing here.
    ''' </summary>
    Private Sub DigiSiteUpdate_Click(sender As Object, e As RoutedEventArgs) Handles DigiSiteUpdate.Click
        Dim ListD As New List(Of ListClass)
        Dim ListDF As New List(Of ListClass)
        Dim DBD As MySqlDataReader
        Dim AddPlayer As Boolean
        Select Case SelPlay.SelectedItem.Type
            Case Globals.DeviceRend
                ' CONCAT_WS with '|' as separator and '|' as the first value gives a string
                ' starting "||" followed by the 48 slot columns joined by "|", and it skips NULL
                ' slots. A player with several schedule rows comes back once per row.
                DBD = DBRead("SELECT schedule.PID, player.Name, CONCAT_WS('|','|',T00,T01,T02,T03,T04,T05,T06,T07,T08,T09,T10,T11,T12,T13,T14,T15,T16,T17,T18,T19,T20,T21,T22,T23,T24,T25,T26,T27,T28,T29,T30,T31,T32,T33,T34,T35,T36,T37,T38,T39,T40,T41,T42,T43,T44,T45,T46,T47) AS CheckTxt FROM ((schedule LEFT JOIN player ON schedule.PID = player.PID) LEFT JOIN custsite ON player.SID = custsite.SID) LEFT JOIN customer ON custsite.CID = customer.CID WHERE customer.CID=" & SelCust.SelectedItem.ID & ";")
                If DBD IsNot Nothing Then
                    Do While DBD.Read
                        ' Data holds the joined slot string, while the ID and name identify the
                        ' player.
                        ListD.Add(New ListClass(DBD.GetInt32(0), DBD.GetString(1), DBD.GetString(2), ""))
                    Loop
                    DBD.Close()
                End If
                Globals.DBTryClose()
                If ListD.Count > 0 And DigiList.Items.Count > 0 Then
                    For Each DigiD As ListClass In DigiList.Items
                        For Each Dev As ListClass In ListD
                            ' A player counts as affected when this presentation's ID appears
                            ' between "|" marks in its schedule string.
                            If (Dev.Data & "|").Contains("|" & DigiD.ID & "|") Then
                                ' For example, Data "||5|12|5" with "|" appended contains "|12|",
                                ' so presentation 12 matches while presentation 1 does not. The
                                ' same player can match through several rows or presentations, so
                                ' ListDF only gains a player whose ID is not already in it.
                                AddPlayer = True
                                For Each DevF As ListClass In ListDF
                                    If DevF.ID = Dev.ID Then
                                        AddPlayer = False
                                        Exit For
                                    End If
                                Next
                                If AddPlayer = True Then
                                    ListDF.Add(New ListClass(Dev.ID, Dev.Name))
                                End If
                            End If
                        Next
                    Next
                End If
                If ListDF.Count > 0 Then
                    ' Both flags are set to "NO" before the dialog, so closing it without a choice
                    ' reads as a refusal; only a "YES" left in ListResult after ShowDialog starts
                    ' the updates.
                    Application.Current.Properties("ListResult") = "NO"
                    Application.Current.Properties("ListCheck") = "NO"
                    Dim DInputList As New InputList
                    Dim Oldlst As String = ""
                    DInputList.Title = "Do you want to do a Site Wide Update?"
                    DInputList.ListLabel.Content = "Site Wide Updates"
                    DInputList.Yes.ToolTip = "Send changes to ALL your screens"
                    DInputList.No.ToolTip = "Don't send changes to your screens"
                    For Each Dev As ListClass In ListDF
                        ' Oldlst builds up as "|ID|ID..."; appending "|" before searching lets the
                        ' last ID match too, so each player ID is listed once.
                        If Not (Oldlst & "|").Contains("|" & Dev.ID & "|") Then
                            Oldlst &= "|" & Dev.ID
                            DInputList.Add("Schedule for Player " & Dev.Name, False, False)
                        End If
                    Next
                    DInputList.ExtraLabel.Content = DInputList.List.Items.Count & " items in list"
                    DInputList.Owner = Me
                    DInputList.ShowDialog()
                    If Application.Current.Properties("ListResult") = "YES" Then
                        For Each DLD As ListClass In ListDF
                            ' A non-zero DBExecute result counts as success, and only then is
                            ' RPBW_Start called, with the ID that Globals.DBLID holds right after
                            ' the insert.
                            If DBExecute("INSERT INTO mods SET Type='MOD',Command='Updating Schedule " & Globals.DBs(DLD.Name) & "',Item='SCHF',PID=" & DLD.ID & ";", "") <> 0 Then
                                RPBW_Start(Globals.DBLID, "Updating Schedule for Player " & Globals.DBs(DLD.Name), "SCHF", DLD.Value)
                            End If
                        Next
                    End If
                End If
            Case Globals.USBRend
                If DigiList.Items.Count > 0 Then
                    Application.Current.Properties("ListResult") = "NO"
                    Application.Current.Properties("ListCheck") = "NO"
                    Dim DInputList As New InputList
                    DInputList.Title = "Do you want to create all USB content?"
                    DInputList.ListLabel.Content = "Presentation list"
                    DInputList.Yes.ToolTip = "Create all USB Content"
                    DInputList.No.ToolTip = "Don't create USB Content"
                    For Each DigiD As ListClass In DigiList.Items
                        DInputList.Add("Presentation " & DigiD.Name, False, False)
                    Next
                    DInputList.ExtraLabel.Content = DInputList.List.Items.Count & " items in list"
                    DInputList.Owner = Me
                    DInputList.ShowDialog()
                    If Application.Current.Properties("ListResult") = "YES" Then
                        For Each DigiD As ListClass In DigiList.Items
                            ' Each presentation gets its own queued row, with Item "DIGF" plus its
                            ' ID, all tied to the selected player.
                            If DBExecute("INSERT INTO mods SET Type='MOD',Command='Creating USB Content " & Globals.DBs(DigiD.Name) & "',Item='DIGF" & DigiD.ID & "',PID=" & SelPlay.SelectedItem.ID & ";", "") <> 0 Then
                                RPBW_Start(Globals.DBLID, "Creating USB Content for " & DigiD.Name, "DIGI", SelPlay.SelectedItem.ID)
                            End If
                        Next
                    End If
                End If
        End Select

    End Sub
    ''' <summary>
    ''' Validates the name, then either adds a new presentation when the Tag is "ADD" or updates the
    ''' selected one. It then saves its sign list, refreshes DigiList and queues whatever the
    ''' selected player type needs.
    ''' </summary>
    Private Sub DigiApp_Click(sender As Object, e As RoutedEventArgs) Handles DigiApp.Click
        Dim ErrOut As String = "", ErrName As String = "", CID_ID As Long = 0
        DigiName.Text = DigiName.Text.Trim
        ' The name must be non-empty and free of the listed characters. When a check fails,
        ' ErrName names the control to focus afterwards.
        If DigiName.Text = "" Then ErrName = "DigiName" : ErrOut = "Presentation name Is required!"
        If (InStr(DigiName.Text, "/") > 0 Or InStr(DigiName.Text, "\") > 0 Or InStr(DigiName.Text, "*") > 0 Or InStr(DigiName.Text, "?") Or InStr(DigiName.Text, ":") Or InStr(DigiName.Text, "<") Or InStr(DigiName.Text, ">") Or InStr(DigiName.Text, "|") Or InStr(DigiName.Text, """") Or InStr(DigiName.Text, "'") > 0) Then ErrName = "DigiName" : ErrOut = "Cannot use / or \ or ? or * or : or | or < or > or "" or ' in Presentation name!"
        If ErrOut = "" Then
            DoSTLog("Applying Presentation Settings ...", True)
            ' With no customer chosen, CID_ID stays 0 and the queries use CID=0.
            If DigiCID.SelectedIndex > -1 Then CID_ID = GetID(DigiCID.SelectedItem)
            If DigiApp.Tag = "ADD" Then
                Dim DB As MySqlDataReader = DBRead("SELECT DID,Name FROM digital WHERE CID=" & CID_ID & " AND Name='" & Globals.DBs(DigiName.Text) & "'")
                ' A Nothing reader is treated as no presentation with this name under the
                ' customer.
                If DB Is Nothing Then
                    If DBExecute("INSERT INTO digital (Name,CID) VALUES ('" & Globals.DBs(DigiName.Text) & "'," & CID_ID & ");", "") Then
                        ' LID keeps the new presentation's ID for the save, the reselection and
                        ' the DIGI Item queued below.
                        Dim LID As Long = Globals.DBLID
                        DigiListSave(LID)
                        DigiListFillList(LID)
                        DigiApp.Tag = "EDIT"
                        STLog.Text = "New Presentation added"
                        ' DigitalA is set True by sign list edits in this window and cleared once
                        ' the list is saved.
                        DigitalA = False
                        ' Only USB, Proof and USBRend players get a content update queued for a
                        ' new presentation.
                        Dim DOut As Double = Val(SelPlay.SelectedItem.Type)
                        If DOut = Globals.USB OrElse DOut = Globals.Proof OrElse DOut = Globals.USBRend Then
                            If DBExecute("INSERT INTO mods SET Type='MOD',Command='Updating Presentation " & Globals.DBs(DigiName.Text) & "',Item='DIGI" & LID & "',PID=" & SelPlay.SelectedItem.ID & ";", "") <> 0 Then
                                RPBW_Start(Globals.DBLID, "Updating Presentation " & DigiName.Text, "DIGI", SelPlay.SelectedItem.ID)
                            End If
                        End If
                    Else
                        MsgBox("Cannot Create Presentation " & DigiName.Text & "!", MsgBoxStyle.Critical, "Cannot Create!")
                    End If
                Else
                    DB.Read()
                    MsgBox("Presentation already exists as " & DB.GetString(1) & "!", MsgBoxStyle.Critical, "Cannot Add!") : DB.Close()
                End If
            Else
                ' This looks for the new name under the chosen customer.
                Dim DB As MySqlDataReader = DBRead("SELECT DID,Name FROM digital WHERE CID=" & CID_ID & " AND Name='" & Globals.DBs(DigiName.Text) & "';")
                Dim CI As ListClass = DigiList.SelectedItem, Add As Boolean
                Add = False
                ' The save goes ahead when no presentation under the customer has this name, or
                ' when the match is the selected presentation itself. So keeping the name while
                ' changing the customer or the sign list still passes.
                If DB Is Nothing Then
                    Add = True
                Else
                    DB.Read()
                    If Val(DB.GetValue(0)) = CI.ID Then Add = True
                    If DB.GetValue(1) <> DigiName.Text Then Dim OOut As String = DB.GetValue(1)
                    DB.Close()
                End If
                If Add Then
                    If DBExecute("UPDATE digital SET Name='" & Globals.DBs(DigiName.Text) & "',CID=" & CID_ID & " WHERE DID=" & CI.ID, "") Then
                        DigiListSave(CI.ID)
                        DigiListFillList(CI.ID)
                        STLog.Text = "Presentation updated"
                        DigitalA = False
                        Select Case SelPlay.SelectedItem.Type
                            Case Globals.Player
                                ' Index of the current half-hour slot: the hour times two, plus
                                ' one past minute 29. At 14:45 that gives 29, so column T29 is
                                ' checked. Day is DayOfWeek plus one, which makes Sunday 1.
                                Dim CTime As Integer = Now.Hour * 2
                                Dim PList As New List(Of Long)
                                If Now.Minute > 29 Then CTime += 1
                                DB = DBRead("SELECT PID FROM schedule WHERE Day=" & Now.DayOfWeek + 1 & " AND T" & CTime.ToString("00") & "=" & CI.ID & ";")
                                If DB IsNot Nothing Then
                                    Do While DB.Read
                                        PList.Add(DB.GetInt32(0))
                                    Loop
                                    DB.Close()
                                    ' Each player showing this presentation right now gets a DIGI
                                    ' queue row; no RPBW_Start call is made for these.
                                    For Each PLay As Long In PList
                                        DBExecute("INSERT INTO mods SET Type='MOD',Item='DIGI" & CI.ID & "',PID=" & PLay & ";", "")
                                    Next
                                End If
                            Case Globals.Device, Globals.DeviceRend
                                Dim ListD As New List(Of ListClass)
                                ' The trailing '|' lets an ID in the last slot match the '%|ID|%'
                                ' pattern. Because the PID is fixed, GROUP BY leaves at most one
                                ' row.
                                DB = DBRead("SELECT schedule.PID FROM schedule WHERE PID=" & SelPlay.SelectedItem.ID & " AND CONCAT_WS('|','|',T00,T01,T02,T03,T04,T05,T06,T07,T08,T09,T10,T11,T12,T13,T14,T15,T16,T17,T18,T19,T20,T21,T22,T23,T24,T25,T26,T27,T28,T29,T30,T31,T32,T33,T34,T35,T36,T37,T38,T39,T40,T41,T42,T43,T44,T45,T46,T47,'|') Like '%|" & CI.ID & "|%' GROUP BY schedule.PID;")
                                If DB IsNot Nothing Then
                                    Do While DB.Read
                                        ListD.Add(New ListClass(CI.ID, CI.Name, "", "DIGI", DB.GetInt32(0)))
                                    Loop
                                    DB.Close()
                                End If
                                If ListD.Count > 0 Then
                                    ' Affected entries go to ChangeAdd under "Digi" instead of
                                    ' being queued directly here.
                                    ChangeAdd("Digi", ListD)
                                End If
                            Case Globals.USB, Globals.Proof, Globals.USBRend
                                If DBExecute("INSERT INTO mods SET Type='MOD',Command='Creating Content file " & Globals.DBs(DigiName.Text) & "',Item='DIGF" & CI.ID & "',PID=" & SelPlay.SelectedItem.ID & ";", "") <> 0 Then
                                    RPBW_Start(Globals.DBLID, "Creating Content file for " & DigiName.Text, "DIGI", SelPlay.SelectedItem.ID)
                                End If
                        End Select
                    Else
                        MsgBox("Failed to update Presentation!", MsgBoxStyle.Critical, "Cannot Update!")
                    End If
                Else
                    MsgBox("Presentation already exists!", MsgBoxStyle.Critical, "Cannot Update!")
                End If
            End If
            Globals.DBTryClose()
            ' Clears any cursor override once the database work is over.
            Mouse.OverrideCursor = Nothing
        Else
            MsgBox(ErrOut, MsgBoxStyle.Critical, "Cannot Apply!")
            ' FindName resolves the control named by ErrName, so focus lands on the field that
            ' failed.
            Tabs.FindName(ErrName).Focus()
            STLog.Text = "Presentation NOT updated!"
        End If
    End Sub
    ''' <summary>
    ''' Reloads the selected presentation, dropping unsaved edits, only when CheckChanges returns
    ''' True; the status text is shown either way.
    ''' </summary>
    Private Sub DigiDis_Click(sender As Object, e As RoutedEventArgs) Handles DigiDis.Click
        If Me.CheckChanges(Tabs.SelectedIndex) Then
            DigiUpdate(DigiList.SelectedIndex)
            DigiApp.Tag = "EDIT"
            DigitalA = False
        End If
        STLog.Text = CheckChangesTxt
    End Sub
    Private Sub DigiSignList_PreviewKeyUp(sender As Object, e As KeyEventArgs) Handles DigiSignList.PreviewKeyUp
        ' Delete removes the selected sign entry, then the total is recalculated and the list is
        ' marked as changed.
        If e.Key = Key.Delete And Not DigiSignList.SelectedIndex = -1 Then
            DigiSignList.Items.RemoveAt(DigiSignList.SelectedIndex)
            DigiTotal()
            DigitalA = True
        End If
    End Sub
    Private Sub DigiSignList_PreviewMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles DigiSignList.PreviewMouseLeftButtonDown
        DragM = e.GetPosition(DigiSignList)
    End Sub
    Private Sub DigiSignList_PreviewMouseMove(sender As Object, e As MouseEventArgs) Handles DigiSignList.PreviewMouseMove
        If e.LeftButton = MouseButtonState.Pressed Then
            Dim DragD As Vector = DragM - e.GetPosition(DigiSignList)
            ' The drag starts only once the pointer has moved past the system minimum drag
            ' distance on either axis, so a plain click still just selects.
            If Math.Abs(DragD.X) > SystemParameters.MinimumHorizontalDragDistance Or Math.Abs(DragD.Y) > SystemParameters.MinimumVerticalDragDistance Then
                DigiSignSel = Nothing
                ' Hit testing uses the original press point rather than the current position, so
                ' the dragged item is the one that was clicked even after the pointer leaves it.
                ' DigiSignSel is cleared first so that a miss starts no drag.
                VisualTreeHelper.HitTest(DigiSignList, Nothing, New HitTestResultCallback(AddressOf DigiSignHTest), New PointHitTestParameters(DragM))
                If Not DigiSignSel Is Nothing Then
                    Dim DragO As DigiTempListItem = DigiSignSel.Content
                    Dim DragD2 As New DataObject("DigiSign", DragO)
                    ' DoDragDrop does not return until the drop ends. The "DigiSign" format marks
                    ' a move within this list for DigiSignList_Drop.
                    DragDrop.DoDragDrop(DigiSignList, DragD2, DragDropEffects.Move)
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Stops at the first Border whose templated parent is a ListBoxItem and keeps that item; any
    ''' other visual lets the hit test go on.
    ''' </summary>
    Private Function DigiSignHTest(Result As HitTestResult) As HitTestResultBehavior
        If Result.VisualHit.GetType Is GetType(Border) Then
            Dim BD As Border = Result.VisualHit
            If BD.TemplatedParent.GetType Is GetType(ListBoxItem) Then
                DigiSignSel = BD.TemplatedParent
                Return HitTestResultBehavior.Stop
            End If
        End If
        Return HitTestResultBehavior.Continue
    End Function
    Private Sub DigiSignList_DragOver(sender As Object, e As DragEventArgs) Handles DigiSignList.DragOver
        ' While dragging, the entry under the cursor is highlighted and its index recorded for the
        ' drop.
        VisualTreeHelper.HitTest(DigiSignList, Nothing, New HitTestResultCallback(AddressOf DigiSignHT), New PointHitTestParameters(e.GetPosition(DigiSignList)))
    End Sub

    ''' <summary>
    ''' Walks up Parent links from the hit TextBlock until it reaches a DigiTempListItem. If the
    ''' walk runs out of parents, the exception is caught and the hit test carries on, leaving the
    ''' previous highlight and index in place.
    ''' </summary>
    Private Function DigiSignHT(Result As HitTestResult) As HitTestResultBehavior
        If Result.VisualHit.GetType Is GetType(TextBlock) Then
            Dim TB As TextBlock = Result.VisualHit
            Try
                Dim LI As Object = TB.Parent
                Do While LI.GetType IsNot GetType(DigiTempListItem)
                    LI = LI.Parent
                Loop
                Dim LI2 As DigiTempListItem = LI
                DigiSignGF(False)
                DigiSignSel = LI
                DigiSignGF(True)
                ' DigiSignSelInd is the insert position that DigiSignList_Drop uses.
                DigiSignSelInd = DigiSignList.Items.IndexOf(LI2)
                Return HitTestResultBehavior.Stop
            Catch ex As Exception
                Return HitTestResultBehavior.Continue
            End Try
        Else
            Return HitTestResultBehavior.Continue
        End If
    End Function
    ''' <summary>
    ''' True gives the current DigiSignSel a light blue one-pixel border and scrolls it into view,
    ''' while False removes the border. Nothing happens when DigiSignSel is Nothing.
    ''' </summary>
    Private Sub DigiSignGF(DoIt As Boolean)
        If DigiSignSel IsNot Nothing Then
            If DoIt = True Then
                DigiSignSel.BorderBrush = Brushes.LightBlue
                DigiSignSel.BorderThickness = New Thickness(1)
                DigiSignSel.BringIntoView()
            Else
                DigiSignSel.BorderBrush = Brushes.Transparent
                DigiSignSel.BorderThickness = New Thickness(0)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Handles two data formats: "DigiSign" moves an existing entry to the hovered index, and
    ''' "DigiTemp" builds a new entry from a dropped template. DigiDisable is set True at the start
    ''' and False at the end.
    ''' </summary>
    Private Sub DigiSignList_Drop(sender As Object, e As DragEventArgs) Handles DigiSignList.Drop
        DigiDisable = True
        If e.Data.GetDataPresent("DigiSign") Then
            Dim DragO As DigiTempListItem = e.Data.GetData("DigiSign")
            DigiSignGF(False)
            DigiSignSel = Nothing
            ' The entry is removed before it is reinserted, so later indexes shift down by one.
            ' With entries A, B, C, D, dragging A onto index 2 removes it, and Insert(2) gives B,
            ' C, A, D.
            DigiSignList.Items.Remove(DragO)
            ' Insert throws for an index above Count, so such an index falls back to appending at
            ' the end.
            If DigiSignSelInd > DigiSignList.Items.Count Then DigiSignSelInd = -1
            If DigiSignSelInd = -1 Then
                DigiSignList.Items.Add(DragO)
            Else
                DigiSignList.Items.Insert(DigiSignSelInd, DragO)
            End If
            DigitalA = True
        End If
        If e.Data.GetDataPresent("DigiTemp") Then
            DigiSignGF(False)
            DigiSignSel = Nothing
            Dim DragO2 As New DigiTempListItem
            ' The template's Text, Tag and ToolTip become the new entry's name, template ID and
            ' tooltip.
            DragO2.DigiName = e.Data.GetData("DigiTemp").Text
            DragO2.TemplateId = e.Data.GetData("DigiTemp").Tag
            DragO2.ToolTip = e.Data.GetData("DigiTemp").ToolTip
            DigiTempListItemAddHandlers(DragO2)
            DigiDisable = False
            If DigiSignSelInd > DigiSignList.Items.Count Then DigiSignSelInd = -1
            If DigiSignSelInd = -1 Then
                DigiSignList.Items.Add(DragO2)
            Else
                DigiSignList.Items.Insert(DigiSignSelInd, DragO2)
            End If
            ' Only a new entry changes the total; a move alone just reorders.
            DigiTotal()
            DigitalA = True
        End If
        ' Selects the dropped position, or the last entry when the item was appended.
        If DigiSignSelInd = -1 Then
            DigiSignList.SelectedIndex = DigiSignList.Items.Count - 1
        Else
            DigiSignList.SelectedIndex = DigiSignSelInd
        End If
        DigiDisable = False
    End Sub
End Class
