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

Partial Public Class MainWindow
    Inherits System.Windows.Window
    Implements System.Windows.Markup.IComponentConnector

End Class
