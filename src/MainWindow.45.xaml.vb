Option Strict Off
Imports System.Data.SqlClient
Imports Microsoft.Win32
Imports System.Net.Mail
Imports System.Windows.Interop
Imports System.Windows.Threading
Imports Microsoft.Web
Imports Microsoft.Web.WebView2
Imports Microsoft.Web.WebView2.Wpf
Imports Microsoft.Web.WebView2.Core
Imports Awesomium
Imports Awesomium.Windows.Controls
Imports System.Net.Sockets
Imports System.Security.Authentication
Imports System.Windows.Threading.DispatcherPriority

Partial Public Class MainWindow
    Inherits System.Windows.Window

End Class
