Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports MySql.Data.MySqlClient

Partial Public Class MainWindow
    Inherits Window

#Region "Template Save"

    ''' <summary>
    ''' Writes one object as the tempobject row and its effect as the tempeffect row that
    ''' TempLoadDBObject reads back, column for column. An ID of -1 (or none) adds the rows and keeps
    ''' the new OID and EID on OC; otherwise the object's own rows are updated. Under
    ''' TempSaveDBOverride (the copy to the main database) both rows are always added and OC keeps
    ''' the IDs of the database it was loaded from. Every row is stamped
    ''' with DTxt, so TempSaveDBDelete keeps it. A failure adds one to the error count in STLog.
    ''' </summary>
    Private Sub TempSaveDBObject(C As Object, OC As ObjectControl, TID As Long, DTxt As String, Num As Long) 'Saves one object and its effect
        Try
            Dim DT As String = OC.Type, IsNew As Boolean = OC.ID <= 0 Or TempSaveDBOverride
            Dim tBack As String = "", tFore As String = "", tBorder As String = "", tSource As String = ""
            Dim tFont As String = "", tSize As Double = 0, tStyle As String = "", tWeight As String = ""
            Dim tSide As Long = 0, tInner As Double = OC.Mirror, tBoxRX As Double = 0, tBoxRY As Double = 0
            Dim tStretch As String = "", tDirection As String = "", tSeconds As Long = 0, tThick As Double = 0
            Dim FontTxt As String = "", FontRTF As Boolean = False

            ' The same substring tests as the loader, so a type is read from the columns it was
            ' written to. InnerD holds the mirror value except for Polygon and Star.
            If InStr(DT, "Arrow") > 0 Then
                tFore = DBGetBrush(C.Fill) : tBorder = DBGetBrush(C.Stroke) : tThick = C.StrokeThickness
                tBoxRX = C.ArrowLength : tBoxRY = C.TailWidth
            End If
            If InStr(DT, "Banner") > 0 Then
                tFore = DBGetBrush(C.Foreground) : tBack = DBGetBrush(C.Background)
                tFont = C.FontFamily.ToString : tSize = C.FontSize : tStyle = C.FontStyle.ToString : tWeight = C.FontWeight.ToString
                tDirection = C.Direction : tSeconds = C.Seconds
                tBorder = DBGetBrush(C.BorderBrush) : tThick = C.BorderThickness.Left
                tSource = C.Text
                FontTxt = tFont
            End If
            If InStr(DT, "Box") > 0 Then
                tFore = DBGetBrush(C.Fill) : tBoxRX = C.RadiusX : tBoxRY = C.RadiusY
                tBorder = DBGetBrush(C.Stroke) : tThick = C.StrokeThickness
            End If
            If InStr(DT, "Ellipse") > 0 Then
                tFore = DBGetBrush(C.Fill) : tBorder = DBGetBrush(C.Stroke) : tThick = C.StrokeThickness
            End If
            If InStr(DT, "Group") > 0 Then
                tBack = DBGetBrush(C.Background)
            End If
            If InStr(DT, "Image") > 0 Then
                tSource = GetSource(OC.Source) : tStretch = C.Stretch.ToString
            End If
            If InStr(DT, "Polygon") > 0 Or InStr(DT, "Star") > 0 Then
                tFore = DBGetBrush(C.Fill) : tBorder = DBGetBrush(C.Stroke) : tThick = C.StrokeThickness
                tSide = C.Side : tInner = C.Inner
            End If
            If InStr(DT, "Product") > 0 Then
                tBack = DBGetBrush(C.Background) : tFore = DBGetBrush(C.Foreground)
                ' A new product has no font of its own until one is picked.
                If C.FontFamily IsNot Nothing Then tFont = C.FontFamily.ToString
                tSize = C.FontSize : tStyle = C.FontStyle.ToString : tWeight = C.FontWeight.ToString
                tBorder = DBGetBrush(C.BorderBrush) : tThick = C.BorderThickness.Left
                tBoxRX = C.Group : tBoxRY = C.ItemHeight : tSource = C.ItemLayout
                FontTxt = tFont
            End If
            If InStr(DT, "Switcher") > 0 Then
                tSource = GetSource(OC.Source) : tStretch = C.Stretch.ToString
                tDirection = C.Transition : tSeconds = C.Seconds
            End If
            If InStr(DT, "Text") > 0 Then
                tBack = DBGetBrush(C.Background) : tFore = DBGetBrush(C.Foreground)
                tBorder = DBGetBrush(C.BorderBrush) : tThick = C.BorderThickness.Left
                tSource = TempDocumentSave(C.Document, True)
                FontTxt = tSource : FontRTF = True
            End If
            If InStr(DT, "Video") > 0 Then
                tSource = GetSource(OC.Source)
            End If
            If InStr(DT, "www") > 0 Then
                tSource = C.Source.ToString
            End If
            ' A running Colour Shift shows its animated brush; the colour of its own is on OC.
            If OC.EffectType = "Colour Shift" And OC.ForeColour <> "" Then tFore = OC.ForeColour

            Dim CMD As New MySqlCommand
            If IsNew Then CMD.CommandText = "INSERT INTO tempobject SET " Else CMD.CommandText = "UPDATE tempobject SET "
            TempSaveDBSet(CMD, "TID", TID)
            TempSaveDBSet(CMD, "OLevel", Num)
            TempSaveDBSet(CMD, "Type", DT)
            TempSaveDBSet(CMD, "Name", OC.ObjName)
            TempSaveDBSet(CMD, "Lft", C.GetValue(Canvas.LeftProperty))
            TempSaveDBSet(CMD, "Top", C.GetValue(Canvas.TopProperty))
            TempSaveDBSet(CMD, "Width", C.Width)
            TempSaveDBSet(CMD, "Height", C.Height)
            ' The element's own opacity is left alone under a Fade, so the item holds the value.
            TempSaveDBSet(CMD, "Opaque", OC.Opaque)
            TempSaveDBSet(CMD, "Rotation", OC.Rotation)
            TempSaveDBBrush(CMD, "BackColour", tBack, IsNew)
            TempSaveDBBrush(CMD, "ForeColour", tFore, IsNew)
            TempSaveDBSet(CMD, "Source", tSource)
            TempSaveDBSet(CMD, "FontFamily", tFont)
            TempSaveDBSet(CMD, "FontSize", tSize)
            TempSaveDBSet(CMD, "FontStyle", tStyle)
            TempSaveDBSet(CMD, "FontWeight", tWeight)
            TempSaveDBSet(CMD, "Side", tSide)
            TempSaveDBSet(CMD, "InnerD", tInner)
            TempSaveDBSet(CMD, "BoxRX", tBoxRX)
            TempSaveDBSet(CMD, "BoxRY", tBoxRY)
            TempSaveDBSet(CMD, "Stretch", tStretch)
            TempSaveDBSet(CMD, "Direction", tDirection)
            TempSaveDBSet(CMD, "Seconds", tSeconds)
            TempSaveDBBrush(CMD, "BorderColour", tBorder, IsNew)
            TempSaveDBSet(CMD, "BorderThickness", tThick)
            TempSaveDBSet(CMD, "Updated", DTxt)
            If Not IsNew Then
                CMD.CommandText &= " WHERE OID=@OID"
                CMD.Parameters.AddWithValue("@OID", OC.ID)
            End If
            If TempSaveDBExecute(CMD) = 0 Then
                STLog.Text = Val(STLog.Text) + 1
                Exit Sub
            End If
            Dim OID As Long = If(IsNew, Globals.DBLID, OC.ID)
            If IsNew And Not TempSaveDBOverride Then OC.ID = OID

            ' One effect row per object, "None" included: the loader joins on it.
            Dim IsNewE As Boolean = IsNew Or OC.EID <= 0
            CMD = New MySqlCommand
            If IsNewE Then CMD.CommandText = "INSERT INTO tempeffect SET " Else CMD.CommandText = "UPDATE tempeffect SET "
            TempSaveDBSet(CMD, "TID", TID)
            TempSaveDBSet(CMD, "OID", OID)
            TempSaveDBSet(CMD, "Type", OC.EffectType)
            TempSaveDBSet(CMD, "Delay", OC.EffectDelay)
            TempSaveDBSet(CMD, "Duration", OC.EffectDuration)
            TempSaveDBSet(CMD, "Lop", OC.EffectLoop)
            TempSaveDBSet(CMD, "Reverse", If(OC.EffectReverse, 1, 0))
            TempSaveDBSet(CMD, "Frm", OC.EffectFrom)
            TempSaveDBSet(CMD, "Too", OC.EffectTo)
            TempSaveDBSet(CMD, "VFrom", OC.EffectVFrom)
            TempSaveDBSet(CMD, "VTo", OC.EffectVTo)
            If Not IsNewE Then
                CMD.CommandText &= " WHERE EID=@EID"
                CMD.Parameters.AddWithValue("@EID", OC.EID)
            End If
            If TempSaveDBExecute(CMD) = 0 Then
                STLog.Text = Val(STLog.Text) + 1
            ElseIf IsNewE And Not TempSaveDBOverride Then
                OC.EID = Globals.DBLID
            End If

            ' Group members live in the sub-template named after this row's OID.
            If InStr(DT, "Group") > 0 Then TempSaveDBGroup(C, OID, DTxt, TID)
            If FontTxt <> "" Then FontsCheck(FontTxt, FontRTF)
        Catch ex As Exception
            LogIt("Template " & TempName.Text & " Object " & OC.ObjName & " failed to save with " & ex.Message)
            STLog.Text = Val(STLog.Text) + 1
        End Try
    End Sub

    ''' <summary>
    ''' Adds "Col=@Col" to the command's SET list, with the value as a parameter.
    ''' </summary>
    Private Sub TempSaveDBSet(CMD As MySqlCommand, Col As String, Value As Object)
        If CMD.Parameters.Count > 0 Then CMD.CommandText &= ","
        CMD.CommandText &= Col & "=@" & Col
        CMD.Parameters.AddWithValue("@" & Col, Value)
    End Sub

    ''' <summary>
    ''' A brush string (DBGetBrush) taken as DBGetBrushCheck takes it: loading and missing
    ''' placeholders are never written, and an empty brush keeps an existing row's stored value.
    ''' </summary>
    Private Sub TempSaveDBBrush(CMD As MySqlCommand, Col As String, BTxt As String, IsNew As Boolean)
        If BTxt.ToUpper.Contains(Globals.LocalResourcePrefix & "/LOADING.PNG") Or BTxt.ToUpper.Contains(Globals.LocalResourcePrefix & "/MISSING.PNG") Then BTxt = ""
        If IsNew Or BTxt <> "" Then TempSaveDBSet(CMD, Col, BTxt)
    End Sub

    ''' <summary>
    ''' DBExecute for a command with parameters: -1 on success, 0 on failure; sets Globals.DBLID and
    ''' Globals.DBCount and logs the statement with its values.
    ''' </summary>
    Private Function TempSaveDBExecute(CMD As MySqlCommand) As Integer
        Dim RetInt As Integer = 0, SS As String = CMD.CommandText
        For Each P As MySqlParameter In CMD.Parameters
            SS &= " " & P.ParameterName & "=" & P.Value
        Next
        Globals.DBLID = -1 : Globals.DBCount = 0
        If Globals.VPNActive("LorbeFen") Then
            Using DBConn As New MySqlConnection(Globals.DbConnectionString)
                Try
                    DBConn.Open()
                    CMD.Connection = DBConn
                    Globals.DBCount = CMD.ExecuteNonQuery
                    RetInt = -1
                    Globals.DBLID = (New MySqlCommand("SELECT LAST_INSERT_ID();", DBConn)).ExecuteScalar
                    LogIt(SS)
                    DBConn.Close()
                Catch MySQLEx As Exception
                    If DBConn.State = ConnectionState.Open Then DBConn.Close()
                    LogIt("FAILED - " & SS & " with " & MySQLEx.Message)
                End Try
            End Using
        Else
            DoST("Log", "Lost connection to database, please Logout and try again!")
        End If
        Return RetInt
    End Function

#End Region

#Region "Template Properties"

    ''' <summary>
    ''' Refreshes the property panel: one object (CurrentSelection) shows the groups its type
    ''' uses, filled from the element and its item; several objects show position, size, opacity
    ''' and rotation, whose editors apply to all of them through SetProp; none shows the template
    ''' background. The effect rows follow through EffectUpdateProp.
    ''' </summary>
    Private Sub UpdateProp()
        Dim STxt As String
        Dim Multi As Boolean = CurrentSelection Is Nothing And TempObject.SelectedItems.Count > 1
        If CurrentSelection IsNot Nothing Or Multi Then
            ' Places the resize frame round the selection and fills Left, Top, Width and Height.
            TCResizeGetBounds()
            TCResize.Visibility = Visibility.Visible
            OpacityV.Value = TempObject.SelectedItem.Opaque * 100
            RotationV.Value = TempObject.SelectedItem.Rotation
        End If

        If CurrentSelection IsNot Nothing Then
            Dim C As Object = CurrentSelection, OC As ObjectControl = TempObject.SelectedItem
            Dim DT As String = OC.Type, Kind As String = ""
            For Each K As String In {"Arrow", "Banner", "Box", "Ellipse", "Group", "Image", "Polygon", "Product", "Star", "Switcher", "Text", "Video", "www"}
                If InStr(DT, K) > 0 Then Kind = K
            Next
            ' Combo boxes would write back on SelectionChanged while they are filled.
            CancelObjectUpdates = True
            NameV.Text = OC.ObjName
            MirrorHV.IsChecked = (OC.Mirror And 1) > 0
            MirrorVV.IsChecked = (OC.Mirror And 2) > 0
            Select Case Kind
                Case "Arrow"
                    STxt = UpdatePropMask(8, 17, 18, 22, 23)
                    BoxRXV.Value = C.ArrowLength : BoxRYV.Value = C.TailWidth : BorderV.Value = C.StrokeThickness
                Case "Banner"
                    STxt = UpdatePropMask(7, 8, 9, 11, 12, 13, 14, 20, 21, 22, 23, 25)
                    DirectionV.Text = C.Direction : SecondsV.Value = C.Seconds : BorderV.Value = C.BorderThickness.Left
                Case "Box"
                    STxt = UpdatePropMask(8, 17, 18, 22, 23)
                    BoxRXV.Value = C.RadiusX : BoxRYV.Value = C.RadiusY : BorderV.Value = C.StrokeThickness
                Case "Ellipse"
                    STxt = UpdatePropMask(8, 22, 23)
                    BorderV.Value = C.StrokeThickness
                Case "Group"
                    STxt = UpdatePropMask(7, 25)
                Case "Image"
                    STxt = UpdatePropMask(9, 19, 25)
                    StretchV.Text = UpdatePropStretch(C.Stretch)
                Case "Polygon"
                    STxt = UpdatePropMask(8, 15, 22, 23)
                    SideV.Value = C.Side : BorderV.Value = C.StrokeThickness
                Case "Product"
                    STxt = UpdatePropMask(7, 8, 11, 12, 13, 14, 22, 23, 25, 27, 28, 29, 30, 31, 32, 33, 34, 35, 36)
                    BorderV.Value = C.BorderThickness.Left : ItemHeightV.Value = C.ItemHeight
                    SelectGroupV.SelectedIndex = FindID("SelectGroupV", C.Group)
                    FillList("SelectPriceV", "WHERE PGID=" & C.Group, 0)
                    SelectPriceV.SelectedIndex = FindTxt("SelectPriceV", C.PriceLevel)
                    ' The filter list shows the group's products ticked as they show, as
                    ' TempLoadProduct fills it.
                    FilterItemV.Clear("Filter Items ...")
                    For Each PDI As ProductItem In C.Children
                        FilterItemV.Add(PDI.PDID, PDI.Title, PDI.Visibility = Visibility.Visible)
                    Next
                    ProductNameE.IsChecked = C.ProductNameE : ProductNameJ.Text = C.ProductNameJ : ProductNameO.Value = C.ProductNameO
                    ProductPrice1E.IsChecked = C.ProductPrice1E : ProductPrice1J.Text = C.ProductPrice1J : ProductPrice1O.Value = C.ProductPrice1O
                    ProductPrice2E.IsChecked = C.ProductPrice2E : ProductPrice2J.Text = C.ProductPrice2J : ProductPrice2O.Value = C.ProductPrice2O
                    ProductPrice3E.IsChecked = C.ProductPrice3E : ProductPrice3J.Text = C.ProductPrice3J : ProductPrice3O.Value = C.ProductPrice3O
                    ProductDetailE.IsChecked = C.ProductDetailE : ProductDetailJ.Text = C.ProductDetailJ : ProductDetailO.Value = C.ProductDetailO
                Case "Star"
                    STxt = UpdatePropMask(8, 15, 16, 22, 23)
                    SideV.Value = C.Side : InnerV.Value = C.Inner : BorderV.Value = C.StrokeThickness
                Case "Switcher"
                    STxt = UpdatePropMask(9, 19, 21, 25, 26)
                    StretchV.Text = UpdatePropStretch(C.Stretch) : TransV.Text = C.Transition : SecondsV.Value = C.Seconds
                Case "Text"
                    ' Fonts and justification show while the text is edited (SourceVChange).
                    STxt = UpdatePropMask(7, 8, 9, 22, 23, 25, 37)
                    BorderV.Value = C.BorderThickness.Left
                Case "Video", "www"
                    STxt = UpdatePropMask(9, 25)
                Case Else
                    STxt = UpdatePropMask()
            End Select
            If Kind = "Banner" Or Kind = "Product" Then
                If C.FontFamily IsNot Nothing Then FontFamilyV.Text = C.FontFamily.ToString
                FontSizeV.Value = C.FontSize
                FontStyleV.Text = C.FontStyle.ToString
                FontWeightV.Text = C.FontWeight.ToString
            End If
            CancelObjectUpdates = False
            ' Name, position, size, opacity and rotation come with every type.
            STxt = "1111111" & STxt.Substring(7)
            ShowProp(STxt, True, True)
            BackgroundG.Visibility = Visibility.Collapsed
        ElseIf Multi Then
            ShowProp(UpdatePropMask(1, 2, 3, 4, 5, 6), True, False)
            BackgroundG.Visibility = Visibility.Collapsed
            EffectUpdateProp()
        Else
            ' As TempUpdate: only the template's own background.
            ShowProp(UpdatePropMask(24), False, False)
            BackgroundG.Visibility = Visibility.Visible
            EffectUpdateProp()
        End If
    End Sub

    ''' <summary>
    ''' The 38-character ShowProp string with "1" at the given positions.
    ''' </summary>
    Private Function UpdatePropMask(ParamArray Pos() As Integer) As String
        Dim M() As Char = New String("0"c, 38).ToCharArray
        For Each P As Integer In Pos
            M(P) = "1"c
        Next
        Return New String(M)
    End Function

    ''' <summary>
    ''' The StretchV entry for a stretch, as StretchV_SelectionChanged maps them back.
    ''' </summary>
    Private Function UpdatePropStretch(ST As Stretch) As String
        Select Case ST
            Case Stretch.UniformToFill : Return "Clipped"
            Case Stretch.Fill : Return "Fill"
            Case Stretch.Uniform : Return "Scale"
            Case Else : Return "None"
        End Select
    End Function

#End Region

#Region "System Render Monitor"

    ''' <summary>
    ''' DoWork of SystRendBW. Until cancelled, loads the render tasks (SystTaskSQL with
    ''' SystTaskWhere), the preview tasks and the render PCs every SystRendRefreshSecs, or at once
    ''' when SystRendBWForce is set, and reports them to SystRend_Change, waiting until it is done.
    ''' </summary>
    Private Sub SystRend_Run(sender As Object, e As DoWorkEventArgs)
        Do Until SystRendBW.CancellationPending
            SystRendBWForce = False
            Dim DS As New DataSet, RS As New List(Of ListClass)
            If Globals.VPNActive("LorbeFen") Then
                Try
                    Using Conn As New MySqlConnection(Globals.DbConnectionString)
                        Conn.Open()
                        Dim CMD As New MySqlCommand(Globals.SystTaskSQL & Globals.SystTaskWhere & " ORDER BY rendertask.RTUpdate DESC LIMIT @Limit", Conn)
                        CMD.Parameters.AddWithValue("@Limit", Globals.SystTaskLogLimit)
                        Dim DA As New MySqlDataAdapter(CMD)
                        DA.Fill(DS, "REND")
                        Globals.SystTaskCount = New MySqlCommand("SELECT COUNT(RTID) FROM rendertask WHERE" & Globals.SystTaskWhere, Conn).ExecuteScalar
                        ' Preview renders are started by the render PCs themselves, not by a
                        ' queued command, so they have no mods row.
                        CMD = New MySqlCommand(Globals.SystTaskSQL & " IFNULL(rendertask.MID,0)=0 ORDER BY rendertask.RTUpdate DESC LIMIT @Limit", Conn)
                        CMD.Parameters.AddWithValue("@Limit", Globals.SystPreviewLimit)
                        DA = New MySqlDataAdapter(CMD)
                        DA.Fill(DS, "PREVIEW")
                        Globals.SystPreviewCount = New MySqlCommand("SELECT COUNT(RTID) FROM rendertask WHERE IFNULL(MID,0)=0", Conn).ExecuteScalar
                        ' Render main and workers, with the seconds since their last contact.
                        CMD = New MySqlCommand("SELECT PID,Name,MainControl,IFNULL(TIMESTAMPDIFF(SECOND,LastConnect,NOW()),99999) FROM player WHERE MainControl=@RenderM OR MainControl=@RenderW ORDER BY MainControl,Name", Conn)
                        CMD.Parameters.AddWithValue("@RenderM", Globals.RenderM)
                        CMD.Parameters.AddWithValue("@RenderW", Globals.RenderW)
                        Dim DR As MySqlDataReader = CMD.ExecuteReader
                        While DR.Read
                            RS.Add(New ListClass(DR.GetInt32(0), DR.GetString(1), "", DR.GetInt32(2).ToString, DR.GetInt64(3)))
                        End While
                        DR.Close()
                        Conn.Close()
                    End Using
                Catch ex As Exception
                    Globals.LogItDo("FAILED - Render task refresh with " & ex.Message)
                End Try
            End If
            SystRendDS = DS
            SystRendStatus = RS
            ' SystRend_Change clears the flag once the grids and markers show the new data.
            Globals.SystUpdateWait = True
            SystRendBW.ReportProgress(0)
            Do While Globals.SystUpdateWait And Not SystRendBW.CancellationPending
                System.Threading.Thread.Sleep(100)
            Loop
            For x As Integer = 1 To Globals.SystRendRefreshSecs * 10
                If SystRendBW.CancellationPending Or SystRendBWForce Then Exit For
                System.Threading.Thread.Sleep(100)
            Next
        Loop
    End Sub

    Private Sub SystUpdate()
        ' Opening the System tab starts the render-task monitor; leaving it cancels it.
        SystRendTaskRefresh_Click(Nothing, Nothing)
    End Sub

#End Region

#Region "Command Progress"

    ''' <summary>
    ''' The command has no percentage yet: its status-bar entry steps as a busy indicator.
    ''' </summary>
    Private Sub DoProg(Tag As String, Value As Integer)
        STComboWaiting(Tag)
    End Sub

    ''' <summary>
    ''' Updates the status-bar entry "RP" &amp; ID of a queued command with its title, colour,
    ''' percentage and log (a log marks it as an error, so it stays listed); a Value of -1 means
    ''' the command is done and its entry goes. On the main database Value is mods.Pect, the
    ''' percentage that the receiving machine writes, and the bar follows it; otherwise Pect.
    ''' </summary>
    Private Sub TaskReplace(ID As Long, Value As Object, Title As String, Colour As String, Pect As Double, Optional ErrLog As String = "")
        Dim Tag As String = "RP" & ID
        If Value.ToString = "-1" Then
            STComboRemove(Tag)
        Else
            Dim T As TextBar = STComboFind(Tag)
            If T Is Nothing Then Exit Sub
            T.Foreground = New BrushConverter().ConvertFromString(Colour)
            If STCombo.Tag = Tag Then STCombo.Foreground = T.Foreground
            If IsNumeric(Value) Then Pect = Val(Value)
            STComboUpdate(Tag, Pect, 100, Title, ErrLog, ErrLog <> "")
        End If
    End Sub

    ''' <summary>
    ''' The text the player or render PC reports for the command replaces its title; an empty or
    ''' numeric value keeps the title.
    ''' </summary>
    Private Function TitleReplace(Title As String, Value As String) As String
        If Value <> "" AndAlso Not IsNumeric(Value) Then Return Value
        Return Title
    End Function

    ''' <summary>
    ''' ColourA below Limit, ColourB from Limit on.
    ''' </summary>
    Private Function PColor(Value As Double, Limit As Integer, ColourA As String, ColourB As String) As String
        If Value < Limit Then Return ColourA
        Return ColourB
    End Function

#End Region

#Region "Player Lists"

    ''' <summary>
    ''' Fills PlayModsList with the selected player's last PlayCmdLimit commands (mods rows of
    ''' Type MOD, newest first): 0 MID, 1 Command, 2 Item, 3 Status, 4 Error, 5 Updated. PlayStatus
    ''' counts them. Also runs from the command polling, so it reads on a connection of its own.
    ''' </summary>
    Private Sub PlayRefreshMods()
        If PlayList.SelectedItem Is Nothing Then
            PlayModsList.DataContext = Nothing
            Exit Sub
        End If
        Try
            Dim DS As New DataSet, Count As Long
            Using Conn As New MySqlConnection(Globals.DbConnectionString)
                Conn.Open()
                Dim CMD As New MySqlCommand("SELECT MID,Command,Item,IF(Ok=1,'Done','Waiting') AS Status,Error,DATE_FORMAT(Updated,'%d/%m/%Y %H:%i:%S') AS Updated FROM mods WHERE Type='MOD' AND PID=@PID ORDER BY MID DESC LIMIT @Limit", Conn)
                CMD.Parameters.AddWithValue("@PID", CLng(Val(PlayList.SelectedItem.Tag)))
                CMD.Parameters.AddWithValue("@Limit", Globals.PlayCmdLimit)
                Dim DA As New MySqlDataAdapter(CMD)
                DA.Fill(DS, "MODS")
                CMD = New MySqlCommand("SELECT COUNT(MID) FROM mods WHERE Type='MOD' AND PID=@PID", Conn)
                CMD.Parameters.AddWithValue("@PID", CLng(Val(PlayList.SelectedItem.Tag)))
                Count = CMD.ExecuteScalar
                Conn.Close()
            End Using
            PlayModsList.DataContext = DS.Tables("MODS")
            Select Case Count
                Case 0
                    PlayStatus.Text = "No commands"
                Case 1 To Globals.PlayCmdLimit
                    PlayStatus.Text = Count & " commands"
                Case Else
                    PlayStatus.Text = Count & " commands, " & Globals.PlayCmdLimit & " shown"
            End Select
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Fills PlayNoteList with the selected player's notes and e-mails (mods rows of Type NOTE or
    ''' EMAIL, newest first): 0 MID, 1 Type, 2 Updated, 3 Item, 4 Command, 5 Error (the text).
    ''' </summary>
    Private Sub PlayRefreshNotes()
        If PlayList.SelectedItem Is Nothing Then
            PlayNoteList.DataContext = Nothing
            Exit Sub
        End If
        Try
            Dim DS As New DataSet
            Using Conn As New MySqlConnection(Globals.DbConnectionString)
                Conn.Open()
                Dim CMD As New MySqlCommand("SELECT MID,Type,DATE_FORMAT(Updated,'%d/%m/%Y %H:%i:%S') AS Updated,Item,Command,Error FROM mods WHERE (Type='NOTE' OR Type='EMAIL') AND PID=@PID ORDER BY MID DESC", Conn)
                CMD.Parameters.AddWithValue("@PID", CLng(Val(PlayList.SelectedItem.Tag)))
                Dim DA As New MySqlDataAdapter(CMD)
                DA.Fill(DS, "NOTES")
                Conn.Close()
            End Using
            PlayNoteList.DataContext = DS.Tables("NOTES")
        Catch ex As Exception
        End Try
    End Sub

#End Region

End Class
