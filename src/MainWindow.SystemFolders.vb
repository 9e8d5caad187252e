' Manages content files in the system folders for the main window. It moves a file to another
' folder by drag and drop, deletes a file from every share, edits or resets the terms and
' conditions text, and starts a company's text export. SystCheckForFile is shared by move and
' delete; it lists the templates and objects that use a file. Moves are queued on SystRename and
' done by SystBW_Run on SystBW's thread. SystBW_Change shows each finished entry in the list and
' sets the entry's ID, which lets the worker go on to the next entry.
Imports System.ComponentModel
Imports System.Text
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media
Imports MySql.Data.MySqlClient

Partial Public Class MainWindow
    Inherits Window

#Region "Variables"

#End Region

#Region "Folders"

    ''' <summary>
    ''' A dropped file is moved only when SystFileSel holds a folder, the target is not a customer
    ''' folder, and the target has no file of that name. Before asking, it lists what refers to the
    ''' file so the user sees what will be rewritten. On Yes it queues a "Move" ContClass on
    ''' SystRename.
    ''' </summary>
    Private Sub SystFolderList_Drop(sender As Object, e As DragEventArgs) Handles SystFolderList.Drop
        ' SystFileSel is a folder only when the drag passed over a folder name.
        If e.Data.GetDataPresent("SystFile") AndAlso TypeOf SystFileSel Is ObjectControl Then
            Mouse.OverrideCursor = Cursors.Wait
            SystPreviewClear()
            Dim SF As String = SystFileSel.FolderName
            ' SF is read first because SystFileSel is cleared just after, and the rest of the
            ' method uses only SF.
            SystFolderGF(False)
            SystFileSel = Nothing
            ' CheckIsZFolder decides whether SF is a customer folder, as the Else message shows;
            ' customer folders never receive moved files.
            If Not CheckIsZFolder(Nothing, SF) Then
                ' Only the local resource share is checked for a clash here; the host and master
                ' library copies are handled later by the worker.
                Dim FLOC As New IO.FileInfo("\\" & Globals.MainDB & "\" & Globals.LocalResourcePrefix & "\" & SF & "\" & SystFileList.SelectedItem.Text)
                If Not FLOC.Exists Then
                    Dim SrcF As String = SystFolderList.SelectedItem.FolderName
                    Dim SFF As String = SrcF & "\" & SystFileList.SelectedItem.Text
                    Dim TxtChg As String = ""
                    ' Image files can be used as template backgrounds and object colours, so they
                    ' get four extra lookups; video files are checked only against object sources.
                    ' An empty TxtChg means nothing refers to the file, and the prompt then shows
                    ' no change list.
                    If FindExt(SFF, Globals.ImageFilters) Then
                        TxtChg = SystCheckForFile("Template Background for ", "Template.BackGround", SrcF, SystFileList.SelectedItem.Text)
                        TxtChg += SystCheckForFile("Image Source for ", "TempObject.Source", SrcF, SystFileList.SelectedItem.Text)
                        TxtChg += SystCheckForFile("Object Back colour for ", "TempObject.BackColour", SrcF, SystFileList.SelectedItem.Text)
                        TxtChg += SystCheckForFile("Object Fore Colour for ", "TempObject.ForeColour", SrcF, SystFileList.SelectedItem.Text)
                        TxtChg += SystCheckForFile("Object Border Colour for ", "TempObject.BorderColour", SrcF, SystFileList.SelectedItem.Text)
                    End If
                    If FindExt(SFF, Globals.VideoFilters) Then
                        TxtChg += SystCheckForFile("Video Source for ", "TempObject.Source", SrcF, SystFileList.SelectedItem.Text)
                    End If
                    If TxtChg.Length > 0 Then TxtChg = "The following changes will be updated after the move." & vbNewLine & vbNewLine & TxtChg
                    Mouse.OverrideCursor = Nothing
                    If MsgBox("Move " & SystFileList.SelectedItem.Text & " to " & SF & "?" & vbNewLine & TxtChg, vbYesNo, "Move Content?") = vbYes Then
                        ' SystBW_Run moves each entry from its Path to its Name under every share,
                        ' and SystBW_Change recolours the list item passed as the last argument.
                        SystRename.Add(New ContClass(-1, SF & "\" & SystFileList.SelectedItem.Text, SFF, "Move", SystFileList.SelectedItem))
                        ' If the worker is already running, the entry just waits in SystRename;
                        ' the worker's loop handles entries in the order they were added.
                        If Not SystBW.IsBusy Then
                            STComboAdd("CFR", "Moving Content File, please wait ...")
                            SystBW.RunWorkerAsync()
                        End If
                    End If
                Else
                    MsgBox("Content file " & SF & "\" & SystFileList.SelectedItem.Text & " already exists!", vbOKOnly, "Cannot Move!")
                End If
            Else
                MsgBox("You cannot move a content file into a Customers Folder!", vbOKOnly, "Cannot Move!")
            End If
            ' This reset also covers the "already exists" and customer-folder branches, which
            ' leave the wait cursor set.
            Mouse.OverrideCursor = Nothing
        End If
    End Sub

#End Region

#Region "Files"

    ''' <summary>
    ''' Deletes the selected file from the local, host and master library shares, but only when
    ''' SystCheckForFile finds nothing using it. Otherwise the usage list is copied to the clipboard
    ''' and shown, and nothing is deleted.
    ''' </summary>
    Private Sub SystDelete_Click(sender As Object, e As RoutedEventArgs) Handles SystDelete.Click
        If SystFileList.SelectedItem IsNot Nothing Then
            Mouse.OverrideCursor = Cursors.Wait
            SystPreviewClear()
            ' DoEvents lets the wait cursor and the cleared preview appear before the reference
            ' queries run.
            Globals.DoEvents()
            Dim FolderName As String = SystFolderList.SelectedItem.FolderName
            ' FileName uses "/" so it can be shown with spaces and turned into a share path with
            ' backslashes. For example, folder "Logos" and file "a.png" show as "Logos a.png" and
            ' map to Logos\a.png under each share.
            Dim FileName As String = FolderName & "/" & SystFileList.SelectedItem.Text
            Dim ChkTxt As String = ""
            If FindExt(FileName, Globals.ImageFilters) Then
                ChkTxt = SystCheckForFile("Template Background For ", "Template.BackGround", FolderName, SystFileList.SelectedItem.Text)
                ChkTxt += SystCheckForFile("Image Source For ", "TempObject.Source", FolderName, SystFileList.SelectedItem.Text)
                ChkTxt += SystCheckForFile("Object Back colour For ", "TempObject.BackColour", FolderName, SystFileList.SelectedItem.Text)
                ChkTxt += SystCheckForFile("Object Fore Colour For ", "TempObject.ForeColour", FolderName, SystFileList.SelectedItem.Text)
                ChkTxt += SystCheckForFile("Object Border Colour For ", "TempObject.BorderColour", FolderName, SystFileList.SelectedItem.Text)
            End If
            If FindExt(FileName, Globals.VideoFilters) Then
                ChkTxt = SystCheckForFile("Video Source For ", "TempObject.Source", FolderName, SystFileList.SelectedItem.Text)
            End If

            ' ChkTxt is reused. Here empty means no references; after the deletes it holds one
            ' line for each share that failed.
            If ChkTxt = "" Then
                Mouse.OverrideCursor = Nothing
                Dim ans As MsgBoxResult
                ' A Tag of "CUSTOMER" on the delete button, set outside this method, switches to
                ' the stronger customer-permission warning.
                If SystDelete.Tag = "CUSTOMER" Then
                    ans = MsgBox("THIS CONTENT Is FROM A CUSTOMERS FOLDER!" & vbNewLine & "YOU NEED To HAVE PERMISSION FROM THE CUSTOMER To DELETE IT!" & vbNewLine & "Are you sure you wish To delete " & FileName.Replace("/", " ") & "?" & vbNewLine & "This will be permantly deleted, with no way to recover this content file!", vbQuestion + vbYesNo, "Delete Content?")
                Else
                    ans = MsgBox("Are you sure you wish to delete " & FileName.Replace("/", " ") & "?" & vbNewLine & "This will be permantly deleted, with no way to recover this content file!", vbQuestion + vbYesNo, "Delete Content?")
                End If
                If ans = vbYes Then
                    Mouse.OverrideCursor = Cursors.Wait
                    Globals.DoEvents()
                    ' Each share is tried on its own, so a failure on one does not stop the
                    ' others. Each result is logged, and each failure adds a line to ChkTxt.
                    If DeleteFile(New IO.FileInfo("\\" & Globals.MainDB & "\" & Globals.LocalResourcePrefix & "\" & FileName.Replace("/", "\"))) Then
                        LogIt("Deleted content file " & FileName.Replace("/", "\") & " from " & Globals.LocalResourcePrefix & " drive")
                    Else
                        LogIt("Failed to delete content file " & FileName.Replace("/", "\") & " from " & Globals.LocalResourcePrefix & " drive")
                        ChkTxt = "Failed to delete content file " & FileName.Replace("/", "\") & " from " & Globals.LocalResourcePrefix & " drive" & vbNewLine
                    End If
                    If DeleteFile(New IO.FileInfo("\\" & Globals.MainDB & "\" & Globals.HostResourcePrefix & "\" & FileName.Replace("/", "\"))) Then
                        LogIt("Deleted content file " & FileName.Replace("/", "\") & " from " & Globals.HostResourcePrefix & " drive")
                    Else
                        LogIt("Failed to delete content file " & FileName.Replace("/", "\") & " from " & Globals.HostResourcePrefix & " drive")
                        ChkTxt += "Failed to delete content file " & FileName.Replace("/", "\") & " from " & Globals.HostResourcePrefix & " drive" & vbNewLine
                    End If
                    If DeleteFile(New IO.FileInfo("\\" & Globals.MainDB & "\" & Globals.MasterPhotoLibraryName & "\" & FileName.Replace("/", "\"))) Then
                        LogIt("Deleted content file " & FileName.Replace("/", "\") & " from " & Globals.MasterPhotoLibraryName & " drive")
                    Else
                        LogIt("Failed to delete content file " & FileName.Replace("/", "\") & " from " & Globals.MasterPhotoLibraryName & " drive")
                        ChkTxt += "Failed to delete content file " & FileName.Replace("/", "\") & " from " & Globals.MasterPhotoLibraryName & " drive" & vbNewLine
                    End If
                    Mouse.OverrideCursor = Nothing
                    ' The list entry is removed only when all three deletes succeeded; any failure
                    ' leaves it in place and shows the failed paths for manual deletion.
                    If ChkTxt = "" Then
                        SystFileList.Items.Remove(SystFileList.SelectedItem)
                        LogIt("FAILED - CONTENT FILE " & Globals.DBs(FileName) & " DELETED!")
                    Else
                        Clipboard.SetText(ChkTxt)
                        MsgBox("Failed to delete one of more content files, please see below -" & vbNewLine & ChkTxt & vbNewLine & "Please manually delete these files! (this information has been copied To the clipboard And a log added)", vbCritical, "Failed To delete all content files!")
                        LogIt("FAILED - Could Not DELETE Content file(s) " & Globals.DBs(ChkTxt))
                    End If
                End If
            Else
                Clipboard.SetText(ChkTxt)
                MsgBox("Content file " & FileName.Replace("/", " ") & " cannot be deleted, due To the following objects that use it!" & vbNewLine & vbNewLine & ChkTxt & vbNewLine & "This information has been copied into the clipboard.", vbInformation, "Cannot Delete Content!")
            End If

        End If
        Mouse.OverrideCursor = Nothing
    End Sub

    ''' <summary>
    ''' Returns one line for each row whose FieldName value refers to the file, or an empty string
    ''' when none do or DBRead returns Nothing. SQL LIKE first keeps values that contain the folder
    ''' name; the loop then keeps those that also contain the file name. Contains is a substring
    ''' test, so "sky.jpg" also matches a value holding "bluesky.jpg" in that folder.
    ''' </summary>
    Private Function SystCheckForFile(WhatTxt As String, FieldName As String, FolderName As String, Content As String) As String
        Dim ChkTxt As String = ""
        Dim SQL As String = "SELECT " & FieldName & ",customer.Name, template.Name, tempobject.Name, template.CID FROM tempobject LEFT JOIN template On tempobject.TID = template.TID LEFT JOIN customer On template.CID = customer.CID WHERE " & FieldName & " Like '%" & Globals.DBs(FolderName) & "%' ORDER BY customer.Name,template.Name,tempobject.Name;"
        ' Template backgrounds are stored on the template table itself, so this query selects only
        ' three columns; the loop reads no more than columns 1 and 2 for it.
        If FieldName = "Template.BackGround" Then SQL = "SELECT " & FieldName & ",customer.Name, template.Name FROM template LEFT JOIN customer ON template.CID = customer.CID WHERE " & FieldName & " LIKE '%" & Globals.DBs(FolderName) & "%' ORDER BY customer.Name,template.Name;"
        Dim DR As MySqlDataReader = DBRead(SQL)
        If DR IsNot Nothing Then
            Try
            Do While DR.Read()
                If Not DR.IsDBNull(0) Then
                    If DR.GetString(0).Contains(Content) Then
                        If FieldName = "Template.BackGround" Then
                            ChkTxt += WhatTxt & DR.GetString(1) & " - " & DR.GetString(2) & vbNewLine
                        ElseIf DR.IsDBNull(4) OrElse DR.GetInt32(4) = 0 Then
                            ChkTxt += WhatTxt & DR.GetString(3) & " part of a group object" & vbNewLine
                        Else
                            ChkTxt += WhatTxt & DR.GetString(1) & " - " & DR.GetString(2) & " - " & DR.GetString(3) & vbNewLine
                        End If
                    End If
                End If
            Loop
            Finally
            ' Closing in Finally keeps the reader from staying open if reading throws.
            DR.Close()
            End Try
        End If
        Return ChkTxt
    End Function

    ''' <summary>
    ''' Takes entries from the front of SystRename until it is empty. Each file is moved on the
    ''' local share, then on the host share and master photo library. Then every database field
    ''' holding the old path is rewritten. Reports 10 to 80 mark the stages, and 100 passes the
    ''' finished entry with Err set.
    ''' </summary>
    Private Sub SystBW_Run(sender As Object, e As DoWorkEventArgs)
        Do Until SystRename.Count = 0
            Dim TC As ContClass = SystRename(0)
            Dim RetTxt As String = ""
            Dim N As String = TC.Path
            Dim F As String = TC.Name
            ' If the file is missing from the local share, the entry fails with an "ERROR!" text,
            ' and no other share or table is touched.
            If New IO.FileInfo("\\" & Globals.MainDB & "\" & Globals.LocalResourcePrefix & "\" & N).Exists Then
                SystBW.ReportProgress(10, TC)
                ' MoveFile's codes are -1 not found, -2 copy failed and -3 delete failed, as the
                ' messages show. Any other result leaves RetTxt empty and counts as success.
                Select Case MoveFile("\\" & Globals.MainDB & "\" & Globals.LocalResourcePrefix & "\" & N, "\\" & Globals.MainDB & "\" & Globals.LocalResourcePrefix & "\" & F)
                    Case -1
                        RetTxt = "ERROR! Cannot find " & Globals.LocalResourcePrefix & " " & N
                    Case -2
                        RetTxt = "ERROR! Cannot copy " & Globals.LocalResourcePrefix & " " & N & " to " & F
                    Case -3
                        RetTxt = "ERROR! Cannot delete " & Globals.LocalResourcePrefix & " " & N
                End Select
                If RetTxt = "" Then
                    SystBW.ReportProgress(20, TC)
                    ' Local failures are errors, but host and library failures are only
                    ' "|WARNING!" texts, since the local file is already at the new path. When the
                    ' file is missing from a share (-1), the worker waits a second and copies the
                    ' moved local file there instead.
                    Select Case MoveFile("\\" & Globals.MainDB & "\" & Globals.HostResourcePrefix & "\" & N, "\\" & Globals.MainDB & "\" & Globals.HostResourcePrefix & "\" & F)
                        Case -1
                            Thread.Sleep(1000)
                            If CopyFile("\\" & Globals.MainDB & "\" & Globals.LocalResourcePrefix & "\" & F, "\\" & Globals.MainDB & "\" & Globals.HostResourcePrefix & "\" & F) = -2 Then RetTxt = "|WARNING! Cannot copy " & Globals.LocalResourcePrefix & " " & N & " to " & Globals.HostResourcePrefix & " " & F
                        Case -2
                            RetTxt = "|WARNING! Cannot copy " & Globals.HostResourcePrefix & " " & N & " to " & F
                        Case -3
                            RetTxt = "|WARNING! Cannot delete " & Globals.HostResourcePrefix & " " & N
                    End Select
                    SystBW.ReportProgress(30, TC)
                    Select Case MoveFile("\\" & Globals.MainDB & "\" & Globals.MasterPhotoLibraryName & "\" & N, "\\" & Globals.MainDB & "\" & Globals.MasterPhotoLibraryName & "\" & F)
                        Case -1
                            Thread.Sleep(1000)
                            ' RetTxt is appended here rather than assigned, so a host warning is
                            ' kept alongside a library warning.
                            If CopyFile("\\" & Globals.MainDB & "\" & Globals.LocalResourcePrefix & "\" & F, "\\" & Globals.MainDB & "\" & Globals.MasterPhotoLibraryName & "\" & F) = -2 Then RetTxt = RetTxt & "|WARNING! Cannot copy " & Globals.LocalResourcePrefix & " " & N & " to " & Globals.MasterPhotoLibraryName & " " & F
                        Case -2
                            RetTxt = RetTxt & "|WARNING! Cannot copy " & Globals.MasterPhotoLibraryName & " " & N & " to " & F
                        Case -3
                            RetTxt = RetTxt & "|WARNING! Cannot delete " & Globals.MasterPhotoLibraryName & " " & N
                    End Select
                    SystBW.ReportProgress(40, TC)
                    ' The database values are matched using forward slashes, so both paths are
                    ' converted before the REPLACE updates.
                    N = N.Replace("\", "/")
                    F = F.Replace("\", "/")
                    ' Object sources are rewritten for every moved file. A non-zero DBExecute
                    ' result adds Globals.DBCount to Status, which SystBW_Change reports as
                    ' database updates. A zero result adds a line without "ERROR!", so the entry
                    ' ends yellow.
                    If DBExecute("UPDATE tempobject SET Source=REPLACE(Source,'" & Globals.DBs(N) & "','" & Globals.DBs(F) & "') WHERE Source LIKE '%" & Globals.DBs(N) & "%';", "") <> 0 Then
                        TC.Status += Globals.DBCount
                    Else
                        RetTxt += "|Failed to update object source!" & vbNewLine
                    End If
                    ' Only image files are rewritten in template backgrounds and object colour
                    ' fields, matching the checks made before the move.
                    If FindExt(TC.Name, Globals.ImageFilters) Then
                        SystBW.ReportProgress(50, TC)
                        If DBExecute("UPDATE template SET BackGround=REPLACE(BackGround,'" & Globals.DBs(N) & "','" & Globals.DBs(F) & "') WHERE BackGround LIKE '%" & Globals.DBs(N) & "%';", "") <> 0 Then
                            TC.Status += Globals.DBCount
                        Else
                            RetTxt += "|Failed to update template background!" & vbNewLine
                        End If
                        SystBW.ReportProgress(60, TC)
                        If DBExecute("UPDATE tempobject SET BackColour=REPLACE(BackColour,'" & Globals.DBs(N) & "','" & Globals.DBs(F) & "') WHERE BackColour LIKE '%" & Globals.DBs(N) & "%';", "") <> 0 Then
                            TC.Status += Globals.DBCount
                        Else
                            RetTxt += "|Failed to update object back colour!" & vbNewLine
                        End If
                        SystBW.ReportProgress(70, TC)
                        If DBExecute("UPDATE tempobject SET ForeColour=REPLACE(ForeColour,'" & Globals.DBs(N) & "','" & Globals.DBs(F) & "') WHERE ForeColour LIKE '%" & Globals.DBs(N) & "%';", "") <> 0 Then
                            TC.Status += Globals.DBCount
                        Else
                            RetTxt += "|Failed to update object fore colour!" & vbNewLine
                        End If
                        SystBW.ReportProgress(80, TC)
                        If DBExecute("UPDATE tempobject SET BorderColour=REPLACE(BorderColour,'" & Globals.DBs(N) & "','" & Globals.DBs(F) & "') WHERE BorderColour LIKE '%" & Globals.DBs(N) & "%';", "") <> 0 Then
                            TC.Status += Globals.DBCount
                        Else
                            RetTxt += "|Failed to update object border colour!" & vbNewLine
                        End If
                    End If
                    TC.Err = RetTxt
                Else
                    ' Any specific local error in RetTxt is replaced by this general text; it
                    ' still contains "ERROR!", so the entry turns red.
                    TC.Err = "ERROR! Failed to copy content file " & N & " to LR folder!"
                End If
            Else
                TC.Err = "ERROR! Cannot find content file " & N
            End If
            SystBW.ReportProgress(100, TC)
            ' Polls every 100 ms until SystBW_Change sets ID non-zero, and only then removes the
            ' entry. This keeps the entry at SystRename(0) while the UI thread handles it.
            Do Until TC.ID <> 0
                Thread.Sleep(100)
            Loop
            SystRename.RemoveAt(0)
        Loop
    End Sub

    Private Sub SystBW_Change(sender As Object, e As ProgressChangedEventArgs)
        ' Runs for every report (10 to 100); the entry's colour and tooltip are set only at 100.
        ' Any "ERROR!" gives red, "|WARNING!" text alone gives yellow, and an empty Err
        ' gives green.
        Dim FC As ContClass = e.UserState
        ' The entry's Sender is cast to TextBox, so it must be the list item that was queued with
        ' the entry.
        Dim TBox As TextBox = FC.Sender
        If e.ProgressPercentage < 100 Then
        ElseIf FC.Err.Length = 0 Then
            TBox.Background = Brushes.Green
            ' On success the Tag takes the item's text; on failure it takes the entry's Type, such
            ' as "Move".
            TBox.Tag = TBox.Text
            If FC.Status > 0 Then
                LogIt(FC.Type & " Content file " & FC.Path & " to " & FC.Name & " with " & FC.Status & " database updates")
                TBox.ToolTip = FC.Type & " " & FC.Path & " to " & FC.Name & " with " & FC.Status & " database updates"
            Else
                LogIt(FC.Type & " Content file " & FC.Path & " to " & FC.Name)
                TBox.ToolTip = FC.Type & " " & FC.Path & " to " & FC.Name
            End If
        Else
            If FC.Err.IndexOf("ERROR!") >= 0 Then
                TBox.Background = Brushes.Red
                TBox.Tag = FC.Type
                TBox.ToolTip = "ANY CHANGES HAVE NOT BEEN REVERTED!" & vbNewLine & FC.Err
            Else
                TBox.Background = Brushes.Yellow
                TBox.Tag = FC.Type
                TBox.ToolTip = "ANY WARNINGS NEED TO BE CORRECTED MANUALLY!" & vbNewLine & FC.Err
            End If
            LogIt("FAILED - Cannot " & FC.Type & " " & FC.Path & " to " & FC.Name & " with " & FC.Err)
        End If
        ' Setting ID to 1 releases the wait loop in SystBW_Run.
        FC.ID = 1
        STComboUpdate("CFR", e.ProgressPercentage, 100, "", "", False)
        If e.ProgressPercentage = 100 Then
            ' A successful move removes the item because the file is no longer in the folder
            ' shown. The empty Catch ignores an item that is already gone.
            If FC.Type = "Move" And FC.Err.Length = 0 Then
                Try
                    SystFileList.Items.Remove(FC.Sender)
                Catch ex As Exception
                End Try
            End If
            ' At 100 the worker has not yet removed FC, so a queue holding only FC means this was
            ' the last job, and the "CFR" progress entry is removed.
            If SystRename.Count = 0 OrElse (SystRename.Count = 1 AndAlso SystRename(0) Is FC) Then STComboRemove("CFR")
        End If
    End Sub

#End Region

#Region "Mail"

    ''' <summary>
    ''' Loads the stored terms and conditions text from the system row with Type 'TCText' and lets
    ''' the user edit it in SystEditDB. The result is written back, and STLog shows whether
    ''' DBExecute reported success.
    ''' </summary>
    Private Sub SystTCEdit_Click(sender As Object, e As RoutedEventArgs) Handles SystTCEdit.Click
        Dim Txt As String = SystEditDB(DBReturnStr("SELECT `Value` FROM system WHERE `Type`='TCText'"), "Edit Terms and Conditions")
        If DBExecute("UPDATE system SET `Value`='" & Globals.DBs(Txt) & "' WHERE `Type`='TCText';", "") <> 0 Then
            STLog.Text = "Saved Terms and Conditions text."
        Else
            STLog.Text = "Unable to save Terms and Conditions text, please try again!"
        End If
    End Sub

    ''' <summary>
    ''' Deletes every 'TCCID' row, which, as the prompt states, makes each company accept the terms
    ''' again at its next login.
    ''' </summary>
    Private Sub SystTCReset_Click(sender As Object, e As RoutedEventArgs) Handles SystTCReset.Click
        If MsgBox("Do you want to Reset Companys! This will force ALL Companys to Accept the Terms and Conditions, when they next login to the Designer.", vbYesNo + vbCritical, "Reset Users?") = vbYes Then
            If DBExecute("DELETE FROM system WHERE `Type`='TCCID';", "") <> 0 Then
                STLog.Text = "Reset ALL Companys completed."
            Else
                STLog.Text = "Failed to Reset ALL Companys, please try again!"
            End If
        End If
    End Sub

    ''' <summary>
    ''' Parses the stored RTF into a FlowDocument and passes it, re-saved as RTF, to the modal
    ''' EditRTB window through Application.Current.Properties. White background, black foreground
    ''' and the font lists are passed the same way. After the window closes, the RTF stream then in
    ''' "RTBtxt" is loaded back, and TempDocumentSave gives the returned text.
    ''' </summary>
    Private Function SystEditDB(Txt As String, Title As String) As String
        Dim FD As New FlowDocument
        Dim ms As New IO.MemoryStream()
        ' The text is turned into UTF-8 bytes in a MemoryStream because TextRange.Load reads from
        ' a stream.
        Dim array As Byte() = (New UTF8Encoding()).GetBytes(Txt)
        ms.Write(array, 0, array.Length)
        ms.Position = 0
        Dim txtmr As TextRange = New TextRange(FD.ContentStart, FD.ContentEnd)
        txtmr.Load(ms, DataFormats.Rtf)
        ms.Dispose()
        Dim tR As TextRange = New TextRange(FD.ContentStart, FD.ContentEnd)
        Dim Val As New IO.MemoryStream()
        ' Saving the parsed document gives the editor newly serialised RTF rather than the raw
        ' stored string.
        tR.Save(Val, DataFormats.Rtf)
        Application.Current.Properties("RTBtxt") = Val
        Application.Current.Properties("RTBbg") = Brushes.White
        Application.Current.Properties("RTBfg") = Brushes.Black
        Application.Current.Properties("Fonts") = FontList
        Application.Current.Properties("RTBfonts") = FontsNew

        Dim EO As New EditRTB
        With EO
            .Title = Title
            .Left = 0
            .Width = 1024
            .Height = 800
            ' The 800-pixel height is limited to the primary screen height so the dialog fits on
            ' smaller displays.
            If .Height > SystemParameters.PrimaryScreenHeight Then .Height = SystemParameters.PrimaryScreenHeight
            .Topmost = True
            .ShowInTaskbar = False
            .ShowDialog()
        End With
        ' tR covers all of FD, so this load replaces the whole document with the edited content
        ' before it is saved.
        tR.Load(Application.Current.Properties("RTBtxt"), DataFormats.Rtf)
        Txt = TempDocumentSave(FD, True)
        Val.Dispose()
        Return Txt
    End Function

#End Region

#Region "Export Text"

    ''' <summary>
    ''' Starts the SystET export for the selected company only when SystET is idle and the company
    ''' has at least one template. The button is disabled once the export starts.
    ''' </summary>
    Private Sub SystETB_Click(sender As Object, e As RoutedEventArgs) Handles SystETB.Click
        If Not SystET.IsBusy Then
            Dim TC As Long = DBReturn("SELECT Count(TID) FROM template WHERE CID=" & SelCust.SelectedItem.ID)
            If TC > 0 Then
                ' ListClass carries the company ID, its name, the CSV file name and the template
                ' count. The file name is the company name passed through RemoveFile with "
                ' Extracted Text.csv" appended, and the prompt shows it as LO.Type.
                Dim LO As New ListClass(SelCust.SelectedItem.ID, SelCust.SelectedItem.ToString, "", RemoveFile(SelCust.SelectedItem.ToString) & " Extracted Text.csv", TC)
                If MsgBox("Do you want to Extract ALL Text from " & TC & " Templates for " & LO.Name & "?" & vbNewLine & "After this has completed a file will be created on your desktop called " & LO.Type, vbQuestion + vbYesNo, "Extract Text?") = vbYes Then
                    STComboAdd("ET", "Preparing to Extract Text")
                    SystET.RunWorkerAsync(LO)
                    SystETB.IsEnabled = False
                End If
            Else
                MsgBox("Company " & SelCust.SelectedItem.ToString & " has NO Templates to extract text from!", vbOKOnly + vbExclamation, "No Templates!")
            End If
        End If
    End Sub

#End Region

End Class
