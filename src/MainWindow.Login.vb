Imports System.IO
Imports System.ComponentModel
Imports System.Threading
Imports MySql.Data.MySqlClient
Imports System.Windows.Threading

Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Checks the form and stores the host and credentials, then hands the login to _loadWorker
    ''' with the argument LOGIN. The window stays disabled and the wait cursor stays on until
    ''' Login_End turns them back.
    ''' </summary>
    Private Sub LoginButt_Click(sender As Object, e As RoutedEventArgs) Handles LoginButt.Click

        ' CheckLR is cleared on every login attempt, so Login_End deletes the marked local
        ' repository files at most once per login.
        My.Settings.CheckLR = False
        My.Settings.Save()

        ' Foc holds the name of the field to focus after a validation error, and Tabs.FindName
        ' looks it up by that name.
        Dim Foc As String = ""
        ErrMsg = ""

        If Password.Password = "" Then
            Foc = "Password"
            ErrMsg = "Password Is required!"
        End If

        ' Both checks run, and the user name check comes last. When both fields are empty, its
        ' message and focus win over the password ones.
        If UserName.Text = "" Then
            Foc = "UserName"
            ErrMsg = "User Name Is required!"
        End If

        If (ErrMsg = "") Then

            ' The typed host is remembered only when the address field is shown, so Login_Run
            ' tries it first next time.
            If IPAddT.Visibility = Visibility.Visible Then
                My.Settings.LastHost = IPAddT.Text
                My.Settings.Save()
            End If

            STLogin.Text = "Logging on"
            UName = UserName.Text
            ' UPass holds the result of TxtEC, which takes the password together with the user
            ' name, and not the raw password.
            UPass = TxtEC(Password.Password, UName)
            _loadWorker.RunWorkerAsync("LOGIN")
            ' The stop button is disabled while the login runs, and Login_End enables it again on
            ' every path.
            STStop.IsEnabled = False
            STComboAdd("LOGIN", "Connecting, please wait ...")
            Mouse.OverrideCursor = Cursors.Wait
            Me.IsEnabled = False
        Else
            MsgBox(ErrMsg, vbCritical, "Login Failed!")
            If Foc <> "" Then Tabs.FindName(Foc).Focus()
        End If

    End Sub

    ''' <summary>
    ''' Reports failure only by setting ErrMsg, which Login_End reads to choose between setup and
    ''' the error box. UI updates go through Dispatcher.BeginInvoke.
    ''' </summary>
    Private Sub Login_Run()

        Dim DBC As Boolean = False
        Dim rdr As MySqlDataReader

        ' With no stored host, only the main database is tried.
        If My.Settings.LastHost = "" Then
            'Connect to Main Database if don't have a preference
            DBC = DBConnect(MainDB)
        Else
            Dim TDBH As String = My.Settings.LastHost
            ' Any port suffix is removed before connecting, so a stored "host:3306" connects to
            ' "host".
            If InStr(TDBH, ":") > 0 Then TDBH = Mid$(TDBH, 1, InStr(TDBH, ":") - 1)

            'Try Connecting to last used database
            DBC = DBConnect(TDBH)

            'If failed try connecting to the default servers
            If Not (DBC) And (DbHost <> MainDB) Then
                ' After falling back, LastHost is overwritten so the next login goes straight to
                ' the main database.
                DBC = DBConnect(MainDB)
                My.Settings.LastHost = MainDB
                My.Settings.Save()
            End If
        End If

        If Not (DBC) Then
            ErrMsg = "Could not connect! Please try again!"
        Else
            ' The progress entry belongs to the UI, so the update is queued on the Dispatcher and
            ' not run here.
            Dispatcher.BeginInvoke(DispatcherPriority.Normal, Sub() STComboUpdate("LOGIN", 20, 100, "Checking user, please wait ..."))
            'DB Connected, find user
            rdr = DBRead("SELECT * FROM user WHERE UserName='" & DBs(UName) & "'")

            ' A missing reader is treated as an unknown user, and the routine leaves with ErrMsg
            ' set.
            If rdr Is Nothing Then
                ErrMsg = "Username or password not recognized, please try again!"
                Exit Sub
            End If

            'User Found, Log On
            rdr.Read()
            ' Columns are read by position: 0 is the user ID, 2 the full name, 6 the customer ID
            ' and 7 the access string.
            ULID = rdr.GetInt32(0)
            UFullName = rdr.GetString(2)
            UCID = rdr.GetInt32(6)
            AccessLevel = rdr.GetValue(7)
            ' An eight-character access string gets a trailing "0" to make nine. Index 7 is then
            ' parsed as a digit, and Integer.Parse throws if it is not one.
            If AccessLevel.Length = 8 Then AccessLevel &= "0"
            Dim MLT As Integer = Integer.Parse(AccessLevel(7))
            rdr.Close()

            ' "0" is the default, so a user with no stored entry gets every matching preview file.
            Dim UsrLastWrite As String = "0"
            CustLID = DBReturn("SELECT LID FROM customer WHERE CID=" & UCID & ";")

            'Get Cached Preview Timestamp
            CPStrColl = My.Settings.PreviewLast
            ' Each entry is the user name followed by a 14-digit timestamp. The part after the
            ' name is used as the lower bound for FLLastWrite.
            If CPStrColl IsNot Nothing Then
                For Each CurStr As String In CPStrColl
                    If IsUserPreviewEntry(CurStr) Then
                        UsrLastWrite = CurStr.Substring(UName.Length)
                        Exit For
                    End If
                Next
            End If

            'Get Preview Updates
            Dispatcher.BeginInvoke(DispatcherPriority.Normal, Sub() STComboUpdate("LOGIN", 30, 100, "Checking previews, please wait ..."))

            ' The path filter drops the first character of PreviewPath, and an OR group is opened
            ' that the query line closes with ")".
            Dim WhereStr As String = " WHERE FLLastWrite>" & UsrLastWrite & " AND FLPath Like '" & PreviewPath.Substring(1) & "%' AND ("
            WhereStr &= "FLPath LIKE '%" & RemoveFile(DBReturnStr("SELECT Name FROM customer WHERE CID=" & UCID & ";")) & "%'"
            ' For licence 3, customers other than customer 1 also receive customer 1's previews.
            If CustLID = 3 And UCID <> 1 Then WhereStr &= " OR FLPath LIKE '%" & RemoveFile(DBReturnStr("SELECT Name FROM customer WHERE CID=1;")) & "%'"

            Dim FLpath As MySqlDataReader = DBRead("SELECT FLPath FROM files" & WhereStr & ");")
            ' The list is emptied even when the query fails, so CPBW never copies files from an
            ' earlier login.
            CPList.Clear()
            If FLpath IsNot Nothing Then

                ' The time is taken before any copying, in the same 14-digit form that CPBW_End
                ' stores and the next login compares with FLLastWrite.
                CPLastWrite = Long.Parse(Now.ToString("yyyyMMddHHmmss"))

                While FLpath.Read()
                    CPList.Add(FLpath.GetString(0))
                End While

                FLpath.Close()
            End If

            DBTryClose()
        End If

    End Sub

    ''' <summary>
    ''' Runs the setup stages one by one, and the LOGIN status entry moves from 40 to 100. A failure
    ''' or a refused T&amp;C ends with the window enabled and the user logged out.
    ''' </summary>
    Private Sub Login_End()

        Me.IsEnabled = True

        If ErrMsg = "" Then

            'Set Up Main
            Dim Result As Integer = MainEnable(AccessLevel)

            ' MainEnable returns -1 when the access string grants nothing, and then no further
            ' setup runs.
            If Result = -1 Then 'No permissions at all!
                STComboRemove("LOGIN")
                MsgBox("Your User exists, but you have no access to this program!", vbExclamation, "Login Failed!")
                UserName.Focus()
                UserName.SelectAll()
                STLogin.Text = "Please login ... "

            Else
                ' On success Result is later passed to UpdateControl, in the same form as the tab
                ' buttons below.
                STComboUpdate("LOGIN", 40, 100)

                ' Acceptance is checked only on the main database. The value must start with the
                ' customer ID and a pipe, so customer 12 matches "12|…" but not "123|…".
                If DbHost = MainDB Then
                    If DBReturnStr("SELECT Updated FROM system WHERE `Type`='TCCID' AND `Value` LIKE '" & UCID & "|%'") = "" Then
                        ' ShowTC opens a modal dialog, and its outcome comes back through the
                        ' Application properties TCAccept, TCName and TCTitle.
                        ShowTC()
                        Mouse.OverrideCursor = Cursors.Wait
                        DoEvents()
                        If Application.Current.Properties("TCAccept") = "OK" Then
                            'Accept new terms, save the acceptance to the database
                            DBExecute("INSERT INTO system SET `Type`='TCCID',`Value`='" & UCID & "|" & DBs(UName) & "|" & DBs(DBReturnStr("SELECT Name FROM customer WHERE CID=" & UCID & ";")) & "|" & DBs(Application.Current.Properties("TCName")) & "|" & DBs(Application.Current.Properties("TCTitle")) & "',`Version`='" & BDVersion & "',Updated=NOW();")
                        Else
                            'T&C Failed or Cancelled, Login cancelled!
                            If NetworkConn Then NetworkDisconnect("\\" & DbHost & "\" & LocalResourcePrefix)
                            ' Refusing the T&C returns the UI to its logged-out state. The cursor
                            ' and stop button are reset here because Exit Sub skips the common
                            ' cleanup at the end.
                            STLog.Text = ""
                            STLogin.Text = "Please login ... "
                            STPos.Text = ""
                            STDB.Text = "Disconnected"
                            DbConnectionString = ""
                            MainTab.SelectedIndex = 0
                            UserName.Focus()
                            UserName.SelectAll()
                            Password.Password = ""
                            SelCust.Items.Clear()
                            Mouse.OverrideCursor = Nothing
                            STStop.IsEnabled = True
                            STComboRemove("LOGIN")
                            Exit Sub
                        End If
                    End If
                End If

                STComboUpdate("LOGIN", 50, 100, "Setting up Designer, please wait ...")

                ' The licence value is shared application-wide. The value 3 also widens the
                ' preview query in Login_Run.
                Application.Current.Properties("UserLic") = CustLID

                If CustLID = 3 Then
                    TempListShowAll.Visibility = Visibility.Visible
                Else
                    TempListShowAll.Visibility = Visibility.Collapsed
                End If

                SelectUpdate("Both")
                STComboUpdate("LOGIN", 60, 100)

                'Set General Play Designer as UploadType
                If SelPlay.Items.Count = 2 Then
                    ' With exactly two entries, the second one is used whatever the selection is.
                    ' Otherwise the selected entry is used, and nothing changes when none is
                    ' selected. Val turns non-numeric text into 0.
                    ChangeDesigner(Val(SelPlay.Items(1).Type))
                ElseIf SelPlay.SelectedItem IsNot Nothing Then
                    ChangeDesigner(Val(SelPlay.SelectedItem.Type))
                End If

                UpdateControl(Result)
                STComboUpdate("LOGIN", 70, 100)

                STLogin.Text = UName

                'Log it
                LogIt("Login by " & UName & " from BraleTra " & BDVersion)

                If SelPlay.SelectedItem IsNot Nothing Then
                    ' The status text shows the player name without its descriptive suffix.
                    DoST("DB", "Connected to " & SelPlay.SelectedItem.Name.Replace(" that Uploads to your Player", ""))
                End If

                'Set Up Render
                ProdEnable(GetID(SelCust.SelectedItem))
                STComboUpdate("LOGIN", 80, 100)

                'Run any Version Updates
                If DbHost = MainDB Then
                    ' FirstRun stores the last version that ran, so the first-run log line is
                    ' written once per version.
                    If My.Settings.FirstRun <> BDVersion Then
                        LogIt("First Run " & BDVersion)
                        My.Settings.FirstRun = BDVersion
                        My.Settings.UpgradeBD = False
                        My.Settings.Save()
                    End If
                    If UG.IsBusy = False Then UG.RunWorkerAsync()
                End If
                STComboUpdate("LOGIN", 90, 100)

                'Check for Local Repository Contents File
                Dim CText As FileInfo
                ' The local repository is the share named LocalResourcePrefix on the database
                ' host. Its contents file decides whether LCFile and LREncrypt are set.
                Dim t As String = "\\" & DbHost & "\" & LocalResourcePrefix
                CText = New FileInfo(t & "\Contents.txt")
                If CText.Exists Then
                    ' This pairs with the reset in LoginButt_Click, so marked files are deleted
                    ' only on the first login that finds the contents file.
                    If My.Settings.CheckLR = False Then
                        'First time on local LR since last login, delete any marked for deletion files
                        DeleteLRFiles(False)
                        My.Settings.CheckLR = True
                        My.Settings.Save()
                    End If

                    ' These are set only when the contents file exists. Otherwise they keep
                    ' whatever values they had.
                    LCFile = "\Contents.txt"
                    LREncrypt = True
                End If
                STComboUpdate("LOGIN", 100, 100)

                'Cache New Preview Files
                If CPList.Count > 0 And Not CPBW.IsBusy Then
                    ' Caching starts only when Login_Run found new previews and no earlier caching
                    ' run is still busy.
                    STComboAdd("CP", "Caching Preview Files")
                    CPBW.RunWorkerAsync()
                End If

                STComboRemove("LOGIN")
            End If

        Else
            STComboRemove("LOGIN")
            MsgBox(ErrMsg, vbExclamation, "Login Failed!")
            STLogin.Text = "Please login ... "
        End If

        ' This cleanup runs for success, no access and failure alike, but not for a refused T&C.
        Mouse.OverrideCursor = Nothing
        STStop.IsEnabled = True

    End Sub

    ''' <summary>
    ''' Fills the T&amp;C text with customer data, then shows it modally. Placeholders are matched
    ''' as they appear in the RTF text, with a backslash before each percent sign.
    ''' </summary>
    Private Sub ShowTC()

        Dim tc As New ShowTC

        tc.RTB.Visibility = Visibility.Visible
        Dim ts As String = DBReturnStr("SELECT `Value` FROM system WHERE `Type`='TCText'")

        ts = ts.Replace("\%\%CUSTOMERNAME\%\%", DBReturnStr("SELECT Name FROM customer WHERE CID=" & UCID))

        'Get main site info
        Dim Got As Boolean = False
        Dim CustMobile As String = ""
        Dim CList As New List(Of ListClass)
        ' HQ DESC puts the head-office row first, so the address placeholders come from that row
        ' only. Every row, including the first, becomes a site entry.
        Dim rdr As MySqlDataReader = DBRead("SELECT * FROM customerlist WHERE CID=" & UCID & " ORDER BY HQ DESC")

        If rdr IsNot Nothing Then
            While rdr.Read
                If Not (Got) Then
                    ' A null address column blanks its placeholder, so no placeholder text is left
                    ' in the document.
                    If rdr.IsDBNull(2) Then
                        ts = ts.Replace("\%\%CUSTOMERADDRESS1\%\%", "")
                    Else
                        ts = ts.Replace("\%\%CUSTOMERADDRESS1\%\%", rdr.GetString(2))
                    End If
                    If rdr.IsDBNull(3) Then
                        ts = ts.Replace("\%\%CUSTOMERADDRESS2\%\%", "")
                    Else
                        ts = ts.Replace("\%\%CUSTOMERADDRESS2\%\%", rdr.GetString(3))
                    End If
                    If rdr.IsDBNull(4) Then
                        ts = ts.Replace("\%\%CUSTOMERADDRESS3\%\%", "")
                    Else
                        ts = ts.Replace("\%\%CUSTOMERADDRESS3\%\%", rdr.GetString(4))
                    End If
                    If rdr.IsDBNull(5) Then
                        ts = ts.Replace("\%\%CUSTOMERADDRESS4\%\%", "")
                    Else
                        ts = ts.Replace("\%\%CUSTOMERADDRESS4\%\%", rdr.GetString(5))
                    End If
                    If rdr.IsDBNull(6) Then
                        ts = ts.Replace("\%\%CUSTOMERPOSTCODE\%\%", "")
                    Else
                        ts = ts.Replace("\%\%CUSTOMERPOSTCODE\%\%", rdr.GetString(6))
                    End If
                    ' The site's phone is only a fallback. The main contact's mobile or phone
                    ' replaces it below.
                    If Not rdr.IsDBNull(7) Then CustMobile = rdr.GetString(7)
                    Got = True
                End If

                Dim NListItem As New ListClass
                ' Name comes from column 1, Tag from the first address line, Data from the
                ' postcode and Type from column 8.
                NListItem.ID = rdr.GetInt32(0)
                If Not rdr.IsDBNull(1) Then NListItem.Name = rdr.GetString(1)
                If Not rdr.IsDBNull(2) Then NListItem.Tag = rdr.GetString(2)
                If Not rdr.IsDBNull(6) Then NListItem.Data = rdr.GetString(6)
                If Not rdr.IsDBNull(8) Then NListItem.Type = rdr.GetString(8)
                ' Value marks whether column 8 holds a date. A value of 0 produces the "date TBC"
                ' wording below.
                Try
                    Dim s = Date.Parse(NListItem.Type)
                    NListItem.Value = 1
                Catch ex As Exception
                    NListItem.Value = 0
                End Try
                CList.Add(NListItem)
            End While
            rdr.Close()
        End If

        'Get Main Contact
        rdr = DBRead("SELECT `user`.`FullName`,`user`.`Phone`,`user`.`Mobile`,`user`.`Email` FROM `user` WHERE CID=" & UCID & " ORDER BY `user`.`MainContact` DESC")

        If rdr IsNot Nothing Then
            rdr.Read()
            If Not rdr.IsDBNull(0) Then
                ts = ts.Replace("\%\%CUSTOMERCONTACT\%\%", rdr.GetString(0))
            Else
                ts = ts.Replace("\%\%CUSTOMERCONTACT\%\%", "No contact name found!")
            End If
            ' The mobile is preferred, then the phone. If both are null, the value from
            ' customerlist stays.
            If Not rdr.IsDBNull(2) Then
                CustMobile = rdr.GetString(2)
            ElseIf Not rdr.IsDBNull(1) Then
                CustMobile = rdr.GetString(1)
            End If
            ts = ts.Replace("\%\%CUSTOMERTELEPHONE\%\%", CustMobile)
            If Not rdr.IsDBNull(3) Then
                ts = ts.Replace("\%\%CUSTOMEREMAIL\%\%", rdr.GetString(3))
            Else
                ts = ts.Replace("\%\%CUSTOMEREMAIL\%\%", "No email found!")
            End If
            rdr.Close()
        End If

        'Replace Sites
        Dim TmpLine = GetRTFLineFromString(ts, "\%\%CUSTOMERSITES\%\%")
        ' TmpLine is the whole RTF group holding the placeholder. Each site adds one filled copy,
        ' and the copies replace that group, so two sites give two lines and no sites remove the
        ' line.
        Dim NewLine As String = ""
        For Each CL As ListClass In CList
            If CL.Value = 0 Then
                NewLine &= TmpLine.Replace("\%\%CUSTOMERSITES\%\%", CL.Name & "," & CL.Tag & "," & CL.Data & " New installation install date TBC" & vbCrLf)
            Else
                ' A date in the future is worded as a new installation, and a past date as an
                ' existing one.
                If Date.Parse(CL.Type) > Now Then
                    NewLine &= TmpLine.Replace("\%\%CUSTOMERSITES\%\%", CL.Name & "," & CL.Tag & "," & CL.Data & " New installation install date " & CL.Type & vbCrLf)
                Else
                    NewLine &= TmpLine.Replace("\%\%CUSTOMERSITES\%\%", CL.Name & "," & CL.Tag & "," & CL.Data & " Existing installation install date " & CL.Type & vbCrLf)
                End If
            End If
        Next
        ts = ts.Replace(TmpLine, NewLine)

        'Replace Subs
        TmpLine = GetRTFLineFromString(ts, "\%\%CUSTOMERSUBS\%\%")
        NewLine = ""
        For Each CL As ListClass In CList
            If CL.Value = 0 Then
                NewLine &= TmpLine.Replace("\%\%CUSTOMERSUBS\%\%", CL.Name & "," & CL.Tag & "," & CL.Data & " one month after completion of fitting" & vbCrLf)
            Else
                ' Both undated sites and sites dated in the future get the "one month after
                ' completion" wording. Only past dates are printed.
                If Date.Parse(CL.Type) > Now Then
                    NewLine &= TmpLine.Replace("\%\%CUSTOMERSUBS\%\%", CL.Name & "," & CL.Tag & "," & CL.Data & " one month after completion of fitting" & vbCrLf)
                Else
                    NewLine &= TmpLine.Replace("\%\%CUSTOMERSUBS\%\%", CL.Name & "," & CL.Tag & "," & CL.Data & " " & CL.Type & vbCrLf)
                End If
            End If
        Next
        ts = ts.Replace(TmpLine, NewLine)

        'Replace Software
        TmpLine = GetRTFLineFromString(ts, "\%\%CUSTOMERSOFTWARE\%\%")
        NewLine = ""
        For Each CL As ListClass In CList
            ' A screen count of 1 selects the singular "screen". The same player queries are
            ' issued again for the text.
            If DBReturn("SELECT ScreenNo FROM player WHERE SID=" & CL.ID) = 1 Then
                NewLine &= TmpLine.Replace("\%\%CUSTOMERSOFTWARE\%\%", CL.Name & "," & CL.Tag & "," & CL.Data & " - " & DBReturn("SELECT ScreenNo FROM player WHERE SID=" & CL.ID) & " screen LorbeFen " & DBReturnStr("SELECT Hardware FROM player WHERE SID=" & CL.ID) & " - max. 3 off BraleTra" & vbCrLf)
            Else
                NewLine &= TmpLine.Replace("\%\%CUSTOMERSOFTWARE\%\%", CL.Name & "," & CL.Tag & "," & CL.Data & " - " & DBReturn("SELECT ScreenNo FROM player WHERE SID=" & CL.ID) & " screens LorbeFen " & DBReturnStr("SELECT Hardware FROM player WHERE SID=" & CL.ID) & " - max. 3 off BraleTra" & vbCrLf)
            End If
        Next
        ts = ts.Replace(TmpLine, NewLine)

        'Replace Support
        TmpLine = GetRTFLineFromString(ts, "\%\%CUSTOMERSUPPORT\%\%")
        NewLine = ""
        ' The support level is looked up once for the customer and repeated on every site line.
        Dim SupLev As String = DBReturnStr("SELECT `custlic`.`Item` FROM `customer` LEFT JOIN `custlic` ON `customer`.`LID` = `custlic`.`LID` WHERE CID=" & UCID)
        For Each CL As ListClass In CList
            NewLine &= TmpLine.Replace("\%\%CUSTOMERSUPPORT\%\%", CL.Name & "," & CL.Tag & "," & CL.Data & " - " & SupLev & vbCrLf)
        Next
        ts = ts.Replace(TmpLine, NewLine)


        tc.TBName.Text = UFullName
        tc.RTB.Document = TempDocumentLoad(ts)
        tc.TBName.Focus()
        ' The file name joins the user name and the date as yyyyMMdd under the Z000000 folder of
        ' the main host's share.
        Application.Current.Properties("TCFileName") = "\\" & MainDB & "\" & LocalResourcePrefix & "\Z000000\T&C-" & UName & "-" & Format(Now, "yyyyMMdd") & ".rtf"
        DBTryClose()
        Mouse.OverrideCursor = Nothing
        ' ShowDialog blocks until the dialog closes, so Login_End can read TCAccept right after
        ' this returns.
        tc.ShowDialog()
    End Sub

    ''' <summary>
    ''' Scans forward from Find to the first "\par" and counts each "}" passed on the way. It then
    ''' walks back past one more "{" than that count. For "{\pard {\b X}\par}" with Find at X, one
    ''' "}" gives a count of 2, so the result runs from "{\pard" to the closing "}" after "\par".
    ''' </summary>
    Private Function GetRTFLineFromString(ByVal Txt As String, ByVal Find As String) As String
        ' Breaks it into paras
        Dim RTFLine As String
        Dim StartLine As Long, EndLine As Long, CurLoc As Long, PLevel As Integer = 0
        Dim SMore As Boolean = True, Endloc As Long = 0

        StartLine = Txt.IndexOf(Find)
        CurLoc = StartLine

        While (SMore)
            CurLoc += 1
            If Txt.Substring(CurLoc, 1) = "}" Then
                PLevel += 1
            End If
            If Txt.Substring(CurLoc, 4) = "\par" Then
                Endloc = CurLoc + 4
                SMore = False
            End If
        End While


        PLevel += 1
        While (PLevel > 0)
            StartLine -= 1
            If Txt.Substring(StartLine, 1) = "{" Then
                PLevel -= 1
            End If
        End While

        ' The length adds 1, so the character just after "\par" is included as well.
        RTFLine = Txt.Substring(StartLine, Endloc - StartLine + 1)

        Return RTFLine
    End Function

    ''' <summary>
    ''' Copies each path in CPList from the share into ContentPath. Copying happens when the local
    ''' file is missing or older, and files missing on the share are skipped. Progress goes to the
    ''' CP status entry, and a cancel is honoured only after the current file.
    ''' </summary>
    Private Sub CPBW_Run(ByVal sender As Object, ByVal e As DoWorkEventArgs)

        Dim Count As Long = 0

        For Each FPath As String In CPList

            Try
                Dim RFile As New FileInfo("\\" & DbHost & "\" & LocalResourcePrefix & "\" & FPath)
                Dim CopyFile As Boolean = False
                ' The local path is the share path with PreviewPath removed. If PreviewPath were
                ' "\P", then "P\C\a.jpg" would map to ContentPath plus "\C\a.jpg". This fits the
                ' query dropping the first character of PreviewPath.
                Dim CPFile As New FileInfo(ContentPath.FullName & Replace("\" & FPath, PreviewPath, ""))

                'Check if it Exists or Copy
                If RFile.Exists Then
                    If CPFile.Exists Then
                        If RFile.LastWriteTime > CPFile.LastWriteTime Then CopyFile = True 'I know it should NEVER be FromLR but just in case
                    Else
                        CopyFile = True
                    End If
                    If CopyFile Then
                        'Copy File to Local
                        Dim CPDir As DirectoryInfo = CPFile.Directory
                        If Not CPDir.Exists Then CPDir.Create()
                        RFile.CopyTo(CPFile.FullName, True)
                    End If
                End If
            Catch ex As Exception
                ' A file locked by another process is skipped without logging. Every other error
                ' is logged, and the loop moves on to the next path.
                If ex.ToString.Contains("because it is being used by another process") Then
                    'Do Nothing
                Else
                    LogIt("Caching Preview Files Failed with " & ex.Message)
                End If
            End Try

            Count += 1
            Dispatcher.BeginInvoke(DispatcherPriority.Normal, Sub() STComboUpdate("CP", Count, CPList.Count))
            ' The short pause after each file spaces out the status updates and the cancellation
            ' checks.
            Thread.Sleep(50)
            If CPBW.CancellationPending Then
                e.Cancel = True
                Exit Sub
            End If

        Next

    End Sub

    ''' <summary>
    ''' PreviewLast holds one entry per user: the user name followed by the yyyyMMddHHmmss time of
    ''' the last preview copy.
    ''' </summary>
    Private Function IsUserPreviewEntry(Entry As String) As Boolean
        ' With user "abc" the entry must be 17 characters long. The length test stops "ab" from
        ' matching an entry that belongs to "abc".
        Return Entry.Length = UName.Length + "yyyyMMddHHmmss".Length AndAlso Entry.StartsWith(UName, StringComparison.Ordinal)
    End Function

    ''' <summary>
    ''' Saves the timestamp from Login_Run as this user's single PreviewLast entry. A cancelled run
    ''' saves nothing, so the next login asks again from the old time.
    ''' </summary>
    Private Sub CPBW_End(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs)

        STComboRemove("CP")
        If e.Cancelled Then Exit Sub

        If CPStrColl IsNot Nothing Then
            Dim CurStr As String = ""
            For Each StrItem As String In CPStrColl
                If IsUserPreviewEntry(StrItem) Then
                    CurStr = StrItem
                    Exit For
                End If
            Next
            ' The old entry for this user is removed first, so each user keeps exactly one entry.
            If CurStr <> "" Then CPStrColl.Remove(CurStr)
        Else
            CPStrColl = New Specialized.StringCollection
        End If
        CPStrColl.Add(UserName.Text & CPLastWrite)
        My.Settings.PreviewLast = CPStrColl
        My.Settings.Save()

    End Sub

    ''' <summary>
    ''' The four navigation buttons are hidden as well as disabled. Hidden keeps their layout space,
    ''' while other buttons are only disabled.
    ''' </summary>
    Private Sub SetButton(ByVal ContName As String, ByVal State As Boolean)

        Dim TObj As Object = MainW.FindName(ContName)
        If TObj IsNot Nothing Then
            If TypeOf TObj Is Button Then
                Dim curButt As Button = TryCast(TObj, Button)
                If Not (curButt Is Nothing) Then
                    Select Case ContName
                        Case "CustC", "UserC", "PlayC", "SystC"
                            If State Then
                                curButt.Visibility = Visibility.Visible
                            Else
                                curButt.Visibility = Visibility.Hidden
                            End If
                            curButt.IsEnabled = State
                        Case Else
                            curButt.IsEnabled = State
                    End Select
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Like the other tab buttons, this switches only when CheckChanges allows leaving the current
    ''' tab. The number passed to UpdateControl picks the target.
    ''' </summary>
    Private Sub UserC_Click(sender As Object, e As RoutedEventArgs) Handles UserC.Click

        If CheckChanges(Tabs.SelectedIndex) Then UpdateControl(0)

    End Sub

    Private Sub CustC_Click(sender As Object, e As RoutedEventArgs) Handles CustC.Click

        If CheckChanges(Tabs.SelectedIndex) Then UpdateControl(1)

    End Sub
    Private Sub DigiC_Click(sender As Object, e As RoutedEventArgs) Handles DigiC.Click

        ' DigiC passes its Tag as the third argument.
        If CheckChanges(Tabs.SelectedIndex) Then UpdateControl(2, "", DigiC.Tag)

    End Sub

    Private Sub ScheC_Click(sender As Object, e As RoutedEventArgs) Handles ScheC.Click

        Dim CurPID As Long = 0
        ' CurPID stays 0 when no player is selected.
        If SelPlay.SelectedItem IsNot Nothing Then CurPID = SelPlay.SelectedItem.ID

        If CheckChanges(Tabs.SelectedIndex) Then
            If LocalPID = 0 Then
                ' Customer 1 gets no filter, and every other customer is limited to its own CID.
                If UCID = 1 Then
                    UpdateControl(3, "", CurPID)
                Else
                    UpdateControl(3, "WHERE CID=" & UCID, CurPID)
                End If
            Else
                If UCID = 1 Then
                    UpdateControl(3, "", CurPID)
                Else
                    UpdateControl(3, "WHERE CID=" & UCID, CurPID)
                End If
            End If
        Else
            ' Unlike the other buttons, this one still calls UpdateControl(3) without a filter
            ' when CheckChanges refuses.
            UpdateControl(3)
        End If

    End Sub

    Private Sub TempC_Click(sender As Object, e As RoutedEventArgs) Handles TempC.Click

        ' The canvas is hidden and DoEvents lets that render before the check and switch run.
        TempCanvas.Visibility = Visibility.Hidden
        DoEvents()

        If CheckChanges(Tabs.SelectedIndex) Then UpdateControl(4)

    End Sub

    Private Sub ProdC_Click(sender As Object, e As RoutedEventArgs) Handles ProdC.Click

        If CheckChanges(Tabs.SelectedIndex) Then UpdateControl(7)

    End Sub

    Private Sub PlayC_Click(sender As Object, e As RoutedEventArgs) Handles PlayC.Click

        If CheckChanges(Tabs.SelectedIndex) Then
            UpdateControl(6)
        End If

    End Sub

End Class
