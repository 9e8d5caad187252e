''' <summary>
''' Carries one record's ID, name, path, type, an optional sender object, an integer status and
''' error text, all exposed as plain read/write properties with no checks. Both constructors start
''' the status at 0 and the error text empty, and ToString gives the name.
''' </summary>
Public Class ContClass
    Private iID As Long
    Private sName As String
    Private sPath As String
    ''' <summary>
    ''' Stays Nothing unless it is passed to the second constructor or set through the Sender
    ''' property.
    ''' </summary>
    Private oSender As Object
    Private iStatus As Integer
    Private sType As String
    Private sError As String

    Public Sub New(ID As Integer, Name As String, Path As String, Type As String)

        iID = ID
        sName = Name
        sPath = Path
        oSender = Nothing
        iStatus = 0
        sType = Type
        sError = ""

    End Sub

    ''' <summary>
    ''' Same as the first constructor, but also keeps the Sender object it is given.
    ''' </summary>
    Public Sub New(ID As Integer, Name As String, Path As String, Type As String, Sender As Object)

        iID = ID
        sName = Name
        sPath = Path
        oSender = Sender
        iStatus = 0
        sType = Type
        sError = ""

    End Sub

    Public Property ID As Long
        Get
            Return iID
        End Get
        Set(value As Long)
            iID = value
        End Set
    End Property

    Public Property Name As String
        Get
            Return sName
        End Get
        Set(value As String)
            sName = value
        End Set
    End Property

    Public Property Path As String
        Get
            Return sPath
        End Get
        Set(value As String)
            sPath = value
        End Set
    End Property

    Public Property Sender As Object
        Get
            Return oSender
        End Get
        Set(value As Object)
            oSender = value
        End Set
    End Property

    Public Property Status As Integer
        Get
            Return iStatus
        End Get
        Set(value As Integer)
            iStatus = value
        End Set
    End Property

    Public Property Type As String
        Get
            Return sType
        End Get
        Set(value As String)
            sType = value
        End Set
    End Property

    Public Property Err As String
        Get
            Return sError
        End Get
        Set(value As String)
            sError = value
        End Set
    End Property

    ''' <summary>
    ''' Returns only the name, so a list or combo box that shows these objects uses the name as each
    ''' entry's text; a Nothing name gives Nothing.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return sName
    End Function

End Class
