' Handles the template Apply button. It checks the template name and company, then finds canvas
' brushes and media whose content file CheckIsZFolder flags against the company's Z folder. After
' a Yes confirmation it copies those files there and points the brushes, media sources and stored
' object sources at the copies. It then adjusts the name prefix and either inserts a new template
' row (TempApp.Tag "ADD") or updates the selected one, and saves the rest through TempSaveDB. The
' copy stage fills CheckProtected, and the copy loop reads it back: Lock holds the folder,
' EffectLock the file, EffectType the property, and ID 0 marks the canvas background.
Imports System.Windows
Imports System.Windows.Controls
Imports MySql.Data.MySqlClient

Partial Public Class MainWindow
    Inherits Window

#Region "Temp"

#Region "Text Box"

    Private Sub TempApp_Click(sender As Object, e As RoutedEventArgs) Handles TempApp.Click

        Dim ErMsg As String = ""
        Dim ErControl As String = ""

        Dim SetCID As Long = 0

        DisableControlsCheck()

        ' Trimming before the checks means a name of only spaces counts as empty and is rejected.
        TempName.Text = TempName.Text.Trim

        ' The checks run in sequence and each failure overwrites ErMsg and ErControl, so only the
        ' last failing check is reported. For example, an empty name on a template marked as main
        ' shows only the main-database message.
        If TempCID.SelectedItem Is Nothing Then
            ErControl = "TempCID"
            ErMsg = "You must select a Company!"
        End If

        If TempName.Text = "" Then
            ErControl = "TempName"
            ErMsg = "Template name is required!"
        End If


        If TempIsMain.Visibility = Visibility.Visible Then
            ErControl = ""
            ErMsg = "This Template is updated by the LorbeFen Main Database, so changes can only be applied from LorbeFen Main Database!"
        End If

        If InStr(TempName.Text, "/") > 0 Or InStr(TempName.Text, "\") > 0 Or InStr(TempName.Text, "*") > 0 Or InStr(TempName.Text, "?") > 0 Or InStr(TempName.Text, ":") > 0 Or InStr(TempName.Text, "<") > 0 Or InStr(TempName.Text, ">") > 0 Or InStr(TempName.Text, "|") > 0 Or InStr(TempName.Text, """") > 0 Or InStr(TempName.Text, "'") > 0 Then
            ErControl = "TempName"
            ErMsg = "Cannot use / or \ or ? or * or : or | or < or > or "" or ' in Template name!"
        End If

        ' The first-character rule only applies when the company ID is above 1. Company 1 names
        ' get a "~" or "#" prefix further down.
        If IsNonAlphanumeric(Mid(TempName.Text, 1, 1)) And GetID(TempCID.SelectedItem) > 1 Then
            ErControl = "TempName"
            ErMsg = "First character must be A-Z or 0-9 only!"
        End If

        If ErMsg = "" Then

            STLog.Text = "Checking Content Files ..."

            ' SetCID stays 0 when nothing is selected. The ID-1 test and the SQL below both use
            ' this value.
            If TempCID.SelectedIndex > -1 Then SetCID = GetID(TempCID.SelectedItem)
            Dim SetID As Long

            ' see if template brush are correct
            Dim CheckProtected As New List(Of ObjectControl)

            ' Builds the company's folder name as "Z", the company ID padded to six digits, a
            ' space, then the item text. ID 42 with item text "Shop" gives "Z000042 Shop".
            Dim ClientZF As String = "Z" & GetID(TempCID.SelectedItem).ToString("000000") & " " & TempCID.SelectedItem.ToString

            ' Each entry copies ZFolderIs and ZFileIs straight after a True result, so nothing may
            ' run between the check and the New ObjectControl.
            If CheckIsZFolder(TempCanvas.Background, ClientZF) Then CheckProtected.Add(New ObjectControl(0, "Template", "BackGround", ZFolderIs, ZFileIs, "Background"))

            ' Each object's control is looked up on the canvas by its Type string. TempGetTxt of
            ' that Type decides which brush or source properties are checked. Objects with no
            ' matching control are skipped.
            For Each TempS As ObjectControl In TempObject.Items
                Dim chk = TempCanvas.FindName(TempS.Type)
                If Not chk Is Nothing Then
                    Select Case TempGetTxt(TempS.Type).ToLower
                        Case "text"
                            If CheckIsZFolder(chk.BackGround, ClientZF) Then CheckProtected.Add(New ObjectControl(TempS.ID, TempS.ObjName, TempS.Type, ZFolderIs, ZFileIs, "BackGround"))
                            If CheckIsZFolder(chk.BorderBrush, ClientZF) Then CheckProtected.Add(New ObjectControl(TempS.ID, TempS.ObjName, TempS.Type, ZFolderIs, ZFileIs, "BorderBrush"))
                        Case "banner"
                            If CheckIsZFolder(chk.BackGround, ClientZF) Then CheckProtected.Add(New ObjectControl(TempS.ID, TempS.ObjName, TempS.Type, ZFolderIs, ZFileIs, "BackGround"))
                            If CheckIsZFolder(chk.ForeGround, ClientZF) Then CheckProtected.Add(New ObjectControl(TempS.ID, TempS.ObjName, TempS.Type, ZFolderIs, ZFileIs, "ForeGround"))
                            If CheckIsZFolder(chk.BorderBrush, ClientZF) Then CheckProtected.Add(New ObjectControl(TempS.ID, TempS.ObjName, TempS.Type, ZFolderIs, ZFileIs, "BorderBrush"))
                        Case "image", "video"
                            If CheckIsZFolder(TempS.Source, ClientZF) Then CheckProtected.Add(New ObjectControl(TempS.ID, TempS.ObjName, TempS.Type, ZFolderIs, ZFileIs, "Source"))
                        Case "switcher"
                            Dim ProtectedFiles As String = ""
                            For Each SVal In TempS.Source.Split("|")
                                If CheckIsZFolder(SVal, ClientZF) Then ProtectedFiles &= "|" & ZFolderIs & "\" & ZFileIs
                            Next
                            If ProtectedFiles.Length > 0 Then CheckProtected.Add(New ObjectControl(TempS.ID, TempS.ObjName, TempS.Type, "", ProtectedFiles.Substring(1), "Switcher"))
                        Case "box", "ellipse", "polygon", "star", "arrow"
                            If CheckIsZFolder(chk.Fill, ClientZF) Then CheckProtected.Add(New ObjectControl(TempS.ID, TempS.ObjName, TempS.Type, ZFolderIs, ZFileIs, "Fill"))
                            If CheckIsZFolder(chk.Stroke, ClientZF) Then CheckProtected.Add(New ObjectControl(TempS.ID, TempS.ObjName, TempS.Type, ZFolderIs, ZFileIs, "Stroke"))
                    End Select
                End If
            Next

            If CheckProtected.Count > 0 Then

                Dim EM As String = ""
                Dim EE As String = ""
                Dim EI As String = ""

                For Each C In CheckProtected
                    If C.ID = 0 Then
                        EM &= C.ObjName & " - " & C.EffectType & " Content File must not refer to " & C.Lock & "!" & vbCrLf
                        EE &= C.ObjName & " - " & C.EffectType & " Content File " & C.EffectLock & vbCrLf
                    ElseIf C.EffectType = "Switcher" Then
                        ' Each "folder\file" pair is split at "\" so the message can name the file
                        ' alone (VV(1)).
                        For Each Vi In C.EffectLock.Split("|")
                            Dim VV = Vi.Split("\")
                            EM &= "Object " & C.ObjName & " - " & C.EffectType & " Content File must not refer to " & VV(0) & "!" & vbCrLf
                            EE &= "Object " & C.ObjName & " - " & C.EffectType & " Content File " & VV(1) & vbCrLf
                        Next
                    Else
                        EM &= "Object " & C.ObjName & " - " & C.EffectType & " Content File must not refer to " & C.Lock & "!" & vbCrLf
                        EE &= "Object " & C.ObjName & " - " & C.EffectType & " Content File " & C.EffectLock & vbCrLf
                    End If
                    EI &= " - " & C.Lock & "-" & C.EffectLock
                Next

                ' Answering No copies nothing, but execution still falls through to the save below
                ' with the original references.
                If MsgBox("Please confirm the following Object content files can be copied into " & ClientZF & "?" & vbCrLf & vbCrLf & EE, MsgBoxStyle.Question Or MsgBoxStyle.YesNo, "Content file check!") = vbYes Then

                    STLog.Text = "Copying Content Files and updating Objects, please wait ..."
                    ' DoEvents lets the status text repaint before the copies, which can take a
                    ' while.
                    DoEvents()

                    Dim DBB As String
                    Dim EF As String = ""

                    For Each C In CheckProtected
                        DBB = ""
                        Dim CC As String = ""

                        If C.ID = 0 Then
                            ' The background's brush description is read before the copy so
                            ' BrushReplaceFile can swap in the copied file's path. An empty
                            ' CopyLRFile result is treated as a failed copy.
                            DBB = DBGetBrush(TempCanvas.Background)
                            CC = CopyLRFile(C.Lock & "\" & C.EffectLock, ClientZF)
                            If CC <> "" Then
                                TempCanvas.Background = DBSetBrush(BrushReplaceFile(DBB, CC), "", "Background")
                            Else
                                EF &= "Failed to copy Template Background!" & vbCrLf
                            End If
                        Else
                            Dim chk = TempCanvas.FindName(C.Type)
                            If Not chk Is Nothing Then
                                Select Case C.EffectType
                                    Case "BackGround"
                                        DBB = DBGetBrush(chk.Background)
                                        CC = CopyLRFile(C.Lock & "\" & C.EffectLock, ClientZF)
                                        If CC = "" Then Exit Select ' none
                                        chk.Background = DBSetBrush(BrushReplaceFile(DBB, CC), chk.Name, "Background")
                                    Case "BorderBrush"
                                        DBB = DBGetBrush(chk.BorderBrush)
                                        CC = CopyLRFile(C.Lock & "\" & C.EffectLock, ClientZF)
                                        If CC = "" Then Exit Select ' none
                                        chk.BorderBrush = DBSetBrush(BrushReplaceFile(DBB, CC), chk.Name, "BorderBrush")
                                    Case "ForeGround"
                                        DBB = DBGetBrush(chk.Foreground)
                                        CC = CopyLRFile(C.Lock & "\" & C.EffectLock, ClientZF)
                                        If CC = "" Then Exit Select ' none
                                        chk.Foreground = DBSetBrush(BrushReplaceFile(DBB, CC), chk.Name, "Foreground")
                                    Case "Source"
                                        CC = CopyLRFile(C.Lock & "\" & C.EffectLock, ClientZF)
                                        If CC = "" Then Exit Select ' none
                                        ' The matching TempObject entry is fetched as well, so its
                                        ' Source is updated along with the live control.
                                        Dim TObj As ObjectControl = TempObject.Items.Item(FindType("TempObject", C.Type))
                                        ' The control is matched by its full type name, so
                                        ' renaming PictureControl or the BraleTra namespace makes this
                                        ' branch silently do nothing.
                                        Select Case chk.GetType().ToString
                                            Case "BraleTra.PictureControl"
                                                chk.Source = GetBitMap(DoUri(CC, chk.Name, "image", Nothing))
                                                TObj.Source = CC
                                            Case "System.Windows.Controls.MediaElement"
                                                chk.Source = DoUriVideo(DoUri(CC, chk.Name, "video", Nothing).LocalPath)
                                                TObj.Source = CC
                                        End Select
                                    Case "Switcher"

                                        Dim TObj As ObjectControl = TempObject.Items.Item(FindType("TempObject", C.Type))
                                        For Each Cx As String In C.EffectLock.Split("|")
                                            ' Here the whole "folder\file" string is copied.
                                            ' TObj.Source has that old path replaced by the new
                                            ' one, and each child whose Tag equals the old path
                                            ' gets the new source and Tag. A failed copy leaves
                                            ' that file's references unchanged.
                                            CC = CopyLRFile(Cx, ClientZF)
                                            If CC <> "" Then
                                                TObj.Source = TObj.Source.Replace(Cx, CC)
                                                For Each item As Object In chk.Children
                                                    If item.Tag = Cx Then
                                                        Select Case item.GetType().ToString
                                                            Case "System.Windows.Controls.Image"
                                                                item.Source = GetBitMap(DoUri(CC, chk.Name, "image", Nothing))
                                                                item.Tag = CC
                                                            Case "System.Windows.Controls.MediaElement"
                                                                item.Source = DoUriVideo(DoUri(CC, chk.Name, "video", Nothing).LocalPath)
                                                                item.Tag = CC
                                                        End Select
                                                    End If
                                                Next
                                            End If
                                        Next
                                    Case "Fill"
                                        DBB = DBGetBrush(chk.Fill)
                                        CC = CopyLRFile(C.Lock & "\" & C.EffectLock, ClientZF)
                                        If CC = "" Then Exit Select ' none
                                        chk.Fill = DBSetBrush(BrushReplaceFile(DBB, CC), chk.Name, "Fill")
                                    Case "Stroke"
                                        DBB = DBGetBrush(chk.Stroke)
                                        CC = CopyLRFile(C.Lock & "\" & C.EffectLock, ClientZF)
                                        If CC <> "" Then chk.Stroke = DBSetBrush(BrushReplaceFile(DBB, CC), chk.Name, "Stroke")
                                End Select
                                ' For a switcher, CC holds the result of the last file in its list
                                ' only, so earlier failures in the same switcher add no message.
                                If CC = "" Then EF &= "Failed to copy " & C.ObjName & " content file!" & vbCrLf
                            End If
                        End If
                    Next

                    STLog.Text = "Copying Content Files completed."
                    DoEvents()

                    ' ContListStart runs after the copies and before the log entry.
                    ContListStart()
                    ' The log entry is written whenever the user confirmed, including when some
                    ' copies failed.
                    LogIt("Content file copy into " & ClientZF & " allowed for " & EI.Substring(3))
                    If EF <> "" Then
                        MsgBox(EF, MsgBoxStyle.Critical, "Cannot Copy!")
                    Else
                        MsgBox("Content file(s) has been copied and the Objects have been updated. A log entry has been created confirming copy!", MsgBoxStyle.Information, "Log Created!")
                    End If

                End If

            End If

            ' Company 1 names get a "~" prefix unless they already start with "#" or "~". Other
            ' companies lose one leading "#" and then one leading "~". "Promo" under company 1
            ' becomes "~Promo". "#~Promo" under company 2 becomes "~Promo", then "Promo".
            If SetCID = 1 Then
                If TempName.Text.Substring(0, 1) <> "#" And TempName.Text.Substring(0, 1) <> "~" Then TempName.Text = "~" & TempName.Text.Trim
            Else
                If TempName.Text.Substring(0, 1) = "#" Then TempName.Text = TempName.Text.Substring(1).Trim
                If TempName.Text.Substring(0, 1) = "~" Then TempName.Text = TempName.Text.Substring(1).Trim
            End If

            STLog.Text = "Applying Template Settings ..."
            DoEvents()
            TempEnable(False)

            If TempApp.Tag = "ADD" Then

                Dim RT As MySqlDataReader
                ' A Nothing reader means no template of this company has the name, which is the
                ' only case that allows the insert. The name passes through Globals.DBs before
                ' going into the SQL.
                RT = DBRead("SELECT TID,Name FROM template WHERE CID=" & SetCID & " AND Name='" & Globals.DBs(TempName.Text) & "'")

                If RT Is Nothing Then

                    ' DBGetBrushCheck returns a SQL fragment that is added straight after the Name
                    ' assignment. Add passes -1 and update passes 1.
                    Dim SRC = DBGetBrushCheck("BackGround", TempCanvas.Background, -1)

                    ' PortraitV.IsChecked is joined into the SQL as its string form, and
                    ' ScreensV.Value fills Lck.
                    If DBExecute("INSERT INTO template SET Name='" & Globals.DBs(TempName.Text) & "'" & SRC & ",CID=" & SetCID & ",Lck=" & ScreensV.Value & ",STID=" & PortraitV.IsChecked & ";", "") Then

                        ' DBLID is read straight after the insert, so TempSaveDB stores the
                        ' template's other data under the new row's ID.
                        SetID = DBLID

                        TempSaveDB(SetID)
                        FontsNew.Clear()

                        CancelSelect = True

                        TempListFillList(SetID)
                        TempList.Tag = TempList.SelectedIndex
                        ' Switching the tag to "EDIT" makes the next Apply update this row instead
                        ' of inserting it again.
                        TempApp.Tag = "EDIT"
                        TemplateA = False

                        ' An unchanged status means nothing else wrote to STLog during the save.
                        ' Otherwise that text is wrapped into an error notice.
                        If STLog.Text = "Applying Template Settings ..." Then
                            STLog.Text = "New Template added"
                        Else
                            STLog.Text = "New Template added with " & STLog.Text & " ERRORS!"
                        End If
                        CancelSelect = False
                    Else
                        MsgBox("Cannot Create Template " & TempName.Text & "!", MsgBoxStyle.Critical, "Cannot Create!")
                    End If

                Else
                    ' Reads the first row so the message can show the name as already stored.
                    RT.Read()
                    MsgBox("Template already exists as " & RT.GetString(1) & "!", MsgBoxStyle.Critical, "Cannot Add!")
                    RT.Close()
                End If

            Else

                Dim SelTemplate As TextBlock = TempList.SelectedItem
                Dim TC As MySqlDataReader = DBRead("SELECT TID,Name FROM template WHERE CID=" & SetCID & " AND Name='" & Globals.DBs(TempName.Text) & "'")
                Dim NameFree As Boolean = False

                If TC Is Nothing Then
                    NameFree = True
                Else
                    TC.Read()
                    ' A row with the same name counts as free if its TID equals the selected
                    ' template's Tag. This lets a template keep or re-case its own name but not
                    ' take another template's name.
                    If Val(TC.GetValue(0)) = SelTemplate.Tag Then NameFree = True
                    TC.Close()
                End If

                If NameFree = True Then

                    SetID = SelTemplate.Tag

                    ' The selected TextBlock's Tag is the TID used in the WHERE clause and for the
                    ' saves below.
                    Dim SRC = DBGetBrushCheck("BackGround", TempCanvas.Background, 1)

                    If DBExecute("UPDATE template SET Name='" & Globals.DBs(TempName.Text) & "'" & SRC & ",CID=" & SetCID & ",Lck=" & ScreensV.Value & ",STID=" & PortraitV.IsChecked & " WHERE TID=" & SetID, "") Then
                        TempSaveDB(SetID)

                        CancelSelect = True
                        TempListFillList(SetID)
                        TempList.Tag = TempList.SelectedIndex

                        If STLog.Text = "Applying Template Settings ..." Then
                            STLog.Text = "Template updated"
                        Else
                            STLog.Text = "Template updated with " & STLog.Text & " ERRORS!"
                        End If

                        TemplateA = False
                        CancelSelect = False

                        ' Publishing happens only after an update, not after an add. USB player
                        ' types queue one "TEMP" change (ChangeFind stops duplicates), device
                        ' types upload immediately, and other types do neither.
                        Dim Cs = SelPlay.SelectedItem.Type
                        If Cs = Globals.USB OrElse Cs = Globals.USBRend Then
                            If Not ChangeFind(SetID, "TEMP") Then
                                ChangeAdd("Temp", New List(Of ListClass) From {New ListClass(SetID, TempName.Text, "", "TEMP", 0)})
                            End If

                        ElseIf Cs = Globals.Device OrElse Cs = Globals.DeviceRend Then
                            TempUpload(SetID, TempName.Text)
                        End If

                    Else
                        MsgBox("Failed to update Template!", MsgBoxStyle.Critical, "Cannot Update!")
                    End If
                Else
                    MsgBox("Template already exists!", MsgBoxStyle.Critical, "Cannot Update!")
                End If
            End If

            ' The database connection is closed for both add and update, after every reader above
            ' was closed or never opened.
            Globals.DBTryClose()

            TempEnable(True)

        Else
            MsgBox(ErMsg, MsgBoxStyle.Critical, "Cannot Apply!")
            ' ErControl names a control that is looked up through Tabs.FindName for focus. An
            ' empty name skips the focus.
            If ErControl <> "" Then Tabs.FindName(ErControl).Focus()
            STLog.Text = "Template NOT updated!"
        End If

        Return

    End Sub

#End Region

#End Region

End Class
