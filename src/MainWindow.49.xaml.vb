Imports Microsoft.Win32
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Shapes

Partial Public Class MainWindow
    Inherits System.Windows.Window

#Region "Properties/Functions"

#End Region

#Region "Main Screen Events"


#End Region

End Class
