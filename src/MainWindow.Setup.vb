' Sets up the main window: it holds the user, worker and designer state, prepares the folders and
' workers on load, fills every selection list once the window is visible, and guards shutdown.
' MainWindow_Loaded records the screen size and version, attaches handlers to the background
' workers, creates the Content and Temp folders, and then starts a 100 ms dispatcher timer. The
' timer's tick runs Init_Run, which fills the combo boxes, font lists and playlist grids while
' moving an "INIT" status entry from 10 to 100, and enables login when it is done. One general
' worker routes its work by a string key: BG_Run stores the argument in BGEnd on the worker
' thread, and BG_End reads it back to pick the matching completion routine. Closing cancels each
' busy worker and clears Temp, and it lets the window close only when CheckChanges agrees.
Imports System.ComponentModel
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports Microsoft.Web.WebView2.Core

Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Until these are assigned, the defaults describe no user: ID 0, an empty name, an access
    ''' string of nine zero characters and no content access.
    ''' </summary>
    Public Property UCID As Int64 = 0                       'User ID
    Public Property UFullName As String = ""                'User Full Name
    Public Property AccessLevel As String = "000000000"     'User Access Level
    Public Property AccessContent As Boolean = False        'User can view content
    Public Property ULID As Int64 = 0                       'User Login ID

    Private Property NotScroll As Boolean = False           'True when the left press began inside the viewport, not on a scrollbar

    ''' <summary>
    ''' Its DoWork and RunWorkerCompleted handlers are attached in MainWindow_Loaded. The argument
    ''' passed to RunWorkerAsync picks the routine that BG_Run calls.
    ''' </summary>
    Private Property _loadWorker As New System.ComponentModel.BackgroundWorker   'Background worker
    ''' <summary>
    ''' BG_Run writes this from e.Argument on the worker thread, and BG_End reads it on completion.
    ''' BackgroundWorker refuses a second RunWorkerAsync while it is busy, so only one key is in use
    ''' at a time.
    ''' </summary>
    Private Property BGEnd As String = ""
    Private Property TONN As New List(Of String)            'Object Types for Template Changes
    Private Property WinW As Double = 0d                    'Screen Width
    Private Property WinH As Double = 0d                    'Screen Height
    Private Property CancelSelect As Boolean = False        'Cancels Event when Digital Signage Changes
    Private Property NoneSelected As Boolean = False        'Avoids Event from running when no Objects are selected
    Private Property DigiSignSel As Object = Nothing
    Private Property DigiSignSelInd As Int64 = -1
    Private Property DigiDisable As Boolean = False         'Turns off the Prompt to save signage if declined or if auto saving off locations
    Private Property DigitalA As Boolean = False            'Shows Label and setting buttons are active
    Private Property ScheduleA As Boolean = False           'Shows Label and setting buttons are active
    ''' <summary>
    ''' Init_Run fills this with 32 ARGB hex colour strings, at indexes 0 to 31.
    ''' </summary>
    Private Property ScheCList As New List(Of String)

    Private Property ScheSelTxt As String = ""              'Schedule Selection Border Color Variables
    Private Property ScheSelCol As Brush = Brushes.Transparent
    Private Property ScheSelID As Int64 = 0

    Private Property NetworkConn As Boolean = False         'Network is/is not offline

    Private Property UG As New System.ComponentModel.BackgroundWorker           'Update Worker
    Private Property UGVersion As String = "0.0.0.0"
    ''' <summary>
    ''' Set from the assembly version in MainWindow_Loaded. It is shown in STPos and compared with
    ''' My.Settings.FirstRun at the end of Init_Run.
    ''' </summary>
    Private Property BDVersion As String = ""
    Private TCRpt As Point = New Point                      'Template Change Position storage
    Private TCRsta As Int32 = 0                             'Template Change Resize Status
    Private TCRdir As Int32 = 0                             'Template Change Resize Direction
    Private TCRcr As Cursor = Cursors.Arrow                 'Template Change Cursor storage
    Private TCRwd As Double = 0d                            'Template Change Object Width Storage
    Private TCRht As Double = 0d                            'Template Change Object Height Storage
    Private TempObjectSel As Object = Nothing        'Template change
    Private TempObjectSelInd As Int64 = -1
    Private TempDisable As Boolean = False
    Private TemplateA As Boolean = False
    Private TempPUX As Double = 0d                          'Template Popup X and Y Position
    Private TempPUY As Double = 0d
    Private TempWidth As Int16 = Globals.DefaultWidth       'Template change
    Private TempHeight As Int16 = Globals.DefaultHeight     'Template change
    Private PP As New Windows.Point
    Private EffectDisable As Boolean = False

    Private Property IPAddress As String = ""               'IP Address and Port details of server
    Private Property VPNAddress As String = ""

    Private LocalPID As Int64 = 0                           'Network details
    ''' <summary>
    ''' The interval is set to 100 ms in MainWindow_Loaded, and Init_Run stops the timer on its
    ''' first tick, so start-up runs once.
    ''' </summary>
    Private Init As New System.Windows.Threading.DispatcherTimer()  'Allows stages of Initialisation to occur
    Private TempCB As New List(Of ObjectEffect)
    Private TempFileName As String = ""
    Private TempSaveDBOverride As Boolean = False
    Private RTBanner As New ScrollBanner
    Private TempPaperDCPoint As New Point       'Delineates Double Click in Template Designer
    Private TempPaperDCTime As New Date

    ''' <summary>
    ''' MainWindow_Loaded enables cancellation and progress reporting on this worker before
    ''' attaching ContListRun and ContListEnd.
    ''' </summary>
    Private WithEvents ContListWorker As New System.ComponentModel.BackgroundWorker     'BW, Update Content List at BDServer
    Private FontList As New List(Of String)
    Private DisableControls As Boolean = False
    Private DisableType As Int32 = 0

    Private ContList As New List(Of ContClass)
    Private ContListCount As Integer = 0
    Private CLWait As Int64 = 0

    Private Property CustomerFolder As String = ""

    Private List1 As String

    ''' <summary>
    ''' GetDirectoryName drops the last folder of the system directory. For example, a system
    ''' directory of C:\Windows\System32 gives C:\Windows, which makes this C:\Windows\Fonts\.
    ''' </summary>
    Private FontsPath As String = IO.Path.GetDirectoryName(Environment.SystemDirectory) + "\Fonts\"    'Import to Main Window Observable.
    Private FontsNew As New List(Of String)
    Private CancelObjectUpdates As Boolean = False
    Private FontsCopy As New List(Of String)

    'For the playlist
    Private Property FontsInstalled As String = ""  'For testing, assume not installed. Update after successful install

    Private Property PlayIP As String = "" 'The IP address of the player, may not have been defined in database
    Private Property PlayVPN As String = ""
    Private Property PlayConnected As Boolean = False
    Private Property LREncrypt As Boolean = False

    ''' <summary>
    ''' The leading backslash lets this be appended directly to a folder path.
    ''' </summary>
    Private LCFile As String = "\Content.txt"
    Private CustLID As Integer = 0

    Private WithEvents FontWorker As New System.ComponentModel.BackgroundWorker
    Private WithEvents PlayBackWorker As New System.ComponentModel.BackgroundWorker
    Private WithEvents DisplayScheduleWorker As New System.ComponentModel.BackgroundWorker 'Worker to fill DSCurrent table

    Private SystET As New System.ComponentModel.BackgroundWorker
    Private ZFolderIs As String = ""
    Private ZFileIs As String = ""
    Private Ignore As Boolean = False

    ''' <summary>
    ''' When the main window closes, each window in this list is closed, and any exception from one
    ''' of them is ignored.
    ''' </summary>
    Private WList As New List(Of Window)
    Private SystFileSel As Object = Nothing
    Private TempLoadErr As String = ""
    ''' <summary>
    ''' Like LCFile, it starts with a backslash so it can be appended to a base folder path.
    ''' </summary>
    Private PreviewPath As String = "\Z000000 Preview Templates"

    Private RPBWList As New List(Of ListClass)
    Private RTBObjIsNew As Boolean = False
    Private DSList As New List(Of ListClass)

    Private SystRename As New List(Of ContClass)
    Private SystBW As New System.ComponentModel.BackgroundWorker
    Private SystRendStatus As New List(Of ListClass)
    Private UserLU As New System.ComponentModel.BackgroundWorker
    Private UserLUID As String = ""
    Private CPBW As New System.ComponentModel.BackgroundWorker
    Private CPList As New List(Of String)
    Private SystRendBW As New System.ComponentModel.BackgroundWorker
    Private SystRendDS As New DataSet
    Private SystRendBWForce As Boolean = False
    Private ProdAllowDrag As Boolean = True
    Private CPStrColl As New Specialized.StringCollection


    Private DiffPT As New Point
    Private DGCount As Long = 0

    ''' <summary>
    ''' While True, a successful close calls Globals.VPNClose.
    ''' </summary>
    Private DoCloseVPN As Boolean = True

    Private _targetCid As Long = 0

    Private ProductA As Boolean = False
    Private ProdDelList As New List(Of ProductItem)

    Private ProdListSel As Object = Nothing
    Private ProdListSelInd As Long = 0

    Private UsingRender As Boolean = False

    ''' <summary>
    ''' CancelAsync only requests a stop, so the workers may still be running when the checks below
    ''' start. Any window close first cancels the workers and empties Temp. Only when
    ''' CheckChanges(Tabs.SelectedIndex) returns True does it go on to save pending changes,
    ''' disconnect the share and close the VPN.
    ''' </summary>
    Private Sub MainWindow_Closing(ByVal sender As Object, ByVal e As CancelEventArgs) Handles Me.Closing
        If ContListWorker.IsBusy = True Then ContListWorker.CancelAsync()
        If DisplayScheduleWorker.IsBusy Then DisplayScheduleWorker.CancelAsync()
        If FontWorker.IsBusy Then FontWorker.CancelAsync()
        If CPBW.IsBusy Then CPBW.CancelAsync()
        If PlayBackWorker.IsBusy Then PlayBackWorker.CancelAsync()
        If SystET.IsBusy = True Then SystET.CancelAsync()
        If SystBW.IsBusy = True Then SystBW.CancelAsync()
        If SystRendBW.IsBusy = True Then SystRendBW.CancelAsync()
        If UserLU.IsBusy Then UserLU.CancelAsync()
        ' This runs before the CheckChanges gate, so Temp is emptied even when the close is then
        ' cancelled.
        If TempPath.Exists Then DeleteFiles(TempPath)
        If CheckChanges(Tabs.SelectedIndex) Then
            ' ChangeCheck runs only when Globals.ChangeList holds at least one entry.
            If Globals.ChangeList.Count > 0 Then ChangeCheck() 'Check that all DB changes saved
            ' The share path is built as two backslashes, then the host, a backslash and the
            ' resource prefix.
            If NetworkConn Then NetworkDisconnect("\\" + Globals.DbHost + "\" + Globals.LocalResourcePrefix) 'If connected to BDServer, logout so never has to be again
            If DoCloseVPN Then Globals.VPNClose() 'Close VPN connection if it was created by this Session
        Else
            ' Setting e.Cancel keeps the window open. The early Return also leaves the child
            ' windows in WList open.
            e.Cancel = True
            Return
        End If
        ' Each child window is closed inside its own Try, so a failure on one does not stop the
        ' others from closing.
        For Each W2 As Window In WList
            Try
                W2.Close()
            Catch ex As Exception
            End Try
        Next
    End Sub
    ''' <summary>
    ''' Handlers are attached here with AddHandler, once per Loaded event. The heavy list filling is
    ''' deferred to Init_Run so the window can draw first.
    ''' </summary>
    Private Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded  'Only used for initial loading
        'Sets global window variables for Template Positioning
        BDVersion = My.Application.Info.Version.ToString
        WinW = SystemParameters.PrimaryScreenWidth
        WinH = SystemParameters.PrimaryScreenHeight
        Globals.DoEvents()

        ' BG_Run and BG_End dispatch on the string key, so new keys must be added to both Select
        ' Case blocks.
        AddHandler _loadWorker.DoWork, AddressOf BG_Run
        AddHandler _loadWorker.RunWorkerCompleted, AddressOf BG_End
        AddHandler UG.DoWork, AddressOf UG_Run
        AddHandler UG.RunWorkerCompleted, AddressOf UG_End
        AddHandler BDLogo.MouseRightButtonUp, AddressOf BDLogoHelp
        AddHandler BDLogo1.MouseRightButtonUp, AddressOf BDLogoHelp

        'Base code executed first before going into Initial and BG call programs
        ContListWorker.WorkerSupportsCancellation = True  'BW, Update Content list at BDServer
        ContListWorker.WorkerReportsProgress = True  'BW, Update Content list at BDServer
        'Lots of report progress in Content List

        AddHandler ContListWorker.DoWork, AddressOf ContListRun  'BW, Update Content list at BDServer
        AddHandler ContListWorker.RunWorkerCompleted, AddressOf ContListEnd  'BW, Update Content list at BDServer
        ' FontWorker gets only a DoWork handler here. It is cancellable but does not report
        ' progress.
        AddHandler FontWorker.DoWork, AddressOf InstallFonts
        FontWorker.WorkerSupportsCancellation = True
        PlayBackWorker.WorkerSupportsCancellation = True
        CPBW.WorkerSupportsCancellation = True    'BW to copy content from one location to another

        AddHandler CPBW.DoWork, AddressOf CPBW_Run    'BW to copy content from one location to another
        AddHandler CPBW.RunWorkerCompleted, AddressOf CPBW_End    'BW to copy content from one location to another
        DisplayScheduleWorker.WorkerReportsProgress = True
        DisplayScheduleWorker.WorkerSupportsCancellation = True
        ' SystBW reports progress through SystBW_Change and gets no completion handler here.
        SystBW.WorkerReportsProgress = True
        SystBW.WorkerSupportsCancellation = True
        AddHandler SystBW.DoWork, AddressOf SystBW_Run
        AddHandler SystBW.ProgressChanged, AddressOf SystBW_Change

        SystET.WorkerReportsProgress = True
        SystET.WorkerSupportsCancellation = True
        AddHandler SystET.DoWork, AddressOf SystET_Run
        AddHandler SystET.ProgressChanged, AddressOf SystET_Change
        AddHandler SystET.RunWorkerCompleted, AddressOf SystET_End

        UserLU.WorkerSupportsCancellation = True
        AddHandler UserLU.DoWork, AddressOf UserLU_Run
        AddHandler UserLU.RunWorkerCompleted, AddressOf UserLU_End

        ' SystRendBW is wired for work, progress and completion, and it can be cancelled on close
        ' like the others.
        SystRendBW.WorkerReportsProgress = True
        SystRendBW.WorkerSupportsCancellation = True
        AddHandler SystRendBW.DoWork, AddressOf SystRend_Run
        AddHandler SystRendBW.ProgressChanged, AddressOf SystRend_Change
        AddHandler SystRendBW.RunWorkerCompleted, AddressOf SystRend_End

        ' The login button's tooltip stays up for 10000 ms, that is 10 seconds.
        ToolTipService.SetShowDuration(LoginButt, 10000)

        ' Both tags start at 0, so other handlers see a defined status before any channel or
        ' player work runs.
        DigiC.Tag = 0   'Status of Digital Channel
        SelPlay.Tag = 0 ' Variable to detect if already in SelPlay

        ' When DataDirectory is not set, GetData returns Nothing, which VB's string comparison
        ' treats as equal to "". The code then falls back to the executable's folder.
        Dim dataDir As String = AppDomain.CurrentDomain.GetData("DataDirectory")
        If dataDir = "" Then dataDir = My.Application.Info.DirectoryPath 'Allows debug set to work
        ' Content and Temp are subfolders of the data directory. For example, a data directory of
        ' C:\App gives C:\App\Content and C:\App\Temp.
        ContentPath = New DirectoryInfo(dataDir + "\Content")
        ' The full Content path is published in Application.Current.Properties under "Content" so
        ' other code can read it without this window.
        Application.Current.Properties("Content") = ContentPath.FullName
        TempPath = New DirectoryInfo(dataDir + "\Temp")

        ' Both folders are created if missing, so later DeleteFiles and copy calls can assume they
        ' exist.
        If ContentPath.Exists = False Then ContentPath.Create()
        If TempPath.Exists = False Then TempPath.Create()

        STPos.Text = BDVersion

        ' The template popup's position comes from TempPUPlace rather than from a fixed placement
        ' mode.
        TempPU.CustomPopupPlacementCallback = AddressOf TempPUPlace


        UserName.Focus()
        ' Login stays disabled until Init_Run finishes filling the lists, and it is re-enabled
        ' near the end of that routine.
        LoginButt.IsEnabled = False

        AddHandler Init.Tick, AddressOf Init_Run   'A reasonably small timer - to allow the full window to appear before running startup code
        Init.Interval = New TimeSpan(0, 0, 0, 0, 100)
        Init.Start()

    End Sub
    Private Sub Init_Run()  'Run after a tick of the timer
        ' The timer is stopped first so a later tick cannot run initialisation a second time.
        Init.Stop()
        STComboAdd("INIT", "Starting up, please wait ...")  'Update the status bar
        Dim I As Integer = 0

        ' Temp is emptied again at start-up, so files left by an earlier session that did not
        ' close properly are removed.
        If TempPath.Exists Then DeleteFiles(TempPath)
        ' The licence property is reset to 0 before any login sets it.
        Application.Current.Properties("UserLic") = 0

        AddHandler DigiChan.MouseUp, AddressOf ChangeHide
        AddHandler ScheChan.MouseUp, AddressOf ChangeHide
        AddHandler TempChan.MouseUp, AddressOf ChangeHide

        ChanC.Visibility = Visibility.Collapsed

        ' The "INIT" status entry advances in steps of 10 out of 100 as each block of lists is
        ' filled, and it is removed at the end.
        STComboUpdate("INIT", 10, 100, "", "", False)

        'Schedule Content Grid
        ScheGridHL.Visibility = Visibility.Hidden
        ScheCList.Add("#FF788A00")
        ScheCList.Add("#FFB5BE01")
        ScheCList.Add("#FFBED501")
        ScheCList.Add("#FFD1E977")
        ScheCList.Add("#FF015A62")
        ScheCList.Add("#FF0098A5")
        ScheCList.Add("#FF00BDD0")
        ScheCList.Add("#FF77DCF6")
        ScheCList.Add("#FF0031BE")
        ScheCList.Add("#FF0071CD")
        ScheCList.Add("#FF62A1FE")
        ScheCList.Add("#FFB5D5FE")
        ScheCList.Add("#FF57058D")
        ScheCList.Add("#FF8401B3")
        ScheCList.Add("#FFBF32D9")
        ScheCList.Add("#FFD1B2EE")
        ScheCList.Add("#FFC50076")
        ScheCList.Add("#FFDF2296")
        ScheCList.Add("#FFFE62AB")
        ScheCList.Add("#FFFEC0EF")
        ScheCList.Add("#FFE64101")
        ScheCList.Add("#FFE98201")
        ScheCList.Add("#FFFBB000")
        ScheCList.Add("#FFFED6A5")
        ScheCList.Add("#FF820120")
        ScheCList.Add("#FFB61133")
        ScheCList.Add("#FFE3163D")
        ScheCList.Add("#FFFDA4A8")
        ScheCList.Add("#FFE4B328")
        ScheCList.Add("#FFFDD54F")
        ScheCList.Add("#FFFEE83A")
        ScheCList.Add("#FFFCFEAA")

        STComboUpdate("INIT", 20, 100, "", "", False)

        ' The schedule zoom is restored from the saved setting, and ScheZoom_UpdateValue applies
        ' it to the view.
        ScheZoom.Value = My.Settings.ZoomScheValue
        ScheZoom_UpdateValue()

        'Template Objects

        TempIsMain.Visibility = Visibility.Collapsed

        ' All twelve template toolbar buttons share the single handler TempTB_Click.
        AddHandler TempTB1.Click, AddressOf TempTB_Click
        AddHandler TempTB2.Click, AddressOf TempTB_Click
        AddHandler TempTB3.Click, AddressOf TempTB_Click
        AddHandler TempTB4.Click, AddressOf TempTB_Click
        AddHandler TempTB5.Click, AddressOf TempTB_Click
        AddHandler TempTB6.Click, AddressOf TempTB_Click
        AddHandler TempTB7.Click, AddressOf TempTB_Click
        AddHandler TempTB8.Click, AddressOf TempTB_Click
        AddHandler TempTB9.Click, AddressOf TempTB_Click
        AddHandler TempTB10.Click, AddressOf TempTB_Click
        AddHandler TempTB11.Click, AddressOf TempTB_Click
        AddHandler TempTB12.Click, AddressOf TempTB_Click

        STComboUpdate("INIT", 30, 100, "", "", False)

        'Template Colours


        StretchV.Items.Add("None")
        StretchV.Items.Add("Clipped")
        StretchV.Items.Add("Fill")
        StretchV.Items.Add("Scale")

        TextJustV.Items.Add("Left")
        TextJustV.Items.Add("Center")
        TextJustV.Items.Add("Right")
        TextJustV.Items.Add("Justify")

        STComboUpdate("INIT", 40, 100, "", "", False)

        'Text Fields
        Dim fnt = Fonts.SystemFontFamilies

        ' Building the typeface and glyph typeface happens inside a Try. The Boolean from
        ' TryGetGlyphTypeface is discarded, so a family is left out of FontList only when one of
        ' these calls throws.
        For Each fontF In fnt
            Try
                Dim typeface As New Typeface(fontF, FontStyles.Normal, FontWeights.Normal, FontStretches.Normal)
                Dim gt As New GlyphTypeface
                typeface.TryGetGlyphTypeface(gt)
                FontList.Add(fontF.ToString)
            Catch ex As Exception

            End Try
        Next
        ' Sorting with the default string comparer puts the font names in alphabetical order
        ' before the combo box is built.
        FontList.Sort()
        STComboUpdate("INIT", 50, 100, "", "", False)

        ' Each name becomes a 14-point TextBlock drawn in its own font, with the name as its
        ' tooltip. A name that FontFamilyConverter rejects is skipped without stopping the loop.
        For Each FontStr In FontList
            Try
                Dim TBFS As New TextBlock
                TBFS.Text = FontStr
                TBFS.FontFamily = New FontFamilyConverter().ConvertFromString(FontStr)
                TBFS.FontSize = 14
                TBFS.ToolTip = FontStr
                FontFamilyV.Items.Add(TBFS)
            Catch ex As Exception

            End Try
        Next

        STComboUpdate("INIT", 60, 100, "", "", False)

        FontStyleV.Items.Add("Normal")
        FontStyleV.Items.Add("Italic")
        FontStyleV.Items.Add("Oblique")

        FontWeightV.Items.Add("ExtraLight")
        FontWeightV.Items.Add("Light")
        FontWeightV.Items.Add("Normal")
        FontWeightV.Items.Add("Bold")
        FontWeightV.Items.Add("ExtraBold")

        TransV.Items.Add("None")
        TransV.Items.Add("Fade")
        TransV.Items.Add("Scale Left/Top")
        TransV.Items.Add("Scale Top")
        TransV.Items.Add("Scale Right/Top")
        TransV.Items.Add("Scale Left")
        TransV.Items.Add("Scale Centre")
        TransV.Items.Add("Scale Right")
        TransV.Items.Add("Scale Left/Bottom")
        TransV.Items.Add("Scale Bottom")
        TransV.Items.Add("Scale Right/Bottom")
        TransV.Items.Add("Scale Horizontal")
        TransV.Items.Add("Scale Vertical")
        TransV.Items.Add("Scale Centre")
        TransV.Items.Add("Slide Left/Top")
        TransV.Items.Add("Slide Top")
        TransV.Items.Add("Slide Right/Top")
        TransV.Items.Add("Slide Left")
        TransV.Items.Add("Slide Right")
        TransV.Items.Add("Slide Left/Bottom")
        TransV.Items.Add("Slide Bottom")
        TransV.Items.Add("Slide Right/Bottom")
        STComboUpdate("INIT", 70, 100, "", "", False)

        DirectionV.Items.Add("Left")
        DirectionV.Items.Add("Right")
        DirectionV.Items.Add("Up")
        DirectionV.Items.Add("Down")
        FilterItemV.Clear("Filter Items ...")


        ProductNameJ.Items.Add("Left")
        ProductNameJ.Items.Add("Centre")
        ProductNameJ.Items.Add("Right")

        ProductPrice1J.Items.Add("Left")
        ProductPrice1J.Items.Add("Centre")
        ProductPrice1J.Items.Add("Right")

        ProductPrice2J.Items.Add("Left")
        ProductPrice2J.Items.Add("Centre")
        ProductPrice2J.Items.Add("Right")

        ProductPrice3J.Items.Add("Left")
        ProductPrice3J.Items.Add("Centre")
        ProductPrice3J.Items.Add("Right")

        ProductDetailJ.Items.Add("Left")
        ProductDetailJ.Items.Add("Centre")
        ProductDetailJ.Items.Add("Right")


        EffectTypeV.Items.Add("None")
        EffectTypeV.Items.Add("Bounce")
        EffectTypeV.Items.Add("Colour Shift")
        EffectTypeV.Items.Add("Fade")
        EffectTypeV.Items.Add("Move")
        EffectTypeV.Items.Add("Scale")
        EffectTypeV.Items.Add("Spin")
        EffectTypeV.Items.Add("Spin Move")

        EffectFromPointV.Items.Add("(Select Point)")
        EffectFromPointV.Items.Add("Original Position")
        EffectFromPointV.Items.Add("Object Centre")

        EffectToPointV.Items.Add("(Select Point)")
        EffectToPointV.Items.Add("Original Position")
        EffectToPointV.Items.Add("Object Centre")

        Undo.Visibility = Visibility.Collapsed
        Redo.Visibility = Visibility.Collapsed
        TempZoom.Value = My.Settings.ZoomValue
        TempZoom_UpdateValue()

        STComboUpdate("INIT", 80, 100, "", "", False)
        ' One pass from 0 to 60 fills several ranges. PlaySize1 to PlaySize13 get selection
        ' handlers, PlayScreenNo gets 1 to MaxScrn with handlers on the matching PlayUnitList
        ' boxes, and the reboot lists get hours 00 to 23 and minutes 00 to 59. Screen numbers
        ' above 60 are never reached. Every PlaySizeN and PlayUnitListN looked up must exist,
        ' because FindName returns Nothing for a missing name and AddHandler on Nothing throws.
        For I = 0 To 60
            If I > 0 And I < 14 Then
                'Playlist Scheduling grids
                AddHandler CType(Main.FindName("PlaySize" + CStr(I)), ComboBox).SelectionChanged, AddressOf PlaySize_SelectionChanged
            End If
            If I > 0 And I <= MaxScrn Then
                PlayScreenNo.Items.Add(I.ToString)
                Dim LB As ListBox = CType(Main.FindName("PlayUnitList" + CStr(I)), ListBox)
                AddHandler LB.MouseDoubleClick, AddressOf PlayUnitList_DoubleClick
                AddHandler LB.LostFocus, AddressOf PlayUnitList_LostFocus
            End If
            ' The format string "00" pads to two digits, so 7 becomes "07".
            If I < 24 Then PlayRebootH.Items.Add(I.ToString("00"))
            If I < 60 Then PlayRebootM.Items.Add(I.ToString("00"))
        Next

        ' Globals.Init runs before Globals.PTItems is read, so the player types are available when
        ' PlayType is filled.
        Globals.Init()

        For Each P As String In Globals.PTItems
            PlayType.Items.Add(P)
        Next

        STComboUpdate("INIT", 90, 100, "", "", False)

        PlayState.Items.Add("At CalviVik")
        PlayState.Items.Add("Broken")
        PlayState.Items.Add("Cancelled")
        PlayState.Items.Add("Defunct")
        PlayState.Items.Add("Loan")
        PlayState.Items.Add("Live")
        PlayState.Items.Add("Pickup")
        PlayState.Items.Add("Problem")
        PlayState.Items.Add("Repairing")
        PlayState.Items.Add("Testing")
        PlayState.Items.Add("Transit")
        PlayState.Items.Add("Stopped")


        PlayHardware.Items.Add("Allsee Box")
        PlayHardware.Items.Add("Allsee Screen")
        PlayHardware.Items.Add("Smart TV Box")
        PlayHardware.Items.Add("Computer")
        PlayHardware.Items.Add("Dongle")
        PlayHardware.Items.Add("Philips D-Line")
        PlayHardware.Items.Add("Philips P-Line")
        PlayHardware.Items.Add("USB")


        PlayNetwork.Items.Add("WIFI")
        PlayNetwork.Items.Add("WIFI & Wired")
        PlayNetwork.Items.Add("Wired")

        STComboUpdate("INIT", 100, 100, "", "", False)

        ' The local IP from GetIP is stored for later network use and shown in the log label.
        IPAddress = GetIP()
        STLog.Text = "Local IP " + IPAddress

        LoginButt.IsEnabled = True

        SystRendLabel.Content = ""
        SystPreviewLabel.Content = ""
        SystLogLabel.Content = ""

        ' When the saved FirstRun value differs from the running version, for example on the first
        ' launch after an upgrade, Globals.VPNChange is called. FirstRun is not updated here.
        If My.Settings.FirstRun <> BDVersion Then Globals.VPNChange()
        STComboRemove("INIT")

    End Sub
    ''' <summary>
    ''' This runs on the worker thread. The "LOADTEMP" key only sleeps for 10 ms, so its real work,
    ''' TempAction, runs later in BG_End. A key not listed does nothing here or in BG_End.
    ''' </summary>
    Private Sub BG_Run(sender As Object, e As DoWorkEventArgs)
        'Gets the Call Program
        BGEnd = e.Argument
        Select Case BGEnd
            Case "LOGIN"
                Login_Run()
            Case "SELPLAY"
                SelPlayRun()
            Case "LOADTEMP"
                System.Threading.Thread.Sleep(10)
        End Select
    End Sub
    ''' <summary>
    ''' This uses the BGEnd value stored by BG_Run rather than e.Result to choose the completion
    ''' routine that matches the work just run.
    ''' </summary>
    Private Sub BG_End(sender As Object, e As RunWorkerCompletedEventArgs)
        'Gets the Call Program
        Select Case BGEnd
            Case "LOGIN"
                Login_End()
            Case "SELPLAY"
                SelPlayEnd()
            Case "LOADTEMP"
                TempAction()
        End Select
    End Sub
    ''' <summary>
    ''' The notice view becomes visible once any navigation finishes, whatever the value of
    ''' e.IsSuccess.
    ''' </summary>
    Private Sub Notice_NavigationCompleted(sender As Object, e As CoreWebView2NavigationCompletedEventArgs) Handles Notice.NavigationCompleted
        Notice.Visibility = Visibility.Visible
    End Sub
    ''' <summary>
    ''' Selecting all the text on focus means the next typing replaces the previous user name.
    ''' </summary>
    Private Sub UserName_GotFocus(sender As Object, e As RoutedEventArgs) Handles UserName.GotFocus
        UserName.SelectAll()
    End Sub
    ''' <summary>
    ''' Double-clicking the user name label shows the host field, pre-filled with the last host
    ''' saved in settings.
    ''' </summary>
    Private Sub UserNameL_PreviewMouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles UserNameL.PreviewMouseDoubleClick
        IPAddT.Text = My.Settings.LastHost
        IPAddT.Visibility = Visibility.Visible
        IPAddL.Visibility = Visibility.Visible
    End Sub
    ''' <summary>
    ''' As with the user name, focusing the box selects the existing text so it is replaced by the
    ''' next entry.
    ''' </summary>
    Private Sub Password_GotFocus(sender As Object, e As RoutedEventArgs) Handles Password.GotFocus
        Password.SelectAll()
    End Sub
End Class
