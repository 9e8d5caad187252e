Imports System.Windows.Controls
Imports System.Windows.Shapes

Partial Public Class MainWindow
    Inherits System.Windows.Window

End Class
