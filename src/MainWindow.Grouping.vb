' Groups and ungroups the objects selected on the page canvas, and applies transparency, rotation
' and animation effects to them. Grouping moves each selected element into a new group canvas,
' with positions made relative to the group's top-left corner. The descriptors of those elements
' go into a ListBox that is the group's first child, and ungrouping reads them back from there.
' The selection list TempObject, the page canvas TempCanvas and the name list TONN are updated
' together, and elements are found by using a descriptor's Type as their registered name. Effects
' start through EffectUpdate, which hands over to EffectCancel when the duration is zero.
Imports System.Data.Common
Imports System.Data.SqlClient

Imports System.Windows
Imports System.Windows.Documents
Imports System.Windows.Media
Imports System.Windows.Media.Effects
Imports System.Windows.Media.Imaging
Imports System.Windows.Media.Converters
Imports System.Windows.Shapes
Imports System.Windows.Controls
Imports System.Windows.Media.Animation
Imports System.Xml.XPath
Imports System.Windows.Threading
Imports System.Runtime.InteropServices
Imports System.Data.OleDb
Imports System.Runtime.CompilerServices
Imports System.Windows.Markup


Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Acts as a toggle. With more than one item selected it builds a group, and with one selected
    ''' item whose element is a Canvas it splits that group apart. With no selection, or one item
    ''' that is not a Canvas, nothing happens.
    ''' </summary>
    Private Sub GroupV_Click(sender As Object, e As RoutedEventArgs) Handles GroupV.Click
        If TempObject.SelectedItems.Count <> 0 Then
            If TempObject.SelectedItems.Count > 1 Then
                TemplateA = True
                Dim TempNN As String = TempGetNN("Group")
                ' The group's origin and size come from the TCResize selection frame, so every
                ' member offset is measured from the frame's top-left corner.
                Dim TempX As Double = CDbl(TCResize.GetValue(Canvas.LeftProperty))
                Dim TempY As Double = CDbl(TCResize.GetValue(Canvas.TopProperty))
                CurrentSelection = DoGroup(TempNN, TempX, TempY, TCResize.Width, TCResize.Height, 1)
                If CurrentSelection IsNot Nothing Then
                    Me.RegisterName(TempNN, CurrentSelection)
                    TempDisable = True
                    Dim Ltbx As ListBox = CurrentSelection.Children(0)
                    ' The selection is copied first because the loop removes entries from the list
                    ' it was taken from.
                    Dim TempOL As New List(Of ObjectControl)
                    For Each TempOrEnum As ObjectControl In TempOrderSel()
                        TempOL.Add(TempOrEnum)
                    Next
                    For Each TempOrEnum As ObjectControl In TempOL
                        ' This local variable hides the list field of the same name, so inside the
                        ' loop the list is reached only through Me.TempObject.
                        Dim TempObject As Object = TempCanvas.FindName(TempOrEnum.Type)

                        If TempObject IsNot Nothing Then
                            TempCanvas.Children.Remove(TempObject)
                            Me.TempObject.Items.Remove(TempOrEnum)

                            ' Page coordinates become group coordinates. For example, an element
                            ' at (150, 80) in a group whose origin is (100, 50) ends up at (50,
                            ' 30).
                            TempObject.SetValue(Canvas.LeftProperty, TempObject.GetValue(Canvas.LeftProperty) - TempX)
                            TempObject.SetValue(Canvas.TopProperty, TempObject.GetValue(Canvas.TopProperty) - TempY)

                            CurrentSelection.Children.Add(TempObject)
                            TempOrEnum.ID = -1
                            ' Ungrouping depends on this ListBox to know which elements belong to
                            ' the group.
                            Ltbx.Items.Add(TempOrEnum)
                        End If
                    Next
                    TempDisable = False
                    CurrentSelection.Tag = ""
                    TempCanvas.Children.Add(CurrentSelection)
                    ' Outside the loop the name refers to the list field again. The group gets its
                    ' own descriptor at the top of the list, and that descriptor is then selected.
                    TempObject.Items.Insert(0, New ObjectControl(-1, TempNN, TempNN, "", "", "None") With {.AllowDrop = True})
                    TONN.Add(TempNN)
                    TempObject.SelectedIndex = 0
                    CurrentSelection.SetValue(Panel.ZIndexProperty, 0)
                    TempObject.SelectedItem.ForeColour = Brushes.Black.ToString()
                End If
            ElseIf CurrentSelection.GetType().ToString = "System.Windows.Controls.Canvas" Then
                TemplateA = True
                Dim TempCanvasG As Canvas = CurrentSelection
                Dim TempX As Double = CurrentSelection.GetValue(Canvas.LeftProperty)
                Dim TempY As Double = CurrentSelection.GetValue(Canvas.TopProperty)
                ' The name is unregistered and the canvas taken off the page before its members
                ' are moved, so the group's name can be reused.
                Me.UnregisterName(CurrentSelection.Name)
                TempCanvas.Children.Remove(TempCanvasG)
                ' The rotation is read here, while the group's descriptor is still selected,
                ' because that descriptor is removed a few lines below.
                Dim TempRotation As Double = TempObject.SelectedItem.Rotation
                ' The group's static rotation and mirror; GetRender gives Nothing when there is none.
                Dim TempRT As Transform = GetRender(TempRotation, TempObject.SelectedItem.Mirror, TempCanvasG.Width / 2, TempCanvasG.Height / 2)
                ' An identity transform keeps the centre mapping below valid for a group that has
                ' no rotation or mirror.
                If TempRT Is Nothing Then TempRT = Transform.Identity
                TONN.Remove(TempObject.SelectedItem.Type)
                TempObject.Items.Remove(TempObject.SelectedItem)
                Dim TempList As ListBox = CType(TempCanvasG.Children(0), ListBox)
                ' The ListBox items are copied first because each one is removed from that ListBox
                ' inside the loop.
                Dim TempOL As New List(Of ObjectControl)
                For Each TempOrEnum As ObjectControl In TempList.Items
                    TempOL.Add(TempOrEnum)
                Next
                For Each TempOrEnum As ObjectControl In TempOL
                    Dim TempObject As Object = TempCanvas.FindName(TempOrEnum.Type)
                    If TempObject IsNot Nothing Then
                        TempCanvasG.Children.Remove(TempObject)
                        TempList.Items.Remove(TempOrEnum)

                        ' The member's centre is passed through the group's rotation and mirror
                        ' transform before being moved back to page coordinates.
                        Dim TempC As Point = TempRT.Transform(New Point(CDbl(TempObject.GetValue(Canvas.LeftProperty)) + TempObject.Width / 2, CDbl(TempObject.GetValue(Canvas.TopProperty)) + TempObject.Height / 2))
                        ' With the identity transform, a member 20 wide and 10 high at (50, 30) in
                        ' a group at (100, 50) has its centre at (60, 35). That gives a page
                        ' position of (60 - 10 + 100, 35 - 5 + 50) = (150, 80).
                        TempObject.SetValue(Canvas.LeftProperty, TempC.X - TempObject.Width / 2 + TempX)
                        TempObject.SetValue(Canvas.TopProperty, TempC.Y - TempObject.Height / 2 + TempY)
                        TempObject.SetValue(Panel.ZIndexProperty, 0)
                        ' The member's own rotation absorbs the group's rotation, so a member at
                        ' 15 degrees in a group at 30 degrees is left at 45 degrees.
                        TempOrEnum.Rotation += TempRotation
                        TempObject.RenderTransform = GetRender(TempOrEnum.Rotation, TempOrEnum.Mirror, TempObject.Width / 2, TempObject.Height / 2)
                        TempCanvas.Children.Add(TempObject)
                        TempOrEnum.ID = -1
                        ' Each member is inserted at index 0, so the member handled last ends up
                        ' first in the selection list.
                        Me.TempObject.Items.Insert(0, TempOrEnum)
                    End If
                Next
            End If
        End If
    End Sub
    ''' <summary>
    ''' Applies the value to every selected item whose element can be found. Any Prop other than
    ''' "Transparency" or "Rotation" is ignored.
    ''' </summary>
    Private Sub SetProp(ByVal Prop As String, ByVal AValue As Double)
        Dim TempRow As Boolean = False
        For Each TempItem As ObjectControl In TempObject.SelectedItems
            Dim TempObjt As Object = TempCanvas.FindName(TempItem.Type)
            If TempObjt IsNot Nothing Then
                Select Case Prop
                    Case "Transparency"
                        TempItem.Opaque = AValue
                        TempObjt.Opacity = AValue
                    Case "Rotation"

                        TempItem.Rotation = AValue
                        ' The static transform is rebuilt about the element's centre. If an effect
                        ' is set, the effect is restarted so that its animation matches the new
                        ' rotation.
                        TempObjt.RenderTransform = GetRender(TempItem.Rotation, TempItem.Mirror, TempObjt.Width / 2, TempObjt.Height / 2)
                        TempRow = True
                        If TempItem.EffectType <> "None" Then EffectUpdate(TempObjt, TempItem)
                End Select
            End If
        Next
        ' The selection frame's bounds are recalculated once, after all rotations are done, and
        ' only when a rotation was applied.
        If TempRow = True Then TCResizeGetBounds()
    End Sub

    Private Sub EffectUpdate(ByVal Objt As Object, ByVal Itm As ObjectControl)
        TemplateA = True
        ' A duration of zero or less means the effect is cancelled instead of started.
        If Itm.EffectDuration > 0.0 Then
            Select Case Itm.EffectType
                Case "Bounce"
                    Dim TempP As Point = GetPoint(Itm.EffectVFrom, Objt.width, Objt.height)
                    DoBounce(Objt.Name, Itm.EffectDelay, Itm.EffectDuration, Itm.EffectLoop, Itm.EffectReverse, Itm.EffectFrom, Itm.EffectTo, TempP.X, TempP.Y)
                Case "Colour Shift" 'Colour Shift
                    ' The colour shift starts only when both the start colour and the end colour
                    ' are set.
                    If Itm.EffectVFrom <> "" And Itm.EffectVTo <> "" Then
                        DoColour(Objt.Name, Itm.EffectDelay, Itm.EffectDuration, Itm.EffectLoop, Itm.EffectReverse, DBSetBrush(Itm.EffectVFrom, Objt.Name, "FromBrush"), DBSetBrush(Itm.EffectVTo, Objt.Name, "ToBrush"))
                    End If
                Case "Fade" 'Fade
                    DoFade(Objt.Name, Itm.EffectDelay, Itm.EffectDuration, Itm.EffectLoop, Itm.EffectReverse, Itm.EffectFrom, Itm.EffectTo)
                Case "Move" 'Move
                    Dim TempP As Point = GetPoint(Itm.EffectVFrom, Objt.width, Objt.height)
                    Dim TempP2 As Point = GetPoint(Itm.EffectVTo, Objt.width, Objt.height)
                    DoMove(Objt.Name, Itm.EffectDelay, Itm.EffectDuration, Itm.EffectLoop, Itm.EffectReverse, TempP.X, TempP.Y, TempP2.X, TempP2.Y)
                Case "Scale" 'Scale
                    Dim TempP As Point = GetPoint(Itm.EffectVFrom, Objt.width, Objt.height)
                    DoScale(Objt.Name, Itm.EffectDelay, Itm.EffectDuration, Itm.EffectLoop, Itm.EffectReverse, Itm.EffectFrom, Itm.EffectTo, TempP.X, TempP.Y, Itm.Mirror, Itm.EffectVTo, Itm.Rotation)
                Case "Spin" 'Spin
                    Dim TempP As Point = GetPoint(Itm.EffectVFrom, Objt.width, Objt.height)
                    DoSpin(Objt.Name, Itm.EffectDelay, Itm.EffectDuration, Itm.EffectLoop, Itm.EffectReverse, Itm.EffectFrom, Itm.EffectTo, TempP.X, TempP.Y, Itm.Mirror)
                Case "Spin Move"
                    Dim TempP As Point = GetPoint(Itm.EffectVFrom, Objt.width, Objt.height)
                    Dim TempP2 As Point = GetPoint(Itm.EffectVTo, Objt.width, Objt.height)
                    Dim ATo As Integer = 0
                    Dim AEnd As Integer = 360
                    ' For "Spin Move", EffectFrom is used as the number of turns. With a duration
                    ' of 4, EffectFrom 2 and EffectLoop 3, each turn lasts 2 and is repeated 6
                    ' times, while the move animation runs on its own timing.
                    Dim Templ As Double = Itm.EffectFrom * Itm.EffectLoop
                    ' An EffectTo of 1 reverses the spin so that it runs from 360 to 0. Any other
                    ' value runs it from 0 to 360.
                    If Itm.EffectTo = 1 Then ATo = 360 : AEnd = 0
                    DoSpin(Objt.Name, Itm.EffectDelay, Itm.EffectDuration / Itm.EffectFrom, Templ, False, ATo, AEnd, Objt.Width / 2, Objt.Height / 2, Itm.Mirror)
                    DoMove(Objt.Name, Itm.EffectDelay, Itm.EffectDuration, Itm.EffectLoop, Itm.EffectReverse, TempP.X, TempP.Y, TempP2.X, TempP2.Y)

            End Select
        Else
            ' Effect types that match no case are neither started nor cancelled.
            EffectCancel(Objt, Itm)
        End If
    End Sub
    Private Sub EffectCancel(ByVal Objt As Object, ByVal Itm As ObjectControl)
        If Objt IsNot Nothing Then
            ' The static rotation and mirror transform replaces any animated transform.
            Objt.RenderTransform = GetRender(Itm.Rotation, Itm.Mirror, Objt.Width / 2, Objt.Height / 2)
            ' In WPF, passing Nothing to BeginAnimation removes the running animation, so margin
            ' and opacity go back to their base values.
            Objt.BeginAnimation(Canvas.MarginProperty, Nothing)
            Objt.BeginAnimation(Canvas.OpacityProperty, Nothing)
            ' The stored ForeColour is put back as the fill for shape types and as the foreground
            ' for text types. Other element types keep whatever brush they have.
            Select Case Objt.GetType().ToString()
                Case "System.Windows.Shapes.Rectangle", "System.Windows.Shapes.Ellipse", "BraleTra.StarPolygon", "BraleTra.ArrowControl"
                    Objt.Fill = DBSetBrush(Itm.ForeColour, Objt.Name, "Fill")
                Case "BraleTra.ScrollBanner", "System.Windows.Controls.RichTextBox", "System.Windows.Controls.TextBlock"
                    Objt.ForeGround = DBSetBrush(Itm.ForeColour, Objt.Name, "Foreground")
            End Select
        End If
    End Sub
End Class
