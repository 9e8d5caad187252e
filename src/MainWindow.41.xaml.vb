Imports Microsoft.Win32
Imports MySql.Data.MySqlClient
Imports KBCsv
Imports System.ComponentModel.Design
Imports System.Security.Cryptography
Imports System.Windows.Media.Effects
Imports System.Windows.Media.Animation
Imports System.Windows.Ink
Imports System.Windows.Threading
Imports Awesomium.Windows.Controls
Imports System.Windows.Controls.Primitives
Partial Public Class MainWindow
    Inherits System.Windows.Window

End Class
