''' <summary>
''' Pairs a timestamp with log text. The parameterless constructor stamps the current local time
''' from Now and leaves the text empty, while the other constructor takes both values as given.
''' </summary>
Public Class DateLog
    Private dDate As Date
    Private sLog As String

    Public Sub New()
        Me.sLog = ""
        Me.dDate = Now
        Me.sLog = ""
    End Sub
    Public Sub New(DateTime As Date, Log As String)
        Me.sLog = ""
        Me.dDate = DateTime
        Me.sLog = Log
    End Sub

    Public Property DateTime As Date
        Get
            Return Me.dDate
        End Get
        Set(value As Date)
            Me.dDate = value
        End Set
    End Property
    Public Property Log As String
        Get
            Return Me.sLog
        End Get
        Set(value As String)
            Me.sLog = value
        End Set
    End Property
End Class
