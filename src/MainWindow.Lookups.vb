' Lookup and helper routines for the main window. They find items in named list controls by ID,
' text, data, type or colour, build list entries and preview tooltips, load images (decrypting
' them when LREncrypt is set), format minute counts, and gather host, device and player details.
' Most finders resolve a control by name through Tabs.FindName or BDMain.FindName, scan its Items
' late-bound and return -1 when nothing matches; FindColour returns 0 instead. Font handling runs
' in order: FontsCheck and FontsFind fill FontsCopy from FontsNew, then FontsSave copies the
' matching installed font files to the database host and records the change. GetFile passes its
' settings to FileSearchWindow through Application.Current.Properties and reads the chosen file
' back from the same store.
Imports MySql.Data.MySqlClient
Imports System.IO
Imports Microsoft.Win32
Imports System.Security.Cryptography
Imports System.Net
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Partial Public Class MainWindow
    Inherits System.Windows.Window

    ' IP Address of this PC
    ' Temporary folder to copy files in before database load
    ' The customers folder in BDS
    ' Path off player 99-100 for fonts
    ' List to fill with typefaces from windows
    ' List of typefaces found
    ' Does the LREncrypt Table Exist, set on startup
    ' Live reboot file to write into must include the path to customer folder assume C, probably should look

    Private Function FillListAddTB(BackColour As String, Txt As String, Tag As Long) As TextBlock
        ' BrushConverter accepts colour names or hex strings such as "#FF0000"; a string it cannot
        ' parse throws. The ToolTip holds a fresh ListClass rather than display text.
        Dim BC As New BrushConverter
        Return New TextBlock With {.Text = Txt, .Tag = Tag, .ToolTip = New ListClass, .Background = BC.ConvertFromString(BackColour)}
    End Function

    Private Function FillListAddSD(BackColour As String, Txt As String, Tag As Long) As TextBlock
        ' Same block as FillListAddTB, fixed at 230 by 20 with 2 padding and a 6 left margin so
        ' every entry lines up in the list.
        Dim TB As TextBlock = FillListAddTB(BackColour, Txt, Tag)
        TB.Height = 20
        TB.Width = 230
        TB.Padding = New Thickness(2)
        TB.Margin = New Thickness(6, 0, 0, 0)
        Return TB
    End Function

    Private Function FillListAddPreview(FileName As String, MainID As Long, IsPortrait As Boolean) As ToolTip
        Dim TT As New ToolTip
        ' A preview is only impossible when connected to a host other than the main database and
        ' the template has no MainID. Any template with a MainID, or any template on the main
        ' host, gets the video preview.
        If Globals.DbHost <> Globals.MainDB And MainID = 0 Then
            TT.Content = "Template is local, no preview available"
            TT.Tag = "String"
        Else
            Dim V As New VideoTT
            V.FileName = FileName
            V.Width = 320
            ' 320 by 180 keeps a 16:9 frame; IsPortrait is passed on so VideoTT can handle upright
            ' media.
            V.Height = 180
            V.IsPortrait = IsPortrait
            TT.Content = V
            TT.HasDropShadow = False
            TT.BorderThickness = New Thickness(0)
            TT.Padding = New Thickness(0)
            ' Tag records which content kind the tooltip holds, either "String" or "VideoTT".
            TT.Tag = "VideoTT"
        End If
        Return TT
    End Function

    Private Function FindColour(FindControl As String, ColVal As Media.Brush) As Long
        Dim Res As Long = 0
        Dim Row As Long = 0
        ' A null brush skips the search and returns 0.
        If IsNothing(ColVal) Then
        Else
            Dim CB As Object = Tabs.FindName(FindControl)
            Dim tIR As Long = CB.Items.Count - 1
            Row = 0
            While Row <= tIR
                ' Brushes are compared by their ToString text, so two brushes of the same colour
                ' match even when they are different objects.
                If CType(CB.Items(Row), TextBlock).Background.ToString = ColVal.ToString Then
                    Res = Row
                    Exit While
                End If
                Row += 1
            End While
            CB = Nothing
            ' Res is 0 both when row 0 matched and when nothing matched. Either way, item 0 takes
            ' on the requested colour, so an unlisted colour is still shown through the first
            ' entry.
            If Res = 0 Then
                Tabs.FindName(FindControl).Items(0).BackGround = ColVal
            End If
        End If
        Return Res
    End Function

    Private Function FindExt(FName As String, Filter As String) As Boolean
        Dim f As Boolean = False
        ' Reversing the name and splitting on "." makes the first piece the text after the last
        ' dot. For example, "clip.final.mp4" becomes "4pm.lanif.pilc", and its first piece
        ' reversed and uppercased is "MP4". A name with no dot yields the whole name.
        Dim Temp() As String = StrReverse(FName).Split(".")
        ' Contains is a substring test on the upper-cased extension, so Filter must list
        ' extensions in upper case.
        If Filter.Contains(StrReverse(Temp(0)).ToUpper) Then f = True
        Return f
    End Function

    Private Function FindID(FindControl As String, ID As Long) As Integer
        Dim Row As Integer = -1
        ' decide which combobox to check then
        Dim CB As Object = Tabs.FindName(FindControl)
        ' Items are read late-bound, so each item must expose an ID property. FindControl must
        ' name a control that exists in Tabs.
        If CB.Items.Count > 0 Then
            Dim Item As Object
            For Each Item In CB.Items
                If Item.ID = ID Then
                    Row = CB.Items.IndexOf(Item)
                    Exit For
                End If
            Next
        End If
        CB = Nothing
        Return Row
    End Function

    Private Function FindData(FindControl As String, Txt As String) As Long
        Dim Row As Long = -1
        Dim x As Long = 0
        Dim CB As Object = Tabs.FindName(FindControl)
        Dim tIR As Long = CB.Items.Count - 1
        x = 0
        While x <= tIR
            ' Same scan as FindID but matches the late-bound Data property by equality and returns
            ' the first row found, or -1.
            If CB.Items(x).Data = Txt Then
                Row = x
                Exit While
            End If
            x += 1
        End While
        CB = Nothing
        Return Row
    End Function

    Private Function FindDataColumn(DGItems As ItemCollection, ColumnNo As Integer, FindAs As String) As Integer
        Dim FoundRow As Integer = -1
        ' The loop does not stop at a match, so the last matching row's index is returned. Cells
        ' whose text is empty, including DBNull, are skipped before the comparison.
        For Each SrcRow As DataRowView In DGItems
            If Not String.IsNullOrEmpty(SrcRow(ColumnNo).ToString) Then
                If SrcRow(ColumnNo) = FindAs Then
                    FoundRow = DGItems.IndexOf(SrcRow)
                End If
            End If
        Next
        Return FoundRow
    End Function

    Private Function FindTxt(FindControl As String, Txt As String) As Long
        Dim Row As Long = -1
        Dim x As Long = 0
        Dim CB As Object = Tabs.FindName(FindControl)
        Dim tIR As Long = CB.Items.Count - 1
        x = 0
        While x <= tIR
            ' Matches on the item's Name property; the first match wins and -1 means none.
            If CB.Items(x).Name = Txt Then
                Row = x
                Exit While
            End If
            x += 1
        End While
        CB = Nothing
        Return Row
    End Function

    Private Function FindType(FindControl As String, Txt As String) As Long
        Dim Row As Long = -1
        Dim x As Long = 0
        Dim CB As Object = Tabs.FindName(FindControl)
        Dim tIR As Long = CB.Items.Count - 1
        x = 0
        While x <= tIR
            ' Every item must be an ObjectControl or the cast throws; matches on its Type text.
            If CType(CB.Items(x), ObjectControl).Type = Txt Then
                Row = x
                Exit While
            End If
            x += 1
        End While
        CB = Nothing
        Return Row
    End Function

    Private Function FindSelPlay(PID As Long) As Long
        Dim i As Long = -1
        Dim R As Long = SelPlay.Items.Count - 1
        ' The scan runs from the last item backwards, so the highest matching index is found
        ' first. If nothing matches, or the list is empty, the For loop leaves i at -1, which
        ' becomes the not-found result.
        For i = R To 0 Step -1
            If SelPlay.Items(i).ID = PID Then
                Exit For
            End If
        Next
        Return i
    End Function

    Private Sub FontsCheck(FTxt As String, IsTextBlock As Boolean)
        If IsTextBlock Then
            ' Look for the charset
            Dim P As Long = InStr(FTxt, "charset")
            ' Each "charset" marker is followed by one more character, a space and the font name
            ' up to the next ";". For "charset0 Arial;", Mid starts 8 characters past the marker,
            ' reads " Arial" and Trim yields "Arial".
            While P > 0
                ' See if the is another ';' before the charset
                Dim SE As String = Trim(Mid(FTxt, P + 8, InStr(P, FTxt, ";", CompareMethod.Text) - P - 8))
                FontsFind(SE)
                ' look again
                P = InStr(P + 1, FTxt, "charset", CompareMethod.Text)
            End While
        Else
            FontsFind(FTxt)
        End If
    End Sub

    Private Sub FontsFind(FTxt As String)
        For Each FS As String In FontsNew
            ' Only exact matches against FontsNew are added, and a name already in FontsCopy is
            ' added again if found again.
            If FS = FTxt Then
                FontsCopy.Add(FTxt)
            End If
        Next
    End Sub

    Private Sub FontsSave()
        Try
            ' Now find the fonts that need to be Copied
            STComboUpdate("TEMPSAVE", 0, 100, "Sorting Fonts, please wait ...", "", False)
            Dim FoundFonts As New List(Of String)
            Dim FontsMoved As New List(Of String)
            Dim x As Integer = 0
            ' Each value name under this key is a font's display name, and its data is the font's
            ' file name. The two are joined with "|" so a later prefix match can still reach the
            ' file name.
            Dim ValueKey As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\\Microsoft\\Windows NT\\CurrentVersion\Fonts")
            ' Put all the found fonts into a list
            For Each ValueName As String In ValueKey.GetValueNames
                FoundFonts.Add(ValueName & "|" & ValueKey.GetValue(ValueName))
            Next
            ValueKey.Close()
            For Each FF As String In FontsCopy
                Dim Found As Boolean = False
                For Each FS As String In FoundFonts
                    ' InStr = 1 means FF is a prefix of the registry entry. "Arial" therefore also
                    ' matches entries such as "Arial Bold", and each matching file is a candidate
                    ' for copying.
                    If InStr(FS, FF) = 1 Then
                        ' FS contains the name of the font, see if this is the start
                        Dim FI As New FileInfo(FontsPath + FS.Substring(FS.IndexOf("|") + 1))
                        If FI.Exists Then
                            ' Files already on the host are left alone; Found is set only after a
                            ' copy succeeds.
                            If Not New FileInfo("\\" + Globals.DbHost + "\" + Globals.LocalResourcePrefix + "\Fonts\" + FI.Name).Exists Then
                                ' Not found in db, can copy it, must be done file by file as Dir copy does not accept wildcards
                                Try
                                    FI.CopyTo("\\" + Globals.DbHost + "\" + Globals.LocalResourcePrefix + "\Fonts\" + FI.Name)
                                    Found = True
                                    ' Each record line is a timestamp, the file length padded to
                                    ' 15 digits and the path relative to the resource folder. For
                                    ' example, a 12345-byte file gives "000000000012345
                                    ' Fonts\name".
                                    FontsMoved.Add(Format(Now, "dd/MM/yyyy HH:mm:ss ") + Format(FI.Length, "000000000000000") + " Fonts\" + FI.Name)
                                Catch ex As Exception
                                    LogIt("Font " + FI.Name + " copy failed with " + ex.Message)
                                End Try
                            End If
                        End If
                    End If
                Next
                If Not Found Then
                    LogIt("Font " + FF + " not found, not copied!")
                End If
                x += 1
                STComboUpdate("TEMPSAVE", x, FontsCopy.Count, "", "", False)
            Next
            ' Save Fonts record into LiveReboot
            If FontsMoved.Count > 0 Then
                ' On the main database host, the moved fonts are appended to LCFile on that host.
                ' Otherwise, every affected machine gets a pending "FONT" modification in the mods
                ' table.
                If Globals.DbHost = Globals.MainDB Then
                    Using LR As New StreamWriter("\\" + Globals.DbHost + "\" + Globals.LocalResourcePrefix + LCFile, True)
                    For Each FM As String In FontsMoved
                        LR.WriteLine(FM)
                    Next
                    End Using
                Else
                    Dim lstPID As New List(Of Long)
                    ' get the list of Players connected
                    Dim DR As MySqlDataReader = DBRead("SELECT player.PID,player.MainControl,customerlist.CID FROM player LEFT JOIN customerlist ON customerlist.SID = player.SID;")
                    If Not DR Is Nothing Then
                        Try
                        While DR.Read
                            ' Recorder and render machines are always flagged. Players are flagged
                            ' only when their customer, joined through SID, equals the current
                            ' UCID. Rows with no customer are skipped.
                            Select Case DR.GetInt32(1) ' MainControl
                                Case Globals.Recorder, Globals.RenderM
                                    ' just put the PID in
                                    lstPID.Add(DR.GetInt32(0)) ' get PID send to list
                                Case Else
                                    ' if a player check the customer ID
                                    If Not DR.IsDBNull(2) AndAlso DR.GetInt32(2) = UCID AndAlso DR.GetInt32(1) = Globals.Player Then ' if its for the selected customer then send it (is a Player)
                                        lstPID.Add(DR.GetInt32(0)) ' get PID send to list
                                    End If
                            End Select
                        End While
                        Finally
                        ' The reader is closed before the inserts, so the connection is free for
                        ' DBExecute.
                        DR.Close()
                        End Try
                        For Each P As Long In lstPID
                            ' Put it into the mods table so the pending changes can be seen
                            DBExecute("INSERT INTO mods SET Type='MOD',Item='FONT',PID=" & P & ";", "")
                        Next
                    End If
                End If
            End If
        Catch Failed As Exception
            ' Builds the failed font names as ",a,b" and then drops the leading comma for the log
            ' line.
            Dim sList As String = ""
            For Each FF As String In FontsCopy
                sList += "," + FF
            Next
            LogIt("Font Save of " + sList.Substring(1) + " Failed with " + Failed.Message)
        End Try
    End Sub

    Private Function GetBit(Bit1 As Boolean, Bit2 As Boolean) As Integer
        Dim I As Integer = 0
        ' Packs two flags into 0 to 3, with Bit1 as value 1 and Bit2 as value 2. For example,
        ' False and True give 2.
        If Bit1 Then I += 1
        If Bit2 Then I += 2
        Return I
    End Function

    Private Function GetBitMap(fURI As Uri) As Media.ImageSource
        Dim Looping As Boolean = True
        Dim ErrCount As Integer = 0
        Dim GBBI As Media.ImageSource = Nothing
        While Looping
            Try
                ' Both operands of And are always evaluated, so CheckIsContent runs even when
                ' LREncrypt is off. Decoding is used only when both are true.
                If LREncrypt And CheckIsContent(fURI.LocalPath) Then
                    GBBI = GetBitMapDecode(fURI.LocalPath, Globals.CodeKey)
                Else
                    Dim BI As New Media.Imaging.BitmapImage
                    BI.BeginInit()
                    ' OnLoad reads the whole file during EndInit, so the file is not held open
                    ' afterwards. Freeze lets the image be used from other threads.
                    BI.CacheOption = Media.Imaging.BitmapCacheOption.OnLoad
                    BI.UriSource = fURI
                    BI.EndInit()
                    If BI.CanFreeze Then BI.Freeze()
                    GBBI = BI
                End If
                Looping = False
            Catch ex As Exception
                ' Only a file-in-use error is retried, every 25 ms: the sixth such failure
                ' (ErrCount 6) gives up with Nothing after five sleeps. Any other exception
                ' returns Nothing at once.
                If ex.ToString.Contains("because it is being used by another process") Then
                    ErrCount += 1
                    If ErrCount > 5 Then
                        GBBI = Nothing
                        Looping = False
                    Else
                        System.Threading.Thread.Sleep(25)
                    End If
                Else
                    GBBI = Nothing
                    Looping = False
                End If
            End Try
        End While
        Return GBBI
    End Function

    Private Function GetBitMapDecode(fURI As String, CKey As String) As Media.Imaging.BitmapImage
        ' Replaces GetBitMap to decode the picture
        Dim fStream As New IO.FileStream(fURI, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
        Try
            ' FileCD builds the TripleDES settings from CKey, and the decryptor wraps the file
            ' stream so bytes come out decrypted as they are read.
            Dim TDES As TripleDES = FileCD(CKey)
            Dim DeEncrypt As New CryptoStream(fStream, TDES.CreateDecryptor(), CryptoStreamMode.Read)
            Dim MStream As New MemoryStream
            'apparantly theres a bug in the cryptostream flushing to MS so use a bypass
            ' https://stackoverflow.com/questions/37315307/cryptostream-read-succeed-but-returns-0-on-first-execution
            Dim x As Integer = DeEncrypt.ReadByte
            While x <> -1
                MStream.WriteByte(CByte(x))
                x = DeEncrypt.ReadByte
            End While

            DeEncrypt.Close()
            DeEncrypt.Dispose()
            fStream.Close()
            fStream.Dispose()
            ' The memory stream must be rewound, or BitmapImage would start reading at its end.
            MStream.Position = 0
            Dim BI As New Media.Imaging.BitmapImage
            BI.BeginInit()
            ' OnLoad makes EndInit consume the stream fully, which is why the memory stream can be
            ' closed straight after.
            BI.CacheOption = Media.Imaging.BitmapCacheOption.OnLoad
            BI.StreamSource = MStream
            BI.EndInit()
            MStream.Close()
            MStream.Dispose()
            fStream.Close()
            fStream.Dispose()
            If BI.CanFreeze Then BI.Freeze()
            Return BI
        Catch ex As Exception
            fStream.Close()
            fStream.Dispose()
            Return Nothing
        End Try
    End Function

    Private Function GetDataColumn(SelItem As DataRowView, ColumnNo As Integer, Optional DefVal As String = "") As String
        Dim DCT As String = DefVal
        ' DBNull and empty cells both give empty text, so either one returns DefVal.
        If Not String.IsNullOrEmpty(SelItem(ColumnNo).ToString) Then
            DCT = SelItem(ColumnNo).ToString
        End If
        Return DCT
    End Function

    Private Function GetDevices(PID As Long) As String
        ' Reads playunit's for players which are connected to screens
        Dim Devices As MySqlDataReader = DBRead("SELECT DeviceID FROM playunit WHERE PID=" & PID & " ORDER BY ScreenNo;")
        Dim DevString As String = ""
        If Not Devices Is Nothing Then
            While Devices.Read
                ' Device IDs are joined in screen order with a leading "|" that is removed
                ' afterwards. For example, A then B gives "|A|B" and then "A|B". No rows, or a
                ' null reader, gives "".
                DevString += "|" + Devices.GetString(0)
            End While
            Devices.Close()
            If DevString.Length > 1 Then DevString = DevString.Substring(1)
        End If
        Return DevString
    End Function

    Private Function GetFile(FilterType As String, AddCaption As String, StartFile As String) As String
        ' Set up File Selection Window Properties
        Application.Current.Properties("Filter") = FilterType
        Application.Current.Properties("Path") = Globals.DbHost ' Set DB to get
        Application.Current.Properties("TempPath") = TempPath.FullName ' This is the Temp Folder to save
        Application.Current.Properties("FileName") = StartFile
        Application.Current.Properties("Customer") = CustomerFolder
        Application.Current.Properties("LREncrypt") = LREncrypt
        Dim fCustom As New FileSearchWindow
        If AddCaption <> "" Then AddCaption = " - " + AddCaption
        fCustom.Title = "File Select/Search" + AddCaption
        fCustom.Owner = Me
        ' GetID returns 0 when nothing is selected, so the LocalFile option is also hidden when no
        ' customer is chosen.
        If GetID(SelCust.SelectedItem) < 4 Then
            fCustom.LocalFile.Visibility = Visibility.Collapsed
        End If
        fCustom.LocalFile.Tag = UCID ' set the Tag, in InitializeDirectory UCID is used to set the folders
        fCustom.ShowDialog()
        ' When window closes it sets the selected file in property FileName
        Return Application.Current.Properties("FileName")
    End Function

    Private Function GetHours(p1 As Long) As String
        ' Int floors the division, turning minutes into whole hours padded to two digits. For
        ' example, 135 becomes 2, giving "02", and 600 gives "10".
        Dim i As Long = Int(p1 / 60)
        Dim Res As String
        If i < 10 Then
            Res = "0" + i.ToString
        Else
            Res = i.ToString
        End If
        Return Res
    End Function

    Private Function GetID(UL As ListClass) As Long
        ' A null selection maps to ID 0 rather than throwing.
        If UL Is Nothing Then Return 0
        Return UL.ID
    End Function

    Private Function GetIndex(ID As Long, ControlName As String) As Integer
        Dim Index As Integer = -1
        ' Searches a control found under BDMain, not Tabs, and every item must be a ListClass.
        ' Returns -1 when no item has the ID.
        For Each SrcL As ListClass In BDMain.FindName(ControlName).Items
            If SrcL.ID = ID Then
                Index = BDMain.FindName(ControlName).Items.IndexOf(SrcL)
                Exit For
            End If
        Next
        Return Index
    End Function

    Private Function GetIP() As String
        Dim IHE As IPHostEntry = System.Net.Dns.GetHostEntry(System.Net.Dns.GetHostName())
        Dim l As New List(Of String)
        Dim s As String = ""
        For Each SrcIP As System.Net.IPAddress In IHE.AddressList
            ' Only IPv4 addresses are collected.
            If SrcIP.AddressFamily = Sockets.AddressFamily.InterNetwork Then
                l.Add(SrcIP.ToString)
            End If
        Next
        For Each IP As String In l
            ' Addresses are tried in order, and the first that contains either Globals.MainDBPart
            ' or Globals.MainDBUser as a substring wins. Otherwise the first IPv4 address is used,
            ' or "" if there is none.
            If IP.Contains(Globals.MainDBPart) Then
                s = IP
                Exit For
            End If
            If IP.Contains(Globals.MainDBUser) Then
                s = IP
                Exit For
            End If
        Next
        If s = "" And l.Count > 0 Then s = l.Item(0)
        Return s
    End Function

    Private Function GetMins(p1 As Short) As String
        Dim Res As String
        ' Subtracts the whole hours to leave the minutes part. For example, 135 gives 135 - 120 =
        ' 15, or "15", and 65 gives 5, padded to "05".
        Dim i As Long = p1 - (Int(p1 / 60) * 60)
        If i < 10 Then
            Res = "0" + i.ToString
        Else
            Res = i.ToString
        End If
        Return Res
    End Function

    Private Function GetPlayerInfo(PType As String, PCPU As String, PLAN As String, PHD As String) As String
        Dim PI As String = ""
        ' Takes one character from each string in turn until all three are used up. For example,
        ' "AB", "12" and "x" give "A1x" and then "B2", so "A1xB2".
        While PCPU + PLAN + PHD <> ""
            If PCPU.Length > 0 Then
                PI += PCPU.Substring(0, 1)
                PCPU = PCPU.Substring(1)
            End If
            If PLAN.Length > 0 Then
                PI += PLAN.Substring(0, 1)
                PLAN = PLAN.Substring(1)
            End If
            If PHD.Length > 0 Then
                PI += PHD.Substring(0, 1)
                PHD = PHD.Substring(1)
            End If
        End While
        Select Case PType
            Case "User"
                ' User entries go through RemoveIC and are then cut to at most 20 characters.
                PI = RemoveIC(PI)
                PI = Mid(PI, 1, 20)
            Case Else
                ' Every other type reverses the interleaved text behind a fixed prefix. For
                ' example, "A1xB2" becomes "Ds0-2Bx1A".
                PI = "Ds0-" + StrReverse(PI)
        End Select
        Return PI
    End Function

End Class
