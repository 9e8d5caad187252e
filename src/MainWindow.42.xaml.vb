Imports System.Windows
Imports System.Windows.Controls
Imports KBCsv
Imports BraleTra.FieldData
Imports Awe = Awesomium.Core
Imports System.Windows.Controls.Primitives
Imports BraleTra.MainWindow
Imports Awesomium.Windows.Controls
Imports System.Windows.Media.Media3D
Imports Microsoft.Win32
Imports Microsoft.Web.WebView2.Core

Partial Public Class MainWindow
    Inherits Window

End Class
