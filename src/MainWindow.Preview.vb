Partial Public Class MainWindow
    Inherits System.Windows.Window

#Region "Preview"
    ''' <summary>
    ''' Template preview (PlayerWindow): the canvas takes the template's background and size, as
    ''' TempList_SelectionChanged and TempCanvasSetup give them to TempCanvas.
    ''' </summary>
    Public Sub PreviewSetup(ByVal PC As Canvas, ByVal BackGround As Object, ByVal Screens As Integer, ByVal Portrait As Boolean)
        PC.Background = DBSetBrush(BackGround, "", "Background")
        If Portrait Then
            PC.Width = Globals.DefaultHeight * Screens
            PC.Height = Globals.DefaultWidth
        Else
            PC.Width = Globals.DefaultWidth * Screens
            PC.Height = Globals.DefaultHeight
        End If
    End Sub

    ''' <summary>
    ''' Builds the objects OL of template TID onto the preview canvas PC with the designer's loader
    ''' and starts their effects, as TempLoadDB does for TempCanvas. Names are registered in this
    ''' window, where the effects find them; PreviewClear releases them.
    ''' </summary>
    Public Sub PreviewLoad(ByVal PC As Canvas, ByVal TID As Long, ByVal OL As List(Of Long))
        ' EffectUpdate marks the designer's template as changed; a preview changes nothing.
        Dim TA As Boolean = TemplateA
        For Each OID As Long In OL
            Dim ITM As New ObjectControl With {.AllowDrop = True}
            Dim OBJ = TempLoadDBObject(OID, ITM)
            If Not (OBJ Is Nothing) Then
                PC.Children.Add(OBJ)
                EffectUpdate(OBJ, ITM)
                If OBJ.GetType().ToString = "System.Windows.Controls.Canvas" Then
                    TempLoadDBGroup(OBJ, TID, OID)
                End If
            End If
        Next
        TemplateA = TA
        Globals.DBTryClose()
    End Sub

    ''' <summary>
    ''' When the preview closes: stops its videos and unregisters its names, groups included, so
    ''' later designer loads keep their own names.
    ''' </summary>
    Public Sub PreviewClear(ByVal PC As Panel)
        For Each El As Object In PC.Children
            If TypeOf El Is MediaElement Then El.Close()
            If TypeOf El Is Canvas Then PreviewClear(El)
            Try
                If El.Name <> "" Then UnregisterName(El.Name)
            Catch ex As Exception
            End Try
        Next
    End Sub
#End Region

End Class
