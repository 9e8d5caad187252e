' Each handler in the Product region copies one editor value onto the selected object
' (CurrentSelection) and sets TemplateA to True first. ProductImportV_Click reads a selected rich
' text box as tab-separated rows and shows them in an ImportExport dialog. It can then build a
' Product whose ItemLayout comes from where FindSampleRange locates the first value of each column
' in that text. The alignment handlers move the selected template objects against the canvas edges
' when one object is selected, or against the TCResize frame when several are, then refresh the
' frame or the position editors.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Media

Partial Public Class MainWindow
    Inherits Window

#Region "Product"
    ''' <summary>
    ''' When nothing is selected the empty If branch makes the click a no-op; otherwise TemplateA is
    ''' set to True before the checkbox state is copied.
    ''' </summary>
    Private Sub ProductNameE_Click(sender As Object, e As RoutedEventArgs) Handles ProductNameE.Click
        If CurrentSelection Is Nothing Then
        Else
            TemplateA = True
            CurrentSelection.ProductNameE = ProductNameE.IsChecked
        End If
    End Sub
    ''' <summary>
    ''' Unlike the Click and UpdateValue handlers, this one writes only while CancelObjectUpdates is
    ''' False, so list changes made while that flag is set never reach the selection.
    ''' </summary>
    Private Sub ProductNameJ_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles ProductNameJ.SelectionChanged
        If Not CancelObjectUpdates AndAlso CurrentSelection IsNot Nothing Then
            TemplateA = True
            CurrentSelection.ProductNameJ = ProductNameJ.SelectedItem.ToString()
        End If
    End Sub
    ''' <summary>
    ''' Raised by the ProductNameO control's own UpdateValue event; its Value is copied unchanged
    ''' onto the selection.
    ''' </summary>
    Private Sub ProductNameO_UpdateValue() Handles ProductNameO.UpdateValue
        If CurrentSelection Is Nothing Then
        Else
            TemplateA = True
            CurrentSelection.ProductNameO = ProductNameO.Value
        End If
    End Sub
    ''' <summary>
    ''' The Price1, Price2, Price3 and Detail groups below repeat the E/J/O pattern of the name
    ''' group, each writing to the same-named property of the selection.
    ''' </summary>
    Private Sub ProductPrice1E_Click(sender As Object, e As RoutedEventArgs) Handles ProductPrice1E.Click
        If CurrentSelection Is Nothing Then
        Else
            TemplateA = True
            CurrentSelection.ProductPrice1E = ProductPrice1E.IsChecked
        End If
    End Sub
    Private Sub ProductPrice1J_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles ProductPrice1J.SelectionChanged
        If Not CancelObjectUpdates AndAlso CurrentSelection IsNot Nothing Then
            TemplateA = True
            CurrentSelection.ProductPrice1J = ProductPrice1J.SelectedItem.ToString()
        End If
    End Sub
    Private Sub ProductPrice1O_UpdateValue() Handles ProductPrice1O.UpdateValue
        If CurrentSelection Is Nothing Then
        Else
            TemplateA = True
            CurrentSelection.ProductPrice1O = ProductPrice1O.Value
        End If
    End Sub
    Private Sub ProductPrice2E_Click(sender As Object, e As RoutedEventArgs) Handles ProductPrice2E.Click
        If CurrentSelection Is Nothing Then
        Else
            TemplateA = True
            CurrentSelection.ProductPrice2E = ProductPrice2E.IsChecked
        End If
    End Sub
    Private Sub ProductPrice2J_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles ProductPrice2J.SelectionChanged
        If Not CancelObjectUpdates AndAlso CurrentSelection IsNot Nothing Then
            TemplateA = True
            CurrentSelection.ProductPrice2J = ProductPrice2J.SelectedItem.ToString()
        End If
    End Sub
    Private Sub ProductPrice2O_UpdateValue() Handles ProductPrice2O.UpdateValue
        If CurrentSelection Is Nothing Then
        Else
            TemplateA = True
            CurrentSelection.ProductPrice2O = ProductPrice2O.Value
        End If
    End Sub
    Private Sub ProductPrice3E_Click(sender As Object, e As RoutedEventArgs) Handles ProductPrice3E.Click
        If CurrentSelection Is Nothing Then
        Else
            TemplateA = True
            CurrentSelection.ProductPrice3E = ProductPrice3E.IsChecked
        End If
    End Sub
    Private Sub ProductPrice3J_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles ProductPrice3J.SelectionChanged
        If Not CancelObjectUpdates AndAlso CurrentSelection IsNot Nothing Then
            TemplateA = True
            CurrentSelection.ProductPrice3J = ProductPrice3J.SelectedItem.ToString()
        End If
    End Sub
    Private Sub ProductPrice3O_UpdateValue() Handles ProductPrice3O.UpdateValue
        If CurrentSelection Is Nothing Then
        Else
            TemplateA = True
            CurrentSelection.ProductPrice3O = ProductPrice3O.Value
        End If
    End Sub
    Private Sub ProductDetailE_Click(sender As Object, e As RoutedEventArgs) Handles ProductDetailE.Click
        If CurrentSelection Is Nothing Then
        Else
            TemplateA = True
            CurrentSelection.ProductDetailE = ProductDetailE.IsChecked
        End If
    End Sub
    Private Sub ProductDetailJ_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles ProductDetailJ.SelectionChanged
        If Not CancelObjectUpdates AndAlso CurrentSelection IsNot Nothing Then
            TemplateA = True
            CurrentSelection.ProductDetailJ = ProductDetailJ.SelectedItem.ToString()
        End If
    End Sub
    Private Sub ProductDetailO_UpdateValue() Handles ProductDetailO.UpdateValue
        If CurrentSelection Is Nothing Then
        Else
            TemplateA = True
            CurrentSelection.ProductDetailO = ProductDetailO.Value
        End If
    End Sub
    Private Sub ProductImportV_Click(sender As Object, e As RoutedEventArgs) Handles ProductImportV.Click
        ' CurX is declared outside the column loop and starts at 0, so a column whose sample is
        ' not found reuses the previous column's X in its layout entry.
        Dim CurX As Double
        If CurrentSelection Is Nothing Then
        Else
            ' The handler expects the selection to be a RichTextBox; the assignment converts
            ' CurrentSelection to one.
            Dim Rich As System.Windows.Controls.RichTextBox = CurrentSelection
            Dim TR As New Documents.TextRange(Rich.Document.ContentStart, Rich.Document.ContentEnd)
            ' An empty document ends the handler with no dialog and no product.
            If TR.Text.Length > 0 Then
                Dim Import As New ImportExport With {.CID = GetID(SelCust.SelectedItem), .CustomerName = SelCust.SelectedItem.ToString()}
                Import.DataSet.Tables.Add(New DataTable("Import"))
                Dim Tb As DataTable = Import.DataSet.Tables("Import")
                Dim RowN As Integer = 0
                ' Holds the first non-empty value seen in each of the five data columns across all
                ' rows; these are the samples later searched for in the document.
                Dim ColNN() As String = {"", "", "", "", ""}
                Tb.Columns.Add(New DataColumn("Name", Type.GetType("System.String")))
                Tb.Columns.Add(New DataColumn("Price 1", Type.GetType("System.String")))
                Tb.Columns.Add(New DataColumn("Price 2", Type.GetType("System.String")))
                Tb.Columns.Add(New DataColumn("Price 3", Type.GetType("System.String")))
                Tb.Columns.Add(New DataColumn("Detail", Type.GetType("System.String")))
                Tb.Columns.Add(New DataColumn("Order", Type.GetType("System.String")))
                ' Splitting on LF and then dropping CR makes both LF and CRLF line endings give
                ' the same rows.
                For Each Tids As String In TR.Text.Split(vbLf)
                    Tids = Tids.Replace(vbCr, "")
                    If Tids.Length > 0 Then
                        Dim Row As DataRow = Tb.NewRow
                        Dim ColN As Integer = -1
                        For N As Integer = 0 To 4
                            Row(N) = ""
                        Next
                        ' Empty cells are skipped, so values shift left: "a<tab><tab>b" fills Name
                        ' with "a" and Price 1 with "b". Cells after the fifth non-empty one are
                        ' dropped.
                        For Each Coll As String In Tids.Split(vbTab)
                            If Coll.Length > 0 Then
                                ColN += 1
                                If ColN < 5 Then
                                    Row(ColN) = Coll
                                    If ColNN(ColN).Length = 0 Then
                                        ColNN(ColN) = Coll
                                    End If
                                End If
                            End If
                        Next
                        ' A line made only of tabs leaves ColN at -1 and adds no row, so Order
                        ' counts only the rows actually added, starting at 0.
                        If ColN > -1 Then
                            Row(5) = RowN
                            Tb.Rows.Add(Row)
                            RowN += 1
                        End If
                    End If
                Next
                ' Once the modal dialog closes, the product group id is read back from the
                ' application properties; creation is offered only when it is above 0.
                Import.ShowDialog()
                Dim PGroup As Long = Application.Current.Properties("PGID")
                If PGroup > 0 Then
                    If MsgBox("Do you want to create a Product based on this Text?", MsgBoxStyle.YesNo + MsgBoxStyle.Question, "Create Product?") = MsgBoxResult.Yes Then
                        Dim IL As String = ""
                        Dim GotSampleFont As Boolean = False
                        Dim SampleFont As String = ""
                        Dim SampleSize As Double = 0
                        Dim SampleStyle As String = ""
                        Dim SampleWeight As String = ""
                        Dim SampleBrush As Brush = Brushes.White
                        ' All five samples are located, but only columns 0 to 3 add layout entries
                        ' (PT, P1, P2, P3). The Detail sample can still supply the font and move
                        ' CurX.
                        For N As Integer = 0 To 4
                            If ColNN(N).Length > 0 Then
                                ' This finds the first occurrence of the sample inside one text
                                ' run of the document.
                                Dim TRK As Documents.TextRange = FindSampleRange(TR.Start, ColNN(N))
                                Dim ITe As String = "L"
                                If TRK IsNot Nothing Then
                                    Dim TP As TextPointer = TRK.Start
                                    ' The font, size, style, weight and foreground come from the
                                    ' first sample found, in column order.
                                    If Not GotSampleFont Then
                                        SampleFont = TRK.GetPropertyValue(Documents.FlowDocument.FontFamilyProperty).ToString()
                                        SampleSize = TRK.GetPropertyValue(Documents.FlowDocument.FontSizeProperty)
                                        SampleStyle = TRK.GetPropertyValue(Documents.FlowDocument.FontStyleProperty).ToString()
                                        SampleWeight = TRK.GetPropertyValue(Documents.FlowDocument.FontWeightProperty).ToString()
                                        SampleBrush = TRK.GetPropertyValue(Documents.TextElement.ForegroundProperty)
                                        GotSampleFont = True
                                    End If
                                    ' Only the first letter of the alignment name is kept, for
                                    ' example Right gives "R" and Center gives "C"; a sample that
                                    ' is not found keeps the default "L".
                                    ITe = TRK.GetPropertyValue(Documents.FlowDocument.TextAlignmentProperty).ToString().Substring(0, 1)
                                    ' The caret is moved to the sample and pending UI work is run
                                    ' so that the character rectangle read next reflects current
                                    ' layout; its Left is the sample's X inside the rich text box.
                                    Rich.CaretPosition = TP
                                    Globals.DoEvents()
                                    CurX = Rich.CaretPosition.GetCharacterRect(LogicalDirection.Forward).Left
                                End If
                                Select Case N
                                    Case 0
                                        ' Int rounds down. For example, a name found at X 12.7
                                        ' left-aligned and price 1 at 180.2 right-aligned build
                                        ' "|PT12L|P1180R", and Substring(1) later turns this into
                                        ' "PT12L|P1180R".
                                        IL &= "|PT" & Int(CurX) & ITe
                                    Case 1
                                        IL &= "|P1" & Int(CurX) & ITe
                                    Case 2
                                        IL &= "|P2" & Int(CurX) & ITe
                                    Case 3
                                        IL &= "|P3" & Int(CurX) & ITe
                                End Select
                            End If
                        Next
                        ' The group is added to SelectGroupV only when FindID reports -1 for it
                        ' there, so repeated imports into one group add it once.
                        If FindID("SelectGroupV", PGroup) = -1 Then
                            SelectGroupV.Items.Add(New ListClass(PGroup, Application.Current.Properties("PGName")))
                        End If
                        ' Spaces are removed because the same string becomes the registered
                        ' element name and the entry stored in TONN.
                        Dim Na As String = Replace(TempGetNN("Product"), " ", "")
                        Dim Obj As ObjectControl = New ObjectControl(-1, "Product " & Application.Current.Properties("PGName"), Na, "", "", "None")
                        Obj.AllowDrop = True
                        ' The product takes the text box's position, shifted 2 units left, along
                        ' with its size and background, and uses the sample brush as foreground. A
                        ' Nothing result logs a message and stops before anything is registered.
                        Dim NP As Product = DoProduct(Na, Rich.GetValue(Canvas.LeftProperty) - 2, Rich.GetValue(Canvas.TopProperty), Rich.Width, Rich.Height, 1, Rich.Background, SampleBrush)
                        If NP Is Nothing Then
                            STLog.Text = "Cannot create Product from Text!"
                            Exit Sub
                        End If
                        NP.FontFamily = New FontFamily(SampleFont)
                        NP.FontSize = SampleSize
                        ' Style and weight were captured as strings, so the WPF converters turn
                        ' them back into FontStyle and FontWeight values.
                        NP.FontStyle = New FontStyleConverter().ConvertFromString(SampleStyle)
                        NP.FontWeight = New FontWeightConverter().ConvertFromString(SampleWeight)
                        NP.BorderBrush = Rich.BorderBrush
                        NP.BorderThickness = Rich.BorderThickness
                        ' The row height is the Y of the measured size of "0" in the sample font.
                        NP.ItemHeight = MeasureString("0", SampleFont, SampleSize, SampleStyle, SampleWeight).Y
                        NP.ItemLayout = IL.Substring(1)
                        Obj.Mirror = TempObject.SelectedItem.Mirror
                        NP.Group = PGroup
                        ' The new product's children are cleared and the item filter reset before
                        ' TempLoadProduct fills it; the text box itself stays on the canvas.
                        NP.Children.Clear()
                        FilterItemV.Clear("Filter Items ...")
                        TempLoadProduct(NP, True, False)
                        ' The name is registered before the product is added, so FindName can
                        ' resolve it. The new ObjectControl goes to the top of TempObject at
                        ' Z-index 0.
                        Me.RegisterName(Na, NP)
                        TempCanvas.Children.Add(NP)
                        TempObject.Items.Insert(0, Obj)
                        TONN.Add(Na)
                        NP.SetValue(Panel.ZIndexProperty, 0)
                        STLog.Text = "Created Product from " & Rich.Name
                    End If
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Walks forward one context position at a time and searches only text runs, returning the
    ''' first match. A sample split across runs, for instance partly bold, is not found, and Nothing
    ''' is returned at the end of the document.
    ''' </summary>
    Private Function FindSampleRange(Start As TextPointer, Value As String) As Documents.TextRange
        Dim Pos As TextPointer = Start
        Do While Pos IsNot Nothing
            If Pos.GetPointerContext(LogicalDirection.Forward) = TextPointerContext.Text Then
                Dim RunText As String = Pos.GetTextInRun(LogicalDirection.Forward)
                Dim I As Integer = RunText.IndexOf(Value)
                If I > -1 Then
                    Dim SP As TextPointer = Pos.GetPositionAtOffset(I, LogicalDirection.Forward)
                    Return New Documents.TextRange(SP, SP.GetPositionAtOffset(Value.Length, LogicalDirection.Forward))
                End If
            End If
            Pos = Pos.GetNextContextPosition(LogicalDirection.Forward)
        Loop
        Return Nothing
    End Function
#End Region '                                                           Product Functions
#Region "Alignment"
    ''' <summary>
    ''' With one object selected it and the TCResize frame move to the canvas's left edge (0). With
    ''' several, all move to the frame's left edge, and TCResizeGetBounds then recomputes the frame.
    ''' </summary>
    Private Sub AlignLV_Click(sender As Object, e As RoutedEventArgs) Handles AlignLV.Click
        If TempObject.SelectedItems.Count = 0 Then Exit Sub
        Dim NV As Double = 0
        TemplateA = True
        If TempObject.SelectedItems.Count > 1 Then
            NV = TCResize.GetValue(Canvas.LeftProperty)
        Else
            TCResize.SetValue(Canvas.LeftProperty, NV)
        End If
        For Each Obj As ObjectControl In TempObject.SelectedItems
            ' Each list entry's Type is looked up by name on TempCanvas; entries with no matching
            ' element are skipped.
            Dim Targ As Object = TempCanvas.FindName(Obj.Type)
            If Targ IsNot Nothing Then
                Targ.SetValue(Canvas.LeftProperty, NV)
            End If
        Next
        If TempObject.SelectedItems.Count > 1 Then
            TCResizeGetBounds()
        Else
            ' Single selection only: the Left editor is refreshed from the moved object.
            LeftV.Value = CurrentSelection.GetValue(Canvas.LeftProperty)
        End If
    End Sub
    ''' <summary>
    ''' Centres horizontally within the canvas or the frame. On an 800-wide canvas a 200-wide object
    ''' lands at 300. In a frame at left 100 and width 400, it lands at 100 + (400 - 200) / 2 = 200.
    ''' </summary>
    Private Sub AlignMV_Click(sender As Object, e As RoutedEventArgs) Handles AlignMV.Click
        If TempObject.SelectedItems.Count = 0 Then Exit Sub
        Dim NW As Double = TempCanvas.Width
        Dim NV As Double = 0
        TemplateA = True
        If TempObject.SelectedItems.Count > 1 Then
            NW = TCResize.Width
            NV = TCResize.GetValue(Canvas.LeftProperty)
        Else
            ' The frame is centred on the canvas by its own width, separately from the object.
            TCResize.SetValue(Canvas.LeftProperty, (NW - TCResize.Width) / 2)
        End If
        For Each Obj As ObjectControl In TempObject.SelectedItems
            Dim Targ As Object = TempCanvas.FindName(Obj.Type)
            If Targ IsNot Nothing Then
                Targ.SetValue(Canvas.LeftProperty, NV + ((NW - Targ.width) / 2))
            End If
        Next
        If TempObject.SelectedItems.Count > 1 Then
            TCResizeGetBounds()
        Else
            LeftV.Value = CurrentSelection.GetValue(Canvas.LeftProperty)
        End If
    End Sub
    ''' <summary>
    ''' NV is the right edge to match: the canvas width, or the frame's left plus its width. Each
    ''' object's left becomes NV minus its width, so on an 800-wide canvas a 150-wide object lands
    ''' at 650.
    ''' </summary>
    Private Sub AlignRV_Click(sender As Object, e As RoutedEventArgs) Handles AlignRV.Click
        If TempObject.SelectedItems.Count = 0 Then Exit Sub
        Dim NV As Double = TempCanvas.Width
        TemplateA = True
        If TempObject.SelectedItems.Count > 1 Then
            NV = TCResize.GetValue(Canvas.LeftProperty) + TCResize.Width
        Else
            TCResize.SetValue(Canvas.LeftProperty, (NV) - TCResize.Width)
        End If
        For Each Obj As ObjectControl In TempObject.SelectedItems
            Dim Targ As Object = TempCanvas.FindName(Obj.Type)
            If Targ IsNot Nothing Then
                Targ.SetValue(Canvas.LeftProperty, (NV) - Targ.Width)
            End If
        Next
        If TempObject.SelectedItems.Count > 1 Then
            TCResizeGetBounds()
        Else
            LeftV.Value = CurrentSelection.GetValue(Canvas.LeftProperty)
        End If
    End Sub
    ''' <summary>
    ''' The vertical counterpart of AlignLV: one object goes to top 0, several go to the frame's
    ''' top.
    ''' </summary>
    Private Sub AlignTV_Click(sender As Object, e As RoutedEventArgs) Handles AlignTV.Click
        If TempObject.SelectedItems.Count = 0 Then Exit Sub
        Dim NV As Double = 0
        TemplateA = True
        If TempObject.SelectedItems.Count > 1 Then
            NV = TCResize.GetValue(Canvas.TopProperty)
        Else
            TCResize.SetValue(Canvas.TopProperty, NV)
        End If
        For Each Obj As ObjectControl In TempObject.SelectedItems
            Dim Targ As Object = TempCanvas.FindName(Obj.Type)
            If Targ IsNot Nothing Then
                Targ.SetValue(Canvas.TopProperty, NV)
            End If
        Next
        If TempObject.SelectedItems.Count > 1 Then
            TCResizeGetBounds()
        Else
            TopV.Value = CurrentSelection.GetValue(Canvas.TopProperty)
        End If
    End Sub
    ''' <summary>
    ''' Centres vertically. On a 600-high canvas a 100-high object lands at 250. In a frame at top
    ''' 50 and height 300, it lands at 50 + (300 - 100) / 2 = 150.
    ''' </summary>
    Private Sub AlignCV_Click(sender As Object, e As RoutedEventArgs) Handles AlignCV.Click
        If TempObject.SelectedItems.Count = 0 Then Exit Sub
        Dim NH As Double = TempCanvas.Height
        Dim NV As Double = 0
        TemplateA = True
        If TempObject.SelectedItems.Count > 1 Then
            NH = TCResize.Height
            NV = TCResize.GetValue(Canvas.TopProperty)
        Else
            TCResize.SetValue(Canvas.TopProperty, (NH - TCResize.Height) / 2)
        End If
        For Each Obj As ObjectControl In TempObject.SelectedItems
            Dim Targ As Object = TempCanvas.FindName(Obj.Type)
            If Targ IsNot Nothing Then
                Targ.SetValue(Canvas.TopProperty, NV + ((NH - Targ.Height) / 2))
            End If
        Next
        If TempObject.SelectedItems.Count > 1 Then
            TCResizeGetBounds()
        Else
            TopV.Value = CurrentSelection.GetValue(Canvas.TopProperty)
        End If
    End Sub
    ''' <summary>
    ''' NH is the bottom edge: the canvas height, or the frame's top plus its height. In a frame at
    ''' top 50 and height 300, an object 80 high gets top 270.
    ''' </summary>
    Private Sub AlignBV_Click(sender As Object, e As RoutedEventArgs) Handles AlignBV.Click
        If TempObject.SelectedItems.Count = 0 Then Exit Sub
        Dim NH As Double = TempCanvas.Height
        TemplateA = True
        If TempObject.SelectedItems.Count > 1 Then
            NH = TCResize.GetValue(Canvas.TopProperty) + TCResize.Height
        Else
            TCResize.SetValue(Canvas.TopProperty, NH - TCResize.Height)
        End If
        For Each Obj As ObjectControl In TempObject.SelectedItems
            Dim Targ As Object = TempCanvas.FindName(Obj.Type)
            If Targ IsNot Nothing Then
                Targ.SetValue(Canvas.TopProperty, NH - Targ.Height)
            End If
        Next
        If TempObject.SelectedItems.Count > 1 Then
            TCResizeGetBounds()
        Else
            ' Single selection only: the Top editor is refreshed from the moved object.
            TopV.Value = CurrentSelection.GetValue(Canvas.TopProperty)
        End If
    End Sub
#End Region '                                                           Alignment Functions
End Class
