Imports MySql.Data.MySqlClient
Imports DotRas
Imports System.Collections.ObjectModel

''' <summary>
''' Holds the application's shared settings, the player type table and the database and VPN helpers
''' the rest of the program calls. Init fills PTList, which PTGet, PTSet and PTItems then search to
''' translate between player type codes and display names. Every database helper first asks
''' VPNActive, and DBSetConn must run before them because it builds DbConnectionString from DbHost,
''' UName and UPass and gives it to the shared MySqlConn. DBExecuteDo, DBReturnDo and DBReturnStrDo
''' open a fresh connection per call, while DBReadDo keeps using MySqlConn so its reader stays open
''' after it returns. Statements and failures are written through LogItDo, which inserts into the
''' log table with its own credentials.
''' </summary>
Module Globals
    ''' <summary>
    ''' Read from application settings once, when the module is first used; DbHost starts with this
    ''' value until DBSetConn replaces it.
    ''' </summary>
    Public ReadOnly MainDB As String = My.Settings.MainDB
    Public ReadOnly MainDBPart As String = "172.16.0."
    Public ReadOnly MainDBUser As String = "172.16.10."
    Public ReadOnly LocalResourcePrefix As String = "LR$"
    Public ReadOnly HostResourcePrefix As String = "HR$"
    Public ReadOnly MasterPhotoLibraryName As String = "Master Photo Library"
    Public DbConnectionString As String
    Public DbErrorMessage As String
    ''' <summary>
    ''' Only DBReadDo reads through this connection, so a reader it returns must be closed before
    ''' the next DBReadDo call, since a MySQL connection carries one open reader at a time.
    ''' </summary>
    Public MySqlConn As New MySqlConnection
    Public DbHost As String = MainDB
    Public DBLID As Long = 0
    ''' <summary>
    ''' Set by DBExecuteDo to the rows affected; a failed statement leaves the previous count in
    ''' place.
    ''' </summary>
    Public DBCount As Long = 0
    ''' <summary>
    ''' Cleared and set by VPNActive, so it only describes the most recent check.
    ''' </summary>
    Public ErrMsg As String = ""
    ''' <summary>
    ''' Empty until Init runs; until then PTGet returns -1 and PTSet returns an empty string for
    ''' every input.
    ''' </summary>
    Public ReadOnly PTList As New List(Of ListClass)
    Public ReadOnly MaxScrn As Integer = 14
    Public ReadOnly ForceDisconnect As Integer = 1
    Public ReadOnly RESOURCETYPE_DISK As Long = 1
    Public ReadOnly DefaultWidth As Double = 1280
    Public ReadOnly DefaultHeight As Double = 720
    ''' <summary>
    ''' When False, VPNActive returns True without querying active connections, so every database
    ''' helper runs without a VPN.
    ''' </summary>
    Public VpnRequired As Boolean = True
    ''' <summary>
    ''' Phonebook file beside the executable, used by VPNChange and VPNOpen.
    ''' </summary>
    Public PBPath As String = My.Application.Info.DirectoryPath & "\LorbeFen.pbk"
    ''' <summary>
    ''' Used as the database login in DBSetConn and as the Who column in LogItDo.
    ''' </summary>
    Public UName As String = ""
    Public UPass As String = ""
    Public ReadOnly Player As Integer = 0
    Public ReadOnly Recorder As Integer = 1
    Public ReadOnly Demo As Integer = 2
    Public ReadOnly USB As Integer = 3
    Public ReadOnly Device As Integer = 5
    Public ReadOnly DemoRend As Integer = -2
    Public ReadOnly USBRend As Integer = -3
    Public ReadOnly Proof As Integer = -4
    Public ReadOnly DeviceRend As Integer = -5
    Public ReadOnly RenderM As Integer = -6
    Public ReadOnly RenderW As Integer = -7
    Public ReadOnly CodeKey As String = "YOUR_CODE_KEY"
    Public ReadOnly BDDeviceHTTP As String = "http://signage.example/devices/"
    Public ReadOnly BDDeviceHTTPDev As String = "https://api.signage.example/logs/"
    Public ReadOnly ImageFilters As String = ".BMP.GIF.GIFF.JPG.JPEG.PNG.TIFF"
    Public ReadOnly VideoFilters As String = ".AVI.MOV.MPG.MPEG.MP4.WMV"
    ''' <summary>
    ''' The literal {RTID} token has to be replaced before running this query; dates come back
    ''' formatted as day/month/year.
    ''' </summary>
    Public ReadOnly SystLogSQL As String = "SELECT RLType AS `Type`,RLLog as Log,DATE_FORMAT(RLUpdate,'%d/%m/%Y %H:%i:%S') AS `Last Updated` FROM renderlog WHERE RTID={RTID} ORDER BY RLUpdate DESC"
    ''' <summary>
    ''' Ends with WHERE, so a condition such as SystTaskWhere must be appended; the default
    ''' condition matches statuses ending in "ing".
    ''' </summary>
    Public ReadOnly SystTaskSQL As String = "SELECT rendertask.RTID,rendertask.MID,customer.Name AS Customer,custsite.Name AS Site,player.Name AS Player,rendertask.RTStatus,rendertask.RTTitle,rendertask.RTPect,DATE_FORMAT(rendertask.RTUpdate,'%d/%m/%Y %H:%i:%S') AS Updated FROM rendertask LEFT JOIN player ON rendertask.PID = player.PID LEFT JOIN custsite ON player.SID = custsite.SID LEFT JOIN customer ON custsite.CID = customer.CID WHERE"
    Public SystTaskWhere As String = " RTStatus LIKE '%ing'"
    Public SystPreviewCount As Long = 0
    Public ReadOnly SystPreviewLimit As Integer = 50
    Public SystUpdateWait As Boolean = False
    Public ReadOnly SystRendRefreshSecs As Integer = 5
    Public SystTaskCount As Long = 0
    Public SystLogCount As Long = 0
    Public RendPID As Long = 0
    Public ReadOnly ChangeList As New List(Of ListClass)
    Public IsEPOS As Boolean = False
    Public ReadOnly ScrnConfig As String = "123456789ABCDE"
    Public ReadOnly SystTaskLogLimit As Integer = 100
    Public ReadOnly VPNUser As String = "techsupp"
    Public ReadOnly VPNPass As String = "YOUR_VPN_PASSWORD"
    ''' <summary>
    ''' Written into the phonebook entry by VPNChange.
    ''' </summary>
    Public PreSharedKey As String = "YOUR_PRE_SHARED_KEY"
    Public ReadOnly PlayCmdLimit As Integer = 50

    'Module to easy initialise globals and also to hand database interaction
    Sub Init()
        ' Entries are added in name order, so PTItems returns names in this order. A second Init
        ' call duplicates every entry; PTGet and PTSet still return the first match, but PTItems
        ' repeats names.
        PTList.Add(New ListClass(Demo, "Demo"))
        PTList.Add(New ListClass(DemoRend, "Demo - Render"))
        PTList.Add(New ListClass(Device, "Device"))
        PTList.Add(New ListClass(DeviceRend, "Device - Render"))
        PTList.Add(New ListClass(Player, "Hardware Player"))
        PTList.Add(New ListClass(Proof, "Proof"))
        PTList.Add(New ListClass(Recorder, "Recorder"))
        PTList.Add(New ListClass(RenderM, "Render Main"))
        PTList.Add(New ListClass(RenderW, "Render Worker"))
        PTList.Add(New ListClass(USB, "USB"))
        PTList.Add(New ListClass(USBRend, "USB - Render"))
    End Sub

    ''' <summary>
    ''' Linear scan that stops at the first ListClass whose ID matches.
    ''' </summary>
    Function InList(ID As Long, Test As List(Of ListClass)) As Boolean
        InList = False
        For Each T In Test
            If T.ID = ID Then
                InList = True
                Exit Function
            End If
        Next
    End Function

    Function PTGet(Value As String) As Integer
        'Extract the player type code from the name value
        PTGet = -1
        ' -1 is not among the codes Init adds, so callers can treat it as "not found".
        If Value = "" Then Exit Function
        For Each P In PTList
            If P.Name = Value Then
                PTGet = P.ID
                Exit For
            End If
        Next
    End Function

    Function PTItems() As List(Of String)
        'Return player type List
        PTItems = New List(Of String)
        For Each P In PTList
            PTItems.Add(P.Name)
        Next
    End Function

    ''' <summary>
    ''' Unknown codes return an empty string.
    ''' </summary>
    Function PTSet(Value As Integer) As String
        'Extract the player type name from the ID value
        PTSet = ""
        For Each P In PTList
            If P.ID = Value Then
                PTSet = P.Name
                Exit For
            End If
        Next
    End Function

    ''' <summary>
    ''' ChkTxt is passed by value, so the removals below do not change the caller's string. Escaped
    ''' backslashes are removed before escaped quotes: for 'a\\' removing \' first would leave a
    ''' lone backslash and one quote (odd, False), while this order leaves 'a' with two quotes
    ''' (True).
    ''' </summary>
    Function DBCheck(ChkTxt As String) As Boolean
        'Check to see whether there is any single quotes left in the string
        'Left over single quotes indicate there is another single quote within the variable containing data
        ChkTxt = Replace(ChkTxt, "\\", "")
        ChkTxt = Replace(ChkTxt, "\'", "")
        ' Quote count is the length difference after deleting quotes. For Name='O'Brien' that
        ' count is 3, which is odd, so the check fails. Text prepared with DBs (O\'Brien) counts
        ' 0.
        If ((ChkTxt.Length - Replace(ChkTxt, "'", "").Length) Mod 2 = 0) Then
            DBCheck = True
        Else
            DBCheck = False
        End If
    End Function

    ''' <summary>
    ''' Returns a quoted 'yyyy-MM-dd' literal with any time part dropped, or the unquoted word Null,
    ''' so the result can be placed straight into SQL text.
    ''' </summary>
    Function DBDate(SortDate As Object) As String

        If IsDate(SortDate) Then
            DBDate = "'" + Format(SortDate, "yyyy-MM-dd") + "'"
        Else
            DBDate = "Null"
        End If
    End Function

    ''' <summary>
    ''' Only DBNull gives True; Nothing gives False.
    ''' </summary>
    Function DBIsNull(CheckNull As Object) As Boolean

        If IsDBNull(CheckNull) Then
            DBIsNull = True
        Else
            DBIsNull = False
        End If

    End Function

    ''' <summary>
    ''' Returns -1 when the VPN check or DBCheck fails or the statement throws. A DBCheck failure is
    ''' not logged here.
    ''' </summary>
    Function DBExecuteDo(SS As String) As Long
        'Function to Execute SQL command that creates or updates a record in the database
        DBExecuteDo = -1
        If VPNActive("LorbeFen") AndAlso DBCheck(SS) Then
            Using MSc As New MySqlConnection(DbConnectionString)
                Try
                    MSc.Open()
                    Dim CMD As New MySqlCommand(SS, MSc)
                    DBCount = CMD.ExecuteNonQuery

                    ' LAST_INSERT_ID is tracked per connection, so it must be read on MSc before
                    ' closing. After a statement that inserts no auto-increment row on this fresh
                    ' connection it returns 0.
                    DBExecuteDo = CLng(New MySqlCommand("SELECT LAST_INSERT_ID();", MSc).ExecuteScalar())

                    ' Logged only after both commands succeed.
                    LogItDo(SS)
                    MSc.Close()
                Catch ex As Exception
                    If MSc Is Nothing Then
                    ElseIf MSc.State = ConnectionState.Open Then
                        MSc.Close()
                    End If
                    ' The failure is logged, the -1 stays as the result, and the exception does
                    ' not reach the caller.
                    LogItDo("FAILED - " + SS + " with " + ex.Message)
                End Try
            End Using
        End If
    End Function

    ''' <summary>
    ''' SelTxt does not pass through DBCheck. Returns Nothing when the VPN is down, the query fails
    ''' or it finds no rows. Errors go to DbErrorMessage and are not logged.
    ''' </summary>
    Function DBReadDo(SelTxt As Object) As MySqlDataReader
        'Return reader containing data selected from the Database
        DBReadDo = Nothing
        If VPNActive("LorbeFen") Then
            Try
                ' Opens only from the Closed state, so an already open shared connection is
                ' reused.
                If MySqlConn.State = ConnectionState.Closed Then MySqlConn.Open()
                DBReadDo = New MySqlCommand(SelTxt, MySqlConn).ExecuteReader
                ' An empty result is closed and replaced with Nothing, so callers test for Nothing
                ' rather than HasRows.
                If DBReadDo.HasRows = False Then
                    DBReadDo.Close()

                    DBReadDo = Nothing
                End If
            Catch ex As Exception
                DbErrorMessage = "Database Read Failed! With " + ex.Message
            End Try
        End If
    End Function

    ''' <summary>
    ''' Returns 0 on any failure, which cannot be told apart from a real 0 result. No row gives
    ''' Nothing, which converts to 0. A SQL NULL cannot convert to Long, so it throws and is logged
    ''' as FAILED.
    ''' </summary>
    Function DBReturnDo(SelTxt As Object) As Long
        'Return long value selected from Database
        DBReturnDo = 0
        If VPNActive("LorbeFen") Then
            If DBCheck(SelTxt) Then
                Using MSc As New MySqlConnection(DbConnectionString)
                    Try
                        MSc.Open()
                        DBReturnDo = New MySqlCommand(SelTxt, MSc).ExecuteScalar()
                        MSc.Close()
                    Catch ex As Exception
                        If MSc Is Nothing Then
                        ElseIf MSc.State = ConnectionState.Open Then
                            MSc.Close()
                        End If
                        LogItDo("FAILED - " & SelTxt & " with " & ex.Message)
                    End Try
                End Using
            Else
                ' Text with unbalanced quotes is logged with an ERROR prefix and never sent.
                LogItDo("ERROR - " & SelTxt)
            End If
        End If
    End Function

    ''' <summary>
    ''' No row, SQL NULL and any failure all return an empty string.
    ''' </summary>
    Function DBReturnStrDo(SelTxt As Object) As String
        DBReturnStrDo = ""
        'Return string value selected from Database
        If VPNActive("LorbeFen") Then
            If DBCheck(SelTxt) Then
                Using MSc As New MySqlConnection(DbConnectionString)
                    Try
                        MSc.Open()
                        Dim Scalar As Object = New MySqlCommand(SelTxt, MSc).ExecuteScalar()
                        If Scalar Is Nothing Then
                            DBReturnStrDo = ""
                        ElseIf IsDBNull(Scalar) Then
                            DBReturnStrDo = ""
                        Else
                            DBReturnStrDo = Scalar.ToString
                        End If
                        MSc.Close()
                    Catch ex As Exception
                        If MSc Is Nothing Then
                        ElseIf MSc.State = ConnectionState.Open Then
                            MSc.Close()
                        End If
                        LogItDo("FAILED - " & SelTxt & " with " & ex.Message)
                    End Try
                End Using
            Else
                LogItDo("ERROR - " & SelTxt)
            End If
        End If
    End Function

    ''' <summary>
    ''' True for a folder name that is Z followed by six digits, such as Z000123.
    ''' </summary>
    Function IsZFolderName(Name As String) As Boolean
        ' The length test comes first so Substring cannot run past the end. Characters after the
        ' seventh are not examined, so Z000123abc also passes.
        Return Name.Length >= 7 AndAlso Name.Substring(0, 1).ToUpper = "Z" AndAlso IsNumeric(Name.Substring(1, 6))
    End Function

    ''' <summary>
    ''' Backslashes are doubled first so the backslashes added for %, " and ' are not doubled again.
    ''' For example, O'Neil becomes O\'Neil, which DBCheck ignores when counting quotes.
    ''' </summary>
    Function DBs(STxt As String) As String
        'Handles setting up MySQL to receive the text as a string.
        STxt = Replace(STxt, "\", "\\")
        ' % stays escaped: the Terms and Conditions text keeps its placeholders stored as \%\%NAME\%\%.
        STxt = Replace(STxt, "%", "\%")
        STxt = Replace(STxt, """", "\""")
        DBs = Replace(STxt, "'", "\'")
    End Function

    Sub DBSetConn(STxt As String)
        'Set up global variables and the connection string to the MySQL database
        Try
            ' ConnectionState.Closed is 0, so any other state counts as True and triggers a close.
            If MySqlConn.State Then
                DBTryClose()
            End If
        Catch ex As Exception
            'If unable to close connection then you will anyway have a new one
        End Try
        DbHost = STxt
        ' Only the first 16 characters of UPass are used. A shorter UPass makes Substring throw
        ' outside any Try, after DbHost has already changed but before the connection string is
        ' updated.
        DbConnectionString = "server=" + DbHost + "; user id=" + UName + "; password=" + UPass.Substring(0, 16) + "; database=lorbefen;SslMode=None"
        ' The next DBReadDo opens MySqlConn with this string. The other helpers read
        ' DbConnectionString directly.
        MySqlConn.ConnectionString = DbConnectionString
    End Sub

    ''' <summary>
    ''' Close errors are swallowed so DBSetConn can go on to set a new connection string.
    ''' </summary>
    Sub DBTryClose()
        'Try to close any connection to remote MySQL server
        Try
            MySqlConn.Close()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Queues ExitFrame at Background priority, then PushFrame runs a nested dispatcher loop.
    ''' Pending higher-priority work such as rendering and input is processed before ExitFrame ends
    ''' the loop. Must be called on a thread that has a dispatcher.
    ''' </summary>
    Sub DoEvents()
        'A batch function to run required to refresh the window, as required by .Net
        Dim frame As New System.Windows.Threading.DispatcherFrame()
        System.Windows.Threading.Dispatcher.CurrentDispatcher.BeginInvoke(System.Windows.Threading.DispatcherPriority.Background, New System.Windows.Threading.DispatcherOperationCallback(AddressOf ExitFrame), frame)
        System.Windows.Threading.Dispatcher.PushFrame(frame)
    End Sub

    ''' <summary>
    ''' Setting Continue to False makes the PushFrame call in DoEvents return.
    ''' </summary>
    Public Function ExitFrame(ByVal f As Object) As Object
        'part of Do Events
        CType(f, System.Windows.Threading.DispatcherFrame).[Continue] = False

        Return Nothing
    End Function

    ''' <summary>
    ''' Returns an empty string on success and "Log error!" when the VPN is down, the open fails or
    ''' the insert fails; no exception reaches the caller.
    ''' </summary>
    Function LogItDo(SS As String) As String
        'Function to log commands to local log.
        Dim myConn As New MySqlConnection
        LogItDo = ""
        If VPNActive("LorbeFen") Then
            ' This assignment changes the global DbHost, so later DBSetConn-free code also sees
            ' localhost.
            If DbHost = "" Then DbHost = "localhost"

            ' Uses its own login rather than UName and UPass, so logging does not depend on
            ' DBSetConn.
            myConn.ConnectionString = "server=" + DbHost + "; user id=logIt; password=YOUR_LOG_PASSWORD; database=lorbefen"
            Try
                myConn.Open()
                Dim command = New MySqlCommand("INSERT INTO log (Who,What) VALUES (@Who,@What);", myConn)
                command.Parameters.AddWithValue("@Who", UName)
                command.Parameters.AddWithValue("@What", SS)
                Try
                    ' The inner Try lets myConn.Close still run when the insert fails.
                    command.ExecuteNonQuery()
                Catch ex As Exception
                    LogItDo = "Log error!"
                End Try
                myConn.Close()
            Catch ex As Exception
                LogItDo = "Log error!"
            End Try
        Else
            LogItDo = "Log error!"
        End If
    End Function

    Function VPNActive(VPNTxt As String) As Boolean
        'Function to check current VPN is connected
        VPNActive = False
        ErrMsg = ""
        If VpnRequired Then
            Dim connections As ReadOnlyCollection(Of RasConnection) = RasConnection.GetActiveConnections()
            For Each connection As RasConnection In connections
                ' Matching is by substring, so any active entry whose name contains VPNTxt counts.
                If connection.EntryName.Contains(VPNTxt) Then
                    VPNActive = True
                    Exit For
                End If
            Next
        Else
            VPNActive = True
        End If
        If Not VPNActive Then
            ErrMsg = "Lost connection to database, please Logout and try again!"
        End If
    End Function

    ''' <summary>
    ''' Hangs up every active RAS connection, not just the named one. An exception stops the
    ''' remaining hang-ups and is swallowed.
    ''' </summary>
    Sub VPNClose()
        Dim pbk As New RasPhoneBook()
        Dim connections As ReadOnlyCollection(Of RasConnection) = RasConnection.GetActiveConnections()
        Try
            For Each connection As RasConnection In connections
                connection.HangUp()
            Next
        Catch ex As Exception
        Finally
            pbk.Dispose()
        End Try
    End Sub

    Sub VPNChange()
        Using pbk As New RasPhoneBook()
            ' Writes PreSharedKey into the named entry of the phonebook at PBPath. Exceptions are
            ' not caught here.
            pbk.Open(PBPath)
            pbk.Entries("LorbeFen").UpdateCredentials(RasPreSharedKey.Client, PreSharedKey)
        End Using
    End Sub

    ''' <summary>
    ''' Returns an empty string on success, Dial's error message if it fails, or "Connection Error!"
    ''' if the dialer cannot be created. Dial blocks until the connection is up or has failed.
    ''' </summary>
    Function VPNOpen(VPNTxt As String) As String
        Try
            Dim dialer As New RasDialer()
            VPNOpen = ""
            Try
                dialer.EntryName = VPNTxt
                dialer.PhoneBookPath = PBPath
                dialer.Credentials = New Net.NetworkCredential(VPNUser, VPNPass)

                dialer.Dial()

            Catch ex As Exception
                VPNOpen = ex.Message
            Finally
                dialer.Dispose()
            End Try
        Catch
            VPNOpen = "Connection Error!"
        End Try
    End Function
End Module
