Imports MySql.Data.MySqlClient
Imports DotRas
Imports System.Windows
Imports System.Windows.Controls
Partial Public Class MainWindow
    Inherits Window

    ' Action Bar

    ' Module Re-Sync

    ' Module Restart

    ' Module Update

    ' Main BOX

    ' Main Tabs

    ' Product Categories


    ' Status Bar


End Class
