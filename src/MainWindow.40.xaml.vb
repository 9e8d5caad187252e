Partial Class MainWindow
    Inherits System.Windows.Window

End Class
