''' <summary>
''' Template preview, shown as a player shows it: borderless, top left, at the template's size.
''' Reads the database host, user, password and template ID from application properties "Data",
''' "User", "Pass" and "Temp". The objects are built, and their effects started, by the designer's
''' loader in MainWindow (Preview region, MainWindow.Preview.vb). Escape closes it.
''' </summary>
Public Class PlayerWindow
    ' The designer's members are reached on the running main window.
    ReadOnly Main As MainWindow = Application.Current.MainWindow

    Public Sub New()
        InitializeComponent()
        ' Loaded here, so a failure reaches the caller's Try before the window shows.
        Dim TID As Long = CLng(Application.Current.Properties("Temp"))
        Dim OL As New List(Of Long)
        Using MSc As New MySql.Data.MySqlClient.MySqlConnection("server=" & Application.Current.Properties("Data") & "; user id=" & Application.Current.Properties("User") & "; password=" & Application.Current.Properties("Pass") & "; database=lorbefen;SslMode=None")
            MSc.Open()
            Dim CMD = MSc.CreateCommand()
            CMD.CommandText = "SELECT Name,BackGround,Lck,STID FROM template WHERE TID=@TID;"
            CMD.Parameters.AddWithValue("@TID", TID)
            Using DR = CMD.ExecuteReader()
                If DR.Read() Then
                    PlayerWindowMain.Title = DR.GetString(0)
                    Main.PreviewSetup(PlayCanvas, DR.GetValue(1), DR.GetInt16(2), DR.GetInt16(3) <> 0)
                End If
            End Using
            ' All OIDs are read first, as in TempLoadDB, since each object load runs its own queries.
            CMD = MSc.CreateCommand()
            CMD.CommandText = "SELECT OID FROM tempobject WHERE TID=@TID ORDER BY OLevel;"
            CMD.Parameters.AddWithValue("@TID", TID)
            Using DR = CMD.ExecuteReader()
                While DR.Read()
                    OL.Add(DR.GetInt32(0))
                End While
            End Using
        End Using
        Main.PreviewLoad(PlayCanvas, TID, OL)
    End Sub

    Private Sub PlayerWindow_KeyDown(sender As Object, e As Input.KeyEventArgs) Handles Me.KeyDown
        If e.Key = Input.Key.Escape Then PlayerWindowMain.Close()
    End Sub

    Private Sub PlayerWindow_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        Main.PreviewClear(PlayCanvas)
    End Sub
End Class
