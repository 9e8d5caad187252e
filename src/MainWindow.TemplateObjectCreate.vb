' Builds the live canvas controls for template objects, generates unique object names, deletes
' selected objects, and copies content files in the background. TempCBCreateObject chooses a
' builder from keywords in the object's Type string and copies the stored ObjectEffect settings
' onto the result. It registers the control under that Type string, which TempDeleteObject later
' uses to find it again. TONN holds the names in use: TempGetNN reads it to number new objects,
' and the delete routines remove names from it. ContListStart runs ContListRun on a
' BackgroundWorker, which takes entries off the front of ContList one at a time and reports each
' finished entry.
Imports System.ComponentModel
Imports System.Data.OleDb
Imports System.IO
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media
Imports Awesomium.Windows.Controls
Imports Microsoft.Win32
Imports MySql.Data.MySqlClient
Imports System.Security.Cryptography
Imports Microsoft.Web.WebView2.Core


Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Each keyword test is a separate If rather than ElseIf, so a Type containing two keywords is
    ''' built twice and the later block's control wins. TEMPCB is typed Object, so every property
    ''' set is resolved at run time against whatever control the builder returned.
    ''' </summary>
    Private Function TempCBCreateObject(ObjEff As ObjectEffect, NItem As ObjectControl) As Object
        Dim TEMPCB As New Object
        Dim X As Double = ObjEff.Left
        Dim Y As Double = ObjEff.Top
        Dim W As Double = ObjEff.Width
        Dim H As Double = ObjEff.Height
        ' Load required control
        If InStr(NItem.Type, "Arrow") > 0 Then
            ' Arrows take their shape values from BoxRX and BoxRy, the same fields that boxes use
            ' for corner radii.
            TEMPCB = DoArrow(NItem.Type, ObjEff.Left, ObjEff.Top, ObjEff.Width, ObjEff.Height, ObjEff.BoxRX, ObjEff.BoxRy, ObjEff.ForeColour)
            TEMPCB.Opacity = ObjEff.Opaque
            TEMPCB.Stroke = ObjEff.BorderColour
            TEMPCB.StrokeThickness = ObjEff.BorderThickness
        End If
        If InStr(NItem.Type, "Banner") > 0 Then
            TEMPCB = DoBanner(NItem.Type, ObjEff.Left, ObjEff.Top, ObjEff.Width, ObjEff.Height, ObjEff.Opaque, ObjEff.ForeColour, ObjEff.FontFamily.ToString, ObjEff.FontSize, ObjEff.Source)
            TEMPCB.Background = ObjEff.BackColour
            TEMPCB.FontStyle = ObjEff.FontStyle
            TEMPCB.FontWeight = ObjEff.FontWeight
            TEMPCB.Direction = ObjEff.Direction
            TEMPCB.Seconds = ObjEff.Seconds
            TEMPCB.BorderBrush = ObjEff.BorderColour
            ' The single stored border width becomes a uniform Thickness on all four sides.
            TEMPCB.BorderThickness = New Thickness(ObjEff.BorderThickness)
        End If
        If InStr(NItem.Type, "Box") > 0 Then
            TEMPCB = DoBox(NItem.Type, ObjEff.Left, ObjEff.Top, ObjEff.Width, ObjEff.Height, ObjEff.Opaque, ObjEff.ForeColour)
            TEMPCB.RadiusX = ObjEff.BoxRX
            TEMPCB.RadiusY = ObjEff.BoxRy
            TEMPCB.Stroke = ObjEff.BorderColour
            TEMPCB.StrokeThickness = ObjEff.BorderThickness
        End If
        If InStr(NItem.Type, "Group") > 0 Then
            TEMPCB = DoGroup(NItem.Type, ObjEff.Left, ObjEff.Top, ObjEff.Width, ObjEff.Height, ObjEff.Opaque)
        End If
        If InStr(NItem.Type, "Ellipse") > 0 Then
            TEMPCB = DoEllipse(NItem.Type, ObjEff.Left, ObjEff.Top, ObjEff.Width, ObjEff.Height, ObjEff.Opaque, ObjEff.ForeColour)
            TEMPCB.Stroke = ObjEff.BorderColour
            TEMPCB.StrokeThickness = ObjEff.BorderThickness
        End If
        If InStr(NItem.Type, "Image") > 0 Then
            TEMPCB = DoPicture(NItem.Type, ObjEff.Left, ObjEff.Top, ObjEff.Width, ObjEff.Height, ObjEff.Opaque, ObjEff.Source.ToString())
            NItem.Source = ObjEff.Source
            TEMPCB.Stretch = ObjEff.Stretch
        End If
        If InStr(NItem.Type, "Product") > 0 Then
            TEMPCB = DoProduct(NItem.Type, ObjEff.Left, ObjEff.Top, ObjEff.Width, ObjEff.Height, ObjEff.Opaque, ObjEff.BackColour, ObjEff.ForeColour)
            TEMPCB.FontFamily = ObjEff.FontFamily
            TEMPCB.FontSize = ObjEff.FontSize
            TEMPCB.FontStyle = ObjEff.FontStyle
            TEMPCB.FontWeight = ObjEff.FontWeight
            TEMPCB.BorderBrush = ObjEff.BorderColour
            TEMPCB.BorderThickness = New Thickness(ObjEff.BorderThickness)
            ' Products reuse BoxRX as Group, BoxRy as ItemHeight and Source as ItemLayout. These
            ' must be set before TempLoadProduct fills the control.
            TEMPCB.Group = ObjEff.BoxRX
            TEMPCB.ItemHeight = ObjEff.BoxRy
            TEMPCB.ItemLayout = ObjEff.Source
            TempLoadProduct(TEMPCB, False, False)
        End If
        If InStr(NItem.Type, "Polygon") > 0 Then
            ' Polygon and Star share DoPolyStar with the same Side and Inner values, and the Type
            ' string passed in tells the builder which shape to draw.
            TEMPCB = DoPolyStar(NItem.Type, ObjEff.Left, ObjEff.Top, ObjEff.Width, ObjEff.Height, ObjEff.Side, ObjEff.Inner, ObjEff.ForeColour)
            TEMPCB.Opacity = ObjEff.Opaque
            TEMPCB.Stroke = ObjEff.BorderColour
            TEMPCB.StrokeThickness = ObjEff.BorderThickness
        End If
        If InStr(NItem.Type, "Star") > 0 Then
            TEMPCB = DoPolyStar(NItem.Type, ObjEff.Left, ObjEff.Top, ObjEff.Width, ObjEff.Height, ObjEff.Side, ObjEff.Inner, ObjEff.ForeColour)
            TEMPCB.Opacity = ObjEff.Opaque
            TEMPCB.Stroke = ObjEff.BorderColour
            TEMPCB.StrokeThickness = ObjEff.BorderThickness
        End If
        If InStr(NItem.Type, "Switcher") > 0 Then
            TEMPCB = DoSwitcher(NItem.Type, ObjEff.Left, ObjEff.Top, ObjEff.Width, ObjEff.Height, ObjEff.Opaque, ObjEff.Source.ToString())
            ' Switchers reuse the Direction field as their transition setting.
            TEMPCB.Transition = ObjEff.Direction
            TEMPCB.Seconds = ObjEff.Seconds
            NItem.Source = ObjEff.Source
            TEMPCB.Stretch = ObjEff.Stretch
        End If
        If InStr(NItem.Type, "Text") > 0 Then
            TEMPCB = DoRichTextBox(NItem.Type, ObjEff.Left, ObjEff.Top, ObjEff.Width, ObjEff.Height, ObjEff.Opaque, ObjEff.BackColour, ObjEff.ForeColour, NItem.ObjName)
            TEMPCB.BorderBrush = ObjEff.BorderColour
            TEMPCB.BorderThickness = New Thickness(ObjEff.BorderThickness)
            ' For text objects, Source holds the stored content, which TempDocumentLoad turns into
            ' the control's document.
            TEMPCB.Document = TempDocumentLoad(ObjEff.Source)
        End If
        If InStr(NItem.Type, "Video") > 0 Then
            TEMPCB = DoVideo(NItem.Type, ObjEff.Left, ObjEff.Top, ObjEff.Width, ObjEff.Height, ObjEff.Opaque, ObjEff.Source)
            NItem.Source = ObjEff.Source
        End If
        If InStr(NItem.Type, "www") > 0 Then
            TEMPCB = DoWeb(NItem.Type, ObjEff.Left, ObjEff.Top, ObjEff.Width, ObjEff.Height, ObjEff.Opaque, ObjEff.Source)
        End If
        ' Rotation and mirroring pivot on the object's centre, so a 200 by 100 object turns about
        ' (100, 50).
        TEMPCB.RenderTransform = GetRender(ObjEff.Rotation, ObjEff.Mirror, W / 2, H / 2)
        ' The name registered here is the unique Type string, such as Text3. TempDeleteObject
        ' finds the control again through FindName with the same string.
        Me.RegisterName(NItem.Type, TEMPCB)
        ' Return the new control
        Return TEMPCB
    End Function

    ''' <summary>
    ''' Takes the letter prefix of OType and finds the highest number after that prefix among names
    ''' in TONN, then returns the prefix with that number plus one. If TONN holds Text1 and Text4,
    ''' the result is Text5. With no match the result is Text1. A name like TextBox2 also starts
    ''' with Text, but Val of "Box2" is 0, so it never raises the count.
    ''' </summary>
    Private Function TempGetNN(OType As String) As String
        Dim V = TempGetTxt(OType)
        Dim I As Long = 0
        Dim QN = From M In TONN Where M.StartsWith(V, StringComparison.Ordinal)
        For Each T In QN
            If Val(T.Substring(V.Length)) > I Then
                I = Val(T.Substring(V.Length))
            End If
        Next
        Return V & (I + 1)
    End Function

    ''' <summary>
    ''' Keeps only letters, in order, so "Text12" becomes "Text" and "a1b2" becomes "ab".
    ''' </summary>
    Private Function TempGetTxt(OType As String) As String
        Dim Txt = ""
        For Each ch In OType
            If Char.IsLetter(ch) Then
                Txt = Txt & ch
            End If
        Next
        Return Txt
    End Function

    ''' <summary>
    ''' Walks the items from last to first, so the selected objects come back in reverse list order.
    ''' </summary>
    Private Function TempOrderSel() As List(Of ObjectControl)
        Dim OL As New List(Of ObjectControl)
        For I = TempObject.Items.Count - 1 To 0 Step -1
            Dim VS = CType(TempObject.Items(I), ObjectControl)
            If TempObject.SelectedItems.Contains(VS) Then
                OL.Add(VS)
            End If
        Next
        Return OL
    End Function

    Private Sub TempDelObject_Click(sender As Object, e As RoutedEventArgs) Handles TempDelObject.Click
        TempDeleteObject()
    End Sub

    ''' <summary>
    ''' One selected object is deleted without asking, while several need a Yes in the confirmation
    ''' box. The status log records either the object's name or the count.
    ''' </summary>
    Private Sub TempDeleteObject()
        If TempObject.SelectedItems.Count > 0 Then
            Dim UL = "Deleted "
            If TempObject.SelectedItems.Count > 1 Then
                If MsgBox("Are you sure you wish to delete " & TempObject.SelectedItems.Count & " objects?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "Delete Objects?") = MsgBoxResult.No Then Exit Sub
                UL = UL & TempObject.SelectedItems.Count & " objects"
            Else
                UL = UL & TempObject.SelectedItem.Name
            End If
            TCResize.Visibility = Visibility.Hidden
            TempDisable = True
            ' Canvas controls are removed first. A control whose type string is exactly Canvas is
            ' a group, so its children's names are released as well.
            For Each SI As ObjectControl In TempObject.SelectedItems
                Dim VC = TempCanvas.FindName(SI.Type)
                Me.UnregisterName(VC.Name)
                TempCanvas.Children.Remove(VC)
                If VC.GetType.ToString = GetType(Canvas).ToString Then
                    TempDeleteGroup(VC)
                End If
            Next
            ' Removing an item also drops it from SelectedItems, so the loop keeps taking the
            ' current SelectedItem until none remain. Removing the name from TONN lets TempGetNN
            ' hand out that number again.
            While TempObject.SelectedItems.Count > 0
                TONN.Remove(TempObject.SelectedItem.Type)
                TempObject.Items.Remove(TempObject.SelectedItem)
            End While
            TempDisable = False
            CurrentSelection = Nothing
            UpdateProp()
            TemplateA = True
            STLog.Text = UL
        End If
    End Sub

    ''' <summary>
    ''' Walks a group's children recursively. ListBox children are left registered. Nested canvases
    ''' are emptied the same way, and every other child has its name removed from TONN and
    ''' unregistered before the group's children are cleared.
    ''' </summary>
    Private Sub TempDeleteGroup(GC As Canvas)
        For Each O In GC.Children
            Select Case O.GetType.ToString
                Case GetType(ListBox).ToString
                Case GetType(Canvas).ToString
                    TempDeleteGroup(O)
                Case Else
                    TONN.Remove(O.Name)
                    Me.UnregisterName(O.Name)
            End Select
        Next
        GC.Children.Clear()
    End Sub

    Private Sub TempScrollL_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles TempScrollL.MouseDoubleClick
        ' Only a double-click made while the left Ctrl key is down offers to delete local content
        ' files.
        If Keyboard.GetKeyStates(Key.LeftCtrl) = KeyStates.Down Then
            If MsgBox("Delete Local Content Files?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "Delete Content Files") = MsgBoxResult.Yes Then
                DeleteLRFiles(True)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Starts the worker only when there is queued content and the worker is idle. ContListCount
    ''' keeps the starting queue size.
    ''' </summary>
    Private Sub ContListStart()
        If ContList.Count > 0 And ContListWorker.IsBusy = False Then
            ContListCount = ContList.Count
            STComboAdd("CL", "Caching content files")
            ContListWorker.RunWorkerAsync()
        End If
    End Sub

    ''' <summary>
    ''' Status 0 means pending, 1 means copied and -1 means failed. Only pending entries are copied,
    ''' and each entry is removed from the front after its pass.
    ''' </summary>
    Private Sub ContListRun(sender As Object, e As DoWorkEventArgs)
        While ContList.Count > 0
            Dim CC = ContList(0)
            If CC.Status = 0 Then
                Try
                    Dim sourceFile As New Uri(CC.Path)
                    Dim PP = sourceFile.LocalPath
                    ' The source is a network path on the database host, made from the local path
                    ' starting one character before LocalResourcePrefix. The local target is
                    ' ContentPath plus the text starting three characters after that prefix.
                    Dim CPP As New FileInfo("\\" & Globals.DbHost & Mid(PP, InStr(PP.ToUpper, Globals.LocalResourcePrefix) - 1))
                    Dim LoadLOC As String = ContentPath.FullName & Mid(PP, InStr(PP.ToUpper, Globals.LocalResourcePrefix) + 3)
                    If CPP.Exists Then
                        If CC.Type.ToUpper = "OBJECT" Then
                            ' Object content is stored without the PreviewPath part of the local
                            ' target.
                            LoadLOC = LoadLOC.Replace(PreviewPath, "")
                        End If
                        Dim FI As New FileInfo(LoadLOC)
                        Dim DI As DirectoryInfo = FI.Directory
                        If DI.Exists = False Then
                            DI.Create()
                        End If
                        ' An existing local copy is overwritten, and the entry's Path is switched
                        ' to the local file.
                        CPP.CopyTo(LoadLOC, True)
                        CC.Path = LoadLOC
                        CC.Status = 1
                    Else
                        Throw New FileNotFoundException("Content file not found", CPP.FullName)
                    End If
                Catch ex As Exception
                    ' A file locked by another process is queued again at the end as a new entry.
                    ' The current entry stays at status 0, so it is not reported.
                    If ex.ToString.Contains("because it is being used by another process") Then
                        ContList.Add(New ContClass(CC.ID, CC.Name, CC.Path, CC.Type))
                    Else
                        ' Other failures point the entry at a placeholder that depends on its
                        ' type, with images and unknown types sharing Missing.png.
                        CC.Status = -1 'Flag as error
                        Select Case UCase(CC.Type)
                            Case "IMAGE"
                                CC.Path = ContentPath.FullName & "\Missing.png"
                            Case "OBJECT"
                                CC.Path = "No preview available"
                            Case "VIDEO"
                                CC.Path = ContentPath.FullName & "\Missing.mp4"
                            Case Else
                                CC.Path = ContentPath.FullName & "\Missing.png"
                        End Select
                    End If
                End Try
            End If
            System.Threading.Thread.Sleep(25)
            ' Only entries whose status changed are reported, so queued-again files are reported
            ' on their later pass.
            If CC.Status <> 0 Then
                ContListWorker.ReportProgress(0, CC)
            End If
            ContList.RemoveAt(0)
            ' Cancellation is checked after each entry is removed, so a cancel leaves the rest of
            ' the queue in place.
            If ContListWorker.CancellationPending = True Then Exit While
        End While
    End Sub

End Class
