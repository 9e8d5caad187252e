' Backs the Sites and Presentations tabs of the main window: button, list and filter handlers read
' and write the custsite, digital, digilist, schedule and mods tables through SQL strings and then
' refresh the lists and edit fields. SiteUpdate and DigiUpdate load the selected record into the
' fields and enable them from one character of AccessLevel. The Tag values carry state between
' handlers: the list Tag holds the last accepted index, and the Apply button Tag holds "ADD" or
' "EDIT", which decides insert versus update. Any change of selection or mode is first passed
' through CheckChanges, and nothing is done when it returns False.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports MySql.Data.MySqlClient

Partial Public Class MainWindow
    Inherits System.Windows.Window

    '---------------

    Private Sub SiteAdd_Click(sender As Object, e As RoutedEventArgs) Handles SiteAdd.Click
        ' Passing -2 rather than -1 to SiteUpdate clears the fields but still enables them by
        ' access level; clearing the selection first makes SiteUpdate take its empty-form branch.
        If CheckChanges(-2) Then
            SiteList.SelectedIndex = -1
            SiteUpdate(-2)
            ' SiteApp_Click reads this Tag and inserts a new row instead of updating.
            SiteApp.Tag = "ADD"
            STLog.Text = "Adding new Site"
        End If
    End Sub
    Private Sub SiteDel_Click(sender As Object, e As RoutedEventArgs) Handles SiteDel.Click
        ' SiteList.Tag holds the index of the last accepted selection, and SiteUpdate sets it to
        ' -1 when nothing is selected, so a cleared or new form deletes nothing.
        If SiteList.Items.Count > 0 AndAlso Val(SiteList.Tag) > -1 Then
            Dim SI As Long = GetID(SiteList.Items(SiteList.Tag))
            Dim SN As String = SiteList.SelectedItem.ToString
            ' Deletion goes ahead only when the player lookup for this SID returns 0; any other
            ' value blocks it and shows the warning instead.
            If DBReturn("SELECT PID FROM player WHERE SID=" & SI) = 0 Then
                If MsgBox("Delete Site " & SN & "?", MsgBoxStyle.Information + MsgBoxStyle.YesNo, "Delete Site!") = MsgBoxResult.Yes Then
                    DBExecute("DELETE FROM custsite WHERE SID=" & SI, "")
                    ' After the delete the list is refilled with 0 as the ID to select, and
                    ' SiteUpdate(-1) blanks and locks every field.
                    SiteListFillList(0)
                    SiteUpdate(-1)
                    STLog.Text = "Site deleted"
                    BDCChange("Delete Site " & Globals.DBs(SN), "DSITE", SI)
                End If
            Else
                MsgBox("This Site has Players assigned to it, so cannot be deleted!", MsgBoxStyle.Exclamation, "Cannot Delete Site!")
            End If
        End If
    End Sub
    ''' <summary>
    ''' SIndex is -1 for a read-only form, -2 for a new site, or a list index; only -1 forces the
    ''' fields off. The fields are cleared when nothing is selected, and otherwise filled from the
    ''' custsite row of the selected item's ID.
    ''' </summary>
    Private Sub SiteUpdate(SIndex As Object)
        Dim AAL As Boolean
        If SIndex = -1 Then
            AAL = False
        Else
            ' The second character of AccessLevel sets edit rights; for example "1301" gives Mid =
            ' "3", 3 > 1, so the fields are enabled, while "1101" leaves them read-only.
            If Val(Mid(AccessLevel, 2, 1)) > 1 Then
                AAL = True
            Else
                AAL = False
            End If
        End If
        SiteApp.IsEnabled = AAL
        SiteDis.IsEnabled = AAL
        If SiteList.SelectedIndex < 0 Then
            SiteList.Tag = -1
            '---------------
            SiteName.Text = ""
            SiteName.IsEnabled = AAL
            SiteAdd1.Text = ""
            SiteAdd1.IsEnabled = AAL
            SiteAdd2.Text = ""
            SiteAdd2.IsEnabled = AAL
            SiteAdd3.Text = ""
            SiteAdd3.IsEnabled = AAL
            SiteAdd4.Text = ""
            SiteAdd4.IsEnabled = AAL
            SitePostCode.Text = ""
            SitePostCode.IsEnabled = AAL
            SiteHQ.IsChecked = False
            SiteHQ.IsEnabled = AAL
            SitePhone.Text = ""
            SitePhone.IsEnabled = AAL
            SiteInstall.SelectedDate = Nothing
            SiteInstall.IsEnabled = AAL
            SiteEmail.Text = ""
            SiteEmail.IsEnabled = AAL
            SiteComment.Text = ""
            SiteComment.IsEnabled = AAL
            '---------------
            SiteName.Focus()
        Else
            Dim DS As MySqlDataReader
            DS = DBRead("SELECT * FROM custsite WHERE SID=" & GetID(SiteList.SelectedItem))
            If Not DS Is Nothing Then
                ' Columns are read by position, so the order of custsite columns must match these
                ' indexes: 1 name, 2 to 5 address lines, 6 post code, 7 phone, 8 install date, 9
                ' HQ, 16 comment, 23 email.
                DS.Read()
                '---------------
                SiteName.Text = DS.GetValue(1).ToString
                SiteName.IsEnabled = AAL
                SiteAdd1.Text = DS.GetValue(2).ToString
                SiteAdd1.IsEnabled = AAL
                SiteAdd2.Text = DS.GetValue(3).ToString
                SiteAdd2.IsEnabled = AAL
                SiteAdd3.Text = DS.GetValue(4).ToString
                SiteAdd3.IsEnabled = AAL
                SiteAdd4.Text = DS.GetValue(5).ToString
                SiteAdd4.IsEnabled = AAL
                SitePostCode.Text = DS.GetValue(6).ToString
                SitePostCode.IsEnabled = AAL
                ' The Int16 HQ value converts to a Boolean, so 0 unticks the box and any other
                ' value ticks it.
                SiteHQ.IsChecked = DS.GetInt16(9)
                SiteHQ.IsEnabled = AAL
                SitePhone.Text = DS.GetValue(7).ToString
                SitePhone.IsEnabled = AAL
                ' An empty column 8 leaves the date picker blank; any other text is parsed with
                ' DateTime.Parse.
                If DS.GetValue(8).ToString = "" Then
                    SiteInstall.SelectedDate = Nothing
                Else
                    SiteInstall.SelectedDate = DateTime.Parse(DS.GetValue(8))
                End If
                SiteInstall.IsEnabled = AAL
                SiteEmail.Text = DS.GetValue(23).ToString
                SiteEmail.IsEnabled = AAL
                SiteComment.Text = DS.GetValue(16).ToString
                SiteComment.IsEnabled = AAL
                '---------------
                SiteName.Focus()
                DS.Close()
            End If
            ' Runs whether or not a reader was returned.
            Globals.DBTryClose()
        End If
        STLog.Text = ""
    End Sub
    Private Sub SiteApp_Click(sender As Object, e As RoutedEventArgs) Handles SiteApp.Click
        Dim ER As String = ""
        Dim ET As String = ""
        ' The site is saved under the customer at index CustList.Tag in CustList.
        Dim CI As Long = GetID(CustList.Items(CustList.Tag))
        ' The name is trimmed first, so a name of only spaces fails the required check and the
        ' stored name has no outer spaces.
        SiteName.Text = SiteName.Text.Trim
        '------------ Do Checks
        If SiteName.Text = "" Then
            ET = "SiteName"
            ER = "Site Location is required!"
        End If
        If Not SiteInstall.SelectedDate.HasValue Then
            ET = "SiteInstall"
            ER = "Site Install Date is required!"
        End If
        If SiteEmail.Text = "" Then
            ET = "SiteEmail"
            ER = "Site Email address is required!"
        End If
        '------------ 
        If ER = "" Then
            DoSTLog("Applying Site Location Settings ...", True)
            ' An add first looks for a site of the same customer with this name and inserts only
            ' when the code gets Nothing back from that lookup.
            If SiteApp.Tag = "ADD" Then
                Dim rs As MySqlDataReader
                rs = DBRead("SELECT SID,Name FROM custsite WHERE CID=" & CI & " AND Name='" & Globals.DBs(SiteName.Text) & "'")
                If rs Is Nothing Then
                    ' The install date is written to the Fax column and the comment to PayNotes;
                    ' SiteUpdate reads them back from columns 8 and 16.
                    If DBExecute("INSERT INTO custsite (Name,Add1,Add2,Add3,Add4,PostCode,Phone,Fax,HQ,CID,PayNotes,Email) VALUES ('" & _
                                 Globals.DBs(SiteName.Text) & "','" & Globals.DBs(SiteAdd1.Text) & "','" & Globals.DBs(SiteAdd2.Text) & "','" & Globals.DBs(SiteAdd3.Text) & "','" & Globals.DBs(SiteAdd4.Text) & "','" & _
                                 Globals.DBs(SitePostCode.Text) & "','" & Globals.DBs(SitePhone.Text) & "'," & Globals.DBDate(SiteInstall.SelectedDate) & "," & _
                                 SiteHQ.IsChecked & "," & CI & ",'" & Globals.DBs(SiteComment.Text) & "','" & Globals.DBs(SiteEmail.Text) & "');", "") Then
                        ' The list is refilled with Globals.DBLID as the ID to select, and the Tag
                        ' moves to "EDIT" so a second Apply updates this row instead of inserting
                        ' again.
                        SiteListFillList(Globals.DBLID)
                        SiteApp.Tag = "EDIT"
                        STLog.Text = "New Site added"
                        BDCChange("New Site " & Globals.DBs(SiteName.Text), "ISITE", Globals.DBLID)
                    Else
                        MsgBox("Cannot Create Site " & SiteName.Text & "!", MsgBoxStyle.Critical, "Cannot Create!")
                    End If
                Else
                    rs.Read()
                    ' Shows the stored spelling of the clashing name from column 1 of the lookup.
                    MsgBox("Site already exists as " & rs.GetString(1) & "!", MsgBoxStyle.Critical, "Cannot Add!")
                    rs.Close()
                End If
            Else
                Dim rs As MySqlDataReader
                ' Another site of this customer with the same name is looked up. The update runs
                ' only when no such site exists.
                Dim SelItem As ListClass = SiteList.SelectedItem
                ' The lookup excludes the site being edited through SID<>, so renaming a site to
                ' its own name is not blocked.
                rs = DBRead("SELECT SID,Name FROM custsite WHERE CID=" & CI & " AND Name='" & Globals.DBs(SiteName.Text) & "' AND SID<>" & SelItem.ID & ";")
                Dim UpdateEntry As Boolean = False
                If rs Is Nothing Then
                    UpdateEntry = True  '--- No other site has this name.....
                Else
                    rs.Read()
                    If Val(rs.GetValue(0)) = SelItem.ID Then
                        UpdateEntry = True
                    End If
                    rs.Close()
                End If
                If UpdateEntry Then
                    If DBExecute("UPDATE custsite SET Name='" & Globals.DBs(SiteName.Text) & "',Add1='" & Globals.DBs(SiteAdd1.Text) & "',Add2='" & Globals.DBs(SiteAdd2.Text) & "',Add3='" & Globals.DBs(SiteAdd3.Text) & "',Add4='" & Globals.DBs(SiteAdd4.Text) & "',PostCode='" & Globals.DBs(SitePostCode.Text) & "',Phone='" & Globals.DBs(SitePhone.Text) & "',Fax=" & Globals.DBDate(SiteInstall.SelectedDate) & ",HQ=" & SiteHQ.IsChecked & ",CID=" & CI & ",PayNotes='" & Globals.DBs(SiteComment.Text) & "',Email='" & Globals.DBs(SiteEmail.Text) & "' WHERE SID=" & SelItem.ID, "") Then
                        SiteListFillList(SelItem.ID)
                        STLog.Text = "Site updated"
                        BDCChange("Update Site " & Globals.DBs(SiteName.Text), "USITE", SelItem.ID)
                    Else
                        MsgBox("Failed to update Site!", MsgBoxStyle.Critical, "Cannot Update!")
                    End If
                Else
                    MsgBox("Site already exists!", MsgBoxStyle.Critical, "Cannot Update!")
                End If
            End If
            Globals.DBTryClose()
            ' Clears any cursor override on the path that ran DoSTLog.
            Mouse.OverrideCursor = Nothing
        Else
            MsgBox(ER, MsgBoxStyle.Critical, "Cannot Apply!")
            ' ET holds the name of the failing control, so focus moves to that field within Tabs.
            Tabs.FindName(ET).Focus()
            STLog.Text = "Site NOT updated!"
        End If
    End Sub
    ''' <summary>
    ''' Discards edits by reloading the current selection into the fields and returning to edit
    ''' mode.
    ''' </summary>
    Private Sub SiteDis_Click(sender As Object, e As RoutedEventArgs) Handles SiteDis.Click
        If CheckChanges(-2) Then
            SiteUpdate(SiteList.SelectedIndex)
            SiteApp.Tag = "EDIT"
        End If
        ' The status line shows CheckChangesTxt whether or not the discard went ahead.
        STLog.Text = CheckChangesTxt
    End Sub
    Private Sub DigiFilter_KeyUp(sender As Object, e As KeyEventArgs) Handles DigiFilter.KeyUp
        ' Only Enter applies the filter; the button then shows "X" when filter text is present and
        ' "Go" when it is empty, and DigiListFillList reads that state.
        If e.Key = Key.Enter Then
            If CheckChanges(Tabs.SelectedIndex) Then
                If DigiFilter.Text.Length > 0 Then
                    DigiFilterGo.Content = "X"
                Else
                    DigiFilterGo.Content = "Go"
                End If
                DigiListFillList(0)
                DigiUpdate(-1)
                DigitalA = False
            End If
        End If
    End Sub
    Private Sub DigiFilterGo_Click(sender As Object, e As RoutedEventArgs) Handles DigiFilterGo.Click
        If CheckChanges(Tabs.SelectedIndex) Then
            ' The button toggles between applying the filter ("X" shown) and clearing it ("Go"
            ' shown); DigiUpdate(-1) leaves the form locked until a presentation is picked.
            If DigiFilterGo.Content = "Go" Then
                DigiFilterGo.Content = "X"
            Else
                DigiFilterGo.Content = "Go"
            End If
            DigiListFillList(0)
            DigiUpdate(-1)
            DigitalA = False
        End If
    End Sub
    Private Sub DigiListFillList(SelID As Long)
        ' "X" on the button means a filter is active; text "abc" gives the clause WHERE
        ' Digital.Name LIKE '%abc%', matching names that contain abc anywhere.
        If DigiFilterGo.Content = "X" Then
            Dim Filt As String = " LIKE '%" & Globals.DBs(DigiFilter.Text) & "%'"
            FillList("DigiList", "WHERE Digital.Name" & Filt, SelID)
        Else
            FillList("DigiList", "", SelID)
        End If
    End Sub
    Private Sub DigiList_KeyUp(sender As Object, e As KeyEventArgs) Handles DigiList.KeyUp
        DigiChange()
    End Sub
    Private Sub DigiList_MouseUp(sender As Object, e As MouseButtonEventArgs) Handles DigiList.MouseUp
        DigiChange()
    End Sub
    Private Sub DigiChange()
        ' Runs only when the selection differs from the last accepted index in DigiList.Tag, so
        ' key or mouse events that keep the same item reload nothing.
        If DigiList.SelectedIndex <> DigiList.Tag Then
            If CheckChanges(Tabs.SelectedIndex) Then
                DigiUpdate(DigiList.SelectedIndex)
                DigiList.Tag = DigiList.SelectedIndex
                DigiApp.Tag = "EDIT"
                '-----JIRA 90
                DigiC.Tag = GetID(DigiList.SelectedItem)
                DigitalA = False
            Else
                ' When CheckChanges refuses, the list is put back on the previously accepted item.
                DigiList.SelectedIndex = Val(DigiList.Tag)
            End If
        End If
    End Sub
    '-------------------------------------------------------------------
    '-------------------------------------------------------------------
    '-------------------------------------------------------------------
    '-------------------------------------------------------------------
    '-------------------------------------------------------------------
    Private Sub DigiAdd_Click(sender As Object, e As RoutedEventArgs) Handles DigiAdd.Click
        If CheckChanges(Tabs.SelectedIndex) Then
            ' Clearing the selection makes DigiUpdate take its empty branch, and -2 keeps the
            ' fields editable by access level.
            DigiList.SelectedIndex = -1
            DigiUpdate(-2)
            DigiApp.Tag = "ADD"
            STLog.Text = "Adding new Presentation"
        End If
    End Sub
    Private Sub DigiCopy_Click(sender As Object, e As RoutedEventArgs) Handles DigiCopy.Click
        If CheckChanges(Tabs.SelectedIndex) Then
            ' The loaded name and sequence stay in the form; the selection is cleared and the Tag
            ' set to "ADD" so the next Apply saves them as a new presentation.
            DigiList.SelectedIndex = -1
            ' Appends the current time as "dd-MM-yyyy HH.mm.ss", so "Menu" becomes "Menu" followed
            ' by a space and that stamp, giving the copy a different name.
            DigiName.Text = DigiName.Text & " " & Format(Now, "dd-MM-yyyy HH.mm.ss")
            For Each itm As Object In DigiSignList.Items
                ' Setting each sequence item's id to -1 marks it as not yet stored.
                itm.id = -1
            Next
            DigiApp.Tag = "ADD"
            STLog.Text = "Copied Presentation"
            DigitalA = True
        End If
    End Sub
    Private Sub DigiVideo_Click(sender As Object, e As RoutedEventArgs) Handles DigiVideo.Click
        If DigiList.SelectedItem IsNot Nothing Then
            If CheckChanges(Tabs.SelectedIndex) Then
                ' Both properties are preset to "NO" so a dialog closed without an answer counts
                ' as No.
                Application.Current.Properties("ListResult") = "NO"
                Application.Current.Properties("ListCheck") = "NO"
                Dim DL As New InputList
                Dim RCList As String = ""
                Dim RenderCode As String = "DIRD"
                DL.Title = "Do you want to Create Content?"
                DL.ListLabel.Content = "Create Content"
                DL.Yes.ToolTip = "Create Content"
                DL.No.ToolTip = "Don't Create Content"
                DL.Add("Presentation " & DigiList.SelectedItem.Name, False, False)
                For Each itm As DigiTempListItem In DigiSignList.Items
                    ' Each template is listed once even if it appears several times in the
                    ' sequence; RCList keeps the IDs already added, each between "|" marks.
                    If Not RCList.Contains("|" & itm.ID & "|") Then
                        DL.Add("Template " & itm.DigiName, True, False)
                        RCList &= "|" & itm.ID & "|"
                    End If
                Next
                ' The force-render checkbox is shown only when UCID is 1.
                If UCID = 1 Then
                    DL.Check.Content = "Force All Templates to be Rended again"
                    DL.Check.Visibility = Windows.Visibility.Visible
                End If
                DL.Owner = Me
                DL.ShowDialog()
                If Application.Current.Properties("ListResult") = "YES" Then
                    If Application.Current.Properties("ListCheck") = "YES" Then
                        ' The ticked checkbox switches the code from "DIRD" to "DIRF"; for
                        ' presentation ID 12 the mods Item becomes "DIRD12" or "DIRF12".
                        RenderCode = "DIRF"
                    End If
                    If DBExecute("INSERT INTO mods SET Type='MOD',Command='Creating Presentation " & Globals.DBs(DigiList.SelectedItem.Name) & "',Item='" & RenderCode & DigiList.SelectedItem.ID & "',PID=" & SelPlay.SelectedItem.ID & ";", "") Then
                        ' Started with the ID in Globals.DBLID after the mods insert, and only
                        ' when that insert reports success.
                        RPBW_Start(Globals.DBLID, "Creating Presentation " & DigiList.SelectedItem.Name, RenderCode, SelPlay.SelectedItem.ID)
                    End If
                End If
            End If
        Else
            DoSTLog("Select a Presentation!", False)
        End If
    End Sub
    Private Sub DigiDel_Click(sender As Object, e As RoutedEventArgs) Handles DigiDel.Click
        If DigiList.Items.Count > 0 AndAlso Val(DigiList.Tag) > -1 Then
            If MsgBox("Delete Presentation " & DigiList.SelectedItem.ToString & "?" & vbCrLf & "This will also Delete ALL Sequence items and will be deleted from any Schedules!", MsgBoxStyle.Information + MsgBoxStyle.YesNo, "Delete Presentation!") = MsgBoxResult.Yes Then
                ' The ID is taken from the item at the last accepted index in DigiList.Tag.
                Dim MI As Long = GetID(DigiList.Items(DigiList.Tag))
                ' Clears the presentation from all 48 schedule columns T00 to T47; a = 5 gives
                ' "T05", and any cell holding this ID is set to 0 while other cells keep their
                ' value.
                For a As Integer = 0 To 47
                    Dim aa As String = a.ToString("00")
                    DBExecute("UPDATE `schedule` SET `T" & aa & "`=CASE `T" & aa & "` WHEN " & MI & " THEN 0 ELSE `T" & aa & "` END;", "")
                Next
                ' Sequence rows in digilist are deleted before the presentation row in digital.
                DBExecute("DELETE FROM digilist WHERE DID=" & MI & ";", "")
                DBExecute("DELETE FROM digital WHERE DID=" & MI & ";", "")
                ' A "DELD" plus ID entry is queued in mods only when DbHost equals MainDB and the
                ' local player's MainControl lookup is true.
                If Globals.DbHost = Globals.MainDB And DBReturn("SELECT MainControl FROM player WHERE PID=" & LocalPID & ";") Then
                    DBExecute("INSERT INTO mods SET Type='MOD',Item='DELD" & MI & "',PID=" & LocalPID & ";", "")
                End If
                DigiListFillList(0)
                DigiUpdate(-1)
                STLog.Text = "Presentation deleted"
                DigitalA = False
            End If
        End If
    End Sub
    '-------------------------------------------------------------------
    '-------------------------------------------------------------------
    '-------------------------------------------------------------------
    '-------------------------------------------------------------------
    '-------------------------------------------------------------------
    '-------------------------------------------------------------------
    '-------------------------------------------------------------------
    Private Sub DigiUpdate(SIndex As Object)
        Dim AAL As Boolean
        Dim PSID As Long = 0
        ' As in SiteUpdate, -1 forces read-only; here the third character of AccessLevel grants
        ' edit rights.
        If SIndex = -1 Then
            AAL = False
        Else
            If Val(Mid(AccessLevel, 3, 1)) > 1 Then
                AAL = True
            Else
                AAL = False
            End If
        End If
        ' With UCID 1 the player type selects which render buttons appear; the USBRend case leaves
        ' DigiVideo's visibility as it was, and the Else case leaves DigiSiteUpdate as it was.
        If UCID = 1 Then
            Select Case SelPlay.SelectedItem.Type
                Case Globals.Device
                    DigiVideo.Visibility = Visibility.Visible
                    DigiSiteUpdate.Visibility = Windows.Visibility.Collapsed
                Case Globals.DeviceRend
                    DigiVideo.Visibility = Visibility.Visible
                    DigiSiteUpdate.Content = "Site Wide Update"
                    DigiSiteUpdate.ToolTip = "Re-Renders all Live Presentations"
                    DigiSiteUpdate.Visibility = Visibility.Visible
                Case Globals.USBRend
                    DigiSiteUpdate.Content = "Create All Content"
                    DigiSiteUpdate.ToolTip = "Re-Renders all USB Presentations"
                    DigiSiteUpdate.Visibility = Visibility.Visible
                Case Else
                    DigiVideo.Visibility = Windows.Visibility.Collapsed
            End Select
        Else
            DigiSiteUpdate.Visibility = Windows.Visibility.Collapsed
            ' Outside UCID 1, AccessContent decides whether the button is shown as "Download
            ' Content"; otherwise it is relabelled and hidden.
            If AccessContent Then
                DigiVideo.Content = "Download Content"
                DigiVideo.ToolTip = "Loads Web Browser and points to Content"
                DigiVideo.Visibility = Visibility.Visible
            Else
                DigiVideo.Content = "Create Content"
                DigiVideo.ToolTip = "Records this Presentation into the Companys Z folder"
                DigiVideo.Visibility = Windows.Visibility.Collapsed
                '-----------------------------------TEMP CREATE CONTENT ----DISABLED

            End If
        End If
        DigiName.IsEnabled = AAL
        DigiCID.IsEnabled = AAL
        DigiSignList.IsEnabled = AAL
        DigiVideo.IsEnabled = AAL
        DigiCopy.IsEnabled = AAL
        DigiApp.IsEnabled = AAL
        ' DigiChan is hidden on every call.
        DigiChan.Visibility = Visibility.Collapsed
        DigiDis.IsEnabled = AAL

        If DigiList.SelectedIndex < 0 Then
            DigiList.Tag = -1
            '---------------
            DigiName.Text = ""
            DigiCID.Text = ""
            '---------------
            DigiName.Focus()
        Else
            Dim DS As MySqlDataReader
            DS = DBRead("SELECT * FROM digital WHERE DID=" & GetID(DigiList.SelectedItem))
            If Not DS Is Nothing Then
                DS.Read()
                '---------------
                DigiName.Text = DS.GetValue(1).ToString
                ' Column 2 of digital gives the customer-site ID that is preselected in DigiCID
                ' below; PSID stays 0 when nothing is selected.
                PSID = Val(DS.GetValue(2))
                '---------------
                DS.Close()
                DigiName.Focus()
            End If
            Globals.DBTryClose()
        End If
        DigiTempFilter.IsEnabled = AAL
        DigiTempFilterGo.IsEnabled = AAL
        DigiTempList.IsEnabled = AAL
        ' DigiCID is filled with the sites of the customer selected in SelCust, and DigiSignList
        ' with the sequence rows of the selected presentation's DID.
        FillList("DigiCID", "WHERE CID=" & GetID(SelCust.SelectedItem), PSID)
        FillList("DigiSignList", "WHERE DID=" & GetID(DigiList.SelectedItem), -1)
        STLog.Text = ""
    End Sub
End Class
