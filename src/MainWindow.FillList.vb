Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Partial Public Class MainWindow
    Inherits Window
    ''' <summary>
    ''' Empties the control in Tabs named UC, builds a query for that list, and adds one item per
    ''' row in a form that depends on UC. It then picks a selection from SelID. With SelID = 0,
    ''' defaults apply (the current host, or the only item). With SelID &gt; 0, the row whose first
    ''' column equals SelID is selected. With SelID &lt; 0, it is a 1-based index, so -3 selects
    ''' index 2 when there are at least three items.
    ''' </summary>
    Private Sub FillList(UC As String, Optional WH As String = "", Optional SelID As Long = 0) ' Fill Screen with List for WindowLocal
        Dim SQL As String = ""
        ' FoundID is the index of the item just added and NewID the index to select, where -1
        ' means none. mo and ScheR drive the ScheDigiList colour cycle. TextEnd counts rows from 1
        ' and grows after every row.
        Dim FoundID As Long = -1, NewID As Long = -1, mo As Integer = 0, HQ As String = ""
        Dim TextEnd As Integer = 1, ColNo As Integer = 0, ScheR As Integer = 190
        ' CCID comes from the customer picked in SelCust. Several cases filter on it only when it
        ' is above 1 (or above 0), so lower values leave those lists unfiltered.
        Dim CCID = GetID(SelCust.SelectedItem)
        Dim CustName As String = ""
        ' DTPL and PGN are only used by ProdList: DTPL caches the customer's productprice rows and
        ' PGN names the price level looked up in it.
        Dim DTPL As New DataTable
        Dim PGN As String = "Default"
        ' Every case that adds a condition starts WH with "WHERE" when the caller passed nothing,
        ' or else appends " AND ...". This keeps the caller's own conditions, so WH = "" with CCID
        ' = 5 on UserCust gives "WHERE CID=5".
        Select Case UC '>Main List - Load data for the SQL query
            Case "SelCust" : SQL = "SELECT CID,Name FROM customer " & Trim(WH) & " ORDER BY Name"
            ' The customer filter is added only when CCID is above 1.
            Case "UserCust", "CustList", "DigiCID" : If CCID > 1 Then If WH = "" Then WH = "WHERE CID=" & CCID Else WH = WH & " AND CID=" & CCID
                SQL = "SELECT CID,Name FROM customer " & Trim(WH) & " ORDER BY Name"
            Case "TempCID" : SQL = "SELECT CID,Name FROM customer " & Trim(WH) & " ORDER BY Name"
            Case "SelPlay" : SQL = "SELECT PID,Name,IPAddress,CID,MainControl FROM playlist " & Trim(WH) & " ORDER BY Name"
            ' UID > 1 is always required, and the customer filter only when CCID > 1. For example,
            ' WH = "WHERE FullName LIKE 'A%'" with CCID = 7 becomes "... AND UID > 1 AND
            ' user.CID=7".
            Case "UserList" : If CCID > 1 Then If WH = "" Then WH = "WHERE UID > 1 AND user.CID=" & CCID Else WH = WH & " AND UID > 1 AND user.CID=" & CCID _
                    Else If WH = "" Then WH = "WHERE UID > 1" Else WH = WH & " AND UID > 1"
                SQL = "SELECT UID,FullName,UserName FROM user LEFT JOIN customer ON user.CID = customer.CID " & Trim(WH) & " ORDER BY FullName"
            Case "CustLicType" : SQL = "SELECT LID,Item FROM custlic " & Trim(WH) & " ORDER BY Item"
            Case "CustSubType" : SQL = "SELECT LSID,SubType FROM custsub " & Trim(WH) & " ORDER BY SubType"
            Case "SiteList" : SQL = "SELECT SID,Name,PostCode,HQ FROM custsite " & Trim(WH) & " ORDER BY HQ,Name"
            ' SiteStatus ignores WH and the selected customer.
            Case "SiteStatus" : SQL = "SELECT CSID,CSStatus FROM custpaystatus WHERE CSID>0 ORDER BY CSID"
            ' The CID filter is added whatever CCID is, including 0 or below.
            Case "DigiList", "ScheDigiList" : If WH = "" Then WH = "WHERE CID=" & CCID Else WH = WH & " AND CID=" & CCID
                SQL = "SELECT DID,Name FROM digital " & Trim(WH) & " ORDER BY Name"
            ' The read loop takes these columns by position (0, 1, 3, 4, 5, 7, 8, 9, 10, 11), so
            ' the SELECT order must not change.
            Case "DigiSignList" : SQL = "SELECT" & " digilist.DLID" & ",template.Name" & ",digilist.OLevel" & ",digilist.RunTime" & ",digilist.Transition" & ",digilist.TransSecs" & ",digilist.DID" & ",digilist.TID" & ",customer.Name" & ",template.Main" & ",template.STID" & ",template.CID" & " FROM (digilist LEFT JOIN template ON ((digilist.TID = template.TID))) LEFT JOIN customer ON ((customer.CID = template.CID)) " _
                    & Trim(WH) & " ORDER BY OLevel"
            ' This case filters when CCID is above 0, unlike the CCID > 1 cases.
            Case "DigiTempList" : If CCID > 0 Then If WH = "" Then WH = "WHERE template.CID=" & CCID Else WH = WH & " AND template.CID=" & CCID
                SQL = "SELECT template.TID" & ", template.Name" & ", template.CID" & ", customer.Name AS Customer" & ",template.Main" & ",template.STID" & " FROM template LEFT JOIN customer ON customer.CID = template.CID " & Trim(WH) & " ORDER BY Name"
            Case "SchePlayList" : If WH = "" Then WH = "WHERE CID=" & CCID Else WH = WH & " AND CID=" & CCID
                SQL = "SELECT PID,Name,ScreenNo FROM playlist " & Trim(WH) & " ORDER BY Name"
            ' When TempListShowAll is checked, templates of CID 1 are OR-ed in. The parentheses
            ' keep that OR apart from the caller's WH, so CCID = 4 with WH = "" gives "WHERE
            ' (template.CID=1 OR template.CID=4)".
            Case "TempList" : Dim CIDSel As String
                If CCID > 0 Then
                    CIDSel = "(template.CID=1 OR "
                    If TempListShowAll.IsChecked = False Then CIDSel = "("
                    If WH = "" Then WH = "WHERE " & CIDSel & "template.CID=" & CCID & ")" Else WH = WH & " AND " & CIDSel & "template.CID=" & CCID & ")"
                End If
                SQL = "SELECT template.TID" & ", template.Name" & ", template.CID" & ", customer.Name AS Customer" & ",template.Main" & ",template.STID" & " FROM template LEFT JOIN customer ON customer.CID = template.CID " & Trim(WH) & " ORDER BY Name"
            Case "TempObject" : SQL = "SELECT OID,Name FROM tempobject " & Trim(WH) & " ORDER BY OLevel"
            ' PID > 0 is always required, and the customer filter only when CCID > 1.
            Case "PlayList" : If CCID > 1 Then If WH = "" _
                Then WH = "WHERE PID>0 AND CID=" & CCID Else WH = WH & " AND PID>0 AND CID=" & CCID _
                    Else If WH = "" Then WH = "WHERE PID>0" Else WH = WH & " AND PID>0"
                ' Only on the MainDB host is State selected, as column 8, and the state-ordering
                ' toggle shown. The read loop relies on this when it fills PlayerState.
                If DbHost = MainDB Then
                    SQL = "SELECT `player`.`PID`,`player`.`Name`,`player`.`ScreenNo`,`customerlist`.`CustName`,`player`.`LastConnect`,`player`.`MainControl`,`player`.`IPAddress`,`customerlist`.`CID`,`player`.`State` FROM (`player` left join `customerlist` on((`customerlist`.`SID` = `player`.`SID`))) " & Trim(WH)
                    PlayListOBState.Visibility = Visibility.Visible
                Else
                    SQL = "SELECT `player`.`PID`,`player`.`Name`,`player`.`ScreenNo`,`customerlist`.`CustName`,`player`.`LastConnect`,`player`.`MainControl`,`player`.`IPAddress`,`customerlist`.`CID` FROM (`player` left join `customerlist` on((`customerlist`.`SID` = `player`.`SID`))) " & Trim(WH)
                    PlayListOBState.Visibility = Visibility.Collapsed
                End If
                ' Ordering by State or by Name follows the toggle's checked state.
                If PlayListOBState.IsChecked Then SQL &= " ORDER BY State,Name" Else SQL &= " ORDER BY Name"
                ' Without an explicit SelID, the PID of the player selected in SelPlay is used, so
                ' that row is reselected by the match at the end of the read loop.
                If SelID = 0 AndAlso SelPlay.SelectedItem IsNot Nothing Then SelID = SelPlay.SelectedItem.ID
            Case "PlaySID" : If CCID > 1 Then If WH = "" Then WH = "WHERE CID=" & CCID Else WH = WH & " AND CID=" & CCID
                SQL = "SELECT SID,CustName,Name,PostCode,CID FROM customerlist " & Trim(WH) & " ORDER BY CustName,Name"
            ' All fourteen screen-size lists share one query and ignore WH.
            Case "PlaySize1", "PlaySize2", "PlaySize3", "PlaySize4", "PlaySize5", "PlaySize6", "PlaySize7", "PlaySize8", "PlaySize9", "PlaySize10", "PlaySize11", "PlaySize12", "PlaySize13", "PlaySize14" : SQL = "SELECT STID,ScrnDesc FROM screentype ORDER BY ScrnX DESC"
            ' Unit lists take WH as their only filter and have no ORDER BY.
            Case "PlayUnitList1", "PlayUnitList2", "PlayUnitList3", "PlayUnitList4", "PlayUnitList5", "PlayUnitList6", "PlayUnitList7", "PlayUnitList8", "PlayUnitList9", "PlayUnitList10", "PlayUnitList11", "PlayUnitList12", "PlayUnitList13", "PlayUnitList14" : SQL = "SELECT PUID,DeviceID FROM playunit " & Trim(WH)
            ' This query uses a fixed CID and ignores WH and the selected customer.
            Case "PlayDemoTID" : SQL = "SELECT TID,Name FROM template WHERE CID=15 ORDER BY Name"
            ' WH gets a leading space here; the Trim below removes it.
            Case "ProdGroupList", "SelectGroupV" : If WH = "" Then WH = " WHERE CID=" & CCID Else WH = WH & " AND CID=" & CCID
                SQL = "SELECT PGID,PGName FROM productgroup " & Trim(WH) & " ORDER BY PGName;"
            ' Grouping by PPBCName makes each price-level name appear once, with one PPID for it.
            Case "ProdPriceLevel", "SelectPriceV" : SQL = "SELECT productprice.PPID" & ", productprice.PPBCName" _
             & " FROM " _
             & "product RIGHT JOIN productprice ON product.PDID = productprice.PDID " _
             & Trim(WH) & " GROUP BY productprice.PPBCName" _
             & " ORDER BY productprice.PPBCName;"
            ' The single-line If has three branches. Empty WH gets a CID filter and no ORDER BY.
            ' WH containing PGID is ordered by PDOrder. Any other WH is ordered by PDName.
            Case "ProdList" : If WH = "" Then WH = " WHERE CID=" & CCID : SQL = "SELECT * FROM product " & Trim(WH) Else _
                    If WH.Contains("PGID") Then WH &= " AND CID=" & CCID : SQL = "SELECT * FROM product " & Trim(WH) & " ORDER BY PDOrder;" _
                    Else WH &= " AND CID=" & CCID : SQL = "SELECT * FROM product " & Trim(WH) & " ORDER BY PDName;"
                ' All price rows of the selected customer are loaded once into DTPL, so each
                ' product row can look up its prices in memory. If DBRead returns Nothing, DTPL
                ' stays empty and no prices are set.
                Dim CDR = DBRead("SELECT * FROM productprice Where CID=" & SelCust.SelectedItem.ID)
                If CDR IsNot Nothing Then
                    DTPL.Load(CDR)
                    CDR.Close()
                End If
                ' The chosen price level replaces "Default" only when ProdPriceLevel has a
                ' selection.
                If ProdPriceLevel.SelectedItem IsNot Nothing Then PGN = ProdPriceLevel.SelectedItem.Name
            ' WH is appended untrimmed and followed directly by " AND ...", so the caller must
            ' pass a WH that already holds a WHERE clause.
            Case "ProdTempList" : SQL = "SELECT DISTINCT tempobject.TID,template.Name FROM tempobject LEFT JOIN template ON tempobject.TID = template.TID " & WH &
                    " AND tempobject.Type Like 'Product%' AND template.CID=" & GetID(SelCust.SelectedItem) & ";"
        End Select
        ' For template lists, CustName is the name of customer CID 1 passed through RemoveFile. It
        ' is used as the preview folder for rows that belong to that customer or whose name begins
        ' with a non-alphanumeric character.
        Select Case UC
            Case "DigiSignList", "DigiTempList", "TempList" : CustName = RemoveFile(DBReturnStr("SELECT Name FROM customer WHERE CID=1"))
        End Select
        ' UC must be the name of a control reachable through Tabs.FindName, because every later
        ' step goes through that lookup.
        Tabs.FindName(UC).Items.Clear()

        ' SelPlay always starts with a fixed entry of ID 0, Data MainDB and Type "0". With SelID =
        ' 0 it is chosen when the current host is MainDB, unless a later row overrides NewID.
        If UC = "SelPlay" Then
            FoundID = Tabs.FindName(UC).Items.Add(New ListClass(0, "LorbeFen Main Database that Uploads to your Player"))
            Tabs.FindName(UC).Items(FoundID).Data = MainDB : Tabs.FindName(UC).Items(FoundID).Type = "0"
            If SelID = 0 And MainDB = DbHost Then NewID = FoundID
        End If
        ' Tag mirrors the selected index and stays -1 until a selection is made below.
        Tabs.FindName(UC).Tag = -1
        ' When DBRead returns Nothing, the list keeps only what was added before this point.
        Dim DR = DBRead(SQL)
        If DR IsNot Nothing Then
            ' On any read error the reader and connection are closed and the exception is rethrown
            ' to the caller.
            Try
            Do While DR.Read()
                Select Case UC
                    Case "DigiSignList" '>Digital Sign List - Main - Digital Sign and the Content for the Player
                        ' Fields come by position: DLID, template Name, RunTime, Transition,
                        ' TransSecs and TID.
                        Dim DLI As New DigiTempListItem(DR.GetInt32(0), DR.GetString(1), DR.GetInt32(3), DR.GetString(4), DR.GetInt32(5), DR.GetInt32(7))
                        ' For a selected customer above 1, rows with a non-alphanumeric first
                        ' letter or template CID 1 take their preview from the CustName folder.
                        ' All other rows use the row's own customer folder. The path is \\DbHost\
                        ' followed by LocalResourcePrefix, PreviewPath, the folder, and the name
                        ' plus ".mp4".
                        If SelCust.SelectedItem.ID > 1 Then
                            If IsNonAlphanumeric(DLI.DigiName.Substring(0, 1)) Or DR.GetInt32(11) = 1 Then
                                DLI.ToolTip = FillListAddPreview("\\" & DbHost & "\" & LocalResourcePrefix & PreviewPath & "\" & CustName & "\" & RemoveFile(DR.GetString(1)) & ".mp4", DR.GetInt32(9), DR.GetInt16(10))
                            Else
                                DLI.ToolTip = FillListAddPreview("\\" & DbHost & "\" & LocalResourcePrefix & PreviewPath & "\" & RemoveFile(DR.GetString(8)) & "\" & RemoveFile(DR.GetString(1)) & ".mp4", DR.GetInt32(9), DR.GetInt16(10))
                            End If
                        Else
                            DLI.ToolTip = FillListAddPreview("\\" & DbHost & "\" & LocalResourcePrefix & PreviewPath & "\" & RemoveFile(DR.GetString(8)) & "\" & RemoveFile(DR.GetString(1)) & ".mp4", DR.GetInt32(9), DR.GetInt16(10))
                        End If
                        ' Only tooltips tagged "VideoTT" get the video handlers.
                        If DLI.ToolTip.tag = "VideoTT" Then DigiTempListItemAddHandlers(DLI)
                        FoundID = Tabs.FindName(UC).Items.Add(DLI)
                    ' A null LastConnect gives a Nothing date, and a null IPAddress leaves the
                    ' property unset. Tag keeps the PID.
                    Case "PlayList" : Dim PLI As New PlayListItem() '>Player(Main List on the FrontView of Play)
                        If Not DR.IsDBNull(4) Then PLI.PlayerDate = DR.GetDateTime(4) Else PLI.PlayerDate = Nothing
                        PLI.PlayerName = DR.GetValue(1)
                        PLI.PlayerScreens = DR.GetValue(2)
                        PLI.PlayerType = DR.GetInt16(5)
                        If Not DR.IsDBNull(6) Then PLI.PlayerIPAddress = DR.GetString(6)
                        PLI.CID = DR.GetInt32(7)
                        ' State exists only in the MainDB query, so other hosts show "(local)".
                        If DbHost = MainDB Then PLI.PlayerState = DR.GetValue(8) Else PLI.PlayerState = "(local)"
                        PLI.CustomerName = DR.GetValue(3)
                        PLI.Tag = DR.GetValue(0)
                        FoundID = Tabs.FindName(UC).Items.Add(PLI)
                    Case "SelPlay" '>DrivePlayer
                        ' MainControl (column 4) decides the entry. Onsite players and the virtual
                        ' types are added. Recorder, RenderM and RenderW are skipped with FoundID
                        ' = -2, so a SelID match on them gives NewID = -2 and nothing is selected.
                        Select Case DR.GetInt16(4)
                            Case Globals.Player '>Player (PlayList on the FrontView)
                                FoundID = Tabs.FindName(UC).Items.Add(New ListClass(DR.GetValue(0), "Actual Onsite Player " & DR.GetValue(1)))
                                ' Data holds the IP address and Value the CID, or 0 when null.
                                ' Type is made by Str, which puts a leading space before positive
                                ' numbers (3 becomes " 3").
                                Tabs.FindName(UC).Items(FoundID).Data = DR.GetValue(2).ToString
                                Tabs.FindName(UC).Items(FoundID).Type = Str(DR.GetInt16(4))
                                If Not DR.IsDBNull(3) Then Tabs.FindName(UC).Items(FoundID).Value = DR.GetInt32(3) Else Tabs.FindName(UC).Items(FoundID).value = 0
                                ' With SelID = 0, the entry whose IP equals DbHost is chosen, and
                                ' a later match overrides the fixed main entry.
                                If SelID = 0 And DR.GetValue(2).ToString = DbHost Then NewID = FoundID
                            Case Globals.USB, Globals.Device, Globals.Demo, Globals.Proof, Globals.DemoRend, Globals.DeviceRend, Globals.USBRend '>Virtual Player (Demo, Device, USB)
                                FoundID = Tabs.FindName(UC).Items.Add(New ListClass(DR.GetValue(0), "Virtual Player " & DR.GetValue(1)))
                                Tabs.FindName(UC).Items(FoundID).Data = DR.GetValue(2).ToString
                                Tabs.FindName(UC).Items(FoundID).Type = Str(DR.GetInt16(4))
                                If Not DR.IsDBNull(3) Then Tabs.FindName(UC).Items(FoundID).Value = DR.GetInt32(3) Else Tabs.FindName(UC).Items(FoundID).value = 0
                                If SelID = 0 And DR.GetValue(2).ToString = DbHost Then NewID = FoundID
                                ' SelID = -1 reselects the virtual player whose label equals the
                                ' saved LastText. The negative-index fallback below is used only
                                ' when no such match sets NewID.
                                If SelID = -1 And My.Settings.LastText = "Virtual Player " & DR.GetValue(1) Then NewID = FoundID
                            Case Globals.Recorder, Globals.RenderM, Globals.RenderW
                                FoundID = -2
                        End Select
                    Case "ScheDigiList" '>Daily Schedule Timers
                        ' TextEnd is 1 only on the first row, so the clear entry (-1) and the
                        ' not-trading entry (0) are added just once, and only when the query
                        ' returns rows.
                        If TextEnd = 1 Then
                            Tabs.FindName(UC).Items.Add(FillListAddSD(Brushes.Transparent.ToString, "(--) Clear Data from Screen", -1))
                            Tabs.FindName(UC).Items.Add(FillListAddSD(Brushes.Gray.ToString, "(00) Not Trading Period", 0))
                        End If
                        ' The colour is "#", then ScheR in hex, then ScheCList(mo) from character
                        ' 3 on. The label is "(01) Name" and onward.
                        Tabs.FindName(UC).Items.Add(FillListAddSD("#" & ScheR.ToString("x") & ScheCList(mo).Substring(3), "(" & TextEnd.ToString("00") & ") " & DR.GetString(1), DR.GetInt32(0)))
                        ' After each full pass of ScheCList, ScheR drops by 30: 190, 160, 130,
                        ' 100, 70. The next step, 40, is below 60 and resets it to 190, so there
                        ' are five shades.
                        mo += 1 : If mo = ScheCList.Count Then mo = 0 : ScheR -= 30
                        If ScheR < 60 Then ScheR = 190
                    Case "SiteList" '>Site List
                        ' The label is "Name - PostCode", with " (main)" added when HQ is 1.
                        HQ = DR.GetString(1) & " - " & DR.GetString(2)
                        If DR.GetInt16(3) = 1 Then HQ = HQ & " (main)"
                        FoundID = Tabs.FindName(UC).Items.Add(New ListClass(DR.GetValue(0), HQ))
                    Case "PlaySID" '> Player List
                        ' The label is "CustName - Name - PostCode", with the customer name and
                        ' CID also passed to the item.
                        FoundID = Tabs.FindName(UC).Items.Add(New ListClass(DR.GetValue(0), DR.GetString(1) & " - " & DR.GetString(2) & " - " & DR.GetString(3), "", DR.GetString(1), DR.GetInt32(4)))
                    Case "PlaySize1", "PlaySize2", "PlaySize3", "PlaySize4", "PlaySize5", "PlaySize6", "PlaySize7", "PlaySize8", "PlaySize9", "PlaySize10", "PlaySize11", "PlaySize12", "PlaySize13", "PlaySize14" '>PlayerList - Screens Size
                        ' The item ID is the 1-based row position, TextEnd, and the STID is passed
                        ' as the third argument.
                        FoundID = Tabs.FindName(UC).Items.Add(New ListClass(TextEnd, DR.GetString(1), DR.GetString(0), ""))
                    Case "PlayUnitList1", "PlayUnitList2", "PlayUnitList3", "PlayUnitList4", "PlayUnitList5", "PlayUnitList6", "PlayUnitList7", "PlayUnitList8", "PlayUnitList9", "PlayUnitList10", "PlayUnitList11", "PlayUnitList12", "PlayUnitList13", "PlayUnitList14" '>PlaySize - Player Units
                        FoundID = Tabs.FindName(UC).Items.Add(FillListAddTB(Brushes.Transparent.ToString, DR.GetString(1), DR.GetString(0)))
                    Case "TempList", "DigiTempList" '>TemplateList
                        ' Columns by position are TID, Name, CID, Customer, Main and STID.
                        Dim TB = FillListAddTB(Brushes.Transparent.ToString, DR.GetString(1), DR.GetInt32(0))
                        ' The colon statements belong to the innermost Then, so this highlight
                        ' needs MainDB, a customer above 1 and template CID 1 all together.
                        If DbHost = MainDB Then If SelCust.SelectedItem.ID > 1 Then If DR.GetInt32(2) = 1 Then TB.Foreground = Brushes.Green : TB.FontWeight = FontWeights.Bold
                        If SelCust.SelectedItem.ID > 1 Then
                            ' For a customer above 1, shared or symbol-named templates are
                            ' highlighted in green bold and previewed from the CustName folder.
                            ' All others use their own customer's folder.
                            If IsNonAlphanumeric(TB.Text.Substring(0, 1)) Or DR.GetInt32(2) = 1 Then
                                TB.Foreground = Brushes.Green : TB.FontWeight = FontWeights.Bold

                                TB.ToolTip = FillListAddPreview("\\" & DbHost & "\" & LocalResourcePrefix & PreviewPath & "\" & CustName & "\" & RemoveFile(DR.GetString(1)) & ".mp4", DR.GetInt32(4), DR.GetInt16(5))
                            Else
                                TB.ToolTip = FillListAddPreview("\\" & DbHost & "\" & LocalResourcePrefix & PreviewPath & "\" & RemoveFile(DR.GetString(3)) & "\" & RemoveFile(DR.GetString(1)) & ".mp4", DR.GetInt32(4), DR.GetInt16(5))
                            End If
                        Else
                            TB.ToolTip = FillListAddPreview("\\" & DbHost & "\" & LocalResourcePrefix & PreviewPath & "\" & RemoveFile(DR.GetString(3)) & "\" & RemoveFile(DR.GetString(1)) & ".mp4", DR.GetInt32(4), DR.GetInt16(5))
                        End If
                        If TB.ToolTip.tag = "VideoTT" Then
                            AddHandler TB.ToolTipOpening, AddressOf VideoTTOpen
                            AddHandler TB.ToolTipClosing, AddressOf VideoTTClose
                        End If

                        FoundID = Tabs.FindName(UC).Items.Add(TB)
                    Case "ProdList"
                        ' Product columns are read by position from SELECT *: 0 is PDID, 2 the
                        ' title, 6 the detail and 7 the PGID, each null-checked except PDID.
                        Dim PIL As ProductItem = ProdNewItem()
                        PIL.PDID = DR.GetInt32(0)
                        If Not DR.IsDBNull(2) Then PIL.Title = DR.GetString(2)
                        If Not DR.IsDBNull(6) Then PIL.Detail = DR.GetString(6)
                        If Not DR.IsDBNull(7) Then PIL.SetPGID(DR.GetInt32(7))
                        Dim DRFA As DataRow()
                        If DTPL.Rows.Count > 0 Then
                            ' Apostrophes are doubled for the DataTable filter syntax. If the
                            ' chosen level has no row, the Default row is used, so "Happy Hour"
                            ' missing for PDID 12 falls back to PDID 12's Default prices.
                            DRFA = DTPL.Select("PDID=" & PIL.PDID & " AND PPBCName='" & PGN.Replace("'", "''") & "'")
                            If DRFA.Length = 0 And PGN <> "Default" Then DRFA = DTPL.Select("PDID=" & PIL.PDID & " AND PPBCName='Default'")
                            If DRFA.Length > 0 Then
                                If Not DRFA(0).IsNull(3) Then PIL.Price1 = DRFA(0)(3)
                                If Not DRFA(0).IsNull(4) Then PIL.Price2 = DRFA(0)(4)
                                If Not DRFA(0).IsNull(5) Then PIL.Price3 = DRFA(0)(5)
                                ' Columns 3 to 5 fill the three prices only when not null. SoldOut
                                ' is taken from column 6 as it is.
                                PIL.SoldOut = DRFA(0)(6)
                            End If
                        End If
                        FoundID = Tabs.FindName(UC).Items.Add(PIL)
                    Case Else
                        HQ = ""
                        ' Columns 1 to the last are joined with " - ", and Mid(HQ, 4) drops the
                        ' leading separator. A row of (5, "Ann", "ann1") becomes "Ann - ann1", and
                        ' a one-column row gives an empty label.
                        Dim Count As Integer = DR.VisibleFieldCount - 1 : ColNo = 1
                        While ColNo <= Count
                            HQ &= " - " & DR.GetValue(ColNo)
                            ColNo += 1
                        End While
                        HQ = Mid(HQ, 4)
                        If UC = "SiteList" AndAlso DR.GetInt16(3) = 1 Then HQ = HQ & " (main)"
                        FoundID = Tabs.FindName(UC).Items.Add(New ListClass(DR.GetValue(0), HQ))
                        Select Case UC
                            ' SchePlayList keeps ScreenNo in each item's Value.
                            Case "SchePlayList" : Tabs.FindName(UC).Items(FoundID).Value = DR.GetInt32(2)
                        End Select
                End Select
                TextEnd += 1
                ' Int converts the first column for the comparison with SelID, and the last
                ' matching row wins.
                If SelID > 0 AndAlso Int(DR.GetValue(0)) = SelID Then NewID = FoundID
            Loop
            Catch
                DR.Close() : DBTryClose()
                Throw
            End Try
            DR.Close()
        End If
        ' Each ScheDigiList item with a Tag above 0 gets a tooltip of names from digisignlist,
        ' joined by "|" in SQL and split onto lines here. This runs one query per item.
        If Tabs.FindName(UC).Items.Count > 0 Then
            Select Case UC
                Case "ScheDigiList" '>Daily Schedule List
                    For Each SDL As TextBlock In Tabs.FindName(UC).Items
                        If SDL.Tag > 0 Then
                            Dim FN As String = DBReturnStr("SELECT GROUP_CONCAT(Name separator '|') FROM digisignlist WHERE DID =" & SDL.Tag)
                            SDL.ToolTip = FN.Replace("|", vbCrLf)
                        End If
                    Next
            End Select
        Else
            Select Case UC
                ' An empty price-level list still gets a "Default" entry, matching the fallback
                ' name used for product prices.
                Case "ProdPriceLevel" '>PriceLevel for Products
                    Tabs.FindName(UC).Items.Add(New ListClass(0, "Default"))
            End Select
        End If
        ' The connection is closed once both the main read and any tooltip queries are done.
        DBTryClose()
        ' Customer and site pickers with exactly one entry select it when no SelID was given.
        If SelID = 0 And Tabs.FindName(UC).Items.Count = 1 Then
            Select Case UC
                Case "UserCust", "CustList", "TempCID", "DigiCID", "PlaySID" : Tabs.FindName(UC).SelectedIndex = 0
            End Select
        End If
        ' A NewID found during loading wins. Otherwise a negative SelID is used as a 1-based
        ' index, and any error setting it is ignored.
        If NewID > -1 Then
            Tabs.FindName(UC).SelectedIndex = NewID : Tabs.FindName(UC).Tag = NewID
        ElseIf SelID < 0 AndAlso Tabs.FindName(UC).Items.Count > Math.Abs(SelID) - 1 Then
            Try
                Tabs.FindName(UC).SelectedIndex = Math.Abs(SelID) - 1
                Tabs.FindName(UC).Tag = Math.Abs(SelID) - 1
            Catch ex As Exception

            End Try
        End If
        ' DigiTotal runs after the sign list is refilled.
        If UC = "DigiSignList" Then DigiTotal()
        ' Only controls whose type name is exactly ListBox are scrolled to the selection.
        If Tabs.FindName(UC).SelectedItem IsNot Nothing And Tabs.FindName(UC).GetType().ToString = "System.Windows.Controls.ListBox" Then Tabs.FindName(UC).ScrollIntoView(Tabs.FindName(UC).SelectedItem)
        ' DoEvents lets pending UI work run before focus moves to the selected product's
        ' "tbTitle".
        If UC = "ProdList" And Tabs.FindName(UC).SelectedItem IsNot Nothing Then DoEvents() : CType(Tabs.FindName(UC).SelectedItem, ProductItem).SetFocus("tbTitle")
    End Sub
End Class
