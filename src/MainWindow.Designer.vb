Partial Public Class MainWindow
    Inherits System.Windows.Window
    
    '''<summary>
    '''DigiApp control.
    '''</summary>
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents DigiApp As System.Windows.Controls.Button
    
    '''<summary>
    '''DigiDis control.
    '''</summary>
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents DigiDis As System.Windows.Controls.Button
    
    '''<summary>
    '''Label64 control.
    '''</summary>
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents Label64 As System.Windows.Controls.Label
    
    '''<summary>
    '''Label65 control.
    '''</summary>
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents Label65 As System.Windows.Controls.Label
    
    '''<summary>
    '''Label66 control.
    '''</summary>
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents Label66 As System.Windows.Controls.Label
    
    '''<summary>
    '''Label67 control.
    '''</summary>
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents Label67 As System.Windows.Controls.Label
    
    '''<summary>
    '''ScheT control.
    '''</summary>
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents ScheT As System.Windows.Controls.TabItem
    
    '''<summary>
    '''ScheListL control.
    '''</summary>
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents ScheListL As System.Windows.Controls.Label
    
    '''<summary>
    '''ScheDigiList control.
    '''</summary>
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents ScheDigiList As System.Windows.Controls.ListBox
    
    '''<summary>
    '''ScheZoomG control.
    '''</summary>
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents ScheZoomG As System.Windows.Controls.Grid
    
    '''<summary>
    '''ScheZooml control.
    '''</summary>
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents ScheZooml As System.Windows.Controls.Label
    
    '''<summary>
    '''ScheZoom control.
    '''</summary>
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents ScheZoom As NumericUpDown
    
    '''<summary>
    '''ScheAutoZoom control.
    '''</summary>
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents ScheAutoZoom As System.Windows.Controls.Button
    
    '''<summary>
    '''ScheScroll control.
    '''</summary>
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents ScheScroll As System.Windows.Controls.ScrollViewer
    
    '''<summary>
    '''ScheControls control.
    '''</summary>
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents ScheControls As System.Windows.Controls.Grid
    
    '''<summary>
    '''ScheGridD1 control.
    '''</summary>
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents ScheGridD1 As System.Windows.Controls.Label
    
    '''<summary>
    '''ScheGridD2 control.
    '''</summary>
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents ScheGridD2 As System.Windows.Controls.Label
    
    '''<summary>
    '''ScheGridD3 control.
    '''</summary>
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents ScheGridD3 As System.Windows.Controls.Label
    
    '''<summary>
    '''ScheGridD4 control.
    '''</summary>
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents ScheGridD4 As System.Windows.Controls.Label
    
    '''<summary>
    '''ScheGridD5 control.
    '''</summary>
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents ScheGridD5 As System.Windows.Controls.Label
    
    '''<summary>
    '''ScheGridD6 control.
    '''</summary>
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents ScheGridD6 As System.Windows.Controls.Label
    
    '''<summary>
    '''ScheGridD7 control.
    '''</summary>
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents ScheGridD7 As System.Windows.Controls.Label
    
    '''<summary>
    '''ScheGridD1B control.
    '''</summary>
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents ScheGridD1B As System.Windows.Controls.Label
    
    '''<summary>
    '''ScheGridD2B control.
    '''</summary>
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents ScheGridD2B As System.Windows.Controls.Label
    
    '''<summary>
    '''ScheGridD3B control.
    '''</summary>
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents ScheGridD3B As System.Windows.Controls.Label
    
    '''<summary>
    '''ScheGridD4B control.
    '''</summary>
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents ScheGridD4B As System.Windows.Controls.Label
    
    '''<summary>
    '''ScheGridD5B control.
    '''</summary>
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents ScheGridD5B As System.Windows.Controls.Label
    
    '''<summary>
    '''ScheGridD6B control.
    '''</summary>
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents ScheGridD6B As System.Windows.Controls.Label
    
    '''<summary>
    '''ScheGridD7B control.
    '''</summary>
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents ScheGridD7B As System.Windows.Controls.Label
    
    '''<summary>
    '''ScheGridHL control.
    '''</summary>
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents ScheGridHL As System.Windows.Controls.Border
    
    '''<summary>
    '''ScheGrid control.
    '''</summary>
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents ScheGrid As System.Windows.Controls.Grid
    
    '''<summary>
    '''SchePlayList control.
    '''</summary>
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents SchePlayList As System.Windows.Controls.ComboBox
    
    '''<summary>
    '''Label93 control.
    '''</summary>
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents Label93 As System.Windows.Controls.Label
    
    '''<summary>
    '''ScheWarning control.
    '''</summary>
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents ScheWarning As System.Windows.Controls.Label
    
    '''<summary>
    '''Label96 control.
    '''</summary>
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents Label96 As System.Windows.Controls.Label
    
    '''<summary>
    '''ScheChan control.
    '''</summary>
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents ScheChan As Alert
    
    '''<summary>
    '''ScheApp control.
    '''</summary>
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents ScheApp As System.Windows.Controls.Button
    
    '''<summary>
    '''ScheDis control.
    '''</summary>
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents ScheDis As System.Windows.Controls.Button
    
    '''<summary>
    '''TempT control.
    '''</summary>
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents TempT As System.Windows.Controls.TabItem
    
    '''<summary>
    '''TempDP control.
    '''</summary>
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents TempDP As System.Windows.Controls.DockPanel
    
    '''<summary>
    '''TempListG control.
    '''</summary>
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents TempListG As System.Windows.Controls.Grid
    
    '''<summary>
    '''TempListL control.
    '''</summary>
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents TempListL As System.Windows.Controls.Label
    
    '''<summary>
    '''TempFilter control.
    '''</summary>
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents TempFilter As System.Windows.Controls.TextBox
    
    '''<summary>
    '''TempFilterGo control.
    '''</summary>
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents TempFilterGo As System.Windows.Controls.Button
    
    '''<summary>
    '''TempList control.
    '''</summary>
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents TempList As System.Windows.Controls.ListBox
    
    '''<summary>
    '''TempDel control.
    '''</summary>
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents TempDel As System.Windows.Controls.Button
    
    '''<summary>
    '''TempAdd control.
    '''</summary>
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents TempAdd As System.Windows.Controls.Button
    
    '''<summary>
    '''TempCopy control.
    '''</summary>
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents TempCopy As System.Windows.Controls.Button
    
    '''<summary>
    '''TempListShowAll control.
    '''</summary>
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents TempListShowAll As System.Windows.Controls.CheckBox
    
    '''<summary>
    '''TempNameG control.
    '''</summary>
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents TempNameG As System.Windows.Controls.Grid
    
    '''<summary>
    '''TempNameL control.
    '''</summary>
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents TempNameL As System.Windows.Controls.Label
    
    '''<summary>
    '''TempName control.
    '''</summary>
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents TempName As System.Windows.Controls.TextBox
    
    '''<summary>
    '''TempCIDL control.
    '''</summary>
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents TempCIDL As System.Windows.Controls.Label
    
    '''<summary>
    '''TempCID control.
    '''</summary>
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents TempCID As System.Windows.Controls.ComboBox
    
    '''<summary>
    '''TempPreview control.
    '''</summary>
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents TempPreview As System.Windows.Controls.Button
    
    '''<summary>
    '''TempIsMain control.
    '''</summary>
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents TempIsMain As System.Windows.Controls.Label
    
    '''<summary>
    '''TempTB control.
    '''</summary>
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents TempTB As System.Windows.Controls.Grid
    
    '''<summary>
    '''TempTB1 control.
    '''</summary>
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents TempTB1 As System.Windows.Controls.Button
    
    '''<summary>
    '''TempTB2 control.
    '''</summary>
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents TempTB2 As System.Windows.Controls.Button
    
End Class
