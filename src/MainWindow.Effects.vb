' Drives the effect-properties panel for the currently selected object. EffectUpdateProp fills the
' panel's controls from TempObject.SelectedItem. For each effect type it picks which field groups
' to show, their labels, ranges and suffixes, and either default values or the stored ones. The
' change handlers write each edited control back into that same item and call EffectUpdate to
' refresh the effect on CurrentSelection. The shared EffectDisable flag is raised while the panel
' is being filled, so the handlers ignore those programmatic changes. Switching the type cancels
' the old effect through EffectCancel before the new one is set up.
Imports System.Math
Imports Awesomium.Core
Imports Awesomium.Windows.Controls
Imports System.Web.HttpUtility
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports Microsoft.Web.WebView2.Wpf
Imports Microsoft.Web.WebView2.Core
Imports System.Security
Imports Microsoft.Win32


Partial Public Class MainWindow
    Inherits Window

#Region "Effects"
    ''' <summary>
    ''' Rebuilds the whole effect panel from the selected item. With no selection, every group is
    ''' hidden. Otherwise the item's type decides the visible groups and the values shown. P chooses
    ''' between writing type defaults into both the controls and the item, or loading the values
    ''' already stored on the item.
    ''' </summary>
    Private Sub EffectUpdateProp()
        ' Visibility mask with one character per field group, in this order: type, delay,
        ' duration, loop, reverse, from, to, from point, to point, from colour, to colour,
        ' direction. A "1" shows the group and anything else hides it. If the type matches no case
        ' below, the mask stays all zeros and every group is hidden.
        Dim ToDo As String = "000000000000"
        ' True means the defaults of the effect type are applied; False means the stored values
        ' are reloaded and the effect is refreshed at the end.
        Dim P As Boolean = True

        If CurrentSelection IsNot Nothing Then
            ' Suppresses the value and selection handlers below while the controls are set from
            ' code, so that filling the panel does not write back into the item or restart the
            ' effect.
            EffectDisable = True
            EffectG.Visibility = Visibility.Visible
            ' In Visual Basic, comparing a String with Nothing is also true for an empty string,
            ' so both a missing type and a blank type are normalised to "None".
            If TempObject.SelectedItem.EffectType = Nothing Then TempObject.SelectedItem.EffectType = "None"
            If TempObject.SelectedItem.EffectType = "None" Then
                EffectDelayV.Value = 0
                EffectDurationV.Value = 0
                EffectLoopV.Value = 0
                EffectReverseV.IsChecked = False
                EffectTypeV.Text = "None"
            Else
                ' When the combo's text already equals its selected entry, the panel is being
                ' reloaded for an existing effect, so the stored values are kept. Otherwise the
                ' type has just changed, defaults will be applied, and TemplateA is set.
                If EffectTypeV.Text = EffectTypeV.SelectedItem.ToString Then
                    P = False
                Else
                    TemplateA = True
                End If

                EffectDisable = True
                EffectTypeV.Text = TempObject.SelectedItem.EffectType
                EffectDelayV.Value = TempObject.SelectedItem.EffectDelay
                EffectDurationV.Value = TempObject.SelectedItem.EffectDuration
                EffectLoopV.Value = TempObject.SelectedItem.EffectLoop
                EffectReverseV.IsChecked = TempObject.SelectedItem.EffectReverse
            End If
            ' The chosen case sets the labels and limits of the shared From and To controls,
            ' because their meaning differs per type: bounce count, opacity percent, scale
            ' percent, angle or spin count.
            If EffectTypeV.SelectedItem IsNot Nothing Then
                Select Case EffectTypeV.SelectedItem.ToString
                    Case "None"
                        ToDo = "100000000000"
                    Case "Bounce"
                        ' Bounce shows the type, delay, duration, loop, reverse, from, to and
                        ' from-point groups, and hides the to point, colours and direction.
                        ToDo = "111111110000"
                        EffectFromL.Content = "Bounces"
                        EffectFromV.Min = 1
                        EffectFromV.Max = 100
                        EffectFromV.Sufix = ""
                        EffectToL.Content = "Bounciness"
                        EffectToV.Min = 50
                        EffectToV.Max = 180
                        EffectToV.Sufix = "%"
                        ' Each default is written to both the control and the item, so that the
                        ' panel and the stored effect agree without a round trip through the
                        ' handlers, which are muted at this point.
                        If P Then
                            EffectLoopV.Value = 1
                            TempObject.SelectedItem.EffectLoop = 1
                            EffectFromV.Value = 5
                            TempObject.SelectedItem.EffectFrom = 5
                            EffectToV.Value = 100
                            TempObject.SelectedItem.EffectTo = 100
                            EffectFromPointV.Text = "Original Position"
                            TempObject.SelectedItem.EffectVFrom = "Original Position"
                        Else
                            EffectFromV.Value = TempObject.SelectedItem.EffectFrom
                            EffectToV.Value = TempObject.SelectedItem.EffectTo
                            EffectFromPointV.Text = TempObject.SelectedItem.EffectVFrom
                        End If
                    Case "Colour Shift"
                        ' Colour Shift uses EffectVFrom and EffectVTo as colour values rather than
                        ' positions, and shows the two colour groups instead of the From and To
                        ' numbers.
                        ToDo = "111110000110"
                        If P Then
                            EffectReverseV.IsChecked = True
                            TempObject.SelectedItem.EffectReverse = True
                        End If
                        ' The brushes are rebuilt from the stored colour values on every refresh,
                        ' whether or not defaults were applied, with the selection's name and a
                        ' From or To tag passed along.
                        EffectFromColourV.Background = DBSetBrush(TempObject.SelectedItem.EffectVFrom, CurrentSelection.Name, "FromBrush")
                        EffectToColourV.Background = DBSetBrush(TempObject.SelectedItem.EffectVTo, CurrentSelection.Name, "ToBrush")
                    Case "Fade"
                        ToDo = "111111100000"
                        EffectFromL.Content = "From"
                        EffectFromV.Min = 0
                        EffectFromV.Max = 100
                        EffectFromV.Sufix = "%"
                        EffectToL.Content = "To"
                        EffectToV.Min = 0
                        EffectToV.Max = 100
                        EffectToV.Sufix = "%"
                        If P Then
                            EffectReverseV.IsChecked = True
                            TempObject.SelectedItem.EffectReverse = True
                            EffectFromV.Value = 100
                            TempObject.SelectedItem.EffectFrom = 100
                            EffectToV.Value = 0
                            TempObject.SelectedItem.EffectTo = 0
                        Else
                            EffectFromV.Value = TempObject.SelectedItem.EffectFrom
                            EffectToV.Value = TempObject.SelectedItem.EffectTo
                        End If
                    Case "Move"
                        ' Move shows only the from-point and to-point groups beyond the common
                        ' timing fields. Both points default to "Original Position".
                        ToDo = "111110011000"
                        If P Then
                            EffectFromPointV.Text = "Original Position"
                            TempObject.SelectedItem.EffectVFrom = "Original Position"
                            EffectToPointV.Text = "Original Position"
                            TempObject.SelectedItem.EffectVTo = "Original Position"
                        Else
                            EffectFromPointV.Text = TempObject.SelectedItem.EffectVFrom
                            EffectToPointV.Text = TempObject.SelectedItem.EffectVTo
                        End If
                    Case "Scale"
                        ' The direction list is refilled per type because Scale and Spin Move
                        ' offer different choices in the same combo box.
                        EffectDirectionV.Items.Clear()
                        EffectDirectionV.Items.Add("Both")
                        EffectDirectionV.Items.Add("Horizontal")
                        EffectDirectionV.Items.Add("Vertical")
                        ToDo = "111111110001"
                        EffectFromL.Content = "From"
                        EffectFromV.Min = 0
                        EffectFromV.Max = 1000
                        EffectFromV.Sufix = "%"
                        EffectToL.Content = "To"
                        EffectToV.Min = 0
                        EffectToV.Max = 1000
                        EffectToV.Sufix = "%"
                        If P Then
                            EffectReverseV.IsChecked = True
                            TempObject.SelectedItem.EffectReverse = True
                            EffectFromV.Value = 0
                            TempObject.SelectedItem.EffectFrom = 0
                            EffectToV.Value = 100
                            TempObject.SelectedItem.EffectTo = 100
                            EffectFromPointV.Text = "Object Centre"
                            TempObject.SelectedItem.EffectVFrom = "Object Centre"
                            EffectDirectionV.Text = "Both"
                            ' For Scale, EffectVTo holds the direction text ("Both", "Horizontal"
                            ' or "Vertical") rather than a target point, so the meaning of this
                            ' field depends on the effect type.
                            TempObject.SelectedItem.EffectVTo = "Both"
                        Else
                            EffectFromV.Value = TempObject.SelectedItem.EffectFrom
                            EffectToV.Value = TempObject.SelectedItem.EffectTo
                            EffectFromPointV.Text = TempObject.SelectedItem.EffectVFrom
                            EffectDirectionV.Text = TempObject.SelectedItem.EffectVTo
                        End If
                    Case "Spin"
                        ToDo = "111111110000"
                        EffectFromL.Content = "From"
                        EffectFromV.Min = -360
                        EffectFromV.Max = 360
                        EffectFromV.Sufix = "Âº"
                        EffectToL.Content = "To"
                        EffectToV.Min = -360
                        EffectToV.Max = 360
                        EffectToV.Sufix = "Âº"
                        If P Then
                            EffectFromV.Value = 0
                            TempObject.SelectedItem.EffectFrom = 0
                            EffectToV.Value = 360
                            TempObject.SelectedItem.EffectTo = 360
                            EffectFromPointV.Text = "Object Centre"
                            TempObject.SelectedItem.EffectVFrom = "Object Centre"
                        Else
                            EffectFromV.Value = TempObject.SelectedItem.EffectFrom
                            EffectToV.Value = TempObject.SelectedItem.EffectTo
                            EffectFromPointV.Text = TempObject.SelectedItem.EffectVFrom
                        End If
                    Case "Spin Move"
                        ' For Spin Move, the From control is reused as the number of spins, with a
                        ' range of 1 to 100 and no suffix. The To group is hidden by the mask
                        ' "111111011001".
                        EffectDirectionV.Items.Clear()
                        EffectDirectionV.Items.Add("Clockwise")
                        EffectDirectionV.Items.Add("Anticlockwise")
                        ToDo = "111111011001"
                        EffectFromL.Content = "Spin No."
                        EffectFromV.Min = 1
                        EffectFromV.Max = 100
                        EffectFromV.Sufix = ""
                        If P Then
                            EffectFromV.Value = 1
                            TempObject.SelectedItem.EffectFrom = 1
                            EffectFromPointV.Text = "Original Position"
                            TempObject.SelectedItem.EffectVFrom = "Original Position"
                            EffectToPointV.Text = "Original Position"
                            TempObject.SelectedItem.EffectVTo = "Original Position"
                            EffectDirectionV.Text = "Clockwise"
                            ' Spin Move stores the direction as an index in EffectTo: 0 is
                            ' Clockwise, the first entry added above, and 1 is Anticlockwise.
                            TempObject.SelectedItem.EffectTo = 0
                        Else
                            ' A stored spin count of 0 lies below the control's minimum of 1, so
                            ' it is raised to 1 in both the item and the control. Example:
                            ' EffectFrom = 0 becomes 1.
                            If TempObject.SelectedItem.EffectFrom = 0 Then
                                TempObject.SelectedItem.EffectFrom = 1
                                EffectFromV.Value = 1
                            Else
                                EffectFromV.Value = TempObject.SelectedItem.EffectFrom
                            End If
                            ' The stored index is mapped straight to the direction list just
                            ' rebuilt, so its order must match the indexes kept in EffectTo.
                            EffectDirectionV.SelectedIndex = TempObject.SelectedItem.EffectTo
                            EffectFromPointV.Text = TempObject.SelectedItem.EffectVFrom
                            EffectToPointV.Text = TempObject.SelectedItem.EffectVTo
                        End If
                End Select
                ' The extra properties area, EffectPG, is shown for any real effect and hidden
                ' when the type is "None".
                If EffectTypeV.SelectedItem.ToString <> "None" Then
                    EffectPG.Visibility = Visibility.Visible
                Else
                    EffectPG.Visibility = Visibility.Hidden
                End If
                ' Each position of the mask is read in turn. Example: Fade's "111111100000" shows
                ' type, delay, duration, loop, reverse, from and to, and hides both points, both
                ' colours and direction.
                If ToDo.Substring(0, 1) = "1" Then
                    EffectTypeG.Visibility = Visibility.Visible
                Else
                    EffectTypeG.Visibility = Visibility.Hidden
                End If
                If ToDo.Substring(1, 1) = "1" Then
                    EffectDelayG.Visibility = Visibility.Visible
                Else
                    EffectDelayG.Visibility = Visibility.Hidden
                End If
                If ToDo.Substring(2, 1) = "1" Then
                    EffectDurationG.Visibility = Visibility.Visible
                Else
                    EffectDurationG.Visibility = Visibility.Hidden
                End If
                If ToDo.Substring(3, 1) = "1" Then
                    EffectLoopG.Visibility = Visibility.Visible
                Else
                    EffectLoopG.Visibility = Visibility.Hidden
                End If
                If ToDo.Substring(4, 1) = "1" Then
                    EffectReverseG.Visibility = Visibility.Visible
                Else
                    EffectReverseG.Visibility = Visibility.Hidden
                End If
                If ToDo.Substring(5, 1) = "1" Then
                    EffectFromG.Visibility = Visibility.Visible
                Else
                    EffectFromG.Visibility = Visibility.Hidden
                End If
                If ToDo.Substring(6, 1) = "1" Then
                    EffectToG.Visibility = Visibility.Visible
                Else
                    EffectToG.Visibility = Visibility.Hidden
                End If
                If ToDo.Substring(7, 1) = "1" Then
                    EffectFromPointG.Visibility = Visibility.Visible
                Else
                    EffectFromPointG.Visibility = Visibility.Hidden
                End If
                If ToDo.Substring(8, 1) = "1" Then
                    EffectToPointG.Visibility = Visibility.Visible
                Else
                    EffectToPointG.Visibility = Visibility.Hidden
                End If
                If ToDo.Substring(9, 1) = "1" Then
                    EffectFromColourG.Visibility = Visibility.Visible
                Else
                    EffectFromColourG.Visibility = Visibility.Hidden
                End If
                If ToDo.Substring(10, 1) = "1" Then
                    EffectToColourG.Visibility = Visibility.Visible
                Else
                    EffectToColourG.Visibility = Visibility.Hidden
                End If
                If ToDo.Substring(11, 1) = "1" Then
                    EffectDirectionG.Visibility = Visibility.Visible
                Else
                    EffectDirectionG.Visibility = Visibility.Hidden
                End If
            End If
            ' The handlers are re-enabled only after every control has been set.
            EffectDisable = False
            ' When the stored values were reloaded, the effect is re-applied so that its preview
            ' matches them. After defaults were applied, no update is started here.
            If Not P Then EffectUpdate(CurrentSelection, TempObject.SelectedItem)

        Else
            ' With nothing selected, every group is hidden and the type box is reset so that stale
            ' values are not shown.
            EffectTypeG.Visibility = Visibility.Hidden
            EffectPG.Visibility = Visibility.Hidden
            EffectDelayG.Visibility = Visibility.Hidden
            EffectDurationG.Visibility = Visibility.Hidden
            EffectLoopG.Visibility = Visibility.Hidden
            EffectReverseG.Visibility = Visibility.Hidden
            EffectFromG.Visibility = Visibility.Hidden
            EffectToG.Visibility = Visibility.Hidden
            EffectFromPointG.Visibility = Visibility.Hidden
            EffectToPointG.Visibility = Visibility.Hidden
            EffectFromColourG.Visibility = Visibility.Hidden
            EffectToColourG.Visibility = Visibility.Hidden
            EffectDirectionG.Visibility = Visibility.Hidden
            EffectTypeV.Text = "None"
        End If
    End Sub

    Private Sub EffectP_Click() Handles EffectP.Click
        ' Restarts the effect on the selection: the running instance is cancelled, then built
        ' again from the item's current settings. Nothing happens for type "None".
        If CurrentSelection IsNot Nothing Then If TempObject.SelectedItem.EffectType <> "None" Then EffectCancel(CurrentSelection, TempObject.SelectedItem) : EffectUpdate(CurrentSelection, TempObject.SelectedItem)
    End Sub

    Private Sub EffectTypeV_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles EffectTypeV.SelectionChanged
        If Not EffectDisable Then
            If CurrentSelection IsNot Nothing Then
                ' The running effect is cancelled only when the type really changes, before the
                ' new type is stored, so the old animation does not keep running alongside the new
                ' one.
                If EffectTypeV.SelectedItem.ToString <> TempObject.SelectedItem.EffectType Then EffectCancel(CurrentSelection, TempObject.SelectedItem)
                TempObject.SelectedItem.EffectType = EffectTypeV.SelectedItem.ToString
                ' The panel is rebuilt for the new type, which applies that type's defaults when
                ' the combo text differs from the selected entry.
                EffectUpdateProp()
                TemplateA = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Like the handlers that follow, this copies the control's value into the item and re-applies
    ''' the effect. It does nothing while EffectDisable is set or when there is no selection.
    ''' </summary>
    Private Sub EffectDelayV_UpdateValue() Handles EffectDelayV.UpdateValue
        If Not EffectDisable Then
            If CurrentSelection IsNot Nothing Then
                TempObject.SelectedItem.EffectDelay = EffectDelayV.Value
                EffectUpdate(CurrentSelection, TempObject.SelectedItem)
            End If
        End If
    End Sub

    Private Sub EffectDurationV_UpdateValue() Handles EffectDurationV.UpdateValue
        If Not EffectDisable Then
            If CurrentSelection IsNot Nothing Then
                TempObject.SelectedItem.EffectDuration = EffectDurationV.Value
                EffectUpdate(CurrentSelection, TempObject.SelectedItem)
            End If
        End If
    End Sub

    Private Sub EffectLoopV_UpdateValue() Handles EffectLoopV.UpdateValue
        If Not EffectDisable Then
            If CurrentSelection IsNot Nothing Then
                TempObject.SelectedItem.EffectLoop = EffectLoopV.Value
                EffectUpdate(CurrentSelection, TempObject.SelectedItem)
            End If
        End If
    End Sub

    ''' <summary>
    ''' IsChecked is a nullable Boolean. Its value is assigned to EffectReverse as it stands, and
    ''' the effect is then re-applied.
    ''' </summary>
    Private Sub EffectReverseV_Click(sender As Object, e As RoutedEventArgs) Handles EffectReverseV.Click
        If Not EffectDisable Then
            If CurrentSelection IsNot Nothing Then
                TempObject.SelectedItem.EffectReverse = EffectReverseV.IsChecked
                EffectUpdate(CurrentSelection, TempObject.SelectedItem)
            End If
        End If
    End Sub
#End Region
End Class
