' Holds one record of an ID, a name, a numeric value and three more text fields; its constructors
' set chosen subsets of these, and its text form is the name alone.
Imports System

Public Class ListClass

    Property ID As Long
        Get
            Return iID
        End Get
        Set(value As Long)
            iID = value
        End Set
    End Property
    ''' <summary>
    ''' Each backing field starts at 0 or an empty string, which is what its property returns until
    ''' a constructor or setter assigns it.
    ''' </summary>
    Private iID As Long = 0

    Property Name As String
        Get
            Return sName
        End Get
        Set(value As String)
            sName = value
        End Set
    End Property
    Private sName As String = ""

    Property Value As Long
        Get
            Return iVal
        End Get
        Set(value As Long)
            iVal = value
        End Set
    End Property
    Private iVal As Long = 0

    Property Data As String
        Get
            Return sData
        End Get
        Set(value As String)
            sData = value
        End Set
    End Property
    Private sData As String = ""

    Property Type As String
        Get
            Return sType
        End Get
        Set(value As String)
            sType = value
        End Set
    End Property
    Private sType As String = ""


    Property Tag As String
        Get
            Return sTag
        End Get
        Set(value As String)
            sTag = value
        End Set
    End Property
    Private sTag As String = ""

    ''' <summary>
    ''' Leaves every field at its default, so the properties must be set afterwards.
    ''' </summary>
    Sub New()

    End Sub
    Sub New(ID As Long, Name As String)
        Me.sName = Name
        Me.iID = ID
    End Sub

    ''' <summary>
    ''' This is the only overload without an ID, so ID stays 0; for example, New("A", "x", 5) gives
    ''' ID 0, Type "" and Tag "".
    ''' </summary>
    Sub New(Name As String, Data As String, Value As Long)
        Me.sName = Name
        Me.sData = Data
        Me.iVal = Value
    End Sub

    Sub New(ID As Long, Name As String, Data As String, Type As String)
        Me.sName = Name
        Me.iID = ID
        Me.sType = Type
        Me.sData = Data
    End Sub

    Sub New(ID As Long, Name As String, Data As String, Type As String, Value As Long)
        Me.sName = Name
        Me.iID = ID
        Me.sType = Type
        Me.sData = Data
        Me.iVal = Value
    End Sub

    Sub New(ID As Long, Name As String, Data As String, Type As String, Value As Long, Tag As String)
        Me.sName = Name
        Me.iID = ID
        Me.sType = Type
        Me.sData = Data
        Me.iVal = Value
        Me.sTag = Tag
    End Sub

    ''' <summary>
    ''' String conversion shows only the name, so a record built without one yields an empty string.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Me.sName
    End Function

End Class
