Imports System.ComponentModel
Imports System.IO
Imports System.Security.Cryptography
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Returns True only when ChkVal counts as newer than DotVal. If ChkVal has more dot-separated
    ''' parts, it wins outright, so "1.2" against "1.2.0" is True. If it has fewer parts, the result
    ''' is False. With equal counts, the first differing part decides: "1.2.3" against "1.2.10"
    ''' compares 3 with 10 and gives True. Equal strings give False.
    ''' </summary>
    Private Function DotCompare(ByVal DotVal As String, ByVal ChkVal As String) As Boolean
        Dim R As Boolean = False
        Dim V(), C() As String
        Dim v1, c1, I As Integer
        V = DotVal.Split(".")
        C = ChkVal.Split(".")
        ' The part counts are compared before any values, so a longer ChkVal wins even when its
        ' numbers are lower.
        Dim a As Integer = C.Count - V.Count
        If a > 0 Then
            R = True
        ElseIf a = 0 Then
            For i = 0 To V.Count - 1
                v1 = Val(V(i))
                c1 = Val(C(i))
                If c1 <> v1 Then
                    R = c1 > v1
                    Exit For
                End If
            Next
        End If
        Return R
    End Function
    ''' <summary>
    ''' Returns the URI of the cached local copy when it can be used. Otherwise it queues the file
    ''' in ContList for fetching and returns a loading placeholder, or Nothing for objects. It also
    ''' sets TempFileName to the bare file name as a side effect.
    ''' </summary>
    Private Function DoUri(ByVal File As String, ByVal OName As String, ByVal FType As String, Optional Sender As Object = Nothing) As Uri
        Try
            Dim U As New Uri(File)
            Dim D As Boolean = False
            Dim LP As String = U.LocalPath
            ' Paths under the local resource prefix are rebased onto ContentPath, keeping the text
            ' from three characters past the prefix's start.
            If InStr(LP.ToUpper, Globals.LocalResourcePrefix) > 0 Then LP = ContentPath.FullName & Mid(LP, InStr(LP.ToUpper(), Globals.LocalResourcePrefix) + 3)
            If FType.ToUpper = "OBJECT" Then LP = LP.Replace(PreviewPath, "")
            Dim FI As New FileInfo(LP)
            TempFileName = (FI.Name).Substring(0, FI.Name.Length - FI.Extension.Length).Replace("\", "")
            If FI.Exists Then
                If InStr(File.ToUpper(), Globals.LocalResourcePrefix) > 0 Then
                    ' This is the matching copy on the database host, built as a UNC path from one
                    ' character before the prefix. A newer copy there makes the local file stale.
                    Dim NI As New FileInfo("\\" & Globals.DbHost & Mid(U.LocalPath(), InStr(U.LocalPath.ToUpper, Globals.LocalResourcePrefix) - 1))
                    If NI.LastWriteTime > FI.LastWriteTime Then
                        Try
                            FI.Delete()
                            ' D becomes True only if the delete succeeds. If the delete throws,
                            ' the stale local file is still returned below.
                            D = True
                        Catch ex As Exception
                        End Try
                    End If
                End If
            Else
                D = True
            End If
            ' D is True when the local file is missing or was just deleted, so it must be fetched
            ' again.
            If D Then
                Select Case UCase(FType)
                    Case "IMAGE"
                        DoUri = New Uri(ContentPath.FullName & "\Loading.png")
                        ' Images, videos and other types take TempList.Tag for ContClass's first
                        ' argument. Objects pass 0 and the Sender.
                        ContList.Add(New ContClass(TempList.Tag, OName, File, "Image"))
                    Case "OBJECT"
                        DoUri = Nothing
                        ContList.Add(New ContClass(0, OName, File, "Object", Sender))
                    Case "VIDEO"
                        DoUri = New Uri(ContentPath.FullName & "\Loading.mp4")
                        ContList.Add(New ContClass(TempList.Tag, OName, File, "Video"))
                    Case Else
                        DoUri = New Uri(ContentPath.FullName & "\Loading.png")
                        ContList.Add(New ContClass(TempList.Tag, OName, File, FType))
                End Select
            Else
                ' The file is present and current, so its rebased local path is used directly.
                DoUri = New Uri(LP)
            End If
        Catch ex As Exception
            ' Any failure above, such as a malformed URI, falls back to the same placeholders and
            ' queuing as a missing file.
            Select Case UCase(FType)
                Case "IMAGE"
                    DoUri = New Uri(ContentPath.FullName & "\Loading.png")
                    ContList.Add(New ContClass(TempList.Tag, OName, File, "Image"))
                Case "OBJECT"
                    DoUri = Nothing
                    ContList.Add(New ContClass(0, OName, File, "Object", Sender))
                Case "VIDEO"
                    DoUri = New Uri(ContentPath.FullName & "\Loading.mp4")
                    ContList.Add(New ContClass(TempList.Tag, OName, File, "Video"))
                Case Else
                    DoUri = New Uri(ContentPath.FullName & "\Loading.png")
                    ContList.Add(New ContClass(TempList.Tag, OName, File, FType))
            End Select
        End Try
    End Function
    ''' <summary>
    ''' Returns a URI to a temporary copy of the file. Encrypted content is decrypted into it, and
    ''' anything else is copied as is. A Nothing input, or a failed decryption that returns "",
    ''' makes the Uri constructor throw, so the result is Nothing.
    ''' </summary>
    Private Function DoUriVideo(ByVal UV As String) As Uri
        Try
            If Not UV Is Nothing Then
                If LREncrypt And CheckIsContent(UV) Then
                    UV = FileDC(UV, Globals.CodeKey)
                Else
                    Dim CF As New System.IO.FileInfo(UV)
                    ' A random name with the original extension keeps each copy distinct while
                    ' still showing the media type.
                    UV = TempPath.FullName & "\" & System.IO.Path.GetRandomFileName() & CF.Extension
                    CF.CopyTo(UV)
                End If
            End If
            Return New Uri(UV)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' This works as a toggle. A click during a run asks the worker to stop and marks Tag "GO", so
    ''' the completion handler starts a fresh run.
    ''' </summary>
    Private Sub DSBW_Start() Handles PlayDRefresh.Click
        If DisplayScheduleWorker.IsBusy Then
            Try
                DisplayScheduleWorker.CancelAsync()
            Catch ex As Exception

            End Try
            PlayDRefresh.Tag = "GO"
        Else
            PlayDRefresh.Tag = ""
            ' Each unit is painted LightBlue to show it is pending. Its screen number and position
            ' are stored so ProgressChanged can find it again through L.ID and L.Tag.
            If Val(PlayScreenNo.Text) > 0 Then
                DSList.Clear()
                Dim PT As Integer = Globals.PTGet(PlayTypeGet())
                For I As Integer = 1 To Val(PlayScreenNo.Text)
                    Dim U As ListBox = CType(Main.FindName("PlayUnitList" & I), ListBox)
                    For J = 0 To U.Items.Count - 1
                        U.Items(J).Background = Brushes.LightBlue
                        DSList.Add(New ListClass(I, U.Items(J).Text, "", PT, 0, J))
                    Next
                Next
                ' The button stays disabled until RunWorkerCompleted re-enables it.
                PlayDRefresh.IsEnabled = False
                DisplayScheduleWorker.RunWorkerAsync()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Runs on the worker thread. It posts each device's name to status.php and builds a tooltip
    ''' text and an age in minutes, with -1 meaning not connected. Each item is reported as soon as
    ''' it is done.
    ''' </summary>
    Private Sub DSBW_DoWork(sender As Object, e As DoWorkEventArgs) Handles DisplayScheduleWorker.DoWork
        For Each L In DSList
            ' Cancellation is checked only between devices, so a request that has already been
            ' sent runs to completion.
            If DisplayScheduleWorker.CancellationPending Then
                e.Cancel = True
                Exit For
            End If
            Using W As New System.Net.WebClient
                Dim PC As New Specialized.NameValueCollection
                Dim S() As String = {"<BR>"}
                PC.Add("devid", L.Name)
                Dim V As Byte() = Nothing
                Dim H As String
                ' Two _targetCid values are sent to the Globals.BDDeviceHTTPDev endpoint. Every
                ' other value uses Globals.BDDeviceHTTP.
                Select Case _targetCid
                    Case 427, 433
                        H = Globals.BDDeviceHTTPDev
                    Case Else
                        H = Globals.BDDeviceHTTP
                End Select
                Try
                    ' A failed request leaves V as Nothing, and the device is then shown as not
                    ' connected.
                    V = W.UploadValues(H & "status.php", "POST", PC)
                Catch ex As Exception

                End Try
                If V Is Nothing Then
                    L.Data = "Not connected!"
                    L.Value = -1
                Else
                    Dim R() As String = System.Text.Encoding.UTF8.GetString(V).Split(S, System.StringSplitOptions.RemoveEmptyEntries)
                    If R.Count > 0 Then
                        ' Only the first "<BR>" line is read. Its "|" fields are: 0 is the state,
                        ' 2 is the last-connected date, 3 the status text, 4 the version, 5 the
                        ' check interval, 6 the OS, and 7 an age in seconds.
                        Dim P() As String = R(0).Split("|")
                        Dim T As String
                        Select Case P(0)
                            Case "-1", "0"
                                T = "Not connected!"
                                L.Value = -1
                            Case Else
                                Try
                                    Dim D As Date = Date.Parse(P(2))
                                    T = "Last connected " & P(2)
                                Catch ex As Exception
                                    T = "Last connected unknown"
                                End Try
                                If P(4) = "" Then T &= " no version" Else T &= " version " & P(4)
                                If Val(P(5)) > 0 Then T &= " checking at " & P(5)
                                If Val(P(6)) > 0 Then T &= " OS " & P(6)
                                If P(3) = "" Then
                                    T &= vbCrLf & "No status from device"
                                Else
                                    T &= vbCrLf & P(3)
                                End If
                                ' Seconds become whole minutes, so 3700 gives Int(61.67) = 61.
                                L.Value = Int(CDbl(P(7)) / 60)
                        End Select
                        L.Data = T
                    Else
                        L.Data = "Not connected!"
                        L.Value = -1
                    End If
                End If
            End Using
            ' The same ListClass object is handed to the UI thread, which reads its Data and
            ' Value.
            DisplayScheduleWorker.ReportProgress(0, L)
        Next
    End Sub
    Private Sub DSBW_ProgressChanged(sender As Object, e As ProgressChangedEventArgs) Handles DisplayScheduleWorker.ProgressChanged
        Try
            Dim L As ListClass = e.UserState
            Dim userBox As ListBox = CType(Main.FindName("PlayUnitList" & L.ID), ListBox)
            ' Tag holds the item's index from DSBW_Start, so the TextBlock found is the one
            ' painted LightBlue there.
            Dim T As TextBlock = userBox.Items(Val(L.Tag))
            T.ToolTip = L.Data
            ' Ages are in minutes. Up to 5 shows as lime, up to 14400 (10 days) as yellow, below
            ' 86400 (60 days) as orange, and older as red. -1 shows as dark gray. Any other
            ' negative value keeps LightBlue.
            Select Case L.Value
                Case 0 To 5
                    T.Background = Brushes.Lime
                Case 6 To 14400
                    T.Background = Brushes.Yellow
                Case 14401 To 86399
                    T.Background = Brushes.Orange
                Case Is >= 86400
                    T.Background = Brushes.Red
                Case -1
                    T.Background = Brushes.DarkGray
            End Select
        Catch ex As Exception

        End Try
    End Sub
    Private Sub DSBW_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles DisplayScheduleWorker.RunWorkerCompleted
        ' IsBusy is already false at this point, so DSBW_Start takes its start branch. That branch
        ' clears Tag, which stops the restart from repeating.
        If PlayDRefresh.Tag = "GO" Then
            DSBW_Start()
        Else
            PlayDRefresh.IsEnabled = True
        End If
    End Sub
    ''' <summary>
    ''' On the main database host, the Type value decides whether DigiC and ScheC are enabled. On
    ''' any other host both are always enabled. Each label is grayed to match its control.
    ''' </summary>
    Private Sub EnableDigiSche(ByVal Type As Integer)
        If Globals.DbHost = Globals.MainDB Then
            Select Case Type
                Case Globals.Player, Globals.RenderM, Globals.RenderW
                    DigiC.IsEnabled = False
                    DigiCL2.Foreground = Brushes.Gray
                    ScheC.IsEnabled = False
                    ScheCL2.Foreground = Brushes.Gray
                Case Globals.USB, Globals.USBRend
                    DigiC.IsEnabled = True
                    DigiCL2.Foreground = Brushes.Black
                    ScheC.IsEnabled = False
                    ScheCL2.Foreground = Brushes.Gray
                Case Else
                    DigiC.IsEnabled = True
                    DigiCL2.Foreground = Brushes.Black
                    ScheC.IsEnabled = True
                    ScheCL2.Foreground = Brushes.Black
            End Select
        Else
            DigiC.IsEnabled = True
            DigiCL2.Foreground = Brushes.Black
            ScheC.IsEnabled = True
            ScheCL2.Foreground = Brushes.Black
        End If
    End Sub
    ''' <summary>
    ''' The TripleDES key is the MD5 hash of the key string's UTF-16 bytes. The IV is a zero-filled
    ''' array one block long, which is 8 bytes. FileDC must build its decryptor from this same
    ''' setup.
    ''' </summary>
    Private Function FileCD(ByVal Key As String) As TripleDES
        'Used to Key code content File
        Dim HashMD5 As New MD5CryptoServiceProvider
        Dim TriDES As TripleDES = New TripleDESCryptoServiceProvider
        TriDES.Key = HashMD5.ComputeHash(System.Text.ASCIIEncoding.Unicode.GetBytes(Key))
        TriDES.IV = New Byte((TriDES.BlockSize / 8) - 1) {}
        Return TriDES
    End Function
    ''' <summary>
    ''' Decrypts cFile into a temporary file with a random name and the same extension, and returns
    ''' that path. On any failure it returns "" after closing whatever streams were opened.
    ''' </summary>
    Private Function FileDC(ByVal cFile As String, ByVal Key As String) As String
        Dim fsIn As New FileStream(cFile, FileMode.Open, FileAccess.Read, FileShare.Read)
        Dim CStream As CryptoStream = Nothing
        Dim fsOut As FileStream = Nothing
        Try
            Dim TriDES As TripleDES = FileCD(Key)
            Dim FI As New FileInfo(cFile)
            CStream = New CryptoStream(fsIn, TriDES.CreateDecryptor, CryptoStreamMode.Read)
            Dim TFile As String = TempPath.FullName & "\" & System.IO.Path.GetRandomFileName() & FI.Extension
            fsOut = New FileStream(TFile, FileMode.Create)
            Dim Data As Integer
            ' Bytes are copied one at a time until ReadByte returns -1 at the end of the stream.
            Do While (InlineAssignHelper(Data, CStream.ReadByte())) <> -1
                fsOut.WriteByte(CType(Data, Byte))
            Loop
            fsOut.Close()
            CStream.Close()
            fsIn.Close()
            FileDC = TFile
        Catch ex As Exception
            FileDC = ""
            If fsOut IsNot Nothing Then fsOut.Close()
            Try
                If CStream IsNot Nothing Then CStream.Close()
            Catch
            End Try
            fsIn.Close()
        End Try
        fsIn.Dispose()
    End Function
End Class
