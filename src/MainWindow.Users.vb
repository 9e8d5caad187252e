Option Explicit On
Imports System.ComponentModel
Imports System.Data
Imports System.IO
Imports System.Net.Mail
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports MySql.Data.MySqlClient
Imports System.Windows.Threading
Imports KBCsv

Partial Public Class MainWindow
    Inherits Window

#Region "User Tab Controls"
    ''' <summary>
    ''' Deletes the user loaded in the form. It removes the row from the user table, drops the
    ''' matching MySQL account, flushes privileges, reloads the list with nothing selected and
    ''' records a change entry. Nothing happens when the list is empty or UserList.Tag is below
    ''' zero. UserUpdate writes -1 there when no record is loaded.
    ''' </summary>
    Private Sub UserDel_Click(sender As Object, e As RoutedEventArgs) Handles UserDel.Click
        Dim UName As String = UserFull.Tag
        If UserList.Items.Count > 0 Then
            ' UserUser.Text is compared with Globals.UName so the account currently logged in can
            ' never be deleted from this form.
            If UserUser.Text = Globals.UName Then
                MsgBox("Cannot Delete User that you are Logged in as!", MsgBoxStyle.Exclamation, "Cannot Delete User!")
                Exit Sub
            End If
            If Val(UserList.Tag) > -1 Then
                If MsgBox("Delete User " & UserList.SelectedItem.ToString & "?", MsgBoxStyle.YesNo + MsgBoxStyle.Information, "Delete User!") = MsgBoxResult.Yes Then

                    ' The ID is taken from the item at the index stored in UserList.Tag, not from
                    ' SelectedItem, so the record removed is the one whose details were loaded
                    ' into the form.
                    Dim LuUID As Long = GetID(UserList.Items(UserList.Tag))
                    Dim WhatDB As String = UserFull.Text
                    ' The account name is read before the row is deleted because DROP USER needs
                    ' it, and the row holding it is gone once the DELETE runs.
                    Dim LuUser As String = DBReturnStr("SELECT UserName FROM user WHERE UID=" & LuUID & ";")
                    DBExecute("DELETE FROM user WHERE UID=" & LuUID, "")
                    DBExecute("DROP USER '" & DBs(LuUser) & "';", "")
                    ' FLUSH PRIVILEGES makes the server reload its grant tables after the account
                    ' is dropped.
                    DBExecute("FLUSH PRIVILEGES;", "")
                    If UName = "" Then UName = UserFull.Text

                    ' The list is refilled with ID 0 so nothing is reselected, and UserUpdate(-1)
                    ' then clears every field and leaves them all disabled.
                    UserListFillList(0)
                    UserUpdate(-1)
                    STLog.Text = "User deleted"
                    ' WhatDB holds the full name captured before UserUpdate cleared UserFull, so
                    ' the log entry still names the deleted user.
                    BDCChange("Delete User " & DBs(WhatDB), "DUSER", LuUID)
                End If
            End If
        End If
    End Sub 'User Delete
    ''' <summary>
    ''' Loads the selected user into the form, or clears the form when nothing is selected. SIndex
    ''' -1 forces every field read-only. Any other value allows editing only when the first digit of
    ''' AccessLevel is above 1, so "3…" can edit and "1…" cannot. It ends by copying the loaded
    ''' values into the controls' Tags and starting UserLU to fetch the last login and the terms
    ''' file.
    ''' </summary>
    Private Sub UserUpdate(SIndex As Object)
        Dim IsActive As Boolean
        Dim CustID As Long = 0
        STLog.Text = ""
        If SIndex = -1 Then
            IsActive = False
        ElseIf Val(Mid(AccessLevel, 1, 1)) > 1 Then
            IsActive = True
        Else
            IsActive = False
        End If

        ' Last login, version and the T&C button are reset here. UserLU fills them in later only
        ' if this same user is still shown.
        UserLastDate.Text = ""
        UserLastVersion.Text = ""
        UserViewTC.IsEnabled = False

        ' The branch depends on the list's real selection rather than SIndex, so UserUpdate(-1)
        ' with a selected item still loads that item, but locked.
        If UserList.SelectedIndex < 0 Then
            ' Tag -1 marks that no record is loaded. UserDel_Click checks this before deleting.
            UserList.Tag = -1
            UserUser.Text = ""
            UserUser.IsEnabled = IsActive
            UserMC.IsChecked = False
            UserMC.IsEnabled = IsActive
            UserFull.Text = ""
            UserFull.IsEnabled = IsActive
            UserPass.Password = ""
            UserPass.IsEnabled = IsActive
            UserPhone.Text = ""
            UserPhone.IsEnabled = IsActive
            UserMobile.Text = ""
            UserMobile.IsEnabled = IsActive
            UserEmail.Text = ""
            UserEmail.IsEnabled = IsActive
            UserCust.Text = ""
            UserCust.IsEnabled = IsActive
            UserNotes.Text = ""
            UserNotes.IsEnabled = IsActive
            AL1.Value = 0
            AL1.IsEnabled = IsActive
            AL2.Value = 0
            AL2.IsEnabled = IsActive
            AL3.Value = 0
            AL3.IsEnabled = IsActive
            AL4.Value = 0
            AL4.IsEnabled = IsActive
            AL5.Value = 0
            AL5.IsEnabled = IsActive
            AL6.Value = 0
            AL6.IsEnabled = IsActive
            AL7.Value = 0
            AL7.IsEnabled = IsActive
            RenderSlider.Value = 0
            RenderSlider.IsEnabled = IsActive
            UserSpecial1.IsChecked = False
            UserSpecial1.IsEnabled = IsActive

            UserUser.Focus()
        Else
            ' Columns are read by position in the order UID, UserName, FullName, Phone, Mobile,
            ' Email, CID, Access, MainContact, Notes. This matches the column order UserApp_Click
            ' inserts, so the table's column order must not change.
            Dim dr As MySqlDataReader = DBRead("SELECT * FROM user WHERE UID=" & GetID(UserList.SelectedItem))
            If dr IsNot Nothing Then
                dr.Read()
                ' The logged-in user's own record is still shown, but every field is locked.
                If dr.GetValue(1).ToString = Globals.UName Then
                    STLog.Text = "Cannot alter logged in User details!"
                    IsActive = False
                End If
                UserUser.Text = dr.GetValue(1).ToString
                UserUser.IsEnabled = IsActive
                UserMC.IsChecked = dr.GetInt16(8)
                UserMC.IsEnabled = IsActive
                UserFull.Text = dr.GetValue(2).ToString
                UserFull.IsEnabled = IsActive
                UserPhone.Text = dr.GetValue(3).ToString
                UserPhone.IsEnabled = IsActive
                UserMobile.Text = dr.GetValue(4).ToString
                UserMobile.IsEnabled = IsActive
                UserEmail.Text = dr.GetValue(5).ToString
                UserEmail.IsEnabled = IsActive
                ' Column 6 is the company ID. The reveal-password button is disabled for users
                ' belonging to company 1.
                If dr.GetInt32(6) = 1 Then
                    UserRP.IsEnabled = False
                Else
                    UserRP.IsEnabled = True
                End If
                UserNotes.Text = dr.GetValue(9).ToString
                UserNotes.IsEnabled = IsActive

                CustID = Val(dr.GetValue(6))
                UserCust.IsEnabled = IsActive

                ' The access string holds one digit per character. Positions 0-6 feed sliders
                ' AL1-AL7, position 7 holds flag bits and position 8 is the render level.
                ' UserApp_Click builds it the same way, so sliders 3,2,1,0,0,0,0 with the special
                ' box ticked and render 2 give "321000012".
                Dim UserAL As String = dr.GetValue(7)
                AL1.Value = Val(UserAL(0))
                AL1.IsEnabled = IsActive
                AL2.Value = Val(UserAL(1))
                AL2.IsEnabled = IsActive
                AL3.Value = Val(UserAL(2))
                AL3.IsEnabled = IsActive
                AL4.Value = Val(UserAL(3))
                AL4.IsEnabled = IsActive
                AL5.Value = Val(UserAL(4))
                AL5.IsEnabled = IsActive
                AL6.Value = Val(UserAL(5))
                AL6.IsEnabled = IsActive
                AL7.Value = Val(UserAL(6))
                AL7.IsEnabled = IsActive
                ' An 8-character access string has no render digit, so the slider falls back to 0.
                ' The test is Length > 8 because index 8 is the ninth character.
                If UserAL.Length > 8 Then
                    RenderSlider.Value = Val(UserAL(8))
                    RenderSlider.IsEnabled = IsActive
                Else
                    RenderSlider.Value = 0
                    RenderSlider.IsEnabled = IsActive
                End If
                ' Bit 1 of the digit at position 7 sets the special checkbox. "1" or "3" tick it,
                ' while "0" or "2" leave it unticked.
                If (Integer.Parse(dr.GetValue(7).Chars(7)) And 1) > 0 Then
                    UserSpecial1.IsChecked = True
                    UserSpecial1.IsEnabled = IsActive
                Else
                    UserSpecial1.IsChecked = False
                    UserSpecial1.IsEnabled = IsActive
                End If
                ' UserLUID names the user that the background lookup should fetch. UserLU_Run
                ' clears it when that user's lookup finishes.
                UserLUID = dr.GetValue(1).ToString
                ' The first reader is closed before the password query opens another one on the
                ' connection.
                dr.Close()
                Try
                    ' PData is first decrypted by MySQL AES using the username as the key, then by
                    ' TxtDC with the same key. A null value, bad Base64 or mismatched key throws,
                    ' and the password box is left empty.
                    dr = DBRead("SELECT AES_DECRYPT(PData,'" & UserUser.Text & "') as PData FROM user WHERE UID= " & GetID(UserList.SelectedItem))
                    dr.Read()
                    UserPass.Password = TxtDC(dr.GetString(0), UserUser.Text)
                    dr.Close()
                Catch ex As Exception
                    UserPass.Password = ""
                End Try
                UserPass.IsEnabled = IsActive
                UserUser.Focus()
            End If
            DBTryClose()
            ' If a lookup is already running, it is not started again. UserLU_End restarts the
            ' worker while UserLUID is non-empty, so the newest selection is still fetched.
            If Not UserLU.IsBusy Then UserLU.RunWorkerAsync()
        End If

        UserApp.IsEnabled = IsActive
        UserDis.IsEnabled = IsActive
        ' The reveal button is only visible to a logged-in user whose own company ID is 1.
        If UCID = 1 Then
            UserRP.Visibility = Visibility.Visible
        Else
            UserRP.Visibility = Visibility.Collapsed
        End If

        ' These Tags keep the values as loaded. UserDel_Click reads UserFull.Tag, and UserLU_Run
        ' compares UserUser.Tag to decide whether its results still belong on screen.
        UserUser.Tag = UserUser.Text
        UserPass.Tag = UserPass.Password
        UserFull.Tag = UserFull.Text

        ' IgnoreUpdate True keeps the shared UsingRender flag unchanged. This line overrides the
        ' IsActive-based enabling above, so the render slider depends only on the company's render
        ' use.
        RenderSlider.IsEnabled = IsUsingRender(CustID, True)
        ' The company box is filled with CustID preselected. CustID stays 0 when the form is
        ' cleared.
        FillList("UserCust", "", CustID)
    End Sub 'User Update
    ''' <summary>
    ''' Runs on the BackgroundWorker thread for the username copied into X. It reads the latest
    ''' login text and the newest confirmed terms file for that user. Every UI write is posted
    ''' through the Dispatcher and only applied while UserUser.Tag still equals X, so results for a
    ''' user the operator has moved away from are dropped.
    ''' </summary>
    Private Sub UserLU_Run(sender As Object, e As DoWorkEventArgs)
        Dim X As String = UserLUID
        If X = UserLUID Then
            ' Log rows match "Login by X" exactly or followed by a space, newest GID first. The
            ' result is "dd/mm/yyyy hh:mm:ss" followed by the What text.
            Dim LastLogin As String = DBReturnStr("SELECT CONCAT(DATE_FORMAT(`When`,'%d/%m/%Y %H:%i:%S'),' ',`What`) FROM log WHERE (`What` LIKE 'Login by " & X & " %' OR `What`='Login by " & X & "') ORDER BY GID DESC;")
            If LastLogin <> "" Then
                ' Splitting on spaces puts the date in LL(0). The last word counts as a version
                ' only when the text contains " from ", so "… Login by user1 from 7.1" gives
                ' version "7.1".
                Dim LL As String() = LastLogin.Split(" ")
                Dispatcher.BeginInvoke(DispatcherPriority.Normal, Sub()
                                                                      If X = CStr(UserUser.Tag) Then UserLastDate.Text = LL(0)
                                                                  End Sub)
                Dispatcher.BeginInvoke(DispatcherPriority.Normal, Sub()
                                                                      If X = CStr(UserUser.Tag) Then UserLastVersion.Text = If(LastLogin.Contains(" from "), LL(LL.Length - 1), "")
                                                                  End Sub)
            End If
        End If
        If X = UserLUID Then
            ' The newest confirmed TCCID row whose Value contains |X| supplies a yyyymmdd date.
            ' That date builds the file name T&C-X-yyyymmdd.rtf under the main database host's
            ' share.
            Dim TCFile As String = DBReturnStr("SELECT DATE_FORMAT(`Updated`,'%Y%m%d') FROM system WHERE `Type`='TCCID' AND `Confirmed`=1 AND `Value` LIKE '%|" & X & "|%' ORDER BY `Updated` DESC;")
            Dim TCPath As New FileInfo("\\" & Globals.MainDB & "\" & LocalResourcePrefix & "\Z000000\T&C-" & X & "-" & TCFile & ".rtf")
            ' The View button is enabled only when the file exists. Its Tag carries the full path
            ' for UserViewTC_Click.
            If TCPath.Exists Then
                Dispatcher.BeginInvoke(DispatcherPriority.Normal, Sub()
                                                                      If X = CStr(UserUser.Tag) Then UserViewTC.Tag = TCPath.FullName
                                                                  End Sub)
                Dispatcher.BeginInvoke(DispatcherPriority.Normal, Sub()
                                                                      If X = CStr(UserUser.Tag) Then UserViewTC.IsEnabled = True
                                                                  End Sub)
            End If

            ' Invoke waits for the UI thread. UserLUID is cleared only if it still equals X; if
            ' another user was selected meanwhile it stays set, and UserLU_End runs the lookup
            ' again.
            Dispatcher.Invoke(Sub()
                                  If X = UserLUID Then UserLUID = ""
                              End Sub)
        End If
    End Sub
    Private Sub UserLU_End(sender As Object, e As RunWorkerCompletedEventArgs)
        If UserLUID <> "" Then UserLU.RunWorkerAsync()
    End Sub
    ''' <summary>
    ''' Shows the password box contents alongside their TxtEC encoding keyed by the current
    ''' username.
    ''' </summary>
    Private Sub UserRP_Click(sender As Object, e As RoutedEventArgs) Handles UserRP.Click
        MsgBox("Password  - " & UserPass.Password & vbCrLf & "Encrypted Password - " & TxtEC(UserPass.Password, UserUser.Text), MsgBoxStyle.Critical, "Reveal Password")
    End Sub 'Reveal Password
    ''' <summary>
    ''' Validates the form and then either creates a new user or updates the loaded one. Each check
    ''' overwrites errmsg and errfocus, so the message shown comes from the last failing check. The
    ''' order of precedence is username, then password, full name, email and company.
    ''' </summary>
    Private Sub UserApp_Click(sender As Object, e As RoutedEventArgs) Handles UserApp.Click
        Dim errmsg As String = "", errfocus As String = ""
        Dim CustID As Long = 0
        UserUser.Text = UserUser.Text.Trim()
        UserFull.Text = UserFull.Text.Trim()
        UserEmail.Text = UserEmail.Text.Trim()

        ' GetID of the selected company. No selection leaves 0, which is rejected.
        If UserCust.SelectedIndex > -1 Then CustID = GetID(UserCust.SelectedItem)
        If CustID = 0 Then
            errfocus = "UserCust"
            errmsg = "Company must be selected!"
        End If
        If UserEmail.Text = "" Then
            errfocus = "UserEmail"
            errmsg = "User Email address is required!"
        Else
            ' Only the presence of "@" and "." is checked, so "a@b" fails while "a.b@c" passes.
            If Not UserEmail.Text.Contains("@") Then
                errfocus = "UserEmail"
                errmsg = "User Email address is not of the correct format!"
            End If
            If Not UserEmail.Text.Contains(".") Then
                errfocus = "UserEmail"
                errmsg = "User Email address is not of the correct format!"
            End If
        End If
        If UserFull.Text = "" Then
            errfocus = "UserFull"
            errmsg = "Full name is required!"
        End If
        ' The password must be non-empty and at least 8 characters, and CheckTxt must return 7 or
        ' 15. Every other CheckTxt result, including 0, gives the same message.
        If UserPass.Password = "" Then
            errfocus = "UserPass"
            errmsg = "Password is required!"
        ElseIf UserPass.Password.Length < 8 Then
            errfocus = "UserPass"
            errmsg = "Password must be at least 8 characters!"
        Else
            Select Case CheckTxt(UserPass.Password)
                Case 0
                    errfocus = "UserPass"
                    errmsg = "Password must contain numbers, lower and upper case letters!"
                Case 7, 15
                    ' The containment test ignores case. An empty username matches any password,
                    ' but the username-required check further down then replaces the message.
                    If UserPass.Password.ToLower.Contains(UserUser.Text.ToLower) Then
                        errfocus = "UserPass"
                        errmsg = "Password must NOT contain Username!"
                    End If
                Case Else
                    errfocus = "UserPass"
                    errmsg = "Password must contain numbers, lower and upper case letters!"
            End Select
        End If
        If UserUser.Text = "" Then
            errfocus = "UserUser"
            errmsg = "Username is required!"
        Else
            If CheckTxt(UserUser.Text) = 0 Then
                errfocus = "UserUser"
                errmsg = "Username can only accept dash, underscore, numbers and letters!"
            End If
        End If
        ' Builds the access string read back by UserUpdate. It is the seven slider digits, then
        ' the flag digit, then the render digit.
        Dim AccLvl As String = AL1.Value.ToString & AL2.Value.ToString & AL3.Value.ToString & AL4.Value.ToString & AL5.Value.ToString & AL6.Value.ToString & AL7.Value.ToString

        Dim AL9val As Integer = 0
        If UserSpecial1.IsChecked Then
            AL9val = AL9val + 1
        End If
        AccLvl = AccLvl & AL9val & RenderSlider.Value.ToString

        If errmsg = "" Then
            DoSTLog("Applying User Settings ...", True)
            ' EnCPass is the password encrypted by TxtEC with the username as key. Its first 16
            ' characters become the MySQL account password, and the whole value is stored
            ' AES-encrypted in PData.
            Dim EnCPass As String = TxtEC(UserPass.Password, UserUser.Text), DR As MySqlDataReader, SqlCmd As String
            ' Tag "ADD" creates a new account. Any other value updates the record at UserList.Tag.
            If UserApp.Tag = "ADD" Then
                ' Full names must be unique; DBReturn gives 0 when no row matches. A null reader
                ' below is taken to mean the username is unused.
                If DBReturn("SELECT UID FROM User WHERE FullName='" & DBs(UserFull.Text) & "';") = 0 Then
                    DR = DBRead("SELECT UID,FullName FROM user WHERE UserName='" & UserUser.Text & "'")
                    If DR Is Nothing Then
                        ' Company 1 users receive all privileges with grant option. Every other
                        ' user gets row-level access to one schema and at most 5 connections.
                        If CustID = 1 Then
                            SqlCmd = "GRANT ALL ON *.* TO '" & UserUser.Text & "'@'%' IDENTIFIED BY '" & EnCPass.Substring(0, 16) & "' WITH GRANT OPTION;"
                        Else
                            SqlCmd = "GRANT SELECT,UPDATE,INSERT,DELETE ON lorbefen.* TO '" & UserUser.Text & "'@'%' IDENTIFIED BY '" & EnCPass.Substring(0, 16) & "' WITH MAX_USER_CONNECTIONS 5;"
                        End If
                        ' The table row is written only after the account grant succeeds. Any
                        ' leftover row with the same username is removed first.
                        If DBExecute(SqlCmd, "") Then
                            DBExecute("DELETE FROM user WHERE UserName='" & UserUser.Text & "'", "")
                            DBExecute("INSERT INTO user (UserName,FullName,Phone,Mobile,Email,CID,Access,MainContact,Notes) VALUES ('" &
                            UserUser.Text & "','" &
                            DBs(UserFull.Text) & "','" &
                            DBs(UserPhone.Text) & "','" &
                            DBs(UserMobile.Text) & "','" &
                            DBs(UserEmail.Text) & "'," &
                            CustID & ",'" &
                            AccLvl & "'," &
                            UserMC.IsChecked & ",'" &
                            DBs(UserNotes.Text) & "');", "")
                            ' DBLID supplies the new row's ID, used to store PData and to reselect
                            ' the user.
                            Uid = DBLID
                            DBExecute("UPDATE user SET PData=AES_ENCRYPT('" & EnCPass & "','" & UserUser.Text & "') WHERE UID=" & Uid, "")
                            UserListFillList(Uid)
                            ' When the new user is not present in the refilled list, the form is
                            ' cleared instead.
                            If UserList.SelectedIndex < 0 Then UserUpdate(-1)
                            UserApp.Tag = "EDIT"
                            STLog.Text = "New User added"
                            BDCChange("New User " & DBs(UserFull.Text), "IUSER", Uid)
                        Else
                            MsgBox("Cannot Create User " & UserUser.Text & "!", MsgBoxStyle.Critical, "Cannot Create!")
                        End If
                    Else
                        DR.Read()
                        MsgBox("User already exists as " & DR.GetString(1) & "!", MsgBoxStyle.Critical, "Cannot Add!")
                        DR.Close()
                    End If
                Else
                    MsgBox("Full Name already exists! Change Full Name", MsgBoxStyle.Critical, "Cannot Add!")
                End If
            Else
                ' The edit path reloads the ID and username of the record at UserList.Tag to
                ' confirm it matches the selected item.
                DR = DBRead("SELECT UID,UserName FROM user WHERE UID=" & GetID(UserList.Items(UserList.Tag)) & ";")
                Dim US As ListClass = UserList.SelectedItem, CurrentChecks As Boolean = False, OUser As String = ""
                If DR Is Nothing Then
                    CurrentChecks = True
                Else
                    DR.Read()
                    ' CurrentChecks is true only when the stored record is the selected one, or
                    ' when no row came back.
                    If Val(DR.GetValue(0)) = US.ID Then CurrentChecks = True
                    If DR.GetValue(1) <> UserUser.Text Then OUser = DR.GetValue(1)
                    DR.Close()
                End If
                If CurrentChecks Then
                    ' A changed username renames the MySQL account first. If the rename fails, no
                    ' table update is made.
                    If OUser <> "" Then CurrentChecks = DBExecute("RENAME USER '" & OUser & "' TO '" & UserUser.Text & "';", "")

                    If CurrentChecks Then
                        DBExecute("UPDATE user SET UserName='" & UserUser.Text &
                                  "',FullName='" & DBs(UserFull.Text) &
                                  "',Phone='" & DBs(UserPhone.Text) &
                                  "',Mobile='" & DBs(UserMobile.Text) &
                                  "',Email='" & DBs(UserEmail.Text) &
                                  "',CID=" & CustID &
                                  ",Access='" & AccLvl &
                                  "',MainContact=" & UserMC.IsChecked &
                                  ",Notes='" & DBs(UserNotes.Text) &
                                  "' WHERE UID=" & US.ID, "")

                        ' PData is re-encrypted because both keys are the username, so a rename
                        ' would otherwise leave a password that no longer decrypts.
                        DBExecute("UPDATE user SET PData=AES_ENCRYPT('" & EnCPass & "','" & UserUser.Text & "') WHERE UID=" & US.ID, "")
                        UserListFillList(US.ID)
                        If UserList.SelectedIndex < 0 Then UserUpdate(-1)

                        ' GRANT USAGE with IDENTIFIED BY resets the account password to the new
                        ' 16-character prefix without changing its privileges.
                        DBExecute("GRANT USAGE ON *.* TO '" & UserUser.Text & "'@'%' IDENTIFIED BY '" & EnCPass.Substring(0, 16) & "';", "")
                        STLog.Text = "User updated"
                        BDCChange("Update User " & DBs(UserFull.Text), "UUSER", US.ID)
                    Else
                        MsgBox("Failed to update User!", MsgBoxStyle.Critical, "Cannot Update!")
                    End If
                Else
                    MsgBox("User already exists!", MsgBoxStyle.Critical, "Cannot Update!")
                End If
            End If
            ' Privileges are flushed on every apply path, including the ones that showed an error.
            DBExecute("FLUSH PRIVILEGES;", "")
            DBTryClose()
            ' The Tags are re-snapshotted so the saved values count as the loaded state.
            UserUser.Tag = UserUser.Text
            UserPass.Tag = UserPass.Password
            System.Windows.Input.Mouse.OverrideCursor = Nothing
        Else
            MsgBox(errmsg, MsgBoxStyle.Critical, "Cannot Apply!")
            ' errfocus holds a control name, which is looked up by name to move focus to the field
            ' at fault.
            Tabs.FindName(errfocus).Focus()
            If errfocus = "UserCust" Then UserCust.IsDropDownOpen = True
            STLog.Text = "User NOT updated!"
        End If
    End Sub 'User Apply
    ''' <summary>
    ''' Reloads the current record only when CheckChanges allows it, then returns to edit mode. The
    ''' status text is set from CheckChangesTxt either way.
    ''' </summary>
    Private Sub UserDis_Click(sender As Object, e As RoutedEventArgs) Handles UserDis.Click
        If CheckChanges(Tabs.SelectedIndex) Then
            UserUpdate(UserList.SelectedIndex)
            UserApp.Tag = "EDIT"
        End If
        STLog.Text = CheckChangesTxt
    End Sub 'User Display
    Private Sub UserEmail_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles UserEmail.MouseDoubleClick
        ' A clipboard failure is ignored; the copy is a convenience only.
        Try
            System.Windows.Clipboard.SetText(UserEmail.Text)
        Catch ex As Exception

        End Try
    End Sub
    Private Sub UserViewTC_Click(sender As Object, e As RoutedEventArgs) Handles UserViewTC.Click
        ' An empty Tag means UserLU_Run found no terms file, so nothing is opened.
        If UserViewTC.Tag <> "" Then RunProgram("wordpad.exe", UserViewTC.Tag, False, False)
    End Sub
#End Region
#Region "Cust Tab Controls"
    ''' <summary>
    ''' Pressing Enter applies the typed filter. The button caption becomes "X" when there is text,
    ''' and CustListFillList reads that caption to decide whether to filter.
    ''' </summary>
    Private Sub CustFilter_KeyUp(sender As Object, e As KeyEventArgs) Handles CustFilter.KeyUp
        If e.Key = Key.Enter Then
            If CheckChanges(Tabs.SelectedIndex) Then
                If CustFilter.Text.Length > 0 Then
                    CustFilterGo.Content = "X"
                Else
                    CustFilterGo.Content = "Go"
                End If
                CustListFillList(0)
                CustUpdate(-1)
            End If
        End If
    End Sub
    Private Sub CustFilterGo_Click(sender As Object, e As RoutedEventArgs) Handles CustFilterGo.Click
        If CheckChanges(Tabs.SelectedIndex) Then
            ' The caption is the filter state. "Go" turns the filter on and "X" turns it off.
            If CustFilterGo.Content = "Go" Then
                CustFilterGo.Content = "X"
            Else
                CustFilterGo.Content = "Go"
            End If
            CustListFillList(0)
            CustUpdate(-1)
        End If
    End Sub
    Private Sub CustListFillList(SelID As Long)
        ' The filter matches the text anywhere in Name or URL. For "abc" the clause is WHERE (Name
        ' LIKE '%abc%' OR URL LIKE '%abc%').
        If CustFilterGo.Content = "X" Then
            Dim SQLq As String = " LIKE '%" & DBs(CustFilter.Text) & "%'"
            FillList("CustList", "WHERE (Name" & SQLq & " OR URL" & SQLq & ")", SelID)
        Else
            FillList("CustList", "", SelID)
        End If
    End Sub
    Private Sub CustList_KeyUp(sender As Object, e As KeyEventArgs) Handles CustList.KeyUp
        CustChange()
    End Sub
    Private Sub CustList_MouseUp(sender As Object, e As MouseButtonEventArgs) Handles CustList.MouseUp
        CustChange()
    End Sub
    Private Sub CustChange()
        ' CustList.Tag holds the last accepted index. When CheckChanges refuses, the list is put
        ' back to that index.
        If CustList.SelectedIndex <> CustList.Tag Then
            If CheckChanges(Tabs.SelectedIndex) Then
                CustUpdate(CustList.SelectedIndex)
                CustList.Tag = CustList.SelectedIndex
                CustApp.Tag = "EDIT"
            Else
                CustList.SelectedIndex = Val(CustList.Tag)
            End If
        End If
    End Sub
    Private Sub CustAdd_Click(sender As Object, e As RoutedEventArgs) Handles CustAdd.Click
        If CheckChanges(Tabs.SelectedIndex) Then
            ' The selection is cleared before CustUpdate(-2) runs, and the mode is set to ADD so
            ' CustApp creates a record.
            CustList.SelectedIndex = -1
            CustUpdate(-2)
            CustApp.Tag = "ADD"
            STLog.Text = "Adding new Company"
        End If
    End Sub

#End Region

End Class
