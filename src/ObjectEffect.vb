Imports System.Windows

''' <summary>
''' Data record for one placed object: position, size, look, text format, border and animation
''' settings. Properties store whatever they are given, with no validation.
''' </summary>
Public Class ObjectEffect
    ''' <summary>
    ''' Stacking order value, starting at 0.
    ''' </summary>
    Private iZLevel As Integer = 0
    ''' <summary>
    ''' A plain mutable record for one placed object. Each public property reads and writes exactly
    ''' one private field with no checks, events or side effects. The one conversion is in
    ''' EffectLoop, which turns Doubles into a whole-number Integer. ToString returns Name, so
    ''' callers that display the object show that field. Nothing here ties one property to another,
    ''' so keeping related values consistent is up to the code that fills them in.
    ''' </summary>
    Private sType As String = ""
    ''' <summary>
    ''' ToString returns this field directly, so renaming an object also changes its displayed text.
    ''' </summary>
    Private sName As String = ""
    ''' <summary>
    ''' Position values are stored as given. Negative or fractional offsets stay exactly as set, for
    ''' example -12.5.
    ''' </summary>
    Private dLeft As Double = 0.0
    Private dTop As Double = 0.0
    ''' <summary>
    ''' With both size fields at 0.0, an object that is never sized has no area.
    ''' </summary>
    Private dWidth As Double = 0.0
    Private dHeight As Double = 0.0
    ''' <summary>
    ''' Starts at 0.0, while ObjectControl defaults Opaque to 1. Copy it explicitly when moving
    ''' values between the two.
    ''' </summary>
    Private dOpaque As Double = 0.0
    ''' <summary>
    ''' No angle wrapping happens here, so 370 stays 370 and -10 stays -10 rather than becoming 350.
    ''' </summary>
    Private dRotation As Double = 0.0
    ''' <summary>
    ''' The brushes and the font family stay Nothing until assigned, so readers must allow for that.
    ''' </summary>
    Private brBackColour As System.Windows.Media.Brush
    Private brForeColour As System.Windows.Media.Brush
    ''' <summary>
    ''' Starts as "" rather than Nothing, so string members can be called on an unassigned Source.
    ''' Assigning Nothing still stores Nothing.
    ''' </summary>
    Private sSource As String = ""
    ''' <summary>
    ''' Enum fields start at their zero values: TextAlignment.Left here and Stretch.None for
    ''' stStretch.
    ''' </summary>
    Private taTextJustify As TextAlignment
    Private ffFontFamily As System.Windows.Media.FontFamily
    Private dFontSize As Double = 0.0
    ''' <summary>
    ''' FontStyle and FontWeight are structures, so these fields can never be Nothing. They start at
    ''' their structure defaults until assigned.
    ''' </summary>
    Private fsFontStyle As System.Windows.FontStyle
    Private fwFontWeight As System.Windows.FontWeight
    ''' <summary>
    ''' Side, Inner, BoxRX and BoxRY are independent Integers with no range check. Zero and negative
    ''' values are stored unchanged.
    ''' </summary>
    Private iSide As Integer = 0
    Private iInner As Integer = 0
    Private iBoxRX As Integer = 0
    Private iBoxRY As Integer = 0
    Private stStretch As System.Windows.Media.Stretch
    ''' <summary>
    ''' Any string is accepted here, including Nothing, with no trimming or case change.
    ''' </summary>
    Private sDirection As String = ""
    Private dSeconds As Double = 0.0
    Private brBorderColour As System.Windows.Media.Brush
    ''' <summary>
    ''' A single Double, not a Thickness, so every edge gets the same value when it is applied.
    ''' Negative values are not rejected.
    ''' </summary>
    Private dBorderThickness As Double = 0.0
    ''' <summary>
    ''' Starts as "", the same default as sEffectLock, but the two are never linked.
    ''' </summary>
    Private sLock As String = ""
    Private sEType As String = "None"
    ''' <summary>
    ''' Delay and duration are stored as raw Doubles with no unit conversion. A zero or negative
    ''' duration is kept as given.
    ''' </summary>
    Private dDelay As Double = 0.0
    Private dDuration As Double = 0.0
    ''' <summary>
    ''' The loop count is held as an Integer even though its property is a Double.
    ''' </summary>
    Private iLoop As Integer = 0
    Private bReverse As Boolean = False
    ''' <summary>
    ''' The numeric pair dFrom/dTo and the string pair sVFrom/sVTo are separate storage. Setting one
    ''' pair leaves the other unchanged.
    ''' </summary>
    Private dFrom As Double = 0.0
    Private dTo As Double = 0.0
    Private sVFrom As String = ""
    Private sVTo As String = ""
    Private sEffectLock As String = ""
    ''' <summary>
    ''' Any Integer is accepted. Nothing here limits it to particular values.
    ''' </summary>
    Private iMirror As Integer = 0

    ''' <summary>
    ''' Nothing enforces unique levels, so two objects may share the same ZLevel value.
    ''' </summary>
    Public Property ZLevel() As Integer
        Get
            Return iZLevel
        End Get
        Set(ByVal Value As Integer)
            iZLevel = Value
        End Set
    End Property

    ''' <summary>
    ''' Controls that display the object directly show its Name, which is "" until set.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return sName
    End Function

    Public Property Type() As String
        Get
            Return sType
        End Get
        Set(ByVal Value As String)
            sType = Value
        End Set
    End Property

    Public Property Name() As String
        Get
            Return sName
        End Get
        Set(ByVal Value As String)
            sName = Value
        End Set
    End Property

    Public Property Left() As Double
        Get
            Return dLeft
        End Get
        Set(ByVal Value As Double)
            dLeft = Value
        End Set
    End Property

    Public Property Top() As Double
        Get
            Return dTop
        End Get
        Set(ByVal Value As Double)
            dTop = Value
        End Set
    End Property

    Public Property Width() As Double
        Get
            Return dWidth
        End Get
        Set(ByVal Value As Double)
            dWidth = Value
        End Set
    End Property

    Public Property Height() As Double
        Get
            Return dHeight
        End Get
        Set(ByVal Value As Double)
            dHeight = Value
        End Set
    End Property

    ''' <summary>
    ''' No clamping happens, so 1.5 or -0.2 is stored and returned unchanged.
    ''' </summary>
    Public Property Opaque() As Double
        Get
            Return dOpaque
        End Get
        Set(ByVal Value As Double)
            dOpaque = Value
        End Set
    End Property

    Public Property Rotation() As Double
        Get
            Return dRotation
        End Get
        Set(ByVal Value As Double)
            dRotation = Value
        End Set
    End Property

    Public Property BackColour() As System.Windows.Media.Brush
        Get
            Return brBackColour
        End Get
        Set(ByVal Value As System.Windows.Media.Brush)
            brBackColour = Value
        End Set
    End Property

    Public Property ForeColour() As System.Windows.Media.Brush
        Get
            Return brForeColour
        End Get
        Set(ByVal Value As System.Windows.Media.Brush)
            brForeColour = Value
        End Set
    End Property

    Public Property Source() As String
        Get
            Return sSource
        End Get
        Set(ByVal Value As String)
            sSource = Value
        End Set
    End Property

    ''' <summary>
    ''' An enum property accepts any underlying Integer. For example, CType(7, TextAlignment) is
    ''' stored even though it names no defined member.
    ''' </summary>
    Public Property TextJustify() As TextAlignment
        Get
            Return taTextJustify
        End Get
        Set(ByVal Value As TextAlignment)
            taTextJustify = Value
        End Set
    End Property

    ''' <summary>
    ''' Stores the reference it is given rather than a copy.
    ''' </summary>
    Public Property FontFamily() As System.Windows.Media.FontFamily
        Get
            Return ffFontFamily
        End Get
        Set(ByVal Value As System.Windows.Media.FontFamily)
            ffFontFamily = Value
        End Set
    End Property

    Public Property FontSize() As Double
        Get
            Return dFontSize
        End Get
        Set(ByVal Value As Double)
            dFontSize = Value
        End Set
    End Property

    Public Property FontStyle() As System.Windows.FontStyle
        Get
            Return fsFontStyle
        End Get
        Set(ByVal Value As System.Windows.FontStyle)
            fsFontStyle = Value
        End Set
    End Property

    Public Property FontWeight() As System.Windows.FontWeight
        Get
            Return fwFontWeight
        End Get
        Set(ByVal Value As System.Windows.FontWeight)
            fwFontWeight = Value
        End Set
    End Property

    Public Property Side() As Integer
        Get
            Return iSide
        End Get
        Set(ByVal Value As Integer)
            iSide = Value
        End Set
    End Property


    Public Property Inner() As Integer
        Get
            Return iInner
        End Get
        Set(ByVal Value As Integer)
            iInner = Value
        End Set
    End Property

    Public Property BoxRX() As Integer
        Get
            Return iBoxRX
        End Get
        Set(ByVal Value As Integer)
            iBoxRX = Value
        End Set
    End Property

    ''' <summary>
    ''' The property name's casing differs from its field, but Visual Basic identifiers ignore case,
    ''' so callers may write BoxRY or BoxRy.
    ''' </summary>
    Public Property BoxRy() As Integer
        Get
            Return iBoxRY
        End Get
        Set(ByVal Value As Integer)
            iBoxRY = Value
        End Set
    End Property

    ''' <summary>
    ''' Like TextJustify, this property stores undefined enum values without complaint.
    ''' </summary>
    Public Property Stretch() As System.Windows.Media.Stretch
        Get
            Return stStretch
        End Get
        Set(ByVal Value As System.Windows.Media.Stretch)
            stStretch = Value
        End Set
    End Property

    Public Property Direction() As String
        Get
            Return sDirection
        End Get
        Set(ByVal Value As String)
            sDirection = Value
        End Set
    End Property

    Public Property Seconds() As Double
        Get
            Return dSeconds
        End Get
        Set(ByVal Value As Double)
            dSeconds = Value
        End Set
    End Property

    ''' <summary>
    ''' Stores the brush reference itself. If the same brush is shared and later changed, every
    ''' holder of that reference sees the change.
    ''' </summary>
    Public Property BorderColour() As System.Windows.Media.Brush
        Get
            Return brBorderColour
        End Get
        Set(ByVal Value As System.Windows.Media.Brush)
            brBorderColour = Value
        End Set
    End Property

    Public Property BorderThickness() As Double
        Get
            Return dBorderThickness
        End Get
        Set(ByVal Value As Double)
            dBorderThickness = Value
        End Set
    End Property

    ''' <summary>
    ''' Free text with no fixed vocabulary enforced here. Comparisons elsewhere are case-sensitive
    ''' unless the caller chooses otherwise.
    ''' </summary>
    Public Property Lock() As String
        Get
            Return sLock
        End Get
        Set(ByVal Value As String)
            sLock = Value
        End Set
    End Property

    ''' <summary>
    ''' Defaults to "None", matching ObjectControl.
    ''' </summary>
    Public Property EffectType() As String
        Get
            Return sEType
        End Get
        Set(ByVal Value As String)
            sEType = Value
        End Set
    End Property

    ''' <summary>
    ''' Any Double is accepted, including negative values and NaN.
    ''' </summary>
    Public Property EffectDelay() As Double
        Get
            Return dDelay
        End Get
        Set(ByVal Value As Double)
            dDelay = Value
        End Set
    End Property

    Public Property EffectDuration() As Double
        Get
            Return dDuration
        End Get
        Set(ByVal Value As Double)
            dDuration = Value
        End Set
    End Property

    ''' <summary>
    ''' Setting converts the value to Integer with banker's rounding, so 2.5 becomes 2, 3.5 becomes
    ''' 4 and 3.7 becomes 4. Values outside the Integer range throw OverflowException. The getter
    ''' returns the rounded whole number.
    ''' </summary>
    Public Property EffectLoop() As Double
        Get
            ' Widening from Integer to Double is exact, so reading back after setting 0.5 gives
            ' 0.0, and after setting -1.5 gives -2.0.
            Return iLoop
        End Get
        Set(ByVal Value As Double)
            iLoop = Value
        End Set
    End Property

    ''' <summary>
    ''' Starts False and is a plain flag, independent of EffectLoop.
    ''' </summary>
    Public Property EffectReverse() As Boolean
        Get
            Return bReverse
        End Get
        Set(ByVal Value As Boolean)
            bReverse = Value
        End Set
    End Property

    ''' <summary>
    ''' From and To are not ordered. EffectFrom larger than EffectTo is stored as given.
    ''' </summary>
    Public Property EffectFrom() As Double
        Get
            Return dFrom
        End Get
        Set(ByVal Value As Double)
            dFrom = Value
        End Set
    End Property

    Public Property EffectTo() As Double
        Get
            Return dTo
        End Get
        Set(ByVal Value As Double)
            dTo = Value
        End Set
    End Property

    ''' <summary>
    ''' Text counterparts of EffectFrom and EffectTo, starting as "". No parsing or format check
    ''' happens on set.
    ''' </summary>
    Public Property EffectVFrom() As String
        Get
            Return sVFrom
        End Get
        Set(ByVal Value As String)
            sVFrom = Value
        End Set
    End Property

    Public Property EffectVTo() As String
        Get
            Return sVTo
        End Get
        Set(ByVal Value As String)
            sVTo = Value
        End Set
    End Property

    ''' <summary>
    ''' Kept separate from Lock; each holds its own string.
    ''' </summary>
    Public Property EffectLock() As String
        Get
            Return sEffectLock
        End Get
        Set(ByVal Value As String)
            sEffectLock = Value
        End Set
    End Property

    ''' <summary>
    ''' Stored as a raw Integer with no mapping to a flip direction.
    ''' </summary>
    Public Property Mirror() As Integer
        Get
            Return iMirror
        End Get
        Set(ByVal Value As Integer)
            iMirror = Value
        End Set
    End Property

End Class
