''' <summary>
''' Holds one object's settings as plain fields behind properties: ID, name, type, lock, position
''' and size, rotation, opacity, colour, source, mirror value and a set of effect parameters. Nearly
''' every setter just stores its value. Only FolderName and ObjName also push the name into the
''' OName label, and only ObjName cleans and truncates it. The three constructors take nothing, a
''' name, or an ID with name, type, lock, effect and effect type. Other fields start at defaults
''' such as 0, an empty string, an opacity of 1 and an effect type of "None".
''' </summary>
Public Class ObjectControl
    Private lID As Long
    Private sName As String
    Private sType As String
    Private sLock As String
    Private sEffect As String
    Private dRotation As Double
    ''' <summary>
    ''' Opacity starts at 1 here and again in each constructor, so Opaque reads 1 until it is set.
    ''' </summary>
    Private dOpaque As Double = 1
    Private sForeColour As String
    Private EType As String
    Private EDelay As Double
    Private EDur As Double
    Private ELoop As Double
    Private ERev As Boolean
    Private EFrom As Double
    Private ETo As Double
    Private EVFrom As String
    Private EVTo As String
    Private dLeft As Double
    Private dTop As Double
    Private dWidth As Double
    Private dHeight As Double
    Private sSource As String
    Private iMirror As Integer
    Private lEID As Long

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        lID = 0
        ' The OName label is left as designed here; only the named constructors and the two name
        ' setters write to it.
        sName = ""
        sType = ""
        sLock = ""
        sEffect = ""
        dRotation = 0
        dOpaque = 1
        sForeColour = ""
        EType = "None"
        EDelay = 0.0
        EDur = 0.0
        ELoop = 0.0
        ERev = False
        EFrom = 0.0
        ETo = 0.0
        EVFrom = ""
        EVTo = ""
        dLeft = 0.0
        dTop = 0.0
        dWidth = 0.0
        dHeight = 0.0
        sSource = ""
        iMirror = 0
        lEID = 0
    End Sub

    Public Sub New(ObjName As String)
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        lID = 0
        ' The raw name goes into sName and the label unchanged, skipping the quote, percent and
        ' tab cleaning and the 50-character cut that the ObjName setter applies.
        sName = ObjName
        sType = ""
        sLock = ""
        sEffect = ""
        dRotation = 0
        dOpaque = 1
        sForeColour = ""
        EType = "None"
        EDelay = 0.0
        EDur = 0.0
        ELoop = 0.0
        ERev = False
        EFrom = 0.0
        ETo = 0.0
        EVFrom = ""
        EVTo = ""
        dLeft = 0.0
        dTop = 0.0
        dWidth = 0.0
        dHeight = 0.0
        sSource = ""
        iMirror = 0
        lEID = 0
        OName.Text = ObjName
    End Sub

    Public Sub New(ID As Integer, Name As String, Type As String, Lock As String, Effect As String, EffectType As String)
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        lID = ID
        sName = Name
        sType = Type
        sLock = Lock
        sEffect = Effect
        ' Rotation returns dRotation, which still holds its default of 0 at this point, so this
        ' constructor always starts with rotation 0.
        dRotation = Rotation
        dOpaque = 1
        ' Unlike the other constructors, EType comes from the caller instead of defaulting to
        ' "None", and sForeColour is never assigned, so it stays Nothing rather than an empty
        ' string.
        EType = EffectType
        EDelay = 0.0
        EDur = 0.0
        ELoop = 0.0
        ERev = False
        EFrom = 0.0
        ETo = 0.0
        EVFrom = ""
        EVTo = ""
        dLeft = 0.0
        dTop = 0.0
        dWidth = 0.0
        dHeight = 0.0
        sSource = ""
        iMirror = 0
        lEID = 0
        ' ObjName here is the property, which returns sName, so the label shows the Name argument
        ' just stored.
        OName.Text = ObjName
    End Sub

    Public Property Opaque As Double
        Get
            Return dOpaque
        End Get
        Set(value As Double)
            dOpaque = value
        End Set
    End Property

    Public Property EID As Long
        Get
            Return lEID
        End Get
        Set(value As Long)
            lEID = value
        End Set
    End Property

    ''' <summary>
    ''' EffectLock reads and writes sEffect, the field filled from the Effect constructor argument.
    ''' </summary>
    Public Property EffectLock As String
        Get
            Return sEffect
        End Get
        Set(value As String)
            sEffect = value
        End Set
    End Property
    Public Property EffectType As String
        Get
            Return EType
        End Get
        Set(value As String)
            EType = value
        End Set
    End Property
    Public Property EffectDelay As Double
        Get
            Return EDelay
        End Get
        Set(value As Double)
            EDelay = value
        End Set
    End Property
    Public Property EffectDuration As Double
        Get
            Return EDur
        End Get
        Set(value As Double)
            EDur = value
        End Set
    End Property
    Public Property EffectLoop As Double
        Get
            Return ELoop
        End Get
        Set(value As Double)
            ELoop = value
        End Set
    End Property
    Public Property EffectReverse As Boolean
        Get
            Return ERev
        End Get
        Set(value As Boolean)
            ERev = value
        End Set
    End Property
    Public Property EffectFrom As Double
        Get
            Return EFrom
        End Get
        Set(value As Double)
            EFrom = value
        End Set
    End Property
    Public Property EffectTo As Double
        Get
            Return ETo
        End Get
        Set(value As Double)
            ETo = value
        End Set
    End Property
    Public Property EffectVFrom As String
        Get
            Return EVFrom
        End Get
        Set(value As String)
            EVFrom = value
        End Set
    End Property
    Public Property EffectVTo As String
        Get
            Return EVTo
        End Get
        Set(value As String)
            EVTo = value
        End Set
    End Property
    Public Property ForeColour As String
        Get
            Return sForeColour
        End Get
        Set(value As String)
            sForeColour = value
        End Set
    End Property
    Public Property ID As Long
        Get
            Return lID
        End Get
        Set(value As Long)
            lID = value
        End Set
    End Property
    Public Property Lock As String
        Get
            Return sLock
        End Get
        Set(value As String)
            sLock = value
        End Set
    End Property
    ''' <summary>
    ''' FolderName shares sName with ObjName but stores the value exactly as given, with no
    ''' character stripping or length limit, and mirrors it into OName.
    ''' </summary>
    Public Property FolderName As String
        Get
            Return sName
        End Get
        Set(value As String)
            sName = value
            OName.Text = value
        End Set
    End Property
    Public Property ObjName As String
        Get
            Return sName
        End Get
        Set(value As String)
            ' Removes single quotes, percent signs and double quotes and turns tabs into spaces;
            ' for example Bob's, a tab, then 50% becomes "Bobs 50".
            value = value.Replace("'", "").Replace("%", "").Replace(Chr(34), "").Replace(vbTab, " ")
            ' Mid keeps at most the first 50 characters, so a 60-character name is stored as 50
            ' while the label below still shows all 60; names of 50 or fewer are stored whole.
            sName = Mid(value, 1, 50)
            OName.Text = value
        End Set
    End Property
    Public Property Rotation As Double
        Get
            Return dRotation
        End Get
        Set(value As Double)
            dRotation = value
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
    ''' <summary>
    ''' Left, Top, ObjWidth and ObjHeight only hold numbers in fields; nothing in this class moves
    ''' or resizes the control from them.
    ''' </summary>
    Public Property Left As Double
        Get
            Return dLeft
        End Get
        Set(value As Double)
            dLeft = value
        End Set
    End Property
    Public Property Top As Double
        Get
            Return dTop
        End Get
        Set(value As Double)
            dTop = value
        End Set
    End Property
    Public Property ObjHeight As Double
        Get
            Return dHeight
        End Get
        Set(value As Double)
            dHeight = value
        End Set
    End Property
    Public Property ObjWidth As Double
        Get
            Return dWidth
        End Get
        Set(value As Double)
            dWidth = value
        End Set
    End Property
    Public Property Source As String
        Get
            Return sSource
        End Get
        Set(value As String)
            sSource = value
        End Set
    End Property
    ''' <summary>
    ''' Mirror is stored as given, with no range check, and each constructor starts it at 0.
    ''' </summary>
    Public Property Mirror As Integer
        Get
            Return iMirror
        End Get
        Set(value As Integer)
            iMirror = value
        End Set
    End Property
End Class
