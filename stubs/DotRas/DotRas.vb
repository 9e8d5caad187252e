' Stand-in for the DotRas library (Windows RAS dial-up/VPN); written from its callers in src/Globals.vb.
' No RAS service here: dialing an entry marks it connected, hanging up drops it.
Imports System.Collections.ObjectModel

''' <summary>
''' Keeps one shared list of connected entry names, which Dial adds to once per name and HangUp
''' removes from; nothing here reaches Windows.
''' </summary>
Public Enum RasPreSharedKey
    Client
End Enum

Public Class RasConnection
    Private Shared ReadOnly Connected As New List(Of RasConnection)

    Public ReadOnly Property EntryName As String

    Friend Sub New(entryName As String)
        Me.EntryName = entryName
    End Sub

    Public Shared Function GetActiveConnections() As ReadOnlyCollection(Of RasConnection)
        SyncLock Connected
            Return New List(Of RasConnection)(Connected).AsReadOnly()
        End SyncLock
    End Function

    Friend Shared Sub Dial(entryName As String)
        SyncLock Connected
            If Not Connected.Exists(Function(c) c.EntryName = entryName) Then Connected.Add(New RasConnection(entryName))
        End SyncLock
    End Sub

    Public Sub HangUp()
        SyncLock Connected
            Connected.Remove(Me)
        End SyncLock
    End Sub
End Class

Public Class RasEntry
    Public ReadOnly Property Name As String
    Public Property PreSharedKeyType As RasPreSharedKey
    Public Property PreSharedKey As String

    Friend Sub New(name As String)
        Me.Name = name
    End Sub

    Public Sub UpdateCredentials(keyType As RasPreSharedKey, key As String)
        PreSharedKeyType = keyType
        PreSharedKey = key
    End Sub
End Class

Public Class RasPhoneBook
    Implements IDisposable

    Private ReadOnly EntryList As New Dictionary(Of String, RasEntry)

    Public Property Path As String

    Public Sub Open(phoneBookPath As String)
        Path = phoneBookPath
    End Sub

    ' An entry not seen before is added, so the credentials given to it are kept.
    Public ReadOnly Property Entries(name As String) As RasEntry
        Get
            If Not EntryList.ContainsKey(name) Then EntryList.Add(name, New RasEntry(name))
            Return EntryList(name)
        End Get
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class

Public Class RasDialer
    Implements IDisposable

    Public Property EntryName As String
    Public Property PhoneBookPath As String
    Public Property Credentials As Net.NetworkCredential

    ''' <summary>
    ''' Credentials and PhoneBookPath are ignored here, unlike DotRas, whose dialer uses them to
    ''' connect.
    ''' </summary>
    Public Sub Dial()
        RasConnection.Dial(EntryName)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class
