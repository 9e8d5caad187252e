' Declares part of the main WPF window: ANSI imports from mpr.dll for connecting and disconnecting
' network resources, plus fields shared with the rest of the class.
Imports System.ComponentModel
Imports System.IO
Imports MySql.Data.MySqlClient
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports System.Net.Sockets
Imports System.Windows.Interop
Imports System.Net
Imports System.Net.Mail
Imports System.Windows.Media.Animation
Imports Microsoft.Web.WebView2.Core
Imports System.Security
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports KBCsv
Imports System.Xaml

Partial Public Class MainWindow
    Inherits Window

    ' Win32 NETRESOURCE, as WNetAddConnection2 takes it.
    <System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential)>
    Public Structure NETRESOURCE
        ''' <summary>
        ''' Sequential layout keeps these fields in declaration order to match the native struct, so
        ''' they must not be reordered.
        ''' </summary>
        Public dwScope As Integer
        Public dwType As Integer
        Public dwDisplayType As Integer
        Public dwUsage As Integer
        Public lpLocalName As String
        Public lpRemoteName As String
        Public lpComment As String
        Public lpProvider As String
    End Structure

    ''' <summary>
    ''' Declare Ansi marshals strings as ANSI to match the "A" entry point; the result is a Win32
    ''' error code, zero on success.
    ''' </summary>
    Public Declare Ansi Function WNetAddConnection2 Lib "mpr.dll" Alias "WNetAddConnection2A" (ByRef lpNetResource As NETRESOURCE, ByVal lpPassword As String, ByVal lpUserName As String, ByVal dwFlags As Integer) As Integer

    ''' <summary>
    ''' A nonzero fForce disconnects even when files on the connection are still open.
    ''' </summary>
    Public Declare Ansi Function WNetCancelConnection2 Lib "mpr.dll" Alias "WNetCancelConnection2A" (ByVal lpName As String, ByVal dwFlags As Integer, ByVal fForce As Integer) As Integer

    Private CurrentSelection As Object
    Private TempCBpos As Long
    Dim ContentPath As System.IO.DirectoryInfo
    Dim TempPath As System.IO.DirectoryInfo

    Dim RTBObj As RichTextBox
    Dim RTBOC As ObjectControl

    Dim CPLastWrite As Long

End Class
