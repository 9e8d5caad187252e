' Manages the Customers tab and the list part of the Sites tab: it deletes a company and
' everything tied to it, loads a selected company into the edit controls, adds or updates a
' company, discards edits, and filters and selects sites. Each handler builds SQL as text, passes
' text values through Globals.DBs, and runs it with DBRead, DBReturn or DBExecute. State moves
' between handlers through control Tag values: CustList.Tag and SiteList.Tag act as the index of
' the loaded row (-1 for none), CustApp.Tag and SiteApp.Tag hold "ADD" or "EDIT", and CustName.Tag
' keeps the name as loaded. After a change the company list is refilled, the site panel is reset
' with SiteUpdate(-1), and Globals.DBTryClose is called.
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.IO
Imports System.Linq
Imports System.Text
Imports System.Timers
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media.Animation
Imports System.Windows.Media.Effects
Imports MySql.Data.MySqlClient

Partial Public Class MainWindow

#Region "Customers Tab"

    ''' <summary>
    ''' Deletes the selected company in three stages: gather every dependent record into one list,
    ''' show that list for confirmation, then delete. The customer row goes first and the dependents
    ''' after it. Devices, product groups and products are only gathered when connected to
    ''' Globals.MainDB.
    ''' </summary>
    Private Sub CustDel_Click(sender As Object, e As RoutedEventArgs) Handles CustDel.Click
        Dim CID As Long
        ' CustUpdate sets CustList.Tag to -1 when nothing is selected, so a Tag of -1 means there
        ' is no company to delete.
        If CustList.Items.Count > 0 AndAlso Val(CustList.Tag) > -1 Then                     ' Check a company is selected to delete
            CID = GetID(CustList.Items(CustList.Tag))                                       ' Get the CID
            ' The company with CID 1 is never deleted. Any other CID goes on to the gathering
            ' stage.
            If CID = 1 Then                                                                 ' Can not delete the main company
                MsgBox("Cannot Delete Northwind Displays!", MsgBoxStyle.Exclamation, "Cannot Delete Company!")
            Else
                If Val(CustList.Tag) > -1 Then
                    ' List holds every item shown to the user and acted on later. PList holds site
                    ' IDs for the player lookup, PList2 holds the player entries for the schedule
                    ' and device checks, and UList holds device IDs that may be wiped.
                    Dim List As New List(Of ListClass), PList As New List(Of Long), PList2 As New List(Of ListClass), UList As New List(Of String)
                    Dim tRdr As MySqlDataReader = DBRead("SELECT SID,Name FROM custsite WHERE CID=" & CID & " ORDER BY Name;")
                    If tRdr IsNot Nothing Then
                        Do While tRdr.Read
                            ' Items go into List grouped by kind, in query order: sites, users,
                            ' presentations, templates, players, devices, then product groups and
                            ' products. The dialog below starts a new header each time the type
                            ' differs from the previous item.
                            List.Add(New ListClass(tRdr.GetInt32(0), tRdr.GetString(1), "", "Site"))
                            PList.Add(tRdr.GetInt32(0))
                        Loop
                        tRdr.Close()
                    End If
                    tRdr = DBRead("SELECT UID,FullName,UserName FROM user WHERE CID=" & CID & " ORDER BY FullName;")
                    If tRdr IsNot Nothing Then
                        Do While tRdr.Read
                            ' For users, Data holds the UserName. It is used later as the database
                            ' login to drop.
                            List.Add(New ListClass(tRdr.GetInt32(0), tRdr.GetString(1), tRdr.GetString(2), "User"))
                        Loop
                        tRdr.Close()
                    End If
                    tRdr = DBRead("SELECT DID,Name FROM digital WHERE CID=" & CID & " ORDER BY Name;")
                    If tRdr IsNot Nothing Then
                        Do While tRdr.Read
                            List.Add(New ListClass(tRdr.GetInt32(0), tRdr.GetString(1), "", "Presentation"))
                        Loop
                        tRdr.Close()
                    End If
                    tRdr = DBRead("SELECT TID,Name FROM template WHERE CID=" & CID & " ORDER BY Name;")
                    If tRdr IsNot Nothing Then
                        Do While tRdr.Read
                            List.Add(New ListClass(tRdr.GetInt32(0), tRdr.GetString(1), "", "Template"))
                        Loop
                        tRdr.Close()
                    End If
                    For Each pID As Long In PList
                        ' Players are found through the company's sites, because the player table
                        ' is keyed by SID rather than CID.
                        tRdr = DBRead("SELECT PID,Name,MainControl,SNCPU,SNLAN,SNHD FROM player WHERE SID=" & pID & " ORDER BY Name;")
                        If tRdr IsNot Nothing Then
                            Do While tRdr.Read
                                Dim tListC As New ListClass(tRdr.GetInt32(0), tRdr.GetString(1), "", "Player")
                                ' Data is filled only for the four listed MainControl types. Other
                                ' players keep an empty Data, so the length check at deletion
                                ' skips their DROP USER.
                                Select Case tRdr.GetInt32(2)
                                    Case Globals.Player, Globals.Recorder, Globals.RenderM, Globals.RenderW
                                        tListC.Data = GetPlayerInfo("User", tRdr.GetString(3), tRdr.GetString(4), tRdr.GetString(5))
                                End Select
                                List.Add(tListC)
                                PList2.Add(tListC)
                            Loop
                            tRdr.Close()
                        End If
                    Next
                    For Each Item In PList2
                        ' Any schedule row for the player renames its type to "Player & Schedule".
                        ' This makes the delete loop remove its schedules before the player row.
                        If DBReturn("SELECT HID FROM schedule WHERE PID=" & Item.ID) > 0 Then
                            Item.Type = "Player & Schedule"
                        End If
                        ' Devices are only collected on the main database host. On any other host
                        ' UList stays empty, and the wipe checkbox is never offered.
                        If Globals.DbHost = Globals.MainDB Then
                            tRdr = DBRead("SELECT PUID,DeviceID FROM playunit WHERE PID=" & Item.ID & " ORDER BY DeviceID;")
                            If tRdr IsNot Nothing Then
                                Do While tRdr.Read
                                    List.Add(New ListClass(tRdr.GetInt32(0), tRdr.GetString(1), "", "Device"))
                                    UList.Add(tRdr.GetString(1))
                                Loop
                                tRdr.Close()
                            End If
                        End If
                    Next
                    If Globals.DbHost = Globals.MainDB Then
                        tRdr = DBRead("SELECT PGID,PGName FROM productgroup WHERE CID=" & CID & ";")
                        If tRdr IsNot Nothing Then
                            Do While tRdr.Read
                                List.Add(New ListClass(tRdr.GetInt32(0), tRdr.GetString(1), "", "Product Group"))
                            Loop
                            tRdr.Close()
                        End If
                        tRdr = DBRead("SELECT PDID,PDName FROM product WHERE CID=" & CID & ";")
                        If tRdr IsNot Nothing Then
                            Do While tRdr.Read
                                List.Add(New ListClass(tRdr.GetInt32(0), tRdr.GetString(1), "", "Product"))
                            Loop
                            tRdr.Close()
                        End If
                    End If
                    Dim Msg As String = "Delete Company " & CustList.SelectedItem.ToString, DoDel As Boolean = False              ' Set the message variables
                    ' When nothing depends on the company, a plain Yes/No box is enough.
                    If List.Count = 0 Then                                                                      ' List is empty (no extra items to delete but Player Folders will remain with items!)
                        Msg += "?" & vbNewLine & "This CANNOT BE UNDONE!"                                       ' Finish the message
                        If MsgBox(Msg, vbYesNo + vbInformation, "Delete Company!") = vbYes Then DoDel = True    ' Ask if to proceed or not
                    Else                                                                                        ' list is not empty (Sites/Users/Presentations/Player Folders etc)
                        ' The InputList dialog returns its answers through
                        ' Application.Current.Properties: "ListResult" for the Yes button and
                        ' "ListCheck" for the checkbox.
                        Dim Msg2 As New InputList, LT As String = ""                                            ' Setup from that is used to question if to proceed with delete and last type of item checking
                        Msg2.Title = Msg                                                                        ' Set the text to be the Form Title
                        Msg2.ListLabel.Content = "The following will also be deleted! THIS CANNOT BE UNDONE!"          ' Set the text for the label that shows above the list box
                        ' The wipe option is shown, ticked by default, only when devices were
                        ' found. Its answer is read back as "ListCheck" when the deletes run.
                        If UList.Count > 0 Then
                            Msg2.Check.Content = "Send Wipe to Device(s)?"
                            Msg2.Check.IsChecked = True
                            Msg2.Check.Visibility = Windows.Visibility.Visible
                        Else
                            Msg2.Check.Visibility = Windows.Visibility.Collapsed
                        End If
                        For Each Item In List                                                                   ' Loop through every deleteable item
                            If Item.Type <> LT Then                                                             ' If Type is new add a header
                                Msg2.Add(Item.Type & "(s)", False, True)                                   ' Add the Type with bold to the listbox
                                LT = Item.Type                                                                  ' Save the Type to check against for adding the header
                            End If
                            Msg2.Add(Item.Name, False, False)                                                       ' Add the Item Name to the listbox
                        Next
                        Msg2.ShowDialog()                                                                       ' Show the form
                        ' Any value other than "YES", including closing the dialog, leaves DoDel
                        ' False, so nothing is deleted.
                        If Application.Current.Properties("ListResult") = "YES" Then                            ' If user clicks Yes button in form set DoDel to be True
                            DoDel = True
                        End If
                    End If
                    If DoDel Then                                                                           ' All clear to delete
                        ' The name is captured before the list refresh, because CustUpdate clears
                        ' or reloads CustName.Text. The captured name is used for the BDCChange
                        ' text.
                        Dim CName As String = CustName.Text
                        Mouse.OverrideCursor = Cursors.Wait                                                 ' Change cursor to be in a wait state
                        Globals.DoEvents()
                        DBExecute("DELETE FROM customer WHERE CID=" & CID, "")                              ' Delete the current company (first as easier to disable from affecting the software)
                        ' An empty list means no sites, users, presentations or templates were
                        ' found (nor product groups or products on the main host). In that case
                        ' only the customer row is removed.
                        If List.Count = 0 Then                                                              ' List is empty (easy)
                            Msg = "Company deleted"                                                         ' Set the results message variable
                        Else                                                                                ' List is not empty (more complex)
                            DBExecute("DELETE FROM custsite WHERE CID=" & CID, "")                          ' Delete the Sites (also stops this appearing in the Sites listbox should it not switch contexts immediately
                            DBExecute("DELETE FROM digital WHERE CID=" & CID, "")                           ' Delete the Presentations
                            ' Sites and presentations were already removed in bulk, so only some
                            ' types need work per item here. Device, site and product entries fall
                            ' through the Select Case untouched.
                            For Each Item In List
                                Select Case Item.Type
                                    Case "Player", "Player & Schedule"
                                        ' Schedules are removed before their player so no schedule
                                        ' row keeps pointing at a deleted PID.
                                        If Item.Type = "Player & Schedule" Then DBExecute("DELETE FROM schedule WHERE PID=" & Item.ID, "")
                                        DBExecute("DELETE FROM player WHERE PID=" & Item.ID, "")
                                        If Item.Data.Length >= 16 Then
                                            ' Data is filled only for the player control types
                                            ' listed when the list was built. The login is the
                                            ' first 16 characters of Data, as PlayApp creates it.
                                            DBExecute("DROP USER '" & Globals.DBs(Item.Data.Substring(0, 16)) & "';", "")
                                        End If
                                    Case "Presentation"
                                        DBExecute("DELETE FROM digilist WHERE DID=" & Item.ID, "")
                                    Case "Template"
                                        TempDelGroup(Item.ID)                                               ' Delete the Template, its Objects and Schedules
                                    Case "User"
                                        ' The login name comes from the UserName stored in Data
                                        ' when the user rows were read.
                                        DBExecute("DROP USER '" & Globals.DBs(Item.Data) & "';", "")        ' Drop the DB User
                                End Select
                            Next
                            ' Now we removed everything in 'list' that is using CID as a joined key, we can delete the company proper
                            DBExecute("DELETE FROM user WHERE CID=" & CID, "")
                            DBExecute("DELETE FROM productgroup WHERE CID=" & CID, "")                      ' Delete Product Groups
                            DBExecute("DELETE FROM product WHERE CID=" & CID, "")                           ' Delete Products
                            DBExecute("DELETE FROM productprice WHERE CID=" & CID, "")                      ' Delete Product Prices
                            DBExecute("FLUSH PRIVILEGES;", "")                                              ' Flush DB Users table
                            ' Devices are handled only if the dialog's checkbox was left ticked.
                            ' Each device's playunit row is deleted, and a WIPE command naming the
                            ' device is queued in mods. If the box was unticked, the playunit rows
                            ' stay.
                            If UList.Count > 0 AndAlso Application.Current.Properties("ListCheck") = "YES" Then
                                For Each Device As String In UList
                                    DBExecute("DELETE FROM playunit WHERE DeviceID='" & Globals.DBs(Device) & "'", "")
                                    DBExecute("INSERT INTO mods SET Type='MOD',Item='WIPE" & Globals.DBs(Device) & "',Command='Wipe Device " & Globals.DBs(Device) & "',PID=" & GetRendPID() & ";", "")
                                Next
                            End If
                            Msg = "Company deleted and all other Sites, Users, Players, Presentations, Schedules, Product Groups, Products and Devices"  ' Set the results message variable
                        End If
                        ' CustUpdate(-1) forces the edit controls to disabled whatever the user's
                        ' access level.
                        CustListFillList(0)                                                             ' Fill the list with the company removed, go with the 1st item in the list
                        CustUpdate(-1)                                                                  ' Update the company controls
                        STLog.Text = Msg                                                                ' Display the results message on screen
                        Globals.DBTryClose()                                                            ' Close the database connection
                        ' The change is recorded under the "DCUST" code with the removed CID, as
                        ' the add and update paths do with "ICUST" and "UCUST".
                        BDCChange("Delete Customer " & Globals.DBs(CName), "DCUST", CID)
                        System.Windows.Input.Mouse.OverrideCursor = Nothing                             ' Reset the cursor
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Loads the selected company into the edit controls, or clears them when nothing is selected.
    ''' It then refills the licence type list and the site list for that company. SIndex only
    ''' decides whether editing is enabled; which record is shown comes from CustList.SelectedIndex.
    ''' </summary>
    Private Sub CustUpdate(SIndex As Object)
        Dim Enab As Boolean, LID As Long
        ' -1 always disables editing. Any other value enables editing only when the second
        ' character of AccessLevel is above 1. For example, "13" gives Mid = "3", so editing is
        ' enabled; "11" gives 1, so it is disabled.
        If SIndex = -1 Then
            Enab = False
        Else
            If Val(Mid(AccessLevel, 2, 1)) > 1 Then
                Enab = True
            Else
                Enab = False
            End If
        End If
        CustApp.IsEnabled = Enab
        CustDis.IsEnabled = Enab
        If CustList.SelectedIndex < 0 Then
            CustList.Tag = -1
            CustName.Text = ""
            CustName.IsEnabled = Enab
            CustURL.Text = ""
            CustURL.IsEnabled = Enab
            CustLicType.Text = ""
            CustLicType.IsEnabled = Enab
            CustEPOS.IsChecked = False
            CustEPOS.IsEnabled = Enab
            ' A value of -2 keeps the site controls disabled even when editing is allowed. The
            ' user then cannot touch sites until a company exists.
            If SIndex = -2 Then
                SiteControls.IsEnabled = False
            Else
                SiteControls.IsEnabled = Enab
            End If
            CustUserCount.Content = "No Users"
            CustName.Focus()
        Else
            ' SELECT * is read by position: column 1 is Name, 2 is URL, 3 is LID and 5 is EPOS, so
            ' the table's column order must stay as it is.
            Dim tRdr As MySqlDataReader = DBRead("SELECT * FROM customer WHERE CID=" & GetID(CustList.SelectedItem))
            If tRdr IsNot Nothing Then
                tRdr.Read()
                CustName.Text = tRdr.GetValue(1).ToString
                CustName.IsEnabled = Enab
                ' The loaded name is kept in Tag. CustApp_Click compares it with the edited text
                ' to spot a rename and move the company's folders.
                CustName.Tag = CustName.Text
                CustURL.Text = tRdr.GetValue(2).ToString
                CustURL.IsEnabled = Enab
                ' LID is only set here. With no selection it stays 0 when FillList runs below.
                LID = Val(tRdr.GetValue(3))
                CustLicType.IsEnabled = Enab
                CustEPOS.IsChecked = CBool(tRdr.GetInt16(5))
                CustEPOS.IsEnabled = Enab
                SiteControls.IsEnabled = Enab
                tRdr.Close()
                CustName.Focus()
            End If
            ' The label is pluralised from the count. 0 gives "No Users", 1 gives "1 User", and 3
            ' gives "3 Users".
            Dim Qty As Long = Val(DBReturn("SELECT Count(UID) FROM user WHERE CID=" & GetID(CustList.SelectedItem)))
            If Qty > 0 Then
                If Qty = 1 Then
                    CustUserCount.Content = Qty & " User"
                Else
                    CustUserCount.Content = Qty & " Users"
                End If
            Else
                CustUserCount.Content = "No Users"
            End If
            Globals.DBTryClose()
        End If
        CustViewUsers.IsEnabled = Enab

        ' The licence list is refilled on every call, with the company's LID preselected when one
        ' was read.
        FillList("CustLicType", "", LID)

        ' Changing company always reloads its sites and clears the site edit panel.
        SiteListFillList(0)
        SiteUpdate(-1)
        STLog.Text = ""
        Globals.DBTryClose()
    End Sub

    ''' <summary>
    ''' Validates the company fields, then inserts a new customer (CustApp.Tag = "ADD") or updates
    ''' the selected one. On a rename against the main host, it also moves the company's folders and
    ''' rewrites stored paths.
    ''' </summary>
    Private Sub CustApp_Click(sender As Object, e As RoutedEventArgs) Handles CustApp.Click
        Dim EMsg As String = "", ETab As String = "", LID As Long = 0
        ' The trimmed name is written back so the duplicate check, the stored value and the rename
        ' comparison all use the same text.
        CustName.Text = CustName.Text.Trim
        If CustLicType.SelectedIndex > -1 Then
            LID = GetID(CustLicType.SelectedItem)
        Else
            ETab = "CustLicType"
            EMsg = "License Type is required!"
        End If
        ' Each later check overwrites ETab and EMsg, so only the last failing check is reported.
        ' An empty name with no licence type shows "Company name is required!" and focuses
        ' CustName.
        If CustName.Text = "" Then
            ETab = "CustName"
            EMsg = "Company name is required!"
        End If
        ' The InStr terms without "> 0" are combined bitwise by Or with the Boolean terms. Any
        ' non-zero character position makes the whole condition true, so every listed character
        ' rejects the name.
        If (InStr(CustName.Text, "/") > 0 Or InStr(CustName.Text, "\") > 0 Or InStr(CustName.Text, "*") > 0) Or
                InStr(CustName.Text, "?") Or InStr(CustName.Text, ":") Or
                InStr(CustName.Text, "<") Or InStr(CustName.Text, ">") Or
                InStr(CustName.Text, "|") Or InStr(CustName.Text, """") Or
                InStr(CustName.Text, "'") > 0 Then
            ETab = "CustName"
            EMsg = "Cannot use / or \ or ? or * or : or | or < or > or "" or ' in Company name!"
        End If
        If EMsg = "" Then
            DoSTLog("Applying Company Settings ...", True)
            If CustApp.Tag = "ADD" Then
                ' The code treats Nothing from DBRead as no row with this exact name, and only
                ' then inserts.
                Dim tRdr As MySqlDataReader = DBRead("SELECT CID,Name FROM customer WHERE Name='" & Globals.DBs(CustName.Text) & "'") ' Check if the company exists in the DB
                If tRdr Is Nothing Then                                                             ' New Company so prepare a INSERT SQL
                    ' IsChecked is added to the SQL as the text True or False. A result of -1
                    ' means the insert succeeded and Globals.DBLID holds the new CID, which is
                    ' used to select the new row.
                    Select Case DBExecute("INSERT INTO customer (Name,URL,LID,EPOS) VALUES ('" & Globals.DBs(CustName.Text) & "','" & Globals.DBs(CustURL.Text) & "'," & LID & "," & CustEPOS.IsChecked & ");", CustName.Text)
                        Case -1
                            CustListFillList(Globals.DBLID)
                            CustApp.Tag = "EDIT"
                            STLog.Text = "New Company added"
                            SiteControls.IsEnabled = True
                            SiteUpdate(-1)
                            SelectUpdate("Cust")
                            BDCChange("New Customer " & Globals.DBs(CustName.Text), "ICUST", Globals.DBLID)
                        ' A result of 1 refills the list and resets the controls without selecting
                        ' the new company.
                        Case 1
                            CustListFillList(0)                                                     ' Fill the companys list
                            CustUpdate(-1)                                                          ' Update the company controls
                        Case Else
                            MsgBox("Cannot Create Company " & CustName.Text & "!", MsgBoxStyle.Critical, "Cannot Create!")
                    End Select
                Else                                                                                ' Company already exists
                    tRdr.Read()
                    MsgBox("Company already exists as " & tRdr.GetString(1) & "!", MsgBoxStyle.Critical, "Cannot Add!")
                    tRdr.Close()
                End If
            Else
                Dim FCID As Long = GetID(CustList.Items(CustList.Tag))
                ' The update goes ahead when no row comes back, or when the row with the edited
                ' name is the selected company.
                Dim Dtr As MySqlDataReader = DBRead("SELECT CID,Name FROM customer WHERE Name='" & Globals.DBs(CustName.Text) & "';"), I As ListClass = CustList.SelectedItem
                Dim IsFound As Boolean = False
                If Dtr Is Nothing Then
                    IsFound = True
                Else
                    Dtr.Read
                    ' Only the first returned row is checked. If its CID is the selected
                    ' company's, the name is unchanged or only re-cased, so the update goes ahead.
                    If Val(Dtr.GetValue(0)) = I.ID Then      ' Same Company record
                        IsFound = True
                    End If
                    Dtr.Close()
                End If
                If IsFound Then
                    Select Case DBExecute("UPDATE customer SET Name='" & Globals.DBs(CustName.Text) & "',URL='" & Globals.DBs(CustURL.Text) & "',LID=" & LID & ",EPOS=" & CustEPOS.IsChecked & " WHERE CID=" & I.ID, "")
                        ' A DBExecute result of 0 is treated as a failed update. Any other result
                        ' carries on to the rename and refresh steps.
                        Case 0
                            MsgBox("Failed to update Company!", MsgBoxStyle.Critical, "Cannot Update!")
                        Case Else
                            ' The folder name is "Z", the CID padded to six digits, a space, then
                            ' the company name. For CID 42 and name "Old Name", OVal is "Z000042
                            ' Old Name".
                            If CustName.Tag <> CustName.Text And Globals.DbHost = Globals.MainDB Then                      ' User changed the company name and using MainDB so update any joined tables that have CName FK
                                Dim OVal As Object = "Z" & FCID.ToString("000000") & " " & CustName.Tag, NVal As String = "Z" & FCID.ToString("000000") & " " & CustName.Text,
                                        tDirI As New DirectoryInfo("\\" & Globals.DbHost & "\" & Globals.LocalResourcePrefix & "\" & OVal)
                                If tDirI.Exists Then                                                                           ' Check if the Company Z folder exists
                                    STLog.Text = "Renaming Companys Z Folder, please wait ..."
                                    Globals.DoEvents()
                                    Try                                                                                                     ' Try changing the Company name on the Z folder
                                        ' A failed folder move is only reported. The stored paths
                                        ' below are still rewritten to the new name.
                                        tDirI.MoveTo("\\" & Globals.DbHost & "\" & Globals.LocalResourcePrefix & "\" & NVal)
                                    Catch
                                        MsgBox("Failed to Rename Companys Z Folder!" & vbNewLine & "Please rename this folder manually!", MsgBoxStyle.Critical, "Cannot Rename Z Folder!")
                                    End Try
                                    STLog.Text = "Updating Companys Z Folder Objects, please wait ..."
                                    Globals.DoEvents()
                                    ' Each call returns how many rows it changed. The sum picks
                                    ' which status message is shown.
                                    Dim ObjsAdd As Long = CustUpdateDB("template", "BackGround", OVal, NVal)                                     ' Update Template Objects that use the Company Z folder
                                    ObjsAdd += CustUpdateDB("tempobject", "BackColour", OVal, NVal)
                                    ObjsAdd += CustUpdateDB("tempobject", "ForeColour", OVal, NVal)
                                    ObjsAdd += CustUpdateDB("tempobject", "Source", OVal, NVal)
                                    ObjsAdd += CustUpdateDB("tempobject", "BorderColour", OVal, NVal)
                                    If ObjsAdd = 0 Then
                                        STLog.Text = "No Z Folder Objects updated, Company updated"
                                    ElseIf ObjsAdd = 1 Then
                                        STLog.Text = ObjsAdd & " Z Folder Object updated, Company updated"
                                    Else
                                        STLog.Text = ObjsAdd & " Z Folder Objects updated, Company updated"
                                    End If
                                End If

                                ' The preview folder uses the bare company name with no Z prefix.
                                ' It is checked even when no Z folder exists.
                                Dim tDirC As New DirectoryInfo("\\" & Globals.DbHost & "\" & Globals.LocalResourcePrefix & PreviewPath & "\" & CustName.Tag)
                                If tDirC.Exists Then                                                                           ' Check if the Company Preview folder exists
                                    STLog.Text = "Renaming Companys Preview Folder, please wait ..."
                                    Globals.DoEvents()
                                    Try                                                                                                     ' Try changing the Company name on the Preview folder
                                        tDirC.MoveTo("\\" & Globals.DbHost & "\" & Globals.LocalResourcePrefix & PreviewPath & "\" & CustName.Text)
                                    Catch
                                        MsgBox("Failed to Rename Companys Preview Folder!" & vbNewLine & "Please rename this folder manually!", MsgBoxStyle.Critical, "Cannot Rename Preview Folder!")
                                    End Try
                                End If
                            End If
                            ' The list is refilled with the edited company selected again by its
                            ' CID.
                            CustListFillList(I.ID)
                            SiteUpdate(-1)
                            SelectUpdate("Cust")
                            BDCChange("Update Customer " & Globals.DBs(CustName.Text), "UCUST", I.ID)
                    End Select
                Else                                                                                ' Update select is something else with the same Company name already
                    MsgBox("Company already exists!", MsgBoxStyle.Critical, "Cannot Update!")
                End If
            End If
            ' Runs after both the add and the edit paths, so the connection is closed and the
            ' cursor reset either way.
            Globals.DBTryClose()
            Mouse.OverrideCursor = Nothing
        Else
            MsgBox(EMsg, MsgBoxStyle.Critical, "Cannot Apply!")
            ' ETab holds a control name, so FindName returns the field that failed validation for
            ' focusing.
            Tabs.FindName(ETab).Focus()
            STLog.Text = "Company NOT updated!"
        End If
    End Sub

    ''' <summary>
    ''' Replaces every occurrence of OValue with NValue in one column, only in rows whose value
    ''' contains OValue. For example, a Source of "...\Z000042 Old Name\a.png" becomes "...\Z000042
    ''' New Name\a.png". It returns Globals.DBCount, as set by that DBExecute call.
    ''' </summary>
    Private Function CustUpdateDB(TName As String, FName As String, OValue As String, NValue As String) As Long    ' Check and update PData as required
        DBExecute("UPDATE " & TName & " SET " & FName & "=REPLACE(" & FName & ",'" & Globals.DBs(OValue) & "','" & Globals.DBs(NValue) & "') WHERE " & FName & " LIKE '%" & Globals.DBs(OValue) & "%';", "")
        Return Globals.DBCount
    End Function

    Private Sub CustDis_Click(sender As Object, e As RoutedEventArgs) Handles CustDis.Click
        ' The edits are thrown away only when CheckChanges agrees. The company is then reloaded
        ' from the database and the form returns to edit mode.
        If CheckChanges(Tabs.SelectedIndex) Then
            CustUpdate(CustList.SelectedIndex)
            CustApp.Tag = "EDIT"
        End If
        ' The status text is set whether or not the edits were discarded.
        STLog.Text = CheckChangesTxt
    End Sub

    Private Sub CustViewUsers_Click(sender As Object, e As RoutedEventArgs) Handles CustViewUsers.Click
        If CustList.SelectedIndex <> -1 Then
            ' Setting the filter to the company name and the button to "X" marks the user filter
            ' as active before UpdateControl refreshes.
            UserFilter.Text = CustName.Text
            UserFilterGo.Content = "X"
            UpdateControl(0, "", -1)
        End If
    End Sub

    Private Sub CustURL_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles CustURL.MouseDoubleClick
        ' Process.Start passes the URL text to the shell, which opens it with the default handler
        ' for that address.
        Process.Start(CustURL.Text)
    End Sub

#End Region

#Region "Sites Tab"

    Private Sub SiteFilter_KeyUp(sender As Object, e As KeyEventArgs) Handles SiteFilter.KeyUp
        ' Only the Return key applies the filter. CheckChanges(-2) runs first so unsaved site
        ' edits are not lost by the reload.
        If e.Key = Key.Return AndAlso CheckChanges(-2) Then
            If SiteFilter.Text.Length > 0 Then
                ' The button caption doubles as the filter state. SiteListFillList applies the
                ' filter only while it reads "X".
                SiteFilterGo.Content = "X"
            Else
                SiteFilterGo.Content = "Go"
            End If
            SiteListFillList(0)                 ' Call for all records
            SiteUpdate(-1)
        End If
    End Sub

    Private Sub SiteFilterGo_Click(sender As Object, e As RoutedEventArgs) Handles SiteFilterGo.Click
        If CheckChanges(-2) Then
            ' Toggles the filter state. Going back to "Go" keeps the typed text but makes
            ' SiteListFillList ignore it.
            If SiteFilterGo.Content = "Go" Then
                SiteFilterGo.Content = "X"
            Else
                SiteFilterGo.Content = "Go"
            End If
            SiteListFillList(0)                 ' Call for all records
            SiteUpdate(-1)
        End If
    End Sub

    ''' <summary>
    ''' Fills the site list for the selected company, reselecting SelID. With the filter on, the
    ''' text is matched anywhere in any of eight columns. For example, "12" on CID 5 gives WHERE
    ''' CID=5 AND (Name LIKE '%12%' OR Add1 LIKE '%12%' ...).
    ''' </summary>
    Private Sub SiteListFillList(SelID As Long)
        If SiteFilterGo.Content = "X" Then
            Dim Cs As String = " LIKE '%" & Globals.DBs(SiteFilter.Text) & "%'"
            FillList("SiteList", "WHERE CID=" & GetID(CustList.SelectedItem) & " AND (Name" & Cs & " OR Add1" & Cs & " OR Add2" & Cs & " OR Add3" & Cs & " OR Add4" & Cs & " OR PostCode" & Cs & " OR Phone" & Cs & " OR Fax" & Cs & ")", SelID)
        Else
            FillList("SiteList", "WHERE CID=" & GetID(CustList.SelectedItem), SelID)
        End If
    End Sub

    Private Sub SiteList_KeyUp(sender As Object, e As KeyEventArgs) Handles SiteList.KeyUp
        SiteChange()
    End Sub

    Private Sub SiteList_MouseUp(sender As Object, e As MouseButtonEventArgs) Handles SiteList.MouseUp
        SiteChange()
    End Sub

    ''' <summary>
    ''' Key and mouse events both route here. Tag holds the index last loaded into the site panel,
    ''' so clicking the same row again does nothing.
    ''' </summary>
    Private Sub SiteChange()
        If SiteList.SelectedIndex <> SiteList.Tag Then
            If CheckChanges(-2) Then
                SiteUpdate(SiteList.SelectedIndex)
                SiteList.Tag = SiteList.SelectedIndex
                SiteApp.Tag = "EDIT"
            Else
                ' When CheckChanges refuses, the selection goes back to the loaded row so the list
                ' and the edit panel stay in step.
                SiteList.SelectedIndex = Val(SiteList.Tag)
            End If
        End If
    End Sub

#End Region

End Class
