' Lets the user load a CSV file, map its columns to product fields, and write the rows into one
' customer's product, productprice and productgroup tables. It also exports that customer's
' products to CSV in the same column layout. Three BackgroundWorkers carry the slow steps: IBGW
' parses the file into the "Import" table of DS, and its completion handler builds a preview grid
' whose top row holds one ComboBox per column. Transfer_Click reads those combos into column
' indexes and a field list for TBGW, which inserts, updates or skips each row, and EBGW writes the
' export. DS, the customer id and the index fields are shared between the UI handlers and the
' workers. Each worker is started only when it is not busy, and the controls stay disabled while
' it runs.
Imports System.ComponentModel
Imports System.Data.DataTable
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Grid
Imports System.Windows.Input
Imports System.Windows.Media
Imports KBCsv
Imports Microsoft.VisualBasic.FileIO.FileSystem
Imports Microsoft.Win32
Imports MySql.Data.MySqlClient

Public Class ImportExport
  ''' <summary>
  ''' IBGW reads the import file, EBGW writes the export file and TBGW transfers rows to the
  ''' database; only TBGW reports progress.
  ''' </summary>
  Private ReadOnly IBGW As New BackgroundWorker
  Private ReadOnly EBGW As New BackgroundWorker
  Private ReadOnly TBGW As New BackgroundWorker
  ''' <summary>
  ''' Holds the "Product" table bound to the product list and the "Import" table built from the CSV;
  ''' an import clears every table in it, including Product.
  ''' </summary>
  Private ReadOnly DS As New DataSet
  ''' <summary>
  ''' Customer id used in every query; it must be set through CID before the window loads, because
  ''' Loaded runs LoadProducts with it.
  ''' </summary>
  Private lCID As Long = 0
  Private bNoHeader As Boolean = False
  ''' <summary>
  ''' Column indexes found by Transfer_Click: -1 means no column was mapped, and IsGroup is -2 when
  ''' a fixed group name is typed in the Group box.
  ''' </summary>
  Private IsCUPID As Integer = -1, IsOrder As Integer = -1, IsGroup As Integer = -1
  ''' <summary>
  ''' Set when DS already holds an "Import" table at load time; the preview then shows every row
  ''' instead of the first ten.
  ''' </summary>
  Private IsTempImport As Boolean = False
  ''' <summary>
  ''' Per-transfer counters written by TBGW_Work and summed into the status text by TBGW_Complete.
  ''' </summary>
  Private ProductAdd, ProductEdit, ProductIgnore, ProductErr As Long
  ''' <summary>
  ''' PGIDUpdate collects the distinct group ids of updated products, as in "|3|7", and is not reset
  ''' between transfers; ExportFile is set by Export_Click and read by the export worker and its
  ''' completion handler.
  ''' </summary>
  Private PGIDUpdate As String = "", GroupName As String = "", sCustomerName As String = "", ExportFile As String = ""

  Public Property CID As Long
    Get
      Return lCID
    End Get
    Set(value As Long)
      lCID = value
    End Set
  End Property
  Public Property CustomerName As String
    Get
      Return sCustomerName
    End Get
    Set(value As String)
      sCustomerName = value
    End Set
  End Property

  ''' <summary>
  ''' Exposed so a caller can place an "Import" table in the set before the window loads, which
  ''' LoadProducts then shows as a pending import.
  ''' </summary>
  Public ReadOnly Property DataSet As DataSet
    Get
      Return DS
    End Get
  End Property

  Private Sub ImportExport_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
    ' Reset here because TBGW_Work stores the fixed group it used in these application properties.
    Application.Current.Properties.Item("PGID") = 0
    Application.Current.Properties.Item("PGName") = ""
    ' Handlers are attached on load, so none of the workers can run before the window has loaded.
    AddHandler IBGW.DoWork, AddressOf IBGW_Work
    AddHandler IBGW.RunWorkerCompleted, AddressOf IBGW_Complete
    AddHandler EBGW.DoWork, AddressOf EBGW_Work
    AddHandler EBGW.RunWorkerCompleted, AddressOf EBGW_Complete
    ' ReportProgress throws unless this flag is set before the worker runs.
    TBGW.WorkerReportsProgress = True
    AddHandler TBGW.DoWork, AddressOf TBGW_Work
    AddHandler TBGW.ProgressChanged, AddressOf TBGW_Progress
    AddHandler TBGW.RunWorkerCompleted, AddressOf TBGW_Complete
    LoadProducts()
  End Sub
  Private Sub ImportExport_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
    ' Any child in ImportGrid means a preview is still waiting to be transferred; answering No
    ' cancels the close.
    If ImportGrid.Children.Count > 0 Then
      If MsgBox("You have Imports waiting to be Transferred!" + vbCrLf + "Do you want to Discard the Imports?", vbQuestion + vbYesNo, "Discard Imports?") = vbNo Then e.Cancel = True
    End If
  End Sub

  Private Sub LoadProducts()
    ' Products without a PDCUPID get the id "BDPD" followed by their PDID, the same form the
    ' export writes and TBGW_Work resolves back to a PDID. Only the 'Default' price row of each
    ' product is read.
    With New MySqlDataAdapter With {.SelectCommand = New MySqlCommand("SELECT if(product.PDCUPID='',concat('BDPD',product.PDID),product.PDCUPID) AS ID, product.PDName, productgroup.PGName, productprice.PPPrice1, productprice.PPPrice2, productprice.PPPrice3, productprice.PPSoldOut, product.PDDetail FROM (product RIGHT JOIN productprice ON product.PDID = productprice.PDID) LEFT JOIN productgroup ON product.PGID = productgroup.PGID WHERE productprice.PPBCName='Default' AND product.CID=" & lCID & ";", Globals.MySqlConn)}
      .Fill(DS, "Product")
    End With
    Product.DataContext = DS.Tables("Product")
    ' The row count is kept in Tag so Export_Click can skip exporting when the customer has no
    ' products.
    Product.Tag = DS.Tables("Product").Rows.Count
    Select Case DS.Tables("Product").Rows.Count
      Case 0
        ProductL.Content = "Product List - No Products"
      Case 1
        ProductL.Content = "Product List - 1 Product"
      Case Else
        ProductL.Content = "Product List - " & DS.Tables("Product").Rows.Count & " Products"
    End Select
    ' When DS already holds an "Import" table, as a caller can supply through the DataSet
    ' property, the file controls are hidden and IBGW_Complete is called directly to build the
    ' preview without reading a file.
    For Each tb As DataTable In DS.Tables
      If tb.TableName = "Import" Then
        Group.Visibility = Visibility.Visible
        GroupL.Visibility = Visibility.Visible
        Import.Visibility = Visibility.Collapsed
        NoHeader.Visibility = Visibility.Collapsed
        IsTempImport = True
        EnableControls(False)
        IBGW_Complete(Nothing, Nothing)
      End If
    Next
  End Sub
  Private Sub NoHeader_Click(sender As Object, e As RoutedEventArgs) Handles NoHeader.Click
    ' Toggling re-reads the last file, kept in Import.Tag, so its first line switches between
    ' header and data.
    bNoHeader = NoHeader.IsChecked.Value
    If ImportGrid.Children.Count > 0 Then
      ' The re-import only happens when a preview exists; otherwise the choice applies to the next
      ' file opened.
      IBGW_Start(Import.Tag)
    End If
  End Sub
  Private Sub Import_Click(sender As Object, e As RoutedEventArgs) Handles Import.Click
    Dim ImportFile As String = OpenFile()
    If ImportFile.Length > 0 Then
      Import.Tag = ImportFile
      IBGW_Start(ImportFile)
    End If
  End Sub
  Private Sub IBGW_Start(ImportFile As String)
    If IBGW.IsBusy = False Then
      EnableControls(False)
      Status.Text = "Importing data, please wait ..."
      IBGW.RunWorkerAsync(ImportFile)
    End If
  End Sub
  ''' <summary>
  ''' Turns all action buttons on or off together and shows the wait cursor while they are off;
  ''' Transfer is included, so handlers that must keep it off set it again after calling this.
  ''' </summary>
  Private Sub EnableControls(State As Boolean)
    If State = True Then
      Mouse.OverrideCursor = Nothing
    Else
      Mouse.OverrideCursor = Cursors.Wait
    End If
    Group.IsEnabled = State
    NoHeader.IsEnabled = State
    Import.IsEnabled = State
    Transfer.IsEnabled = State
    Sample.IsEnabled = State
    Export.IsEnabled = State
    DoEvents()
  End Sub

  Private Sub IBGW_Work(sender As Object, e As DoWorkEventArgs)
    ' The argument is the file path passed from IBGW_Start.
    Dim Reader As New StreamReader(e.Argument.ToString)
    Try
    With New CsvReader(Reader)
      ' Clearing all tables also drops the Product table; Product.DataContext keeps its reference
      ' to the old table object.
      DS.Tables.Clear()
      DS.Tables.Add(New DataTable("Import"))
      Dim dt As DataTable = DS.Tables("Import")
      ' The first line is always read as the header record; with NoHeader checked it is turned
      ' back into the first data row.
      .ReadHeaderRecord()
      ' For example a first line "A,,C" gives columns Column1 to Column3 and a first row "A",
      ' "Column2", "C", because empty cells take their column's name.
      If bNoHeader = True Then
        With .HeaderRecord
          For i As Integer = 0 To .Count - 1
            dt.Columns.Add(New DataColumn("Column" & (i + 1), Type.GetType("System.String")))
          Next
          Dim dr As DataRow = dt.NewRow()
          For i As Integer = 0 To dt.Columns.Count - 1
            If .Item(i).Length = 0 Then
              dr(i) = "Column" & (i + 1)
            Else
              dr(i) = .Item(i)
            End If
          Next
          dt.Rows.Add(dr)
        End With
      Else
        With .HeaderRecord
          For i As Integer = 0 To .Count - 1
            ' Header texts become column names; a repeated header text makes Columns.Add throw,
            ' which reaches IBGW_Complete as e.Error after the Finally closes the file.
            dt.Columns.Add(New DataColumn(.Item(i), Type.GetType("System.String")))
          Next
        End With
      End If
      While .HasMoreRecords
        With .ReadDataRecord
          Dim dr As DataRow = dt.NewRow()
          For i As Integer = 0 To dt.Columns.Count - 1
            ' Records shorter than the header are padded with empty strings and fields beyond the
            ' header are dropped, so every row has exactly the column count.
            If i < .Count Then dr(i) = .Item(i) Else dr(i) = ""
          Next
          dt.Rows.Add(dr)
        End With
      End While
      .Close()
    End With
    Finally
      Reader.Close()
    End Try
  End Sub
  ''' <summary>
  ''' Also called directly with Nothing arguments from LoadProducts, so sender and e may be Nothing.
  ''' </summary>
  Private Sub IBGW_Complete(sender As Object, e As RunWorkerCompletedEventArgs)
    DoEvents()
    ' e is Nothing when called from LoadProducts, so only a real worker failure clears the grid
    ' and leaves Transfer disabled.
    If e IsNot Nothing AndAlso e.Error IsNot Nothing Then
      ImportGrid.Children.Clear()
      ImportGrid.ColumnDefinitions.Clear()
      ImportGrid.RowDefinitions.Clear()
      Status.Text = "Import failed: " & e.Error.Message
      EnableControls(True)
      Transfer.IsEnabled = False
      Exit Sub
    End If
    Dim dt As DataTable = DS.Tables("Import")
    ' The leading "|" lets Contains test a name against the start of an option, and makes
    ' Substring(1) drop the empty first item before splitting.
    Dim Opts As String = "|CUPID|Name|Group|Price 1|Price 2|Price 3|Sold Out|Detail|Order"
    Dim ProductHeader = 0, ProductRow = 0
    ImportGrid.Children.Clear()
    ImportGrid.ColumnDefinitions.Clear()
    ImportGrid.RowDefinitions.Clear()
    ImportGrid.RowDefinitions.Add(New RowDefinition With {.Height = New GridLength(20)})
    For Each col As DataColumn In dt.Columns
      Dim ColDef As New ColumnDefinition
      Select Case col.ColumnName
        Case "CUPID"
          ColDef.Width = New GridLength(0.8, GridUnitType.Star)
        Case "Detail"
          ColDef.Width = New GridLength(2, GridUnitType.Star)
        Case "Price 1", "Price 2", "Price 3"
          ColDef.Width = New GridLength(65)
        Case "Order"
          ColDef.Width = New GridLength(55)
        Case "Sold Out"
          ColDef.Width = New GridLength(75)
        Case Else
          ColDef.Width = New GridLength(1, GridUnitType.Star)
      End Select
      ImportGrid.ColumnDefinitions.Add(ColDef)
      Dim Combo As New ComboBox
      Dim ComboItems As String
      ' A column whose name already matches an option gets the plain list and is preselected. Any
      ' other column, such as "SKU", gets "*SKU" added in front and selected, so "*" marks a
      ' column that will not be transferred until it is remapped.
      If Opts.Contains("|" + col.ColumnName) = True Then
        ComboItems = Opts.Substring(1)
      Else
        ComboItems = "*" + col.ColumnName + Opts
      End If
      For Each o As String In ComboItems.Split("|"c)
        Combo.Items.Add(o)
      Next
      If Opts.Contains("|" + col.ColumnName) = True Then
        Combo.SelectedItem = col.ColumnName
      Else
        Combo.SelectedItem = "*" + col.ColumnName
      End If
      ' The column index in Tag links the combo to its Import column for Combo_Changed and becomes
      ' the field's column index in Transfer_Click.
      Combo.Tag = ProductHeader
      Combo.Padding = New Thickness(2, 1, 1, 1)
      AddHandler Combo.SelectionChanged, AddressOf Combo_Changed
      ImportGrid.Children.Add(Combo)
      ' Combos are added to Children before any cell, which Transfer_Click relies on when it stops
      ' at the first non-ComboBox child.
      SetRow(Combo, ProductRow)
      SetColumn(Combo, ProductHeader)
      ProductHeader += 1
    Next
    ProductRow = 1
    For Each row As DataRow In dt.Rows
      ImportGrid.RowDefinitions.Add(New RowDefinition With {.Height = New GridLength(20)})
      For Col As Integer = 0 To dt.Columns.Count - 1
        Dim Cell As New Label
        Cell.BorderBrush = Brushes.Gray
        Cell.BorderThickness = New Thickness(1, 0, 0, 1)
        Cell.Content = row.Item(Col)
        Cell.Padding = New Thickness(1)
        ImportGrid.Children.Add(Cell)
        SetRow(Cell, ProductRow)
        SetColumn(Cell, Col)
      Next
      ProductRow += 1
      ' ProductRow counts the header row too, so leaving at 11 shows ten data rows; a supplied
      ' import table shows every row.
      If IsTempImport = False AndAlso ProductRow > 10 Then Exit For
    Next
    If dt.Rows.Count = 0 Then
      Status.Text = "Nothing found to Import! Make sure no blank rows or titles are in the import file."
    Else
      Status.Text = "Imported " & dt.Rows.Count & " rows, showing " & CStr(ProductRow - 1) & " rows, before you can transfer these into Products, make sure no headers have a *"
    End If
    If dt.Rows.Count > 0 Then Transfer.IsEnabled = True
    EnableControls(True)
  End Sub
  Private Sub Combo_Changed(sender As Object, e As SelectionChangedEventArgs)
    Dim cb = CType(sender, ComboBox)
    ' Only the DataColumn Caption is updated here; Transfer_Click reads the combo selections
    ' themselves.
    With CType(DS.Tables("Import").Columns.Item(cb.Tag), DataColumn)
      .Caption = cb.SelectedItem.ToString
    End With
  End Sub

  Private Sub Transfer_Click(sender As Object, e As RoutedEventArgs) Handles Transfer.Click
    Dim HeaderErr As String = "NONAME!"
    Dim Answer As MsgBoxResult = vbNo
    Dim AllHeader = ""
    Dim AllError = ""
    Dim Fields As New List(Of ListClass)
    IsCUPID = -1
    IsGroup = -1
    IsOrder = -1
    For Each ImpCol As UIElement In ImportGrid.Children
      ' Children begin with the header combos, so the first Label ends the scan.
      If ImpCol.GetType().ToString() = "System.Windows.Controls.ComboBox" = False Then Exit For
      With CType(ImpCol, ComboBox)
        If .SelectedItem Is Nothing = False Then
          ' HeaderErr starts as the "NONAME!" marker, which is removed only when a column is
          ' mapped to Name; the "* will" check adds the star warning once however many columns
          ' carry a star.
          If .SelectedItem.ToString().Substring(0, 1) = "*" Then
            If HeaderErr.Contains("* will") = False Then
              HeaderErr += "Headers with a * will not be Transferred!" + vbCrLf
            End If
          End If
          ' Appending "|" makes the test match whole names: with AllHeader "|Price 1|Name", a
          ' second "Name" is found and added to AllError as ", Name", which the message shows as "
          ' Name".
          If (AllHeader + "|").Contains("|" + .SelectedItem.ToString() + "|") = False Then
            AllHeader += "|" + .SelectedItem.ToString()
          Else
            AllError += ", " + .SelectedItem.ToString()
          End If
          ' CUPID, Group and Order are kept as column indexes for lookups and ordering; Name and
          ' every other unstarred option go into Fields as pairs of column index and field name.
          Select Case .SelectedItem.ToString()
            Case "CUPID" : IsCUPID = .Tag
            Case "Name" : HeaderErr = HeaderErr.Replace("NONAME!", "") : Fields.Add(New ListClass(.Tag, .SelectedItem.ToString()))
            Case "Group" : IsGroup = .Tag
            Case "Order" : IsOrder = .Tag
            Case Else
              If .SelectedItem.ToString().Substring(0, 1) <> "*" Then Fields.Add(New ListClass(.Tag, .SelectedItem.ToString()))
          End Select
        End If
      End With
    Next
    ' A typed group name, cut to 300 characters, overrides any Group column for all rows.
    If Group.Text.Length > 0 Then
      GroupName = Mid(Group.Text, 1, 300)
      IsGroup = -2
    End If
    ' These notes do not block the transfer; they are only listed in the confirmation prompt.
    If IsCUPID = -1 Then HeaderErr += "No CUPID Header, these Products will be added, please do not import them again!" + vbCrLf
    If IsGroup = -1 Then HeaderErr += "No Group Header, these Products will have the Group set to Unknown!" + vbCrLf
    If IsOrder = -1 Then HeaderErr += "No Order Header, Order will be created from the row order!" + vbCrLf
    ' Answer stays No unless there are no duplicate mappings and a Name column exists, so only the
    ' Yes/No prompts can start the worker.
    If AllError = "" Then
      If HeaderErr = "" Then
        Answer = MsgBox("Do you want to Transfer " & DS.Tables("Import").Rows.Count & " rows into Products?", vbQuestion + vbYesNo, "Transfer Products?")
      ElseIf HeaderErr.Contains("NONAME!") = True Then
        MsgBox("None of the headers have Name selected!", vbExclamation, "Cannot Transfer!")
      Else
        Answer = MsgBox("Do you want to Transfer " & DS.Tables("Import").Rows.Count & " rows into Products?" + vbCrLf + "With the following comments ..." + vbCrLf + vbCrLf + HeaderErr, vbQuestion + vbYesNo, "Transfer Products?")
      End If
    Else
      MsgBox("You have selected more than one of these headers" + AllError.Substring(1), vbExclamation, "Cannot Transfer!")
    End If
    If Answer = vbYes AndAlso TBGW.IsBusy = False Then
      EnableControls(False)
      ProgBar.Value = 0
      ProgBar.Visibility = Visibility.Visible
      Status.Text = "Transferring " & DS.Tables("Import").Rows.Count & " rows, please wait ..."
      TBGW.RunWorkerAsync(Fields)
    End If
  End Sub
  Private Sub TBGW_Work(sender As Object, e As DoWorkEventArgs)
    ' Fields arrive in grid column order, which fixes the column order in both the SQL column
    ' lists and the change-check strings below.
    Dim ImpFields As List(Of ListClass) = CType(e.Argument, List(Of ListClass))
    Dim GroupID, OrderID, PDID As Long
    Dim PercIncTot As Double = 0
    ' Percent of progress per row, spread over rows-1 (at least 1). For example, 5 rows gives 25 per row.
    Dim PercIncStep As Double = (100 / Math.Max(DS.Tables("Import").Rows.Count - 1, 1))
    Dim ProductNames = ""
    Dim ProductValues As String
    Dim PriceNames = ""
    Dim PriceValues As String
    ProductAdd = 0
    ProductEdit = 0
    ProductIgnore = 0
    ProductErr = 0
    ' With a fixed group or no Group column, the group is resolved once here and GroupID stays the
    ' same for every row.
    Select Case IsGroup
      Case -2
        GroupID = FindAddGroup(GroupName)
        Application.Current.Properties.Item("PGID") = GroupID
        Application.Current.Properties.Item("PGName") = GroupName
      Case -1
        GroupName = "Unknown"
        GroupID = FindAddGroup(GroupName)
    End Select
    ' For example Fields Name, Detail, Price 1 and Sold Out give ProductNames ",PDName,PDDetail"
    ' and PriceNames ",PPPrice1,PPSoldOut", by prefixing PD or PP and removing spaces.
    For Each Item As ListClass In ImpFields
      Select Case Item.Name
        Case "Price 1", "Price 2", "Price 3", "Sold Out"
          PriceNames += ",PP" + Item.Name.Replace(" ", "")
        Case Else
          ProductNames += ",PD" + Item.Name.Replace(" ", "")
      End Select
    Next
    For Each Row As DataRow In DS.Tables("Import").Rows
      PDID = 0
      Dim IsCUP As String = ""
      ' The group is looked up for the first row and again only when the value changes from the
      ' previous row. With no
      ' Order column, the order restarts at 0 for each new group, so rows of one group should be
      ' kept together, as the export writes them. An empty group cell becomes "Unknown".
      If IsGroup > -1 AndAlso (GroupID = 0 OrElse Row.Item(IsGroup) <> GroupName) Then
        GroupName = Mid(Row.Item(IsGroup).ToString(), 1, 300)
        If GroupName.Length = 0 Then GroupName = "Unknown"
        GroupID = FindAddGroup(GroupName)
        If IsOrder = -1 Then OrderID = 0
      End If
      ' A non-blank Order cell overrides the running counter and a blank one keeps it. A value
      ' that cannot convert to Long throws and ends the transfer, with earlier rows already
      ' written.
      If IsOrder > -1 AndAlso Row.Item(IsOrder).ToString().Length > 0 Then OrderID = Row.Item(IsOrder)
      ' A blank CUPID cell, or no CUPID column, leaves PDID at 0 so the row is inserted as a new
      ' product.
      If IsCUPID > -1 Then
        IsCUP = Mid(CStr(Row(IsCUPID)), 1, 300)
        If IsCUP.Length > 0 Then
          ' An id such as "BDPD42" is tried first as PDID 42 of this customer; if that finds
          ' nothing, the whole text is looked up as a PDCUPID.
          If Mid(IsCUP, 1, 4) = "BDPD" Then
            PDID = Globals.DBReturnDo("SELECT PDID FROM product WHERE CID=" & lCID & " AND PDID=" & Val(IsCUP.Substring(4)))
          End If
          If PDID = 0 Then
            PDID = Globals.DBReturnDo("SELECT PDID FROM product WHERE CID=" & lCID & " AND PDCUPID='" & Globals.DBs(IsCUP) & "'")
          End If
          If PDID > 0 Then
            ' The check strings repeat what the row would store, in the same order as the CONCAT
            ' below: group id, order, then each product field, while PPCheck holds the prices and
            ' "1" or "0" for Sold Out to match the stored flag. For example group 3, order 0 and
            ' name "Tea" give "30Tea".
            Dim PDCheck = CStr(GroupID) & CStr(OrderID)
            Dim PPCheck = ""
            For Each Item As ListClass In ImpFields
              If Item.Name = "Sold Out" Then
                Select Case Row(Integer.Parse(Item.ID))
                  Case "Yes", "yes", "True", "1" : PPCheck += "1"
                  Case Else : PPCheck += "0"
                End Select
              Else
                Select Case Item.Name
                  Case "Name", "CUPID"
                    PDCheck += Mid(Globals.DBs(CStr(Row(Integer.Parse(Item.ID)))), 1, 300)
                  Case "Price 1", "Price 2", "Price 3"
                    PPCheck += Mid(Globals.DBs(CStr(Row(Integer.Parse(Item.ID)))), 1, 20)
                  Case Else
                    PDCheck += Globals.DBs(CStr(Row(Integer.Parse(Item.ID))))
                End Select
              End If
            Next
            ' When both concatenations match, PDID becomes -1 and the row is only counted as
            ' unchanged; with no price fields the price comparison is skipped.
            If Globals.DBReturnStrDo("SELECT CONCAT(PGID,PDOrder" + ProductNames + ") FROM product WHERE PDID=" & PDID) = PDCheck AndAlso (PriceNames.Length = 0 OrElse Globals.DBReturnStrDo("SELECT CONCAT(" + PriceNames.Substring(1) + ") FROM productprice WHERE PPBCName='Default' AND PDID=" + CStr(PDID)) = PPCheck) Then PDID = -1
          End If
        End If
      End If
      If PDID <> -1 Then
        ' Insert path: the values start with CID, group and order to match the CID,PGID,PDOrder
        ' columns.
        If PDID = 0 Then
          ProductValues = lCID & "," & GroupID & "," & OrderID
          ' The leading CID follows 'Default' and the new PDID in the productprice VALUES list.
          PriceValues = "," & lCID
          For Each Item As ListClass In ImpFields
            If Item.Name = "Sold Out" Then
              Select Case Row(Integer.Parse(Item.ID))
                Case "Yes", "yes", "True", "1" : PriceValues += ",1"
                Case Else : PriceValues += ",0"
              End Select
            Else
              Select Case Item.Name
                Case "Name", "CUPID"
                  ProductValues += ",'" + Globals.DBs(Mid(CStr(Row(Integer.Parse(Item.ID))), 1, 300)) + "'"
                Case "Price 1", "Price 2", "Price 3"
                  PriceValues += ",'" + Globals.DBs(Mid(CStr(Row(Integer.Parse(Item.ID))), 1, 20)) + "'"
                Case Else
                  ProductValues += ",'" + Globals.DBs(CStr(Row(Integer.Parse(Item.ID)))) + "'"
              End Select
            End If
          Next
          ' IsCUP is reused: after its value is appended it becomes the ",PDCUPID" suffix of the
          ' INSERT column list.
          If IsCUP.Length > 0 Then
            ProductValues += ",'" + Globals.DBs(IsCUP) + "'"
            IsCUP = ",PDCUPID"
          End If
          ' The return of DBExecuteDo is used as the new PDID and a value below 0 counts as
          ' failure; a failed product insert skips the price insert.
          PDID = Globals.DBExecuteDo("INSERT INTO product (CID,PGID,PDOrder" + ProductNames + IsCUP + ") VALUES (" + ProductValues + ");")
          If PDID > -1 Then
            If Globals.DBExecuteDo("INSERT INTO productprice (PPBCName,PDID,CID" + PriceNames + ") VALUES ('Default'," + CStr(PDID) + PriceValues + ");") > -1 Then
              ProductAdd += 1
            Else
              ProductErr += 1
            End If
          Else
            ProductErr += 1
          End If
        Else
          ' Update path for a matched product. The CUPID text is written back to PDCUPID, so a
          ' product matched by a "BDPD" id gets that text stored as its PDCUPID.
          ProductValues = "PGID=" & GroupID & ",PDOrder=" & OrderID
          PriceValues = ""
          For Each Item As ListClass In ImpFields
            If Item.Name = "Sold Out" Then
              Select Case Row(Integer.Parse(Item.ID))
                Case "Yes", "yes", "True", "1" : PriceValues += ",PPSoldOut=1"
                Case Else : PriceValues += ",PPSoldOut=0"
              End Select
            Else
              Select Case Item.Name
                Case "Name", "CUPID"
                  ProductValues += ",PD" + Item.Name.Replace(" ", "") + "='" + Globals.DBs(Mid(CStr(Row(Integer.Parse(Item.ID))), 1, 300)) + "'"
                Case "Price 1", "Price 2", "Price 3"
                  PriceValues += ",PP" + Item.Name.Replace(" ", "") + "='" + Globals.DBs(Mid(CStr(Row(Integer.Parse(Item.ID))), 1, 20)) + "'"
                Case Else
                  ProductValues += ",PD" + Item.Name.Replace(" ", "") + "='" + Globals.DBs(CStr(Row(Integer.Parse(Item.ID)))) + "'"
              End Select
            End If
          Next
          If IsCUP.Length > 0 Then ProductValues += ",PDCUPID='" + Globals.DBs(IsCUP) + "'"
          If Globals.DBExecuteDo("UPDATE product SET " + ProductValues + " WHERE PDID=" + CStr(PDID) + ";") > -1 Then
            ' With no price fields only the product row is updated.
            If PriceValues.Length = 0 OrElse Globals.DBExecuteDo("UPDATE productprice SET " + PriceValues.Substring(1) + " WHERE PPBCName='Default' AND PDID=" + CStr(PDID) + ";") > -1 Then
              ' Each group id is kept once, giving for example "|3|7"; the list without its
              ' leading "|" is published as PGIDList.
              If Not (PGIDUpdate & "|").Contains("|" & GroupID & "|") Then PGIDUpdate &= "|" & GroupID
              ProductEdit += 1
            Else
              ProductErr += 1
            End If
          Else
            ProductErr += 1
          End If
        End If
      Else
        ProductIgnore += 1
      End If
      ' The counter advances for every row, whether inserted, updated, skipped or failed, so the
      ' next row without an Order value takes the next position.
      OrderID += 1
      ' Progress is reported with the truncated running total; with 5 rows the step is 25, so the
      ' first row already reports 25.
      If Int(PercIncTot + PercIncStep) <> PercIncTot Then
        PercIncTot += PercIncStep
        TBGW.ReportProgress(CInt(Int(PercIncTot)))
      Else
        PercIncTot += PercIncStep
      End If
    Next
    ' Readers of PGIDList get a list such as "3|7", or an empty string when no product was
    ' updated.
    If PGIDUpdate.Length > 0 Then
      Application.Current.Properties.Item("PGIDList") = PGIDUpdate.Substring(1)
    Else
      Application.Current.Properties.Item("PGIDList") = ""
    End If
  End Sub
  Private Function FindAddGroup(GName As String) As Long
    ' Looks up the group by customer and name and creates it when absent; the return is the found
    ' PGID or the insert result from DBExecuteDo.
    FindAddGroup = Globals.DBReturnDo("SELECT PGID FROM productgroup WHERE CID=" & lCID & " AND PGName='" & Globals.DBs(GName) & "';")
    If FindAddGroup = 0 Then
      FindAddGroup = Globals.DBExecuteDo("INSERT INTO productgroup (CID,PGName) VALUES (" & lCID & ",'" & Globals.DBs(GName) & "');")
    End If
  End Function
  Private Sub TBGW_Progress(sender As Object, e As ProgressChangedEventArgs)
    ProgBar.Value = e.ProgressPercentage
  End Sub
  Private Sub TBGW_Complete(sender As Object, e As RunWorkerCompletedEventArgs)
    Dim Enabled As Boolean = True
    ' On failure the preview and DS stay as they were, and EnableControls re-enables Transfer.
    If e.Error IsNot Nothing Then
      Status.Text = "Transfer failed: " & e.Error.Message
      ProgBar.Visibility = Visibility.Collapsed
      EnableControls(True)
      Exit Sub
    End If
    Status.Text = "Transferred " & (ProductAdd + ProductEdit + ProductIgnore + ProductErr) & " Products, New Products " & ProductAdd & ", Updated Products " & ProductEdit & ", Products found with no changes " & ProductIgnore & ", Products not Imported " & ProductErr
    ' When at least one row was processed the preview and DS are cleared and Transfer stays
    ' disabled, so the same rows cannot be sent twice; the product list is reloaded only when a
    ' row was added or updated.
    If ProductAdd + ProductEdit + ProductIgnore + ProductErr > 0 Then
      ImportGrid.Children.Clear()
      ImportGrid.ColumnDefinitions.Clear()
      ImportGrid.RowDefinitions.Clear()
      DS.Tables.Clear()
      If ProductAdd + ProductEdit > 0 Then LoadProducts()
      Group.Visibility = Visibility.Collapsed
      GroupL.Visibility = Visibility.Collapsed
      Enabled = False
    End If
    ProgBar.Visibility = Visibility.Collapsed
    EnableControls(True)
    Transfer.IsEnabled = Enabled
  End Sub

  Private Sub Sample_Click(sender As Object, e As RoutedEventArgs) Handles Sample.Click
    Dim ExportFile As String = SaveFile("LorbeFen Product Sample.csv")
    If ExportFile.Length > 0 Then
      Dim Writer As New StreamWriter(ExportFile, False, Text.Encoding.UTF8)
      With New CsvWriter(Writer) With {.ForceDelimit = False}
        ' The header row uses exactly the option names, so every column of this file is
        ' preselected when it is imported.
        .WriteRecord("CUPID", "Name", "Group", "Price 1", "Price 2", "Price 3", "Sold Out", "Detail", "Order")
        .WriteRecord("text (max 300 characters)", "text (max 300 characters)", "text (max 300 characters)", "text (max 20 characters)", "text (max 20 characters)", "text (max 20 characters)", "Yes/No or 1/0 or True/False", "text (unlimited characters)", "number")
        .WriteRecord("Customers Unique Product ID", "Product Name", "Product Group", "Product Price 1", "Product Price 2", "Product Price 3", "Is the Product Sold Out", "Product Detail", "Order for Products for the given Product group, zero based")
        .WriteRecord("For external systems, allows for Product changes,", "Cannot be blank", "If blank, then a Product Group called Unknown will be created.", "Can be blank", "Can be blank", "Can be blank", "If blank, it will be set No", "Can be blank", "Can be blank, Order will be created from postion within Import file")
        .WriteRecord("without creating new products every time a file is imported")
        .WriteRecord("For Products created within the BraleTra, these start with BDPD")
        .Close()
      End With
      Writer.Close()
      Status.Text = "Created Sample file"
    End If
  End Sub

  Private Sub Export_Click(sender As Object, e As RoutedEventArgs) Handles Export.Click
    ' Tag holds the product count set by LoadProducts.
    If Product.Tag > 0 Then
      ' The timestamp uses dots instead of colons, which Windows does not allow in file names.
      ExportFile = SaveFile(sCustomerName + " - Products Dated " + Now.ToString("dd-MM-yyyy HH.mm.ss") + ".csv")
      If ExportFile.Length > 0 Then
        EnableControls(False)
        If EBGW.IsBusy = False Then EBGW.RunWorkerAsync()
      End If
    End If
  End Sub
  Private Sub EBGW_Work(sender As Object, e As DoWorkEventArgs)
    Dim Writer As New StreamWriter(ExportFile, False, Text.Encoding.UTF8)
    Try
    With New CsvWriter(Writer) With {.ForceDelimit = False}
      ' Same header as the sample file, and the CUPID column holds "BDPD" plus the PDID for
      ' products without their own id, so an exported file can be imported back to update the same
      ' products.
      .WriteRecord("CUPID", "Name", "Group", "Price 1", "Price 2", "Price 3", "Sold Out", "Detail", "Order")
      Dim ProductName, Price1, Price2, Price3, Detail, GroupName, CUP, SoldOut, POrder As String
      ' Ordering by group name and order keeps each group's rows together, which the group-change
      ' test in TBGW_Work relies on.
      Dim Reader As MySqlDataReader = Globals.DBReadDo("SELECT product.PDID, product.CID, product.PDName, productprice.PPPrice1, productprice.PPPrice2, productprice.PPPrice3, product.PDDetail, productgroup.PGName, product.PDCUPID, product.PDSource, productprice.PPSoldOut, product.PDOrder FROM (product RIGHT JOIN productprice ON product.PDID = productprice.PDID) LEFT JOIN productgroup ON product.PGID = productgroup.PGID WHERE productprice.PPBCName='Default' AND product.CID=" & lCID & " ORDER BY PGName,PDOrder;")
      If Reader Is Nothing = False Then
        Try
        While Reader.Read()
          ProductName = Reader.GetString(2)
          Price1 = Reader.GetString(3)
          Price2 = Reader.GetString(4)
          Price3 = Reader.GetString(5)
          If Reader.IsDBNull(6) = False Then Detail = Reader.GetString(6) Else Detail = ""
          GroupName = Reader.GetString(7)
          If Reader.GetString(8) <> "" Then CUP = Reader.GetString(8) Else CUP = "BDPD" + CStr(Reader.GetInt32(0))
          ' The stored flag becomes "No" for 0 and "Yes" otherwise, both of which the transfer
          ' reads back as 0 and 1.
          If Reader.GetInt16(10) = 0 Then SoldOut = "No" Else SoldOut = "Yes"
          POrder = CStr(Reader.GetInt32(11))
          .WriteRecord(CUP, ProductName, GroupName, Price1, Price2, Price3, SoldOut, Detail, POrder)
        End While
        Finally
          Reader.Close()
        End Try
      End If
      Globals.DBTryClose()
      .Close()
    End With
    Finally
      Writer.Close()
    End Try
  End Sub
  Private Sub EBGW_Complete(sender As Object, e As RunWorkerCompletedEventArgs)
    If e.Error IsNot Nothing Then
      Status.Text = "Export failed: " & e.Error.Message
    Else
      Status.Text = "Exported Products to file called " + ExportFile
    End If
    EnableControls(True)
  End Sub
  Private Function OpenFile() As String
    ' The dialog result is not checked; an empty FileName is what callers test for no selection.
    With New OpenFileDialog With {.CheckFileExists = True, .CheckPathExists = True, .Multiselect = False, .InitialDirectory = Environ("USERPROFILE") + "\Desktop", .Title = "Select Import File ...", .Filter = "Import file (csv)|*.CSV"}
      .ShowDialog()
      OpenFile = .FileName
    End With
  End Function
  Private Function SaveFile(FileName As String) As String
    ' The suggested name is preset in FileName, and the extension is added when the user types a
    ' name without one.
    With New SaveFileDialog With {.AddExtension = True, .CheckFileExists = False, .CheckPathExists = True, .FileName = FileName, .InitialDirectory = Environ("USERPROFILE") + "\Desktop", .Title = "Save Export File ...", .Filter = "Export file (csv)|*.CSV"}
      .ShowDialog()
      SaveFile = .FileName
    End With
  End Function
End Class
