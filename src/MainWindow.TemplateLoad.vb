' Loads a saved template from MySQL onto the design canvas and converts a FlowDocument to and from
' a string. TempLoadDB reads the template's object IDs in OLevel order and builds each one through
' TempLoadDBObject. It adds each result to TempCanvas and to the TempObject list, and it hands any
' object that is a Canvas to TempLoadDBGroup, which loads that group's members the same way and
' recurses for nested groups. TempLoadDBObject reads one object row joined to its effect rows,
' picks a builder from the stored type string, and fills the matching ObjectControl. Failures are
' collected in the shared TempLoadErr field, which TempLoadDB clears before the loop and shows
' once afterwards.
Imports System.IO
Imports System.Text
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Media
Imports MySql.Data.MySqlClient

Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Serialises the whole document to a string as RTF or XAML, depending on the flag. If that
    ''' save throws, the plain-text save writes into the same stream without resetting it, so any
    ''' bytes already written stay in front of the text.
    ''' </summary>
    Private Function TempDocumentSave(ByVal FD As FlowDocument, ByVal RTF As Boolean) As String
        Dim RT As New TextRange(FD.ContentStart, FD.ContentEnd)
        Dim MS As New MemoryStream()
        Try
            If RTF = True Then
                RT.Save(MS, DataFormats.Rtf)
            Else
                RT.Save(MS, DataFormats.Xaml)
            End If
        Catch ex As Exception
            RT.Save(MS, DataFormats.Text)
        End Try
        ' Rewinds the stream so the reader returns everything that was just written rather than
        ' nothing from the end.
        MS.Position = 0
        Dim SR As StreamReader = New StreamReader(MS)
        TempDocumentSave = SR.ReadToEnd
        SR.Dispose()
        MS.Dispose()
    End Function
    ''' <summary>
    ''' Reverses TempDocumentSave by trying RTF, then XAML, then plain text on the same UTF-8 bytes.
    ''' It returns Nothing only when all three loads throw.
    ''' </summary>
    Private Function TempDocumentLoad(ByVal Str As String) As FlowDocument
        Dim PP As New FlowDocument
        Dim MS As New MemoryStream()
        Dim UTF As New UTF8Encoding()
        Dim BTE() As Byte = UTF.GetBytes(Str)
        MS.Write(BTE, 0, BTE.Length)
        MS.Position = 0
        Dim RT As New TextRange(PP.ContentStart, PP.ContentEnd)
        Try
            RT.Load(MS, DataFormats.Rtf)
        Catch exR As Exception
            Try
                ' Each retry rewinds the stream first, because a failed Load can leave the
                ' position part-way through the bytes.
                MS.Position = 0
                RT.Load(MS, DataFormats.Xaml)
            Catch exX As Exception
                Try
                    MS.Position = 0
                    RT.Load(MS, DataFormats.Text)
                Catch exT As Exception
                    ' The caller receives Nothing instead of an empty document.
                    PP = Nothing
                End Try
            End Try
        End Try
        MS.Dispose()
        TempDocumentLoad = PP
    End Function

    ''' <summary>
    ''' Rebuilds the template TID on the canvas, top-level objects first and each group's members
    ''' straight after their group, then restores the UI state the method disabled at the start.
    ''' </summary>
    Private Sub TempLoadDB(ByVal TID As Long)
        ' Stops the background content worker while the canvas is being filled; ContListStart near
        ' the end starts it again.
        If ContListWorker.IsBusy = True Then
            ContListWorker.CancelAsync()
        End If
        ' Add and delete stay disabled and the object list stays hidden until every object is in
        ' place, so nothing can be edited half-loaded.
        Me.TempAdd.IsEnabled = False
        Me.TempDel.IsEnabled = False
        ' The status entry is keyed "TEMPLOAD" so that STComboUpdate and STComboRemove below can
        ' find it.
        STComboAdd("TEMPLOAD", "Loading Template, please wait ...")
        Me.TempObject.Visibility = Visibility.Hidden
        ' All IDs are read and the reader is closed before any object is built, so no reader is
        ' still open while TempLoadDBObject runs its own queries.
        Dim OL As New List(Of Long)
        Dim LoadedCount As Integer = 0
        ' OLevel order sets the order in which objects are added. TempLoadDBObject sets ZIndex to
        ' minus OLevel, so OLevel 1 gets ZIndex -1 and draws above OLevel 3 at -3.
        Dim DR As MySqlDataReader = DBRead("SELECT OID FROM tempobject WHERE TID=" & TID & " ORDER BY OLevel;")
        If Not (DR Is Nothing) Then
            While DR.Read()
                OL.Add(DR.GetInt32(0))
            End While
            DR.Close()
        End If
        ' Reset before the loop because TempLoadDBObject only appends to this field.
        TempLoadErr = ""
        For Each OID As Long In OL

            Dim ITM As New ObjectControl With {.AllowDrop = True}
            Dim OBJ = TempLoadDBObject(OID, ITM)
            ' A failed object comes back as Nothing and is skipped, so LoadedCount can finish
            ' below OL.Count. For example, progress can end at 4 of 5.
            If Not (OBJ Is Nothing) Then
                Me.TempCanvas.Children.Add(OBJ)
                Me.TempObject.Items.Add(ITM)
                ' ITM.Type holds the name after TryRegister, which can differ from the stored
                ' type.
                Me.TONN.Add(ITM.Type)
                EffectUpdate(OBJ, ITM)
                ' Groups are built as a Canvas. The exact type name is compared, so a class
                ' derived from Canvas would not be treated as a group.
                If OBJ.GetType().ToString = "System.Windows.Controls.Canvas" Then
                    TempLoadDBGroup(OBJ, TID, OID)
                End If
                LoadedCount = LoadedCount + 1
                STComboUpdate("TEMPLOAD", LoadedCount, OL.Count, "", "", False)
            End If
        Next
        ' All errors, including those from nested groups, are shown together in one dialog.
        If TempLoadErr <> "" Then
            ShowLogNow("Template Loading Errors! - Save Template to correct errors", "These errors have been logged with a more detailed error code" & vbCrLf & vbCrLf & TempLoadErr, False)
        End If
        TemplateA = False
        ContListStart()
        Globals.DoEvents()
        ' Called only after every read for the template, including recursive group reads, has
        ' finished.
        Globals.DBTryClose()
        Me.TempObject.Visibility = Visibility.Visible
        Me.TempAdd.IsEnabled = True
        Me.TempDel.IsEnabled = True
        STComboRemove("TEMPLOAD")
    End Sub
    ''' <summary>
    ''' Loads a group's members. They are stored as a separate template row with CID=0 whose Name is
    ''' GID, "GROUP" and CID joined together; for example, GID 12 and CID 40 give "12GROUP40". GID
    ''' is the template that holds the group and CID is the group's object ID. The recursive call
    ''' passes this group's own template ID, so nested groups are keyed under their parent group.
    ''' </summary>
    Private Sub TempLoadDBGroup(ByVal GOB As Canvas, ByVal GID As Long, ByVal CID As Long)
        ' The group canvas's first child is taken to be the ListBox that lists its members.
        Dim GBX As ListBox = GOB.Children(0)
        Dim TID As Long = DBReturn("SELECT TID FROM template WHERE CID=0 AND Name='" & GID & "GROUP" & CID & "';")
        Dim DR As MySqlDataReader = DBRead("SELECT OID FROM tempobject WHERE TID=" & TID & " ORDER BY OLevel;")
        Dim OL As New List(Of Long)
        If Not (DR Is Nothing) Then
            While DR.Read()
                OL.Add(DR.GetInt32(0))
            End While
            DR.Close()
        End If
        For Each OID As Long In OL
            Dim ITM As New ObjectControl With {.AllowDrop = True}
            Dim OBJ = TempLoadDBObject(OID, ITM)
            If Not (OBJ Is Nothing) Then
                ' Members are drawn inside the group canvas, so their ZIndex applies only among
                ' the group's own children.
                GOB.Children.Add(OBJ)
                ' Inserting at index 0 reverses the load order. Members read at OLevel 1, 2 and 3
                ' are listed as 3, 2, 1.
                GBX.Items.Insert(0, ITM)
                Me.TONN.Add(ITM.Type)
                EffectUpdate(OBJ, ITM)
                If OBJ.GetType().ToString = "System.Windows.Controls.Canvas" Then
                    TempLoadDBGroup(OBJ, TID, OID)
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' The LEFT JOIN returns one row for each effect, or a single row with null effect columns.
    ''' Only the first row builds the visual, guarded by RD. Every row then rewrites the
    ''' ObjectControl fields, so the last effect row's values remain.
    ''' </summary>
    Private Function TempLoadDBObject(ByVal OID As Long, ByVal Itm As ObjectControl) As Object
        Dim DT As String = ""
        Dim OBJ As Object = Nothing
        Dim RD As Boolean = False
        Dim Log As String = ""
        Dim DR As MySqlDataReader = DBRead("SELECT tempobject.OID,tempobject.OLevel,tempobject.Type,tempobject.Name,tempobject.Lft,tempobject.Top,tempobject.Width,tempobject.Height,tempobject.Opaque,tempobject.Rotation,tempobject.BackColour,tempobject.ForeColour,tempobject.Source,tempobject.TextJustify,tempobject.FontFamily,tempobject.FontSize,tempobject.FontStyle,tempobject.FontWeight,tempobject.Side,tempobject.InnerD,tempobject.BoxRX,tempobject.BoxRY,tempobject.Stretch,tempobject.Direction,tempobject.Seconds,tempobject.BorderColour,tempobject.BorderThickness,tempobject.Lck,tempeffect.Type,tempeffect.Delay,tempeffect.Duration,tempeffect.Lop,tempeffect.Reverse,tempeffect.Frm,tempeffect.Too,tempeffect.VFrom,tempeffect.VTo,tempeffect.Lck,tempobject.TID,tempobject.Updated,tempeffect.EID FROM tempobject LEFT JOIN tempeffect ON tempobject.OID = tempeffect.OID WHERE tempobject.OID=" & OID & ";")
        If Not (DR Is Nothing) Then
            While DR.Read = True
                If RD = False Then
                    Try
                        DT = DR.GetString(2)
                        Itm.ObjName = DR.GetString(3)
                        Itm.Rotation = DR.GetInt16(9)
                        ' The type is matched by substring, and each check is a separate If rather
                        ' than ElseIf. A type string that contains two keywords is built by each
                        ' matching block, and the later block's object replaces the earlier one.
                        If InStr(DT, "Arrow") > 0 Then
                            ' Arrow passes columns 20 and 21 (BoxRX and BoxRY) as shape
                            ' parameters. Opacity is set afterwards because DoArrow does not take
                            ' it.
                            OBJ = DoArrow(DT, DR.GetInt32(4), DR.GetInt32(5), DR.GetInt32(6), DR.GetInt32(7), DR.GetInt16(20), DR.GetInt32(21), DBSetBrush(DR.GetString(11), DT, "Fill"))
                            OBJ.Opacity = DR.GetDouble(8)
                            OBJ.Stroke = DBSetBrush(DR.GetString(25), DT, "Stroke")
                            OBJ.StrokeThickness = DR.GetDouble(26)
                        End If
                        If InStr(DT, "Banner") > 0 Then
                            OBJ = DoBanner(DT, DR.GetInt32(4), DR.GetInt32(5), DR.GetInt32(6), DR.GetInt32(7), DR.GetDouble(8), DBSetBrush(DR.GetString(11), DT, "Foreground"), DR.GetString(14), DR.GetInt16(15), DR.GetString(12))
                            OBJ.Background = DBSetBrush(DR.GetString(10), DT, "Background")
                            OBJ.FontStyle = New FontStyleConverter().ConvertFromString(DR.GetString(16))
                            OBJ.FontWeight = New FontWeightConverter().ConvertFromString(DR.GetString(17))
                            OBJ.Direction = DR.GetString(23)
                            OBJ.Seconds = DR.GetInt32(24)
                            OBJ.BorderBrush = DBSetBrush(DR.GetString(25), DT, "BorderBrush")
                            OBJ.BorderThickness = New Thickness(DR.GetDouble(26))
                            ' Column 19 (InnerD) holds the mirror value for this and the other
                            ' non-polygon types.
                            Itm.Mirror = DR.GetInt16(19)
                            ' A name still in its standard form is replaced with the banner's
                            ' Source text, so the list shows something recognisable.
                            If IsStdName(Itm.ObjName, "Banner") Then
                                Itm.ObjName = DR.GetString(12)
                            End If
                        End If
                        If InStr(DT, "Box") > 0 Then
                            OBJ = DoBox(DT, DR.GetInt32(4), DR.GetInt32(5), DR.GetInt32(6), DR.GetInt32(7), DR.GetDouble(8), DBSetBrush(DR.GetString(11), DT, "Fill"))
                            OBJ.RadiusX = DR.GetInt32(20)
                            OBJ.RadiusY = DR.GetInt32(21)
                            OBJ.Stroke = DBSetBrush(DR.GetString(25), DT, "Stroke")
                            OBJ.StrokeThickness = DR.GetDouble(26)
                        End If
                        If InStr(DT, "Ellipse") > 0 Then
                            OBJ = DoEllipse(DT, DR.GetInt32(4), DR.GetInt32(5), DR.GetInt32(6), DR.GetInt32(7), DR.GetDouble(8), DBSetBrush(DR.GetString(11), DT, "Fill"))
                            OBJ.Stroke = DBSetBrush(DR.GetString(25), DT, "Stroke")
                            OBJ.StrokeThickness = DR.GetDouble(26)
                        End If
                        If InStr(DT, "Group") > 0 Then
                            ' A group gets only position, size, opacity and background here;
                            ' TempLoadDB or TempLoadDBGroup fills it with members afterwards.
                            OBJ = DoGroup(DT, DR.GetInt32(4), DR.GetInt32(5), DR.GetInt32(6), DR.GetInt32(7), DR.GetDouble(8))
                            OBJ.Background = DBSetBrush(DR.GetString(10), DT, "Background")
                            Itm.Mirror = DR.GetInt16(19)
                        End If
                        If InStr(DT, "Image") > 0 Then
                            OBJ = DoPicture(DT, DR.GetInt32(4), DR.GetInt32(5), DR.GetInt32(6), DR.GetInt32(7), DR.GetDouble(8), DR.GetString(12))
                            Itm.Source = DR.GetString(12)
                            ' Any stored value other than the three listed falls back to
                            ' Stretch.None.
                            Select Case DR.GetString(22)
                                Case "Fill"
                                    OBJ.Stretch = Stretch.Fill
                                Case "Uniform"
                                    OBJ.Stretch = Stretch.Uniform
                                Case "UniformToFill"
                                    OBJ.Stretch = Stretch.UniformToFill
                                Case Else
                                    OBJ.Stretch = Stretch.None
                            End Select
                            Itm.Mirror = DR.GetInt16(19)
                            If IsStdName(Itm.ObjName, "Image") Then
                                Itm.ObjName = TempFileName
                            End If
                        End If
                        If InStr(DT, "Polygon") > 0 Then
                            ' Polygon and Star pass Side (column 18) and InnerD (column 19) to
                            ' DoPolyStar as shape parameters, so for these types column 19 does
                            ' not set Mirror.
                            OBJ = DoPolyStar(DT, DR.GetInt32(4), DR.GetInt32(5), DR.GetInt32(6), DR.GetInt32(7), DR.GetInt16(18), DR.GetInt32(19), DBSetBrush(DR.GetString(11), DT, "Fill"))
                            OBJ.Opacity = DR.GetDouble(8)
                            OBJ.Stroke = DBSetBrush(DR.GetString(25), DT, "Stroke")
                            OBJ.StrokeThickness = DR.GetDouble(26)
                        End If
                        If InStr(DT, "Product") > 0 Then
                            OBJ = DoProduct(DT, DR.GetInt32(4), DR.GetInt32(5), DR.GetInt32(6), DR.GetInt32(7), DR.GetDouble(8), DBSetBrush(DR.GetString(10), DT, "Background"), DBSetBrush(DR.GetString(11), DT, "Foreground"))
                            OBJ.FontFamily = New System.Windows.Media.FontFamily(DR.GetString(14))
                            OBJ.FontSize = DR.GetInt16(15)
                            OBJ.FontStyle = New FontStyleConverter().ConvertFromString(DR.GetString(16))
                            OBJ.FontWeight = New FontWeightConverter().ConvertFromString(DR.GetString(17))
                            OBJ.BorderBrush = DBSetBrush(DR.GetString(25), DT, "BorderBrush")
                            OBJ.BorderThickness = New Thickness(DR.GetDouble(26))
                            ' Product reuses BoxRX as Group, BoxRY as ItemHeight and Source as
                            ' ItemLayout.
                            OBJ.Group = DR.GetInt32(20)
                            OBJ.ItemHeight = DR.GetInt32(21)
                            OBJ.ItemLayout = DR.GetString(12)
                            Itm.Mirror = DR.GetInt16(19)
                        End If
                        If InStr(DT, "Star") > 0 Then
                            OBJ = DoPolyStar(DT, DR.GetInt32(4), DR.GetInt32(5), DR.GetInt32(6), DR.GetInt32(7), DR.GetInt16(18), DR.GetInt32(19), DBSetBrush(DR.GetString(11), DT, "Fill"))
                            OBJ.Opacity = DR.GetDouble(8)
                            OBJ.Stroke = DBSetBrush(DR.GetString(25), DT, "Stroke")
                            OBJ.StrokeThickness = DR.GetDouble(26)
                        End If
                        If InStr(DT, "Switcher") > 0 Then
                            OBJ = DoSwitcher(DT, DR.GetInt32(4), DR.GetInt32(5), DR.GetInt32(6), DR.GetInt32(7), DR.GetDouble(8), DR.GetString(12))
                            Itm.Source = DR.GetString(12)
                            ' Only Fill and Uniform are applied here; any other value leaves
                            ' whatever stretch DoSwitcher set.
                            Select Case DR.GetString(22)
                                Case "Fill"
                                    OBJ.Stretch = Stretch.Fill
                                Case "Uniform"
                                    OBJ.Stretch = Stretch.Uniform
                            End Select
                            Itm.Mirror = DR.GetInt16(19)
                            OBJ.Transition = DR.GetString(23)
                            OBJ.Seconds = DR.GetInt32(24)
                        End If
                        If InStr(DT, "Text") > 0 Then
                            OBJ = DoRichTextBox(DT, DR.GetInt32(4), DR.GetInt32(5), DR.GetInt32(6), DR.GetInt32(7), DR.GetDouble(8), DBSetBrush(DR.GetString(10), DT, "Background"), DBSetBrush(DR.GetString(11), DT, "Foreground"), DT)
                            OBJ.BorderBrush = DBSetBrush(DR.GetString(25), DT, "BorderBrush")
                            OBJ.BorderThickness = New Thickness(DR.GetDouble(26))
                            ' For text objects the Source column holds the document string written
                            ' by TempDocumentSave.
                            OBJ.Document = TempDocumentLoad(DR.GetString(12))
                            Itm.Mirror = DR.GetInt16(19)
                            If IsStdName(Itm.ObjName, "Text") Then
                                Dim TR As New TextRange(OBJ.Document.ContentStart, OBJ.Document.ContentEnd)
                                If Not (TR Is Nothing) Then
                                    ' A text object still using a standard name is renamed to the
                                    ' first non-empty piece of its text after splitting.
                                    Dim PL() As String = TR.Text.Split(vbCrLf)
                                    For Each PGH As String In PL
                                        If PGH <> vbNullString Then
                                            Itm.ObjName = PGH
                                            Exit For
                                        End If
                                    Next
                                End If
                            End If
                        End If
                        If InStr(DT, "Video") > 0 Then
                            OBJ = DoVideo(DT, DR.GetInt32(4), DR.GetInt32(5), DR.GetInt32(6), DR.GetInt32(7), DR.GetDouble(8), DR.GetString(12))
                            Itm.Source = DR.GetString(12)
                            Itm.Mirror = DR.GetInt16(19)
                            If IsStdName(Itm.ObjName, "Video") Then
                                Itm.ObjName = TempFileName
                            End If
                        End If
                        If InStr(DT, "www") > 0 Then
                            OBJ = DoWeb(DT, DR.GetInt32(4), DR.GetInt32(5), DR.GetInt32(6), DR.GetInt32(7), DR.GetDouble(8), DR.GetString(12))
                            Itm.Mirror = DR.GetInt16(19)
                            If IsStdName(Itm.ObjName, "www") Then
                                Itm.ObjName = DR.GetString(12)
                            End If
                        End If
                        ' Rotation and mirroring pivot on the object's centre. For example, width
                        ' 200 and height 100 give a centre of (100, 50).
                        OBJ.RenderTransform = GetRender(Itm.Rotation, Itm.Mirror, DR.GetInt32(6) / 2, DR.GetInt32(7) / 2)
                        ' Negating OLevel puts lower levels on top.
                        OBJ.SetValue(Canvas.ZIndexProperty, 0 - DR.GetInt32(1))
                    Catch ex As Exception
                        ' The user sees the summary, and the Log entry holds the exception
                        ' message. Setting OBJ to Nothing makes every later row skip the fill step
                        ' and makes the caller skip the object.
                        TempLoadErr = TempLoadErr & Itm.ObjName & " failed to load, this Object will be deleted on next Save!" & vbCrLf
                        Log = Log & Itm.ObjName & " failed to load Object with " & ex.Message
                        OBJ = Nothing
                    End Try
                    RD = True
                End If
                ' Runs for every joined row, not just the first, so each effect row overwrites the
                ' fields set by the row before it.
                If Not OBJ Is Nothing Then
                    Try
                        ' When TryRegister returns a name other than DT, that name replaces the
                        ' type string and becomes the object's Name and UID.
                        Dim TR As String = TryRegister(DT, OBJ)
                        If TR <> DT Then
                            DT = TR
                            OBJ.Name = DT
                            OBJ.UID = DT
                        End If
                        Itm.ID = DR.GetInt32(0)
                        Itm.EID = DR.GetInt32(40)
                        Itm.Type = DT
                        Itm.Opaque = DR.GetDouble(8)
                        Itm.Rotation = DR.GetInt16(9)
                        ' A missing effect row gives a null effect type, which is stored as
                        ' "None".
                        If DoNull(DR.GetValue(28)) = "" Then
                            Itm.EffectType = "None"
                        Else
                            Itm.EffectType = DoNull(DR.GetValue(28))
                        End If
                        Itm.EffectDelay = DR.GetDouble(29)
                        Itm.EffectDuration = DR.GetDouble(30)
                        Itm.EffectLoop = DR.GetInt32(31)
                        Itm.EffectReverse = DR.GetInt16(32)
                        Itm.EffectFrom = DR.GetDouble(33)
                        Itm.EffectTo = DR.GetDouble(34)
                        Itm.EffectVFrom = DR.GetString(35)
                        Itm.EffectVTo = DR.GetString(36)
                        ' The foreground column can be null, and a null becomes an empty string
                        ' here instead of being read with GetString.
                        If DR.GetValue(11).GetType().ToString = "System.DBNull" Then
                            Itm.ForeColour = ""
                        Else
                            Itm.ForeColour = DR.GetString(11)
                        End If
                        'This is different from Scale to Fit - Aspect if they have been saved as this, correct to Both
                        If Itm.EffectType = "Scale" And Itm.EffectVTo = "" Then
                            Itm.EffectVTo = "Both"
                        End If
                    Catch ex As Exception
                        TempLoadErr = TempLoadErr & Itm.ObjName & " failed to load the Effect, Effect reset to None" & vbCrLf
                        Log = Log & Itm.ObjName & " failed to load the Effect with " & ex.Message
                        ' The object stays loaded, but its list entry gets ID -1 instead of the
                        ' row's OID and has no effect.
                        Itm.ID = -1
                        Itm.Type = DT
                        Itm.Opaque = DR.GetDouble(8)
                        Itm.Rotation = DR.GetInt16(9)
                        Itm.EffectType = "None"
                    End Try
                End If
            End While
            DR.Close()
            ' Product contents are filled only after the reader is closed, once the last row has
            ' been processed.
            If InStr(DT, "Product") > 0 Then
                TempLoadProduct(OBJ, False, False)
            End If
        End If
        ' All messages for this object are written as a single log line tagged with the template
        ' name.
        If Log <> "" Then
            LogIt("Template " & Me.TempName.Text & " Object " & Log)
        End If
        Return OBJ
    End Function

End Class
