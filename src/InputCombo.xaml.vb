' Shows a settings dialog in which the user picks a setting from SelectList and then a value from
' ValueList or the numeric UpDown, and all data passes through Application.Current.Properties. The
' caller stores ICLabel and ICData before showing it; Loaded fills the list, and SelectionChanged
' sets up the value editor for the chosen setting. OK writes a "Key:value" string to ICResult and
' readable text to ICText. Cancel, or closing with an empty result, leaves ICCancel True, and
' ICDate is written whenever the date picker changes.
Imports System.Windows
Imports System.Windows.Controls

Public Class InputCombo
    ''' <summary>
    ''' Set only when OK produced a non-empty result; Unloaded reads it to decide whether the close
    ''' counts as a cancel.
    ''' </summary>
    Dim OKButton As Boolean = False
    ''' <summary>
    ''' Maps the setting name to a result key and its value, e.g. "Allow Super User" with "Yes"
    ''' gives ICResult "IsRoot:1" and ICText "Allow Super User Yes".
    ''' </summary>
    Private Sub Ok_Click(sender As Object, e As RoutedEventArgs) Handles Ok.Click
        Dim Rslt As String = ""
        Select Case SelectList.Text
            Case "Allow Super User"
                ' Text other than Yes or No leaves Rslt empty, so the dialog then reports a
                ' cancel.
                If ValueList.Text = "Yes" Then
                    Rslt = "IsRoot:" & "1"
                End If
                If ValueList.Text = "No" Then
                    Rslt = "IsRoot:" & "0"
                End If
                Application.Current.Properties("ICText") = SelectList.Text & " " & ValueList.Text
            Case "Change Player Type"
                If ValueList.Text = "Exoplayer" Then
                    Rslt = "PlayType:" & "1"
                End If
                If ValueList.Text = "Media Player" Then
                    Rslt = "PlayType:" & "0"
                End If
                Application.Current.Properties("ICText") = SelectList.Text & " to " & ValueList.Text
            Case "Change when Device Restarts"
                ' The hour text is copied as is, so the default gives "RestartTime:04:00".
                Rslt = "RestartTime:" & ValueList.Text
                Application.Current.Properties("ICText") = SelectList.Text & " to " & ValueList.Text
            Case "Change consecutive Fail value"
                ' The number comes from UpDown within the range set in SelectionChanged, e.g. the
                ' default 60 gives "FailVal:60".
                Rslt = "FailVal:" & UpDown.Value
                Application.Current.Properties("ICText") = SelectList.Text & " to " & UpDown.Value
            Case "Change consecutive Go value"
                Rslt = "GoVal:" & UpDown.Value
                Application.Current.Properties("ICText") = SelectList.Text & " to " & UpDown.Value
            Case "Change consecutive Stop value"
                Rslt = "StopVal:" & UpDown.Value
                Application.Current.Properties("ICText") = SelectList.Text & " to " & UpDown.Value
            Case "Change Hardware OK key value"
                Rslt = "OkVal:" & UpDown.Value
                Application.Current.Properties("ICText") = SelectList.Text & " to " & UpDown.Value
            Case "Change Hardware Back key value"
                Rslt = "BackVal:" & UpDown.Value
                Application.Current.Properties("ICText") = SelectList.Text & " to " & UpDown.Value
            Case "Change Interval between Checks"
                Rslt = "CheckVal:" & UpDown.Value
                Application.Current.Properties("ICText") = SelectList.Text & " to " & UpDown.Value
            Case "Change When Device Updates"
                Rslt = "CheckWhen:" & UpDown.Value
                Application.Current.Properties("ICText") = SelectList.Text & " to " & UpDown.Value
            ' Settings with no value editor return the selected item's own text; with nothing
            ' selected Rslt stays empty.
            Case Else
                If SelectList.SelectedIndex <> -1 Then
                    Rslt = SelectList.SelectedItem.ToString
                End If
                Application.Current.Properties("ICText") = SelectList.Text & " " & ValueList.Text
        End Select
        ' Written even when empty, so callers should check ICCancel before using it.
        Application.Current.Properties("ICResult") = Rslt
        ' An empty result leaves OKButton False, so the Unloaded handler turns ICCancel back to
        ' True.
        If Rslt <> "" Then
            OKButton = True
        End If
        ' Set before Close so that Unloaded, which runs during the close, can still override it
        ' when OKButton is False.
        Application.Current.Properties("ICCancel") = False
        InputComboMain.Close()
    End Sub

    ''' <summary>
    ''' ICData holds the initial text, then the list items, split on "|": "Pick|A|B" adds A and B
    ''' and sets the text to "Pick".
    ''' </summary>
    Private Sub InputCombo_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Under late-bound comparison a missing key (Nothing) equals an empty string, so the
        ' default label is kept.
        If Application.Current.Properties("ICLabel") <> "" Then
            SelectLabel.Content = Application.Current.Properties("ICLabel")
        End If
        If Application.Current.Properties("ICData") <> "" Then
            Dim Data As String() = CStr(Application.Current.Properties("ICData")).Split("|"c)
            ' Starts at 1 because Data(0) is the initial text, not an item; data without "|" adds
            ' no items.
            For i As Integer = 1 To Data.Count - 1
                SelectList.Items.Add(Data(i))
            Next
            SelectList.Text = Data(0)
        End If
        ' One item is selected at once; two items whose first is "All Dongles" select the second;
        ' zero items or any other count open the drop-down. Two items without "All Dongles" first
        ' get no selection.
        Select Case SelectList.Items.Count
            Case 1
                ' Setting SelectedIndex raises SelectionChanged, which sets up the value editor
                ' for that item.
                SelectList.SelectedIndex = 0
            Case 2
                If SelectList.Items(0).ToString = "All Dongles" Then
                    SelectList.SelectedIndex = 1
                End If
            Case Else
                SelectList.IsDropDownOpen = True
        End Select
    End Sub

    Private Sub Cancel_Click(sender As Object, e As RoutedEventArgs) Handles Cancel.Click
        ' ICResult is not touched here, so callers rely on ICCancel alone.
        Application.Current.Properties("ICCancel") = True
        InputComboMain.Close()
    End Sub

    Private Sub SelectDate_SelectedDateChanged(sender As Object, e As SelectionChangedEventArgs) Handles SelectDate.SelectedDateChanged
        ' Stored on every change, not on OK, so the value stays even when the dialog is cancelled;
        ' SelectedDate may be Nothing.
        Application.Current.Properties("ICDate") = SelectDate.SelectedDate
    End Sub

    Private Sub InputCombo_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
        ' Covers every close path that does not go through a successful OK, such as the window's
        ' close box.
        If OKButton = False Then
            Application.Current.Properties("ICCancel") = True
        End If
    End Sub

    ''' <summary>
    ''' The case strings must match those in Ok_Click exactly, including letter case ("Change when
    ''' Device Restarts" and "Change When Device Updates" differ). Items not listed here leave the
    ''' editors as they were.
    ''' </summary>
    Private Sub SelectList_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles SelectList.SelectionChanged
        ' SelectedItem is Nothing when the selection is cleared, and ToString would fail.
        If SelectList.SelectedItem Is Nothing Then
            Exit Sub
        End If
        Select Case SelectList.SelectedItem.ToString
            Case "Allow Super User"
                UpDown.Visibility = Visibility.Collapsed
                ValueLabel.Content = "Set Value"
                ValueLabel.Visibility = Visibility.Visible
                ' Cleared first so that switching between list-based settings does not pile up
                ' their values.
                ValueList.Items.Clear()
                ValueList.Items.Add("Yes")
                ValueList.Items.Add("No")
                ' Preselects a default so OK gives a valid result without opening the list.
                ValueList.Text = "No"
                ValueList.Visibility = Visibility.Visible
                ' Opens the list at once so the user sees the choices right after picking the
                ' setting.
                ValueList.IsDropDownOpen = True
            Case "Change Player Type"
                UpDown.Visibility = Visibility.Collapsed
                ValueLabel.Content = "Set Value"
                ValueLabel.Visibility = Visibility.Visible
                ValueList.Items.Clear()
                ValueList.Items.Add("Exoplayer")
                ValueList.Items.Add("Media Player")
                ValueList.Text = "Exoplayer"
                ValueList.Visibility = Visibility.Visible
                ValueList.IsDropDownOpen = True
            Case "Change when Device Restarts"
                UpDown.Visibility = Visibility.Collapsed
                ValueLabel.Content = "Set Value"
                ValueLabel.Visibility = Visibility.Visible
                ValueList.Items.Clear()
                ValueList.Items.Add("00:00")
                ValueList.Items.Add("01:00")
                ValueList.Items.Add("02:00")
                ValueList.Items.Add("03:00")
                ValueList.Items.Add("04:00")
                ValueList.Items.Add("05:00")
                ValueList.Items.Add("06:00")
                ValueList.Items.Add("07:00")
                ValueList.Items.Add("08:00")
                ValueList.Items.Add("09:00")
                ValueList.Items.Add("10:00")
                ValueList.Items.Add("11:00")
                ValueList.Items.Add("12:00")
                ValueList.Items.Add("13:00")
                ValueList.Items.Add("14:00")
                ValueList.Items.Add("15:00")
                ValueList.Items.Add("16:00")
                ValueList.Items.Add("17:00")
                ValueList.Items.Add("18:00")
                ValueList.Items.Add("19:00")
                ValueList.Items.Add("20:00")
                ValueList.Items.Add("21:00")
                ValueList.Items.Add("22:00")
                ValueList.Items.Add("23:00")
                ' Hourly choices from 00:00 to 23:00, with 04:00 preselected.
                ValueList.Text = "04:00"
                ValueList.Visibility = Visibility.Visible
                ValueList.IsDropDownOpen = True
            Case "Change consecutive Fail value"
                ValueList.Visibility = Visibility.Collapsed
                ValueLabel.Content = "Set Value (minutes)"
                ValueLabel.Visibility = Visibility.Visible
                ' Min and Max are set before Value so the default 60 falls inside the new 1 to 120
                ' bounds even if the old range was narrower.
                UpDown.Min = 1
                UpDown.Max = 120
                UpDown.Value = 60
                UpDown.Visibility = Visibility.Visible
            Case "Change consecutive Go value"
                ValueList.Visibility = Visibility.Collapsed
                ValueLabel.Content = "Set Value (minutes)"
                ValueLabel.Visibility = Visibility.Visible
                UpDown.Min = 1
                UpDown.Max = 30
                UpDown.Value = 1
                UpDown.Visibility = Visibility.Visible
            Case "Change consecutive Stop value"
                ValueList.Visibility = Visibility.Collapsed
                ValueLabel.Content = "Set Value (minutes)"
                ValueLabel.Visibility = Visibility.Visible
                UpDown.Min = 1
                UpDown.Max = 30
                UpDown.Value = 1
                UpDown.Visibility = Visibility.Visible
            Case "Change Hardware OK key value"
                ValueList.Visibility = Visibility.Collapsed
                ValueLabel.Content = "Set Value"
                ValueLabel.Visibility = Visibility.Visible
                UpDown.Min = 1
                UpDown.Max = 255
                ' Key values range from 1 to 255, with a default of 23 here and 4 for the Back
                ' key.
                UpDown.Value = 23
                UpDown.Visibility = Visibility.Visible
            Case "Change Hardware Back key value"
                ValueList.Visibility = Visibility.Collapsed
                ValueLabel.Content = "Set Value (warning)"
                ValueLabel.Visibility = Visibility.Visible
                UpDown.Min = 1
                UpDown.Max = 255
                UpDown.Value = 4
                UpDown.Visibility = Visibility.Visible
            Case "Change Interval between Checks"
                ValueList.Visibility = Visibility.Collapsed
                ValueLabel.Content = "Set Value (minutes)"
                ValueLabel.Visibility = Visibility.Visible
                UpDown.Min = 1
                UpDown.Max = 30
                UpDown.Value = 1
                UpDown.Visibility = Visibility.Visible
            Case "Change When Device Updates"
                ValueList.Visibility = Visibility.Collapsed
                ValueLabel.Content = "Set Value (second)"
                ValueLabel.Visibility = Visibility.Visible
                ' The only setting whose range starts at 0, giving 0 to 59 with a default of 0.
                UpDown.Min = 0
                UpDown.Max = 59
                UpDown.Value = 0
                UpDown.Visibility = Visibility.Visible
        End Select
    End Sub
End Class
