Option Strict Off
Imports System.IO.Compression
Imports System.Net.Mail
Imports System.Security.Cryptography
Imports MySql.Data.MySqlClient
Imports System.Windows.Threading
Imports Awesomium.Windows.Controls
Imports Microsoft.Web.WebView2.Wpf
Imports Microsoft.Web.WebView2.Core
Imports System.Windows.Forms
Imports Label = System.Windows.Controls.Label
Imports TextBox = System.Windows.Controls.TextBox
Imports MessageBox = System.Windows.MessageBox
Imports System.Windows.Markup
Imports Microsoft.Win32
Imports KBCsv
Imports System.ComponentModel.Design
Imports System.Windows.Media.Effects
Imports System.Windows.Media.Animation
Imports System.Windows.Ink
Imports System.Windows.Controls.Primitives
Imports System.Windows
Imports System.Windows.Controls
Imports BraleTra.FieldData
Imports Awe = Awesomium.Core
Imports BraleTra.MainWindow
Imports System.Windows.Media.Media3D
Imports System.Windows.Shapes
Imports System.Data.SqlClient
Imports System.Windows.Interop
Imports Microsoft.Web
Imports Microsoft.Web.WebView2
Imports Awesomium
Imports System.Net.Sockets
Imports System.Security.Authentication
Imports System.Windows.Threading.DispatcherPriority
Imports DotRas

Partial Public Class MainWindow
    Inherits System.Windows.Window
    Implements System.Windows.Markup.IComponentConnector

    ' Action Bar

    ' Module Re-Sync

    ' Module Restart

    ' Module Update

    ' Main BOX

    ' Main Tabs

    ' Product Categories


    ' Status Bar



#Region "Properties/Functions"

#End Region

#Region "Main Screen Events"


#End Region

End Class
