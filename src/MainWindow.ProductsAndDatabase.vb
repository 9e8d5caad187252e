' Drives the product editor and the database calls it relies on. ProdGroupUpdate sets which
' controls are enabled from the selected group and the access level, and it reloads that group's
' price levels, products and templates. ProdSave then writes each ProductItem as a product row
' plus a productprice row for the chosen price band, and it skips rows whose stored values already
' match. ProdDelete and ProdDeleteGroup remove price rows along with their products. The Cloud
' Client region opens the connection, runs statements and encodes WPF brushes as text so they can
' be stored and rebuilt.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports MySql.Data.MySqlClient
Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' SIndex below zero locks editing. A value of -2 still enables the group name, approve and
    ''' disable buttons, because CanSave is set back to True before those three are set.
    ''' </summary>
    Private Sub ProdGroupUpdate(SIndex As Object)
        STLog.Text = ""
        Dim CanSave As Boolean
        If SIndex < 0 Then
            CanSave = False
        Else
            ' The ninth character of AccessLevel gives the product permission. For example, with
            ' "2" in that position, Val gives 2, which is above 1, so editing is allowed. A "1" or
            ' a non-digit gives 1 or 0, so editing is denied.
            If Val(Mid(AccessLevel, 9, 1)) > 1 Then
                CanSave = True
            Else
                CanSave = False
            End If
        End If
        If ProdGroupList.SelectedIndex < 0 Then
            ProdGroup.Text = ""
            ProdList.Items.Clear()
        Else
            ' Ignore is raised around the programmatic text change and the list refills, and it is
            ' lowered straight after.
            Ignore = True
            ProdGroup.Text = ProdGroupList.SelectedItem.ToString
            Ignore = False
        End If
        ProdGroup.IsEnabled = CanSave
        ProdPriceLevel.IsEnabled = CanSave
        ProdList.IsEnabled = CanSave
        ProdTempList.IsEnabled = CanSave
        ProdAdd.IsEnabled = CanSave
        ProdDel.IsEnabled = CanSave
        If SIndex = -2 Then CanSave = True
        ProdGroup.IsEnabled = CanSave
        ProdApp.IsEnabled = CanSave
        ProdDis.IsEnabled = CanSave
        If Not ProdGroupList.SelectedItem Is Nothing Then
            Ignore = True
            ' Price levels, products and templates are all filtered by the selected group's ID.
            ' The first price level is then selected, so ProdSave has a band to use.
            FillList("ProdPriceLevel", "WHERE PGID=" & GetID(ProdGroupList.SelectedItem), 0)
            ProdPriceLevel.SelectedIndex = 0
            FillList("ProdList", "WHERE PGID=" & GetID(ProdGroupList.SelectedItem), -1)
            FillList("ProdTempList", "WHERE tempobject.BoxRX=" & GetID(ProdGroupList.SelectedItem), -1)
            Ignore = False
        End If
        If Globals.IsEPOS Then
            ProdImportExport.IsEnabled = False
            ProdEPOS.Content = "EPOS Integrated, any changes maybe lost when the system syncs"
        Else
            ProdImportExport.IsEnabled = True
            ProdEPOS.Content = ""
        End If
        ProductA = False
    End Sub

    ''' <summary>
    ''' Returns True if any new product was inserted or any existing one was updated. Items are
    ''' saved in list order, and each item's index becomes its PDOrder.
    ''' </summary>
    Private Function ProdSave(CID As Long, PGID As Long) As Boolean
        Dim OK As Boolean = False
        Dim SQL, SQLL As String
        Dim RowIndex As Long = 0
        Dim DefPriceBand As String = "Default"
        STComboAdd("PRODSAVE", "Saving Products, please wait ...")
        ' With no price level selected, prices are saved under the band name "Default".
        If Not ProdPriceLevel.SelectedItem Is Nothing Then
            DefPriceBand = ProdPriceLevel.SelectedItem.Name
        End If
        For Each Item As ProductItem In ProdList.Items
            Dim ItemPGID As Long = GetID(Item.SelectedItem)
            If Item.PDID = -1 Then
                'we have a new entry
                SQL = "INSERT INTO product (CID,PDName,PDDetail,PGID,PDOrder) VALUES (" & CID & ",'"
                SQL &= Globals.DBs(Item.Title) & "','" & Globals.DBs(Item.Detail) & "'," & ItemPGID & "," & ProdList.Items.IndexOf(Item) & ");"
                ' DBExecute returns nonzero only on success. Globals.DBLID then holds the new
                ' PDID, which both links the price row and is written back to the item, so a later
                ' save takes the update path instead.
                If DBExecute(SQL) <> 0 Then
                    SQLL = "INSERT INTO productprice (CID,PDID,PPPrice1,PPPrice2,PPPrice3,PPSoldOut,PPBCName) VALUES (" & CID & "," & Globals.DBLID & ",'"
                    SQLL &= Globals.DBs(Item.Price1) & "','" & Globals.DBs(Item.Price2) & "','" & Globals.DBs(Item.Price3) & "'," & Item.SoldOut & ",'" & Globals.DBs(DefPriceBand) & "');"
                    Item.PDID = Globals.DBLID
                    DBExecute(SQLL)
                End If
                ' OK is set to True for any new item, even if the insert failed.
                OK = True
            Else
                'we have an existing entry
                Dim TS As String = ItemPGID & Globals.DBs(Item.Title & Item.Price1 & Item.Price2 & Item.Price3 & Item.Detail)
                SQLL = "SELECT CONCAT(product.PGID,product.PDName,productprice.PPPrice1,productprice.PPPrice2,productprice.PPPrice3,product.PDDetail,productprice.PPSoldOut"
                If Item.SoldOut Then
                    TS &= "1"
                Else
                    TS &= "0"
                End If
                ' The order is compared and written only when a positive PGID is passed, so saving
                ' with PGID 0 or less leaves PDOrder unchanged.
                If PGID > 0 Then
                    SQLL &= ",product.PDOrder" : TS &= ProdList.Items.IndexOf(Item)
                End If
                SQLL &= ") FROM product INNER JOIN productprice ON product.PDID = productprice.PDID WHERE product.PDID=" & Item.PDID & " AND productprice.PPBCName='" & Globals.DBs(DefPriceBand) & "';"
                'we have an existing entry that has changed so do an update
                If DBReturnStr(SQLL) <> TS Then
                    SQL = "UPDATE product Set CID=" & CID & ",PDName='" & Globals.DBs(Item.Title) & "',PDDetail='" & Globals.DBs(Item.Detail) & "',PGID=" & ItemPGID
                    If PGID > 0 Then SQL &= ",PDOrder=" & ProdList.Items.IndexOf(Item)
                    SQL &= " WHERE PDID=" & Item.PDID & ";"
                    If DBExecute(SQL) <> 0 Then
                        'Item updated
                        SQLL = "UPDATE productprice Set CID=" & CID & ",PPPrice1='" & Globals.DBs(Item.Price1) & "',PPPrice2='" & Globals.DBs(Item.Price2) & "',PPPrice3='" & Globals.DBs(Item.Price3)
                        SQLL &= "',PPSoldOut=" & Item.SoldOut & " WHERE PDID=" & Item.PDID & " AND PPBCName='" & Globals.DBs(DefPriceBand) & "';"
                        ' The price update sets OK only when it reports success. The product
                        ' update alone does not set it.
                        If DBExecute(SQLL) <> 0 Then If Not OK Then OK = True
                    End If
                End If
            End If
            RowIndex += 1
            ' Reports progress as rows done out of the list count to the PRODSAVE status entry
            ' created above, which is removed before returning.
            STComboUpdate("PRODSAVE", RowIndex, ProdList.Items.Count, "", "", False)
        Next
        Dim retValue As Boolean = OK
        STComboRemove("PRODSAVE")
        Return retValue
    End Function


    Private Sub ProdDelete()
        Dim SQL As String
        ' ProdDelList holds items queued for removal. Each one loses both its product and its
        ' price rows, and the list is emptied afterwards.
        For Each E As ProductItem In ProdDelList
            SQL = "DELETE FROM product WHERE PDID=" & E.PDID
            DBExecute(SQL)
            SQL = "DELETE FROM productprice WHERE PDID=" & E.PDID
            DBExecute(SQL)
        Next
        ProdDelList.Clear()
    End Sub

    Private Sub ProdDeleteGroup(PGID As Long, DeleteGroup As Boolean)
        Dim SQL As String
        ' The group's product IDs are read first, so that their price rows can be deleted before
        ' the product rows that identify them are gone.
        Dim OpenResult As MySqlDataReader = DBRead("Select PDID FROM product WHERE PGID=" & PGID)
        If Not OpenResult Is Nothing Then
            Do While OpenResult.Read
                SQL = "DELETE FROM productprice WHERE PDID=" & OpenResult.GetInt32(0)
                DBExecute(SQL)
            Loop
            OpenResult.Close()
        End If
        SQL = "DELETE FROM product WHERE PGID=" & PGID
        DBExecute(SQL)
        ' With DeleteGroup False, only the group's contents are emptied and the productgroup row
        ' stays.
        If DeleteGroup Then
            SQL = "DELETE FROM productgroup WHERE PGID=" & PGID
            DBExecute(SQL)
        End If
    End Sub


    Private Sub ProdEnable(CID As Long)
        Globals.IsEPOS = False
        ' The customer's EPOS column marks the account as EPOS-integrated whenever it is nonzero.
        ' ProdGroupUpdate reads that flag to lock import and export.
        If DBReturn("Select EPOS FROM customer WHERE CID=" & CID) Then Globals.IsEPOS = True
        Dim CanRender As Boolean = IsUsingRender(CID, False)
        ProdC.IsEnabled = CanRender
        RenderSlider.IsEnabled = CanRender
        TempTB12.IsEnabled = CanRender
    End Sub


#Region " Cloud Client "

    ''' <summary>
    ''' An empty TryHost means the main database. Any other host is treated as a local player, which
    ''' needs no VPN. Returns True only when Globals.ErrMsg is still empty at the end, and each
    ''' failure is reported on the DB status entry.
    ''' </summary>
    Private Function DBConnect(TryHost As String) As Boolean
        Globals.ErrMsg = ""
        If TryHost = "" Then TryHost = Globals.MainDB
        Dim Location As String
        If TryHost = Globals.MainDB Then
            Location = "LorbeFen Main Database"
        Else
            Location = "Local Player"
        End If
        DoST("DB", "Connecting To " & Location)
        ' Any existing share mapping for the previous host is dropped before the connection target
        ' changes.
        If NetworkConn Then NetworkDisconnect("\\" & Globals.DbHost & "\" & Globals.LocalResourcePrefix)
        Globals.DBSetConn(TryHost)
        If TryHost = Globals.MainDB Then
            If InDomain() Then
                If VPNTry() Then
                    Globals.VpnRequired = True
                    If Globals.VPNActive("LorbeFen") Then
                        Globals.ErrMsg = ""
                    Else
                        ' A VPN that is not active is closed and reopened by name, and any error
                        ' text from the open becomes ErrMsg.
                        Globals.VPNClose()
                        Globals.ErrMsg = Globals.VPNOpen("LorbeFen")
                    End If
                Else
                    'VPN does not exist in the domain so assume that IF we have domain access then VPN access is not needed 
                    Globals.VpnRequired = False
                    Globals.ErrMsg = ""
                End If
            Else
                'NOT domain, need VPN, may need domain connection for files if not using Internet for file transfer!
                Globals.VpnRequired = True
                If Globals.VPNActive("LorbeFen") Then
                    Globals.ErrMsg = ""
                Else
                    Globals.VPNClose()
                    Globals.ErrMsg = Globals.VPNOpen("LorbeFen")
                End If
            End If
        Else
            'This is the local player
            Globals.VpnRequired = False
        End If
        ' Even when no error occurred so far, a True result from VPNTry here turns the connect
        ' into a credential failure.
        If Globals.ErrMsg = "" Then
            If VPNTry() Then
                Globals.ErrMsg = "Username Or Password Not correct!"
            End If
        End If
        If Globals.ErrMsg = "" Then
            'We Connected
            If InDomain() Then
                NetworkConn = False
            Else
                NetworkConn = NetworkConnect("\\" & Globals.DbHost & "\" & Globals.LocalResourcePrefix)
            End If
            DoST("DB", "Connected To " & Location)
            Return True
        Else
            'We failed to connect
            DoST("DB", "Could Not connect because " & Globals.ErrMsg)
            Return False
        End If
    End Function

    ''' <summary>
    ''' Returns -1 (True in VB) once the statement runs, and 0 if the VPN is down, DBCheck rejects
    ''' the text or an exception occurs. DBLID and DBCount are reset first, so callers never read
    ''' values left over from an earlier call.
    ''' </summary>
    Private Function DBExecute(SS As String, Optional Item As String = "") As Integer
        Dim RetInt As Integer = 0
        Globals.DBLID = -1 : Globals.DBCount = 0
        If Globals.VPNActive("LorbeFen") Then
            If Globals.DBCheck(SS) Then
                Using DBConn As New MySqlConnection(Globals.DbConnectionString)
                    Try
                        DBConn.Open()
                        Globals.DBCount = (New MySqlCommand(SS, DBConn)).ExecuteNonQuery
                        RetInt = -1
                        ' LAST_INSERT_ID is read on the same connection, because it is tracked per
                        ' connection. A separate connection would not return the ID of this
                        ' insert.
                        Globals.DBLID = (New MySqlCommand("SELECT LAST_INSERT_ID();", DBConn)).ExecuteScalar
                        LogIt(SS)
                        DBConn.Close()
                    Catch MySQLEx As Exception
                        If Not DBConn Is Nothing Then If DBConn.State = ConnectionState.Open Then DBConn.Close()
                        LogIt("FAILED - " & SS & " with " & MySQLEx.Message)
                    End Try
                End Using
            Else
                LogIt("ERROR - " & SS)
            End If
        Else
            DoST("Log", "Lost connection to database, please Logout and try again!")
        End If
        Return RetInt
    End Function

    ''' <summary>
    ''' Encodes a brush as text. A solid brush becomes its colour string. A linear gradient becomes
    ''' "GB" followed by start X|Y, end X|Y, then colour|offset pairs. A radial gradient becomes
    ''' "RB" followed by its colour|offset pairs only. An image brush becomes "IB" followed by
    ''' stretch|tile|viewport right|bottom|source. A null brush or any other brush type gives "".
    ''' </summary>
    Private Function DBGetBrush(tBR As Brush) As String
        Dim TXT As String = ""
        If Not tBR Is Nothing Then
            Select Case tBR.GetType.ToString
                Case "System.Windows.Media.SolidColorBrush" : TXT = tBR.ToString
                Case "System.Windows.Media.LinearGradientBrush"
                    Dim LGB As LinearGradientBrush = tBR
                    TXT = "GB" & LGB.StartPoint.X & "|" & LGB.StartPoint.Y & "|" & LGB.EndPoint.X & "|" & LGB.EndPoint.Y
                    For Each GS As GradientStop In LGB.GradientStops
                        TXT = TXT & "|" & GS.Color.ToString & "|" & GS.Offset
                    Next
                Case "System.Windows.Media.RadialGradientBrush"
                    Dim RGB As RadialGradientBrush = tBR
                    For Each GS As GradientStop In RGB.GradientStops
                        TXT = TXT & "|" & GS.Color.ToString & "|" & GS.Offset
                    Next
                    ' The loop leaves a leading "|", which Mid(TXT, 2) drops. For example,
                    ' "|#FFFF0000|0|#FF0000FF|1" becomes "RB#FFFF0000|0|#FF0000FF|1".
                    TXT = "RB" & Mid(TXT, 2)
                Case "System.Windows.Media.ImageBrush"
                    Dim BX As ImageBrush = tBR
                    If Not BX.ImageSource Is Nothing Then
                        TXT = "IB" & BX.Stretch.ToString & "|" & BX.TileMode.ToString & "|" & BX.Viewport.Right & "|" & BX.Viewport.Bottom & "|" & GetSource(BX.ImageSource.ToString)
                    Else
                        TXT = "IB" & BX.Stretch.ToString & "|" & BX.TileMode.ToString & "|" & BX.Viewport.Right & "|" & BX.Viewport.Bottom & "|"
                    End If
            End Select
        End If
        Return TXT
    End Function

    ''' <summary>
    ''' Builds a ",Field='value'" fragment for an SQL SET list. Placeholder loading and missing
    ''' images count as empty. For a new record (ID -1) the fragment is always produced, even when
    ''' empty. For an existing record an empty value produces no fragment, so the stored brush is
    ''' left as it is.
    ''' </summary>
    Private Function DBGetBrushCheck(Field As String, tBr As Brush, ID As Long) As String
        Dim Sec As String = DBGetBrush(tBr)
        If Sec.ToUpper.Contains(Globals.LocalResourcePrefix & "/LOADING.PNG") Or Sec.ToUpper.Contains(Globals.LocalResourcePrefix & "/MISSING.PNG") Then Sec = ""
        If ID = -1 Then
            Sec = "," & Field & "='" & Globals.DBs(Sec) & "'"
        Else
            If Sec <> "" Then
                Sec = "," & Field & "='" & Globals.DBs(Sec) & "'"
            End If
        End If
        Return Sec
    End Function

    ''' <summary>
    ''' Maps the first row by column position: ID, Name, Value, Data, Type, Tag. Null columns keep
    ''' their defaults. No row, a rejected query or an error all return ID -1 with an empty name.
    ''' </summary>
    Private Function DBReadSingle(SelTxt) As ListClass
        Dim RetCL As New ListClass(-1, "")
        If Globals.VPNActive("LorbeFen") Then
            If Globals.DBCheck(SelTxt) Then
                Using DBConn As New MySqlConnection(Globals.DbConnectionString)
                    Try
                        DBConn.Open()
                        Dim OpenResult As MySqlDataReader = (New MySqlCommand(SelTxt, DBConn)).ExecuteReader
                        If OpenResult.HasRows Then
                            OpenResult.Read()
                            RetCL.ID = OpenResult.GetInt32(0)
                            If Not OpenResult.IsDBNull(1) Then RetCL.Name = OpenResult.GetString(1)
                            If Not OpenResult.IsDBNull(2) Then RetCL.Value = OpenResult.GetInt32(2)
                            If Not OpenResult.IsDBNull(3) Then RetCL.Data = OpenResult.GetString(3)
                            If Not OpenResult.IsDBNull(4) Then RetCL.Type = OpenResult.GetString(4)
                            If Not OpenResult.IsDBNull(5) Then RetCL.Tag = OpenResult.GetString(5)
                        End If
                        DBConn.Close()
                    Catch MySQLEx As Exception
                        If Not DBConn Is Nothing Then If DBConn.State = ConnectionState.Open Then DBConn.Close()
                        Globals.LogItDo("FAILED - " & SelTxt & " with " & MySQLEx.Message)
                    End Try
                End Using
            Else
                Globals.LogItDo("ERROR - " & SelTxt)
            End If
        Else
            DoST("Log", "Lost connection to database, please Logout and try again!")
        End If
        Return RetCL
    End Function

    ''' <summary>
    ''' DBRead, DBReturn and DBReturnStr pass the query to the matching Globals routine, then show
    ''' any ErrMsg it left on the STLog status.
    ''' </summary>
    Private Function DBRead(SelTxt) As MySqlDataReader
        DBRead = Globals.DBReadDo(SelTxt)
        If Globals.ErrMsg.Length > 0 Then DoST("STLog", Globals.ErrMsg)
    End Function
    Private Function DBReturn(SelTxt) As Long
        DBReturn = Globals.DBReturnDo(SelTxt)
        If Globals.ErrMsg.Length > 0 Then DoST("STLog", Globals.ErrMsg)
    End Function
    Private Function DBReturnStr(SelTxt) As String
        DBReturnStr = Globals.DBReturnStrDo(SelTxt)
        If Globals.ErrMsg.Length > 0 Then DoST("STLog", Globals.ErrMsg)
    End Function

    ''' <summary>
    ''' Reverses DBGetBrush. A null, DBNull or empty value gives Transparent. The first two
    ''' characters choose the brush type, and any other text not starting with "#" also becomes
    ''' Transparent.
    ''' </summary>
    Private Function DBSetBrush(Ttxt As Object, Name As String, BType As String) As Brush
        Dim tBr As Brush = Brushes.Transparent
        Dim Sec As String = "" : If Not Ttxt Is Nothing AndAlso Ttxt.GetType.ToString <> "System.DBNull" Then Sec = Ttxt
        If Sec <> "" Then
            Select Case Sec.Substring(0, 2)
                Case "GB"
                    Dim LGB As New LinearGradientBrush
                    Dim Vals() As String = Sec.Substring(2).Split("|")
                    LGB.StartPoint = New Point(Val(Vals(0)), Val(Vals(1)))
                    LGB.EndPoint = New Point(Val(Vals(2)), Val(Vals(3)))
                    ' Stops are read as pairs from index 4. For example,
                    ' "GB0|0|1|1|#FFFF0000|0|#FF0000FF|1" gives start (0,0), end (1,1), red at
                    ' offset 0 and blue at offset 1.
                    For XX As Long = 4 To Vals.Count - 1 Step 2
                        LGB.GradientStops.Add(New GradientStop(ColorConverter.ConvertFromString(Vals(XX)), Val(Vals(XX + 1))))
                    Next
                    tBr = LGB
                Case "RB"
                    Dim RGB As New RadialGradientBrush
                    Dim Vals() As String = Sec.Substring(2).Split("|")
                    For XX As Long = 0 To Vals.Count - 1 Step 2
                        RGB.GradientStops.Add(New GradientStop(ColorConverter.ConvertFromString(Vals(XX)), Val(Vals(XX + 1))))
                    Next
                    tBr = RGB
                Case "IB"
                    Dim IGB As New ImageBrush
                    Dim Vals() As String = Sec.Substring(2).Split("|")
                    Select Case Vals(0)
                        Case "None" : IGB.Stretch = Stretch.None
                        Case "Fill" : IGB.Stretch = Stretch.Fill
                        Case "Uniform" : IGB.Stretch = Stretch.Uniform
                        Case "UniformToFill" : IGB.Stretch = Stretch.UniformToFill
                    End Select
                    Select Case Vals(1)
                        Case "None" : IGB.TileMode = TileMode.None
                        Case "Tile" : IGB.TileMode = TileMode.Tile
                        Case "FlipX" : IGB.TileMode = TileMode.FlipX
                        Case "FlipY" : IGB.TileMode = TileMode.FlipY
                        Case "FlipXY" : IGB.TileMode = TileMode.FlipXY
                    End Select
                    ' The stored right and bottom values become the tile width and height relative
                    ' to the painted area, with the tile anchored at 0,0.
                    IGB.ViewportUnits = BrushMappingMode.RelativeToBoundingBox
                    IGB.Viewport = New Rect(0, 0, Val(Vals(2)), Val(Vals(3)))
                    ' The image source is resolved through DoUri with the element name and type.
                    ' When no URI comes back, the brush keeps its stretch and tile settings but
                    ' has no image.
                    Dim ImgURI = DoUri(Vals(4), Name, BType, Nothing)
                    If Not ImgURI Is Nothing Then IGB.ImageSource = GetBitMap(ImgURI)
                    tBr = IGB
                Case Else
                    If Sec.Substring(0, 1) <> "#" Then Sec = Brushes.Transparent.ToString
                    tBr = New SolidColorBrush(ColorConverter.ConvertFromString(Sec))
            End Select
        End If
        Return tBr
    End Function

    ''' <summary>
    ''' Builds a 120 by 16 swatch labelled with the colour name. The listed dark colours get white
    ''' text so the label stays readable. A name the converter rejects gives a transparent
    ''' background instead of an exception.
    ''' </summary>
    Private Function AddColour(ColourName As String) As TextBlock
        Dim BC As New BrushConverter
        Dim B As New TextBlock
        B.Height = 16 : B.Width = 120
        B.Padding = New System.Windows.Thickness(2)
        B.Text = ColourName
        If ColourName = "Black" Or ColourName = "DarkBlue" Or ColourName = "Indigo" Or ColourName = "MidnightBlue" Or ColourName = "Navy" Then
            B.Foreground = Brushes.White
        End If
        Try
            B.Background = BC.ConvertFromString(ColourName)
        Catch ex As Exception
            B.Background = Brushes.Transparent
        End Try
        Return B
    End Function

    Private Sub ADTask(Type As String, ID As String, Title As String)
        ' Queues a MOD row with the type and ID joined in Item. Only if the insert succeeds is
        ' RPBW_Start called, with the new row's ID from DBLID.
        Dim SQL As String = "INSERT INTO mods SET Type='MOD',Command='" & Globals.DBs(Title) & "',Item='" & Globals.DBs(Type) & Globals.DBs(ID) & "',PID=" & GetRendPID & ";"
        If DBExecute(SQL) Then RPBW_Start(Globals.DBLID, Title, Type, GetRendPID)
    End Sub

    Private Sub BDCChange(Itm As String, Cmd As String, ID As Long)
        ' Item is "BDC", then the command, then the ID with no separator, queued under the same
        ' render PID as ADTask.
        DBExecute("INSERT INTO mods SET Type='MOD',Command='LorbeFen Cloud " & Globals.DBs(Itm) & "',Item='BDC" & Globals.DBs(Cmd) & ID & "',PID=" & GetRendPID & ";")
    End Sub
    Private Sub BDLogoHelp()
        Try
            ' The helper executable is looked for in the application's own folder. A launch
            ' failure is reported on the status log instead of being thrown.
            Process.Start(My.Application.Info.DirectoryPath & "\LorbeFenRemoteSupport.exe")
        Catch ex As Exception
            DoST("STLog", "Failed to launch remote access help!")
        End Try
    End Sub
#End Region


End Class
