' Copies canvas objects into a flat list of ObjectEffect records (TempCB) and later rebuilds new
' objects from that list. TempCBAdd and TempCBAddGroup walk an object and, for groups, its members
' depth-first, appending one record for each and an ENDGROUP marker after a group's members.
' TempCBCreate reads TempCB from the start through the shared cursor TempCBpos and hands each
' group's entries to TempCBCreateGroup, which consumes them up to the matching marker. Each
' rebuilt object gets a fresh ObjectControl from TempCBCreateObjectControl, is registered in TONN
' and is added to TempCanvas and its list.
Imports System.Net.Sockets
Imports System.Windows.Forms.ComponentModel.Com2Interop
Imports System.Windows.Media.Animation

Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Builds one record from a control and its visual element. CObject is late-bound, so each
    ''' property is resolved at run time and must exist on the actual element type. Position comes
    ''' from the Canvas attached properties and stacking order from Panel.ZIndex.
    ''' </summary>
    Private Sub TempCBAdd(CItem As ObjectControl, CObject As Object) 'Copys the objects to ObjectEffect
        Dim TempEffect As New ObjectEffect
        TempEffect.ZLevel = CObject.GetValue(Panel.ZIndexProperty)
        TempEffect.Type = CItem.Type
        TempEffect.Name = CItem.ObjName
        TempEffect.Left = CObject.GetValue(Canvas.LeftProperty)
        TempEffect.Top = CObject.GetValue(Canvas.TopProperty)
        TempEffect.Width = CObject.Width
        TempEffect.Height = CObject.Height
        TempEffect.Opaque = CObject.Opacity
        TempEffect.Rotation = CItem.Rotation
        TempEffect.Mirror = CItem.Mirror
        ' Each type block is tested on its own by substring, so a Type containing several keywords
        ' runs every matching block, and the later block's values for shared fields win.
        If InStr(TempEffect.Type, "Arrow") > 0 Then
            TempEffect.BorderColour = CObject.Stroke
            TempEffect.BorderThickness = CObject.StrokeThickness
            ' Arrow length and tail width are stored in the BoxRX and BoxRY slots, which the Box
            ' type uses for corner radii.
            TempEffect.BoxRX = CObject.ArrowLength
            TempEffect.BoxRY = CObject.TailWidth
            TempEffect.ForeColour = CObject.Fill
        End If
        If InStr(TempEffect.Type, "Banner") > 0 Then
            TempEffect.BackColour = CObject.Background
            TempEffect.BorderColour = CObject.BorderBrush
            ' Only the left edge of BorderThickness is recorded.
            TempEffect.BorderThickness = CObject.BorderThickness.Left
            TempEffect.Direction = CObject.Direction
            TempEffect.FontFamily = CObject.FontFamily
            TempEffect.FontSize = CObject.FontSize
            TempEffect.FontStyle = CObject.FontStyle
            TempEffect.FontWeight = CObject.FontWeight
            TempEffect.ForeColour = CObject.ForeGround
            TempEffect.Seconds = CObject.Seconds
            TempEffect.Source = CObject.Text
        End If
        If InStr(TempEffect.Type, "Box") > 0 Then
            TempEffect.BorderColour = CObject.Stroke
            TempEffect.BorderThickness = CObject.StrokeThickness
            TempEffect.BoxRX = CObject.RadiusX
            TempEffect.BoxRY = CObject.RadiusY
            TempEffect.ForeColour = CObject.Fill
        End If
        If InStr(TempEffect.Type, "Ellipse") > 0 Then
            TempEffect.BorderColour = CObject.Stroke
            TempEffect.BorderThickness = CObject.StrokeThickness
            TempEffect.ForeColour = CObject.Fill
        End If
        If InStr(TempEffect.Type, "Image") > 0 Then
            TempEffect.Stretch = CObject.Stretch
            TempEffect.Source = GetSource(CItem.Source)
        End If
        If InStr(TempEffect.Type, "Product") > 0 Then
            TempEffect.BackColour = CObject.Background
            TempEffect.BorderColour = CObject.BorderBrush
            TempEffect.BorderThickness = CObject.BorderThickness.Left
            TempEffect.FontFamily = CObject.FontFamily
            TempEffect.FontSize = CObject.FontSize
            TempEffect.FontStyle = CObject.FontStyle
            TempEffect.FontWeight = CObject.FontWeight
            TempEffect.ForeColour = CObject.ForeGround
            TempEffect.Source = CObject.ItemLayout
            ' Group and ItemHeight are kept in the BoxRX and BoxRY slots.
            TempEffect.BoxRX = CObject.Group
            TempEffect.BoxRY = CObject.ItemHeight
        End If
        If InStr(TempEffect.Type, "Polygon") > 0 Then
            TempEffect.BorderColour = CObject.Stroke
            TempEffect.BorderThickness = CObject.StrokeThickness
            TempEffect.ForeColour = CObject.Fill
            TempEffect.Inner = CObject.Inner
            TempEffect.Side = CObject.Side
        End If
        If InStr(TempEffect.Type, "Star") > 0 Then
            TempEffect.BorderColour = CObject.Stroke
            TempEffect.BorderThickness = CObject.StrokeThickness
            TempEffect.ForeColour = CObject.Fill
            TempEffect.Inner = CObject.Inner
            TempEffect.Side = CObject.Side
        End If
        If InStr(TempEffect.Type, "Switcher") > 0 Then
            TempEffect.Direction = CObject.Transition
            TempEffect.Seconds = CObject.Seconds
            TempEffect.Stretch = CObject.Stretch
            TempEffect.Source = GetSource(CItem.Source)
        End If
        If InStr(TempEffect.Type, "Text") > 0 Then
            TempEffect.BackColour = CObject.Background
            TempEffect.BorderColour = CObject.BorderBrush
            TempEffect.BorderThickness = CObject.BorderThickness.Left
            TempEffect.ForeColour = CObject.Foreground
            ' The rich text document is stored in Source as the result of TempDocumentSave, not as
            ' the document object itself.
            TempEffect.Source = TempDocumentSave(CObject.Document, True)
        End If
        If InStr(TempEffect.Type, "Video") > 0 Then
            TempEffect.Source = GetSource(CItem.Source)
        End If
        If InStr(TempEffect.Type, "www") > 0 Then
            TempEffect.Source = CObject.Source.ToString
        End If
        TempEffect.EffectDelay = CItem.EffectDelay
        TempEffect.EffectDuration = CItem.EffectDuration
        TempEffect.EffectFrom = CItem.EffectFrom
        TempEffect.EffectLoop = CItem.EffectLoop
        TempEffect.EffectReverse = CItem.EffectReverse
        TempEffect.EffectTo = CItem.EffectTo
        TempEffect.EffectType = CItem.EffectType
        TempEffect.EffectVFrom = CItem.EffectVFrom
        TempEffect.EffectVTo = CItem.EffectVTo
        ' The record is appended before any group members, so TempCB holds a group's entry first,
        ' then its members, then the marker.
        TempCB.Add(TempEffect)

        'Time to check if it is a group
        If CObject.GetType.ToString = "System.Windows.Controls.Canvas" Then
            ' Only an element whose runtime type is exactly Canvas counts as a group. Its members
            ' are appended recursively, then a marker carrying the group's Type and the Name
            ' ENDGROUP closes them; TempCBCreateGroup stops on that marker.
            TempCBAddGroup(CObject) 'Iterate the group and recurse into it.
            'End of the Group
            Dim TempEffect2 As New ObjectEffect
            TempEffect2.Type = TempEffect.Type
            TempEffect2.Name = "ENDGROUP"
            TempCB.Add(TempEffect2)
        End If
    End Sub
    ''' <summary>
    ''' Members come from the ListBox expected as the group canvas's first child. Each item's Type
    ''' is the element name looked up in TempCanvas, and items with no matching element are skipped.
    ''' </summary>
    Private Sub TempCBAddGroup(OG As Canvas)

        Dim TempLB As ListBox = OG.Children(0)
        For TempLBitem As Long = 0 To TempLB.Items.Count - 1
            Dim CitemControl As ObjectControl = TempLB.Items(TempLBitem) 'Get Object Control to list
            Dim TempObj As Object = TempCanvas.FindName(CitemControl.Type)
            If TempObj IsNot Nothing Then
                TempCBAdd(CitemControl, TempObj)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Rebuilds every TempCB entry as a new top-level object. The Do...Loop While body runs before
    ''' the count is checked, so TempCB must hold at least one entry or reading position 0 fails.
    ''' </summary>
    Private Sub TempCBCreate()
        TempObject.SelectedItems.Clear()
        'Now to paste into the new world.
        TempCBpos = 0
        Do
            Dim TempEffect As ObjectEffect = TempCB(TempCBpos)
            Dim NewOC As ObjectControl = TempCBCreateObjectControl(TempEffect)
            NewOC.ID = -1
            Dim NewObject As Object = TempCBCreateObject(TempEffect, NewOC)
            'Time to check if it is a group
            TONN.Add(NewOC.Type)
            ' A group's members follow its entry, so the cursor steps past the group's own entry
            ' before TempCBCreateGroup reads them. It returns with TempCBpos on the ENDGROUP
            ' marker, which the increment at the end of this loop skips.
            If InStr(NewOC.Type, "Group") > 0 Then
                TempCBpos += 1
                NewObject = TempCBCreateGroup(NewObject) 'Iterate the group and recurse into it.
            End If
            TempCanvas.Children.Add(NewObject)
            ' Inserting at index 0 puts each new control at the top of the list, so top-level
            ' entries appear in reverse TempCB order. Each is also selected, with TempDisable set
            ' only for the duration of that call.
            TempObject.Items.Insert(0, NewOC)
            TempDisable = True
            TempObject.SelectedItems.Add(NewOC)
            TempDisable = False
            If NewOC.EffectType <> "None" Then
                EffectUpdate(NewObject, NewOC)
            End If
            TempCBpos += 1
        Loop While TempCBpos < TempCB.Count

        ' After pending UI work is processed, the selection handler is called directly with a
        ' Nothing argument, so it runs once for the whole new selection.
        Globals.DoEvents()
        TempObject_SelectionChanged(TempObject, Nothing)
    End Sub
    ''' <summary>
    ''' Consumes entries from the current TempCBpos into the group canvas NG up to its ENDGROUP
    ''' marker, recursing for nested groups, and returns NG. Trace for [G, A, ENDGROUP]: the caller
    ''' leaves the cursor on A, A is added, and the loop stops with the cursor on the marker.
    ''' </summary>
    Private Function TempCBCreateGroup(NG As Canvas) As Canvas
        Dim TempLB As ListBox = NG.Children(0)
        Do
            Try
                Dim TempEffect As ObjectEffect = TempCB(TempCBpos)
                'end?
                If InStr(TempEffect.Type.ToUpper, "GROUP") > 0 And TempEffect.Name = "ENDGROUP" Then
                    Exit Do
                End If
                Dim NewOC As ObjectControl = TempCBCreateObjectControl(TempEffect)
                NewOC.ID = -1
                Dim NewObject As Object = TempCBCreateObject(TempEffect, NewOC)
                'Time to check if it is a group
                If InStr(NewOC.Type, "Group") > 0 Then
                    TempCBpos += 1
                    NewObject = TempCBCreateGroup(NewObject) 'Iterate the group and recurse into it.
                End If
                ' Members are appended in TempCB order, unlike the top level, which inserts at
                ' index 0.
                NG.Children.Add(NewObject)
                TempLB.Items.Add(NewOC)
                TONN.Add(NewOC.Type)
                If NewOC.EffectType <> "None" Then
                    EffectUpdate(NewObject, NewOC)
                End If
            Catch ex As Exception

            End Try
            ' An exception on one entry drops that entry without notice; the cursor still
            ' advances, so the loop carries on with the next entry.
            TempCBpos += 1
        Loop While TempCBpos < TempCB.Count
        Return NG
    End Function

    ''' <summary>
    ''' Makes a fresh ObjectControl carrying the record's name, opacity, rotation, mirror and effect
    ''' settings; element-specific appearance is not set here. With no As clause, the return type is
    ''' Object.
    ''' </summary>
    Private Function TempCBCreateObjectControl(ObjEff As ObjectEffect)
        Dim TempOC As New ObjectControl With {.AllowDrop = True}
        TempOC.Type = TempGetNN(ObjEff.Type)  'Give it an NN Number
        ' If TempGetNN returns the Type unchanged, the saved name is kept. Otherwise a name equal
        ' to the old Type follows the new one, and any other name is kept: Type Box1 with Name
        ' Box1 mapped to Box3 gives ObjName Box3, but Name Logo stays Logo.
        If TempOC.Type = ObjEff.Type Then
            TempOC.ObjName = ObjEff.Name
        Else
            If ObjEff.Name = ObjEff.Type Then
                TempOC.ObjName = TempOC.Type
            Else
                TempOC.ObjName = ObjEff.Name
            End If
        End If
        TempOC.Opaque = ObjEff.Opaque
        TempOC.Rotation = ObjEff.Rotation
        TempOC.Mirror = ObjEff.Mirror
        TempOC.EffectDelay = ObjEff.EffectDelay
        TempOC.EffectDuration = ObjEff.EffectDuration
        TempOC.EffectFrom = ObjEff.EffectFrom
        TempOC.EffectLoop = ObjEff.EffectLoop
        TempOC.EffectReverse = ObjEff.EffectReverse
        TempOC.EffectTo = ObjEff.EffectTo
        TempOC.EffectType = ObjEff.EffectType
        TempOC.EffectVFrom = ObjEff.EffectVFrom
        TempOC.EffectVTo = ObjEff.EffectVTo
        Return TempOC
    End Function

End Class
