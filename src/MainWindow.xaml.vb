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

<Microsoft.VisualBasic.CompilerServices.DesignerGenerated>
Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Declare members are implicitly Shared, so this can be called without a window instance. Ansi
    ''' matches the "A" entry point, so both strings and the string fields of NETRESOURCE must
    ''' marshal as ANSI; characters outside the system code page are converted and may arrive as
    ''' '?'. NETRESOURCE goes ByRef because the function takes a pointer to it. Passing Nothing for
    ''' the password or user name makes Windows use the current user's credentials. The result is 0
    ''' on success and a Win32 error code otherwise; no exception is thrown.
    ''' </summary>
    Public Declare Ansi Function WNetAddConnection2 Lib "mpr.dll" Alias "WNetAddConnection2A" (ByRef lpNetResource As NETRESOURCE, ByVal lpPassword As String, ByVal lpUserName As String, ByVal dwFlags As Integer) As Integer

    ''' <summary>
    ''' Also ANSI and implicitly Shared, returning 0 on success and a Win32 error code otherwise. A
    ''' nonzero fForce drops the connection even when files are still open on it.
    ''' </summary>
    Public Declare Ansi Function WNetCancelConnection2 Lib "mpr.dll" Alias "WNetCancelConnection2A" (ByVal lpName As String, ByVal dwFlags As Integer, ByVal fForce As Integer) As Integer

    Private UCID As Long
    Private UFullName As String
    Private AccessLevel As String
    Private AccessContent As Boolean
    Private ULID As Long
    Private NotScroll As Boolean
    ''' <summary>
    ''' Dim at class level declares a Private field. A BackgroundWorker throws
    ''' InvalidOperationException if RunWorkerAsync is called while IsBusy, and its ProgressChanged
    ''' and RunWorkerCompleted events come back on the UI thread only when it was started from that
    ''' thread.
    ''' </summary>
    Dim _loadWorker As BackgroundWorker
    Dim BGEnd As String
    ''' <summary>
    ''' Reference-type fields without an initializer are Nothing until assigned, so calling Add or
    ''' Count on this or the other list fields before assignment throws NullReferenceException.
    ''' </summary>
    Dim TONN As List(Of String)

    Private WinW As Double
    Private WinH As Double

    Private CancelSelect As Boolean
    Private NoneSelected As Boolean
    Dim ScheduleA As Boolean
    Dim ScheCList As List(Of String)
    Dim ScheSelTxt As String
    Dim ScheSelCol As Media.Brush
    Dim ScheSelID As Long
    Private NetworkConn As Boolean
    Dim UG As BackgroundWorker
    Private UGVersion As String
    Private BDVersion As String
    Private CurrentSelection As Object
    ''' <summary>
    ''' Inside this class the name IPAddress means this string field, so the System.Net.IPAddress
    ''' type has to be written with its full namespace here.
    ''' </summary>
    Dim IPAddress As String
    Dim VPNAddress As String
    Private TempCBpos As Long
    ''' <summary>
    ''' DirectoryInfo caches Exists and other attributes from its first query; call Refresh before
    ''' relying on them once the folder may have changed.
    ''' </summary>
    Dim ContentPath As System.IO.DirectoryInfo
    Dim TempPath As System.IO.DirectoryInfo
    Dim CustomerFolder As String
    Dim FontsInstalled As String
    Dim PlayIP As String
    Dim PlayVPN As String
    Dim PlayConnected As Boolean
    Dim LREncrypt As Boolean

    Dim RTBObj As RichTextBox
    Dim RTBOC As ObjectControl

    Dim CPLastWrite As Long

    ''' <summary>
    ''' Friend lets other code in this assembly reach the controls below; WithEvents is what allows
    ''' Handles clauses on them.
    ''' </summary>
    Friend WithEvents MainW As MainWindow
    Friend WithEvents BDMain As Grid
    Friend WithEvents TempPU As Primitives.Popup
    Friend WithEvents TempCP As ColourPickerControl
    Friend WithEvents MainTab As TabControl
    Friend WithEvents Login As TabItem
    ''' <summary>
    ''' CoreWebView2 stays Nothing until EnsureCoreWebView2Async or setting Source has initialised
    ''' the control, so calls on it before then fail.
    ''' </summary>
    Friend WithEvents Notice As Microsoft.Web.WebView2.Wpf.WebView2
    Friend WithEvents LoginGrid As Grid
    Friend WithEvents BDLogo As Image
    Friend WithEvents UserNameL As Label
    Friend WithEvents UserName As TextBox
    Friend WithEvents Label2 As Label
    ''' <summary>
    ''' Password on a PasswordBox is not a dependency property, so it cannot be data-bound and has
    ''' to be read and cleared in code; the same applies to UserPass.
    ''' </summary>
    Friend WithEvents Password As PasswordBox
    Friend WithEvents LoginButt As Button
    Friend WithEvents IPAddL As Label
    Friend WithEvents IPAddT As TextBox
    Friend WithEvents Main As TabItem
    Friend WithEvents BDLogo1 As Image
    Friend WithEvents CustC As Button
    Friend WithEvents UserC As Button
    Friend WithEvents TempC As Button
    Friend WithEvents TempCL1 As Label
    Friend WithEvents TempCL2 As TextBlock
    Friend WithEvents DigiC As Button
    Friend WithEvents DigiCL1 As Label
    Friend WithEvents DigiCL2 As TextBlock
    Friend WithEvents ScheC As Button
    Friend WithEvents ScheCL1 As Label
    Friend WithEvents ScheCL2 As TextBlock
    Friend WithEvents ProdC As Button
    Friend WithEvents ProdCL1 As Label
    Friend WithEvents ProdCL2 As TextBlock
    Friend WithEvents PlayC As Button
    Friend WithEvents PlayCL1 As Label
    Friend WithEvents PlayCL2 As TextBlock
    Friend WithEvents SystC As Button
    Friend WithEvents LogoC As Button
    Friend WithEvents ChanC As Button
    Friend WithEvents ChanCL1 As Label
    Friend WithEvents ChanCL2 As TextBlock
    Friend WithEvents Label3 As Label
    Friend WithEvents Label4 As Label
    Friend WithEvents MainConn As Label
    Friend WithEvents UserT As TabItem
    Friend WithEvents Label5 As Label
    Friend WithEvents UserList As ListBox
    Friend WithEvents UserFilter As TextBox
    Friend WithEvents UserFilterGo As Button
    Friend WithEvents UserDel As Button
    Friend WithEvents UserAdd As Button
    Friend WithEvents UserDis As Button
    Friend WithEvents UserApp As Button
    Friend WithEvents ScrollViewer1 As ScrollViewer
    Friend WithEvents UserControls As Grid
    Friend WithEvents Label6 As Label
    Friend WithEvents UserUser As TextBox
    ''' <summary>
    ''' IsChecked is Nullable(Of Boolean); test it with = True or GetValueOrDefault, since it can be
    ''' Nothing. The same applies to the other check boxes and the toggle buttons.
    ''' </summary>
    Friend WithEvents UserMC As CheckBox
    Friend WithEvents Label6_Copy As Label
    Friend WithEvents UserLastDate As TextBox
    Friend WithEvents Label6_Copy1 As Label
    Friend WithEvents UserLastVersion As TextBox
    Friend WithEvents UserViewTC As Button
    Friend WithEvents Label7 As Label
    Friend WithEvents UserFull As TextBox
    Friend WithEvents Label8 As Label
    Friend WithEvents UserPass As PasswordBox
    Friend WithEvents UserRP As Button
    Friend WithEvents Label61 As Label
    Friend WithEvents Label11 As Label
    Friend WithEvents UserPhone As TextBox
    Friend WithEvents Label10 As Label
    Friend WithEvents UserMobile As TextBox
    Friend WithEvents Label9 As Label
    Friend WithEvents UserEmailCopy As Label
    Friend WithEvents UserEmail As TextBox
    Friend WithEvents Label12 As Label
    Friend WithEvents UserCust As ComboBox
    Friend WithEvents Label79 As Label
    Friend WithEvents UserNotes As TextBox
    Friend WithEvents AL2 As Slider
    Friend WithEvents AL1 As Slider
    Friend WithEvents AL5 As Slider
    Friend WithEvents AL3 As Slider
    Friend WithEvents AL4 As Slider
    Friend WithEvents RenderSlider As Slider
    Friend WithEvents AL7 As Slider
    Friend WithEvents AL6 As Slider
    Friend WithEvents UserSpecial1 As CheckBox
    Friend WithEvents ContT As TabItem
    Friend WithEvents CustListL As Label
    Friend WithEvents CustList As ListBox
    Friend WithEvents CustFilter As TextBox
    Friend WithEvents CustFilterGo As Button
    Friend WithEvents CustDel As Button
    Friend WithEvents CustAdd As Button
    Friend WithEvents CustScroll As ScrollViewer
    Friend WithEvents CustControls As Grid
    Friend WithEvents CustName As TextBox
    Friend WithEvents CustNameL As Label
    Friend WithEvents CustURL As TextBox
    Friend WithEvents CustURLL As Label
    Friend WithEvents CustEPOS As CheckBox
    Friend WithEvents CustLicType As ComboBox
    Friend WithEvents CustLicTypeL As Label
    Friend WithEvents CustUserCount As Label
    Friend WithEvents CustViewUsers As Button
    Friend WithEvents CustDis As Button
    Friend WithEvents CustApp As Button
    Friend WithEvents SiteControls As Grid
    Friend WithEvents SiteBorder As Border
    Friend WithEvents SiteListL As Label
    Friend WithEvents SiteList As ListBox
    Friend WithEvents SiteFilter As TextBox
    Friend WithEvents SiteFilterGo As Button
    Friend WithEvents SiteName As TextBox
    Friend WithEvents SiteNameL As Label
    Friend WithEvents SiteAdd1 As TextBox
    Friend WithEvents SiteURLL As Label
    Friend WithEvents SiteAdd2 As TextBox
    Friend WithEvents SiteAdd3 As TextBox
    Friend WithEvents SiteAdd4 As TextBox
    Friend WithEvents SitePostCode As TextBox
    Friend WithEvents SitePhone As TextBox
    Friend WithEvents SiteHQ As CheckBox
    Friend WithEvents Label62 As Label
    ''' <summary>
    ''' SelectedDate is Nullable(Of Date) and is Nothing when no date is picked; the same holds for
    ''' PlayExpires.
    ''' </summary>
    Friend WithEvents SiteInstall As DatePicker
    Friend WithEvents Label63 As Label
    Friend WithEvents SiteEmail As TextBox
    Friend WithEvents Label78 As Label
    Friend WithEvents SiteComment As TextBox
    Friend WithEvents Label73 As Label
    Friend WithEvents SiteAdd As Button
    Friend WithEvents SiteDel As Button
    Friend WithEvents SiteApp As Button
    Friend WithEvents SiteDis As Button
    Friend WithEvents DigiT As TabItem
    Friend WithEvents DigiListL As Label
    Friend WithEvents DigiFilter As TextBox
    Friend WithEvents DigiFilterGo As Button
    Friend WithEvents DigiDel As Button
    Friend WithEvents DigiAdd As Button
    Friend WithEvents DigiCopy As Button
    Friend WithEvents DigiVideo As Button
    Friend WithEvents DigiControls As Grid
    Friend WithEvents DigiNameL As Label
    Friend WithEvents DigiTempList As ListBox
    Friend WithEvents Label87 As Label
    Friend WithEvents Label88 As Label
    Friend WithEvents Label92 As Label
    Friend WithEvents DigiTotalRT As Label
    Friend WithEvents DigiWarning As Label
    Friend WithEvents DigiTempFilter As TextBox
    Friend WithEvents DigiTempFilterGo As Button
    Friend WithEvents DigiChan As Alert
    Friend WithEvents DigiSiteUpdate As Button
    Friend WithEvents TempTB12 As Button
    Friend WithEvents TempTB3 As Button
    Friend WithEvents TempTB6 As Button
    Friend WithEvents TempTB9 As Button
    Friend WithEvents TempTB4 As Button
    Friend WithEvents TempTB5 As Button
    Friend WithEvents TempTB7 As Button
    Friend WithEvents TempTB8 As Button
    Friend WithEvents TempTB10 As Button
    Friend WithEvents TempTB11 As Button
    Friend WithEvents TempProp As Grid
    Friend WithEvents TempPropS As ScrollViewer
    Friend WithEvents TempObjectSP As StackPanel
    Friend WithEvents BackgroundG As Grid
    Friend WithEvents BackgroundL As Label
    Friend WithEvents BackgroundV As Button
    Friend WithEvents PortraitG As Grid
    Friend WithEvents PortraitL As Label
    Friend WithEvents PortraitV As CheckBox
    Friend WithEvents ScreensG As Grid
    Friend WithEvents ScreensL As Label
    Friend WithEvents ScreensV As NumericUpDown
    Friend WithEvents MainG As Grid
    Friend WithEvents Label83 As Label
    Friend WithEvents NameG As Grid
    Friend WithEvents NameL As Label
    Friend WithEvents NameV As TextBox
    Friend WithEvents LeftG As Grid
    Friend WithEvents LeftL As Label
    Friend WithEvents LeftV As NumericUpDown
    Friend WithEvents TopG As Grid
    Friend WithEvents TopL As Label
    Friend WithEvents TopV As NumericUpDown
    Friend WithEvents WidthG As Grid
    Friend WithEvents WidthL As Label
    Friend WithEvents WidthV As NumericUpDown
    Friend WithEvents HeightG As Grid
    Friend WithEvents HeightL As Label
    Friend WithEvents HeightV As NumericUpDown
    Friend WithEvents OpacityG As Grid
    Friend WithEvents OpacityL As Label
    Friend WithEvents OpacityV As NumericUpDown
    Friend WithEvents RotationG As Grid
    Friend WithEvents RotationL As Label
    Friend WithEvents RotationV As NumericUpDown
    Friend WithEvents MirrorG As Grid
    Friend WithEvents MirrorL As Label
    Friend WithEvents MirrorHV As Primitives.ToggleButton
    Friend WithEvents MirrorVV As Primitives.ToggleButton
    Friend WithEvents BoxRXG As Grid
    Friend WithEvents BoxRXL As Label
    Friend WithEvents BoxRXV As NumericUpDown
    Friend WithEvents BoxRYG As Grid
    Friend WithEvents BoxRYL As Label
    Friend WithEvents BoxRYV As NumericUpDown
    Friend WithEvents SideG As Grid
    Friend WithEvents SideL As Label
    Friend WithEvents SideV As NumericUpDown
    Friend WithEvents InnerG As Grid
    Friend WithEvents InnerL As Label
    Friend WithEvents InnerV As NumericUpDown
    Friend WithEvents StretchG As Grid
    Friend WithEvents StretchL As Label
    Friend WithEvents StretchV As ComboBox
    Friend WithEvents SourceG As Grid
    Friend WithEvents SourceL As Label
    Friend WithEvents SourceV As Button
    Friend WithEvents FontFamilyG As Grid
    Friend WithEvents FontFamilyL As Label
    Friend WithEvents FontFamilyV As ComboBox
    Friend WithEvents ForeColourG As Grid
    Friend WithEvents ForeColourL As Label
    Friend WithEvents ForeColourV As Button
    Friend WithEvents BackColourG As Grid
    Friend WithEvents BackColourL As Label
    Friend WithEvents BackColourV As Button
    Friend WithEvents TextJustG As Grid
    Friend WithEvents TextJustL As Label
    Friend WithEvents TextJustV As ComboBox
    Friend WithEvents FontSizeG As Grid
    Friend WithEvents FontSizeL As Label
    Friend WithEvents FontSizeV As NumericUpDown
    Friend WithEvents FontWeightG As Grid
    Friend WithEvents FontWeightL As Label
    Friend WithEvents FontWeightV As ComboBox
    Friend WithEvents FontStyleG As Grid
    Friend WithEvents FontStyleL As Label
    Friend WithEvents FontStyleV As ComboBox
    Friend WithEvents TransG As Grid
    Friend WithEvents TransL As Label
    Friend WithEvents TransV As ComboBox
    Friend WithEvents DirectionG As Grid
    Friend WithEvents DirectionL As Label
    Friend WithEvents DirectionV As ComboBox
    Friend WithEvents SecondsG As Grid
    Friend WithEvents SecondsL As Label
    Friend WithEvents SecondsV As NumericUpDown
    Friend WithEvents BorderG As Grid
    Friend WithEvents BorderL As Label
    Friend WithEvents BorderV As NumericUpDown
    Friend WithEvents BorderColourG As Grid
    Friend WithEvents BorderColourL As Label
    Friend WithEvents BorderColourV As Button
    Friend WithEvents SelectGroupG As Grid
    Friend WithEvents SelectGroupL As Label
    Friend WithEvents SelectGroupV As ComboBox
    Friend WithEvents SelectPriceG As Grid
    Friend WithEvents SelectPriceL As Label
    Friend WithEvents SelectPriceV As ComboBox
    Friend WithEvents FilterItemG As Grid
    Friend WithEvents FilterItemV As CheckCombo
    Friend WithEvents ItemHeightG As Grid
    Friend WithEvents ItemHeightL As Label
    Friend WithEvents ItemHeightV As NumericUpDown
    Friend WithEvents ItemLabelG As Grid
    Friend WithEvents ItemLabel1L As Label
    Friend WithEvents ItemLabel2L As Label
    Friend WithEvents ItemLabel3L As Label
    Friend WithEvents ProductNameG As Grid
    Friend WithEvents ProductNameE As CheckBox
    Friend WithEvents ProductNameL As Label
    Friend WithEvents ProductNameJ As ComboBox
    Friend WithEvents ProductNameO As NumericUpDown
    Friend WithEvents ProductPrice1G As Grid
    Friend WithEvents ProductPrice1E As CheckBox
    Friend WithEvents ProductPrice1L As Label
    Friend WithEvents ProductPrice1J As ComboBox
    Friend WithEvents ProductPrice1O As NumericUpDown
    Friend WithEvents ProductPrice2G As Grid
    Friend WithEvents ProductPrice2E As CheckBox
    Friend WithEvents ProductPrice2L As Label
    Friend WithEvents ProductPrice2J As ComboBox
    Friend WithEvents ProductPrice2O As NumericUpDown
    Friend WithEvents ProductPrice3G As Grid
    Friend WithEvents ProductPrice3E As CheckBox
    Friend WithEvents ProductPrice3L As Label
    Friend WithEvents ProductPrice3J As ComboBox
    Friend WithEvents ProductPrice3O As NumericUpDown
    Friend WithEvents ProductDetailG As Grid
    Friend WithEvents ProductDetailE As CheckBox
    Friend WithEvents ProductDetailL As Label
    Friend WithEvents ProductDetailJ As ComboBox
    Friend WithEvents ProductDetailO As NumericUpDown
    Friend WithEvents ProductImportG As Grid
    Friend WithEvents ProductImportL As Label
    Friend WithEvents ProductImportV As Button
    Friend WithEvents EffectG As Grid
    Friend WithEvents EffectL As Label
    Friend WithEvents EffectPG As Grid
    Friend WithEvents EffectPL As Label
    Friend WithEvents EffectP As Button
    Friend WithEvents EffectTypeG As Grid
    Friend WithEvents EffectTypeL As Label
    Friend WithEvents EffectTypeV As ComboBox
    Friend WithEvents EffectDelayG As Grid
    Friend WithEvents EffectDelayL As Label
    Friend WithEvents EffectDelayV As NumericUpDown
    Friend WithEvents EffectDurationG As Grid
    Friend WithEvents EffectDurationL As Label
    Friend WithEvents EffectDurationV As NumericUpDown
    Friend WithEvents EffectLoopG As Grid
    Friend WithEvents EffectLoopL As Label
    Friend WithEvents EffectLoopV As NumericUpDown
    Friend WithEvents EffectReverseG As Grid
    Friend WithEvents EffectReverseL As Label
    Friend WithEvents EffectReverseV As CheckBox
    Friend WithEvents EffectFromG As Grid
    Friend WithEvents EffectFromL As Label
    Friend WithEvents EffectFromV As NumericUpDown
    Friend WithEvents EffectToG As Grid
    Friend WithEvents EffectToL As Label
    Friend WithEvents EffectToV As NumericUpDown
    Friend WithEvents EffectDirectionG As Grid
    Friend WithEvents EffectDirectionL As Label
    Friend WithEvents EffectDirectionV As ComboBox
    Friend WithEvents EffectFromPointG As Grid
    Friend WithEvents EffectFromPointL As Label
    Friend WithEvents EffectFromPointV As ComboBox
    Friend WithEvents EffectToPointG As Grid
    Friend WithEvents EffectToPointL As Label
    Friend WithEvents EffectToPointV As ComboBox
    Friend WithEvents EffectFromColourG As Grid
    Friend WithEvents EffectFromColourL As Label
    Friend WithEvents EffectFromColourV As Button
    Friend WithEvents EffectToColourG As Grid
    Friend WithEvents EffectToColourL As Label
    Friend WithEvents EffectToColourV As Button
    Friend WithEvents TempLib As Grid
    Friend WithEvents TempLibFilter As TextBox
    Friend WithEvents TempLibFilterGo As Button
    Friend WithEvents TempLibCat As ComboBox
    Friend WithEvents TempLibList As WrapPanel
    Friend WithEvents TempLibStatus As Label
    Friend WithEvents TempLibLocal As Button
    Friend WithEvents TempObjectG As Grid
    Friend WithEvents Label82 As Label
    Friend WithEvents TempObject As ListBox
    Friend WithEvents TempApp As Button
    Friend WithEvents TempDis As Button
    Friend WithEvents TempScrollL As Label
    Friend WithEvents TempToolBar1 As ScrollViewer
    Friend WithEvents Undo As Button
    Friend WithEvents Redo As Button
    Friend WithEvents AlignLV As Button
    Friend WithEvents AlignMV As Button
    Friend WithEvents AlignRV As Button
    Friend WithEvents AlignTV As Button
    Friend WithEvents AlignCV As Button
    Friend WithEvents AlignBV As Button
    Friend WithEvents GroupV As Button
    Friend WithEvents TempCutObject As Button
    Friend WithEvents TempCopyObject As Button
    Friend WithEvents TempPasteObject As Button
    Friend WithEvents TempDelObject As Button
    Friend WithEvents Label86 As Label
    Friend WithEvents TempZoom As NumericUpDown
    Friend WithEvents TempAutoZoom As Button
    Friend WithEvents TempScroll As ScrollViewer
    ''' <summary>
    ''' Canvas.GetLeft and GetTop return NaN for a child whose position was never set, so arithmetic
    ''' on those values needs a check first.
    ''' </summary>
    Friend WithEvents TempPaper As Canvas
    ''' <summary>
    ''' Line and Rectangle resolve to System.Windows.Shapes through the import; importing another
    ''' namespace with same-named types, such as System.Drawing, would make these declarations
    ''' ambiguous.
    ''' </summary>
    Friend WithEvents PaperTopLine As Line
    Friend WithEvents PaperMidLine As Line
    Friend WithEvents TPX1 As Line
    Friend WithEvents TPX2 As Line
    Friend WithEvents TPX3 As Line
    Friend WithEvents TPX4 As Line
    Friend WithEvents TPX5 As Line
    Friend WithEvents TPX6 As Line
    Friend WithEvents GuideLine7 As Line
    Friend WithEvents GuideLine8 As Line
    Friend WithEvents GuideLine9 As Line
    Friend WithEvents GuideLine10 As Line
    Friend WithEvents GuideLine11 As Line
    Friend WithEvents GuideLine12 As Line
    Friend WithEvents GuideLine13 As Line
    Friend WithEvents GuideLine14 As Line
    Friend WithEvents GuideLine15 As Line
    Friend WithEvents TempRectangle As Rectangle
    Friend WithEvents TempCanvas As Canvas
    Friend WithEvents TCResize As Border
    Friend WithEvents TempChan As Alert
    Friend WithEvents SystT As TabItem
    Friend WithEvents SystTabs As Controls.TabControl
    Friend WithEvents SystRendT As TabItem
    Friend WithEvents SystRendLabel As Label
    Friend WithEvents SystRendShowAll As CheckBox
    Friend WithEvents SystRendTaskRefresh As Button
    Friend WithEvents SystRendTask As DataGrid
    Friend WithEvents SystPreviewLabel As Label
    Friend WithEvents SystPreviewTask As DataGrid
    Friend WithEvents SystLogLabel As Label
    Friend WithEvents SystRendStatusGrid As Grid
    Friend WithEvents SystRendStatusPanel As StackPanel
    Friend WithEvents SystLogList As DataGrid
    Friend WithEvents SystContT As TabItem
    Friend WithEvents SystFNG As Grid
    Friend WithEvents SystFolderList As ListBox
    Friend WithEvents Label55 As Label
    Friend WithEvents SystFileList As ListBox
    Friend WithEvents Label56 As Label
    Friend WithEvents SystRefresh As Button
    Friend WithEvents Label57 As Label
    Friend WithEvents Label76 As Label
    Friend WithEvents Label77 As Label
    Friend WithEvents SystDelete As Button
    Friend WithEvents SystPreview As Canvas
    Friend WithEvents SystMiscT As TabItem
    Friend WithEvents SystTCG As Grid
    Friend WithEvents SystTCL As Label
    Friend WithEvents SystTCEdit As Button
    Friend WithEvents SystTCReset As Button
    Friend WithEvents SystETT As Grid
    Friend WithEvents SystETL As Label
    Friend WithEvents SystETB As Button
    Friend WithEvents PlayT As TabItem
    Friend WithEvents PlayListGrid As Grid
    Friend WithEvents PlayListL As Label
    Friend WithEvents PlayList As ListBox
    Friend WithEvents PlayFilter As TextBox
    Friend WithEvents PlayFilterGo As Button
    Friend WithEvents PlayDel As Button
    Friend WithEvents PlayAdd As Button
    Friend WithEvents PlayListRefresh As Button
    Friend WithEvents PlayConnect As Button
    Friend WithEvents PlayListOBState As CheckBox
    Friend WithEvents PlayConfigGrid As Grid
    Friend WithEvents PlayNameL As Label
    Friend WithEvents PlayName As TextBox
    Friend WithEvents PlayScreenNo As ComboBox
    Friend WithEvents PlayURLL As Label
    Friend WithEvents PlayScrnSV As ScrollViewer
    Friend WithEvents PlayScrnGrid As StackPanel
    Friend WithEvents PlayScrnGrid1 As Grid
    Friend WithEvents PlaySize1 As ComboBox
    Friend WithEvents PlayLabel1 As Label
    Friend WithEvents PlayConfig1 As ComboBox
    Friend WithEvents PlayUnitList1 As ListBox
    Friend WithEvents PlayScrnGrid2 As Grid
    Friend WithEvents PlaySize2 As ComboBox
    Friend WithEvents PlayLabel2 As Label
    Friend WithEvents PlayConfig2 As ComboBox
    Friend WithEvents PlayUnitList2 As ListBox
    Friend WithEvents PlayScrnGrid3 As Grid
    Friend WithEvents PlaySize3 As ComboBox
    Friend WithEvents PlayLabel3 As Label
    Friend WithEvents PlayConfig3 As ComboBox
    Friend WithEvents PlayUnitList3 As ListBox
    Friend WithEvents PlayScrnGrid4 As Grid
    Friend WithEvents PlaySize4 As ComboBox
    Friend WithEvents PlayLabel4 As Label
    Friend WithEvents PlayConfig4 As ComboBox
    Friend WithEvents PlayUnitList4 As ListBox
    Friend WithEvents PlayScrnGrid5 As Grid
    Friend WithEvents PlaySize5 As ComboBox
    Friend WithEvents PlayLabel5 As Label
    Friend WithEvents PlayConfig5 As ComboBox
    Friend WithEvents PlayUnitList5 As ListBox
    Friend WithEvents PlayScrnGrid6 As Grid
    Friend WithEvents PlaySize6 As ComboBox
    Friend WithEvents PlayLabel6 As Label
    Friend WithEvents PlayConfig6 As ComboBox
    Friend WithEvents PlayUnitList6 As ListBox
    Friend WithEvents PlayScrnGrid7 As Grid
    Friend WithEvents PlaySize7 As ComboBox
    Friend WithEvents PlayLabel7 As Label
    Friend WithEvents PlayConfig7 As ComboBox
    Friend WithEvents PlayUnitList7 As ListBox
    Friend WithEvents PlayScrnGrid8 As Grid
    Friend WithEvents PlaySize8 As ComboBox
    Friend WithEvents PlayLabel8 As Label
    Friend WithEvents PlayConfig8 As ComboBox
    Friend WithEvents PlayUnitList8 As ListBox
    Friend WithEvents PlayScrnGrid9 As Grid
    Friend WithEvents PlaySize9 As ComboBox
    Friend WithEvents PlayLabel9 As Label
    Friend WithEvents PlayConfig9 As ComboBox
    Friend WithEvents PlayUnitList9 As ListBox
    Friend WithEvents PlayScrnGrid10 As Grid
    Friend WithEvents PlaySize10 As ComboBox
    Friend WithEvents PlayLabel10 As Label
    Friend WithEvents PlayConfig10 As ComboBox
    Friend WithEvents PlayUnitList10 As ListBox
    Friend WithEvents PlayScrnGrid11 As Grid
    Friend WithEvents PlaySize11 As ComboBox
    Friend WithEvents PlayLabel11 As Label
    Friend WithEvents PlayConfig11 As ComboBox
    Friend WithEvents PlayUnitList11 As ListBox
    Friend WithEvents PlayScrnGrid12 As Grid
    Friend WithEvents PlaySize12 As ComboBox
    Friend WithEvents PlayLabel12 As Label
    Friend WithEvents PlayConfig12 As ComboBox
    Friend WithEvents PlayUnitList12 As ListBox
    Friend WithEvents PlayScrnGrid13 As Grid
    Friend WithEvents PlaySize13 As ComboBox
    Friend WithEvents PlayLabel13 As Label
    Friend WithEvents PlayConfig13 As ComboBox
    Friend WithEvents PlayUnitList13 As ListBox
    Friend WithEvents PlayScrnGrid14 As Grid
    Friend WithEvents PlaySize14 As ComboBox
    Friend WithEvents PlayLabel14 As Label
    Friend WithEvents PlayConfig14 As ComboBox
    Friend WithEvents PlayUnitList14 As ListBox
    Friend WithEvents PlaySNCPUl As Label
    Friend WithEvents PlaySNCPU As TextBox
    Friend WithEvents PlaySNLANl As Label
    Friend WithEvents PlaySNLAN As TextBox
    Friend WithEvents PlaySNHDl As Label
    Friend WithEvents PlaySNHD As TextBox
    Friend WithEvents PlayUP As Button
    Friend WithEvents PlayDemoTID As ComboBox
    Friend WithEvents PlayDRefresh As Button
    Friend WithEvents PlayDComms As Button
    Friend WithEvents PlayEditGrid As Grid
    Friend WithEvents PlaySIDl As Label
    Friend WithEvents PlaySID As ComboBox
    Friend WithEvents PlayTypeL As Label
    Friend WithEvents PlayType As ComboBox
    Friend WithEvents PlayStateL As Label
    Friend WithEvents PlayState As ComboBox
    Friend WithEvents PlayHardwareL As Label
    Friend WithEvents PlayHardware As ComboBox
    Friend WithEvents PlayNetworkL As Label
    Friend WithEvents PlayNetwork As ComboBox
    Friend WithEvents Label72 As Label
    Friend WithEvents PlayExpires As DatePicker
    Friend WithEvents PlayOnStop As CheckBox
    Friend WithEvents Label94 As Label
    Friend WithEvents PlayNoReboot As CheckBox
    Friend WithEvents PlayRebootH As ComboBox
    Friend WithEvents Label95 As Label
    Friend WithEvents PlayRebootM As ComboBox
    Friend WithEvents PlaySentUSB As CheckBox
    Friend WithEvents PlayTraining As CheckBox
    Friend WithEvents PlayActPayWarn As TextBlock
    Friend WithEvents PlaySend As Button
    Friend WithEvents PlayFolder As Button
    Friend WithEvents PlayFiles As Button
    Friend WithEvents PlayRemote As Button
    Friend WithEvents PlayApp As Button
    Friend WithEvents PlayDis As Button
    Friend WithEvents Label1 As Label
    Friend WithEvents PlayOTLabel As Label
    Friend WithEvents PlayAddNote As Button
    Friend WithEvents PlayDelNote As Button
    Friend WithEvents PlayRefreshNote As Button
    Friend WithEvents PlayNoteList As DataGrid
    Friend WithEvents PlayModsGrid As Grid
    Friend WithEvents PlayDoModL As Label
    Friend WithEvents PlayDoMod As ComboBox
    Friend WithEvents PlayModsList As DataGrid
    Friend WithEvents Label85 As Label
    Friend WithEvents PlayRefresh As Button
    Friend WithEvents PlayStatus As TextBlock
    Friend WithEvents PlayCmdAll As CheckBox
    Friend WithEvents PlayModReSync As Button
    Friend WithEvents PlayModReSyncTB As TextBlock
    Friend WithEvents PlayModRestart As Button
    Friend WithEvents PlayModRestartTB As TextBlock
    Friend WithEvents PlayModUpdate As Button
    Friend WithEvents PlayModUpdateTB As TextBlock
    Friend WithEvents ProdT As TabItem
    Friend WithEvents ProdGroupList As ListBox
    Friend WithEvents ProdGroupFilter As TextBox
    Friend WithEvents ProdGroupFilterGo As Button
    Friend WithEvents ProdGroup As TextBox
    Friend WithEvents ProdPriceLevel As ComboBox
    Friend WithEvents ProdFilter As TextBox
    Friend WithEvents ProdFilterGo As Button
    Friend WithEvents ProdList As ListBox
    Friend WithEvents ProdTempList As ListBox
    Friend WithEvents ProdGroupAdd As Button
    Friend WithEvents ProdGroupDel As Button
    Friend WithEvents ProdImportExport As Button
    Friend WithEvents ProdEPOS As Label
    Friend WithEvents ProdAdd As Button
    Friend WithEvents ProdDel As Button
    Friend WithEvents ProdChan As Alert
    Friend WithEvents ProdApp As Button
    Friend WithEvents ProdDis As Button
    Friend WithEvents STComboSPSV As ScrollViewer
    Friend WithEvents STComboSP As StackPanel
    Friend WithEvents Status As Primitives.StatusBar
    Friend WithEvents STLogin As TextBlock
    Friend WithEvents STDB As TextBlock
    Friend WithEvents STPos As TextBlock
    Friend WithEvents STCombo As TextBar
    Friend WithEvents STStop As Button

End Class
