Imports System.IO
Imports System.Security.Cryptography
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Threading

''' <summary>
''' File picker window for image and video content. It fills two lists from a contents index file
''' and a customer folder, previews the chosen file, and writes the chosen path or paths to
''' Application.Current.Properties("FileName") before hiding. An empty "FileName" means the user
''' cancelled.
''' </summary>
Public Class FileSearchWindow
    ''' <summary>
    ''' Holds "Image", "Video" or "Switcher". It sets which lists fill the folder list, how previews
    ''' are shown and which dialog filter is used.
    ''' </summary>
    Private Filters As String = ""
    ''' <summary>
    ''' Storage root under Globals.LocalResourcePrefix. Paths returned to the caller are built on
    ''' it, and DoUri reads the high-res copy from it.
    ''' </summary>
    Private IPath As String = ""
    ''' <summary>
    ''' Set by Select_Click. The window only writes "FileName" and hides when the copy or the
    ''' selection has succeeded.
    ''' </summary>
    Private CloseOK As Boolean = False
    ''' <summary>
    ''' Local content cache root. DoUri copies files here from IPath and previews from here, and
    ''' local picks are copied into it as well.
    ''' </summary>
    Private CPath As String = ""
    ''' <summary>
    ''' Folder names only, deduplicated on add in LoadFiles. Each ListClass in the file lists
    ''' carries its folder name as Data.
    ''' </summary>
    Private ImageFolders As New List(Of String)
    Private ImageFiles As New List(Of ListClass)
    Private VideoFolders As New List(Of String)
    Private VideoFiles As New List(Of ListClass)
    ''' <summary>
    ''' When True, content files are decrypted with FileDC or GetBitMapDecode before viewing, and
    ''' the encrypted index name is read.
    ''' </summary>
    Private LREncrypt As Boolean = False
    ''' <summary>
    ''' Decrypted or copied videos are written here under random names, and DeleteTemp only deletes
    ''' files whose path contains this folder.
    ''' </summary>
    Private TempPath As String

    Private Sub FileSearch_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' The result is a UNC path of the form \\<Path>\<prefix>, so every later path is relative
        ' to that share.
        IPath = "\\" & Application.Current.Properties("Path") & "\" & Globals.LocalResourcePrefix
        CPath = Application.Current.Properties("Content")
        Filters = Application.Current.Properties("Filter")
        If Filters = "" Then
            Filters = "Image"
        End If
        LREncrypt = Application.Current.Properties("LREncrypt")
        TempPath = Application.Current.Properties("TempPath")

        ' Load file in lowres path
        If Application.Current.Properties("UserLic") = 3 Then
            ' Only this licence level reads the contents index. The customer folder below is
            ' scanned for every user.
            LoadFiles()
        End If

        ' Only the top level of this one folder is scanned. Its files are added with this folder's
        ' name as their Data.
        Dim IDir As New DirectoryInfo(IPath & "\" & Application.Current.Properties("Customer"))
        Dim IFile As FileInfo

        If IDir.Exists Then
            Select Case Filters
                Case "Image"
                    ImageFolders.Add(IDir.Name)
                    ' add only if Image file
                    CustAddFiles("Image", IDir, Globals.ImageFilters)

                Case "Video"

                    VideoFolders.Add(IDir.Name)
                    ' add only if Video file
                    CustAddFiles("Video", IDir, Globals.VideoFilters)

                Case "Switcher"
                    ' A Switcher shows both images and videos
                    ImageFolders.Add(IDir.Name)
                    CustAddFiles("Image", IDir, Globals.ImageFilters)
                    VideoFolders.Add(IDir.Name)
                    CustAddFiles("Video", IDir, Globals.VideoFilters)
            End Select
        End If

        ' Switcher starts with the image viewer shown. ShowPreview then swaps viewers per file by
        ' extension.
        Select Case Filters
            Case "Image"

                Image.Visibility = Visibility.Visible
                Image.Source = Nothing
                Video.Visibility = Visibility.Hidden
                For Each S As String In ImageFolders
                    FolderList.Items.Add(S)
                Next

            Case "Video"
                Video.Visibility = Visibility.Visible
                Video.Source = Nothing
                Image.Visibility = Visibility.Hidden
                For Each S As String In VideoFolders
                    FolderList.Items.Add(S)
                Next

            Case "Switcher"
                Image.Visibility = Visibility.Visible
                Image.Source = Nothing
                Video.Visibility = Visibility.Hidden
                ' Several content files can be chosen, in the order they are picked
                FileList.SelectionMode = SelectionMode.Extended
                ' Union drops folder names that hold both images and videos, so each such folder
                ' is listed once.
                For Each S As String In ImageFolders.Union(VideoFolders)
                    FolderList.Items.Add(S)
                Next
        End Select

        ' Select existing folder and file in Designer/Player (a Switcher's first file)
        Dim SFile As String = Split(Application.Current.Properties("FileName"), "|")(0)
        ' InStr is 1-based, so Mid starts three characters past where the prefix begins. The rest
        ' of the stored path is appended to IPath to find the file on the current share.
        IFile = New FileInfo(IPath & Mid(SFile, InStr(SFile, Globals.LocalResourcePrefix) + 3))
        If IFile.Exists Then
            ' Setting SelectedItem below raises FolderList_SelectionChanged. That handler fills
            ' FileList and preselects the entry named in FileList.Tag.
            FolderList.SelectedIndex = -1

            FileList.Tag = IFile.Name ' Store filename
            Dim tp As String = IFile.Directory.Name
            ' Folders are matched by the directory name alone. A stored file in a folder that is
            ' not listed leaves nothing selected.
            For Each FIT As String In FolderList.Items
                If FIT = tp Then
                    FolderList.SelectedItem = FIT
                    Exit For
                End If
            Next
        Else
            ' Without an existing previous file, the window opens in its reset state with Select
            ' disabled and the search placeholder shown.
            FileList.Items.Clear()
            [Select].IsEnabled = False
            SearchTxt.Foreground = Brushes.Gray
            SearchTxt.Text = "Search for files"
            Selected.Text = ""
            Status.Text = ""
        End If

    End Sub

    ''' <summary>
    ''' Each index line needs at least 37 characters. Characters 20–34 hold the size, read with Val,
    ''' and everything from index 36 is "folder\filename". One line may add the file to both the
    ''' image list and the video list.
    ''' </summary>
    Private Sub LoadFiles()
        'Load the contents file and get all images
        Dim StatFile = "\Content.txt" ' Lowres always unencrypted file
        If LREncrypt Then
            StatFile = "\Contents.txt"
        End If
        Dim CF As FileInfo = New FileInfo(IPath & StatFile)
        Dim FLine As String() ' Filename array

        ' Check if contents file exists
        If CF.Exists Then
            Using rs As New StreamReader(CF.FullName)

            Do
                Dim ln As String = rs.ReadLine()
                If ln Is Nothing Then Exit Do
                ' Short lines, including blank ones, are skipped instead of failing on
                ' Substring(36).
                If ln.Length < 37 Then Continue Do

                ' FLine(0) is the folder and FLine(1) the file name. A path with extra backslashes
                ' keeps only its first two segments.
                FLine = ln.Substring(36).Split("\") ' Subs folder\filename
                If FindExt(FLine(1), Globals.ImageFilters) Then
                    ' List.Find returns Nothing when no match exists, and VB treats Nothing = ""
                    ' as True, so the folder is added only the first time it is seen.
                    If ImageFolders.Find(Function(FName) FName = FLine(0)) = "" Then ImageFolders.Add(FLine(0))
                    ' Val reads the 15-character size field and stops at the first character that
                    ' is not numeric. For example, "000000000012345" gives 12345.
                    ImageFiles.Add(New ListClass(FLine(1), FLine(0), Val(ln.Substring(20, 15))))
                End If

                If FindExt(FLine(1), Globals.VideoFilters) Then
                    If VideoFolders.Find(Function(FName) FName = FLine(0)) = "" Then VideoFolders.Add(FLine(0))
                    VideoFiles.Add(New ListClass(FLine(1), FLine(0), Val(ln.Substring(20, 15))))
                End If

                'loop to EOF
                If rs.EndOfStream Then Exit Do
            Loop
            rs.Close()
            End Using

        Else
            ' Without the index file the window reports an error, clears "FileName" and hides,
            ' just as Cancel does.
            MsgBox("Cannot connect to file storage!" & vbCrLf & "Please try again later.", MsgBoxStyle.Critical, "Error!")
            Application.Current.Properties("FileName") = ""
            FileSearch.Hide()
        End If
    End Sub
    ''' <summary>
    ''' Takes the text after the last dot, upper-cased, and tests whether the filter string contains
    ''' it. "clip.final.mp4" is reversed to "4pm.lanif.pilc", and the first split part reversed back
    ''' gives "MP4". A name with no dot is tested whole.
    ''' </summary>
    Private Function FindExt(FName As String, Filter As String) As Boolean
        ' Check if file extension is one of the filters
        Dim folAr As String()
        Dim result As Boolean = False

        folAr = StrReverse(FName).Split(".") ' Filename in reverse for Extension
        ' This is a substring test on the whole filter string, not a match against one list entry.
        If Filter.Contains(StrReverse(folAr(0)).ToUpper) Then result = True

        Return result
    End Function

    ''' <summary>
    ''' Unlike FindExt, this compares the dotted extension, such as ".JPG", against the filter.
    ''' Files with no extension are skipped, and Length gives the real size.
    ''' </summary>
    Private Sub CustAddFiles(FType As String, FD As DirectoryInfo, FilterExt As String)
        ' This will add all matching files to ImageFiles or VideoFiles list
        Dim FList = FD.GetFiles()

        For Each FFile As FileInfo In FList
            If FFile.Extension <> "" AndAlso InStr(FilterExt, FFile.Extension.ToUpper) > 0 Then
                Select Case FType
                    Case "Image"
                        ImageFiles.Add(New ListClass(FFile.Name, FD.Name, FFile.Length))
                    Case "Video"
                        VideoFiles.Add(New ListClass(FFile.Name, FD.Name, FFile.Length))
                End Select
            End If
        Next
    End Sub

    ''' <summary>
    ''' Rebuilds FileList from the in-memory lists for the chosen folder. If an entry's name equals
    ''' FileList.Tag, it is selected, which in turn shows its preview.
    ''' </summary>
    Private Sub FolderList_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles FolderList.SelectionChanged
        ' Load all files within this directory
        Dim FileListSelected As ListClass = Nothing

        If Not FolderList.SelectedItem Is Nothing Then
            Dim CustFile As New List(Of ListClass)
            ' This only clears when a folder is selected. Clearing the folder selection, as
            ' LocalFile_Click and SearchFiles do, leaves FileList for the caller to manage.
            FileList.Items.Clear()
            Select Case Filters
                Case "Image"
                    For Each LC In ImageFiles
                        If LC.Data = FolderList.SelectedItem.ToString Then
                            FileList.Items.Add(LC)

                            If LC.Name = FileList.Tag Then FileListSelected = LC
                        End If
                    Next

                Case "Video"
                    For Each LC In VideoFiles
                        If LC.Data = FolderList.SelectedItem.ToString Then
                            FileList.Items.Add(LC)
                            If LC.Name = FileList.Tag Then FileListSelected = LC
                        End If
                    Next

                Case "Switcher"
                    For Each LC In ImageFiles.Concat(VideoFiles)
                        If LC.Data = FolderList.SelectedItem.ToString Then
                            FileList.Items.Add(LC)
                            If LC.Name = FileList.Tag Then FileListSelected = LC
                        End If
                    Next
            End Select

            ' Assigning SelectedItem raises FileList_SelectionChanged, which previews the file
            ' named by Tag.
            If Not FileListSelected Is Nothing Then
                FileList.SelectedItem = FileListSelected
            End If
        End If
        ' Any folder change, including clearing it, returns to library mode. That is why
        ' LocalFile_Click sets "LOCAL" only after clearing the folder selection.
        [Select].Tag = "" ' Set FileName switch to library

    End Sub

    Private Sub FileList_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles FileList.SelectionChanged
        ' In Extended mode SelectedItem is the first item selected, so AddedItems(0) is used to
        ' preview the item that was just clicked.
        If Not FileList.SelectedItem Is Nothing Then
            ' With several files chosen, the one just picked is shown
            ShowPreview(If(e.AddedItems.Count > 0, e.AddedItems(0), FileList.SelectedItem))
        End If

    End Sub

    ''' <summary>
    ''' Selected.Tag holds the folder name for library items and the full file path for a local
    ''' pick. The preview path is then a cache Uri from DoUri or the raw local file.
    ''' </summary>
    Private Sub ShowPreview(Item As ListClass)
        Status.Text = ""
        Selected.Text = Item.ToString
        Selected.Tag = Item.Data

        Dim fu As Uri = Nothing
        ' The "LOCAL" tag is set only by LocalFile_Click. Any other value means a library file
        ' that must come through the cache.
        If [Select].Tag = "LOCAL" Then
            fu = New Uri(Selected.Tag)
        Else
            fu = DoUri(Selected.Tag & "\" & Item.ToString)
        End If

        ' A Switcher's file is shown as the image or the video it is
        Dim Kind As String = Filters
        ' In Switcher mode the viewer is chosen per file: a video extension selects the video
        ' player and anything else is treated as an image.
        If Filters = "Switcher" Then
            If FindExt(Item.ToString, Globals.VideoFilters) Then Kind = "Video" Else Kind = "Image"
            ' The previous temp video is released and deleted before the viewers are swapped, so
            ' switching to an image does not leave it on disk.
            DeleteTemp()
            Image.Visibility = If(Kind = "Image", Visibility.Visible, Visibility.Hidden)
            Video.Visibility = If(Kind = "Video", Visibility.Visible, Visibility.Hidden)
        End If

        Select Case Kind
            Case "Image"

                Try
                    Image.Source = GetBitMap(fu)
                    [Select].IsEnabled = True
                Catch ex As Exception
                    Status.Text = "Sorry, cannot open content file!"
                    [Select].IsEnabled = False
                End Try


            Case "Video"
                ' Each video preview gets a new temp copy, so the previous one is removed first.
                DeleteTemp()
                Try
                    ' DoUriVideo returns Nothing on failure, and New Uri(Nothing) then throws into
                    ' the catch below. The preview therefore reports the error instead of playing.
                    Video.Source = New Uri(DoUriVideo(fu.LocalPath))
                    [Select].IsEnabled = True
                Catch ex As Exception
                    Status.Text = "Sorry, cannot open content file!"
                    [Select].IsEnabled = False
                End Try

        End Select
        ' Local images get extra checks because they are copied as-is into storage. This second
        ' load only reads pixel dimensions for the status text.
        If [Select].Tag = "LOCAL" And Kind = "Image" Then
            If LocalFile.Tag = 1 And LocalFile.Visibility = Visibility.Visible Then
                Warning.Visibility = Visibility.Visible
            End If
            ' Only if image is local
            Try
                Dim x As New BitmapImage()
                x.BeginInit()
                x.CacheOption = BitmapCacheOption.Default
                x.UriSource = fu
                x.EndInit()
                Status.Text += vbCrLf & "Image Size : " & x.PixelWidth & " x " & x.PixelHeight

                ' Either side over 720p triggers the warning. For example, 1000 x 800 warns
                ' because 800 is greater than 720.
                If (x.PixelWidth > 1280 Or x.PixelHeight > 720) Then
                    Status.Text += vbCrLf & "Warning : Large pixel size, this will increase Loading/Saving time for the Designer and Player!"
                End If

                x = Nothing
                [Select].IsEnabled = True

            Catch ex As Exception
                Status.Text = "Sorry, cannot open local content file. Try saving the content file into a different format."
                [Select].IsEnabled = False
            End Try
        Else
            Warning.Visibility = Visibility.Hidden
        End If

    End Sub

    ''' <summary>
    ''' Rewinds and replays, so previews loop until the source changes.
    ''' </summary>
    Private Sub Video_MediaEnded(sender As Object, e As RoutedEventArgs) Handles Video.MediaEnded
        Video.Position = TimeSpan.FromSeconds(0)
        Video.Play()
    End Sub

    ''' <summary>
    ''' A local pick is copied into the customer folder under both CPath and IPath before the result
    ''' is reported. A library pick is reported directly.
    ''' </summary>
    Private Sub Select_Click(sender As Object, e As RoutedEventArgs) Handles [Select].Click
        Dim vf As String = Selected.Text
        If [Select].Tag = "LOCAL" Then
            'Changed to copy before selecting
            Status.Text = "Copying local content file, please wait ..."
            ' The status text and wait cursor are rendered before the blocking copy starts.
            DoEvents()
            Cursor = Cursors.Wait
            DoEvents()

            Try

                Dim ITarget As String = Application.Current.Properties("Customer")
                ' Source is C drive, Target is IPath
                Dim IDir As New DirectoryInfo(IPath & "\" & ITarget)
                If Not IDir.Exists Then IDir.Create()

                ' Create a new folder in contents if we add a new folder
                Dim CDir As New DirectoryInfo(CPath & "\" & ITarget)
                ' A new cache folder also gets a new entry in FolderList, so it appears without
                ' reloading.
                If Not CDir.Exists Then
                    CDir.Create()
                    FolderList.Items.Add(ITarget)
                End If

                ' Selected.Tag holds the full source path here, because LocalFile_Click put it in
                ' the ListClass Data.
                Dim fc As New FileInfo(Selected.Tag)

                Dim fx As Integer = 0
                ' Check if file exists or not
                Dim FInfo As New FileInfo(IPath & "\" & ITarget & "\" & vf)

                ' A same-length file at the target counts as the same file and is overwritten.
                ' Otherwise a counter goes before the extension: "logo.png" becomes "logo1.png",
                ' then "logo2.png", until a name is free or matches in length.
                Do While FInfo.Exists

                    If fc.Length = FInfo.Length Then Exit Do ' Check if same file

                    fx += 1
                    vf = fc.Name.Substring(0, fc.Name.Length - fc.Extension.Length) + CStr(fx) + fc.Extension
                    FInfo = New FileInfo(IPath & "\" & ITarget & "\" & vf)

                Loop

                ' Both highres and lowres copied
                FileIO.FileSystem.CopyFile(Selected.Tag, CPath & "\" & ITarget & "\" & vf, True)
                FileIO.FileSystem.CopyFile(Selected.Tag, IPath & "\" & ITarget & "\" & vf, True)

                ' From here on Selected.Tag holds the customer folder name, so the result path
                ' below is built as for a library file.
                Selected.Tag = ITarget

                CloseOK = True
            Catch ex As Exception
                CloseOK = False
                MsgBox("Selected local content file has failed to copy, please try again!", MsgBoxStyle.Critical, "Error!")
            End Try


            Cursor = Cursors.Arrow
        Else
            CloseOK = True
        End If

        If CloseOK Then
            ' The result is IPath\folder\file, the form the Loaded handler splits and reopens.
            Application.Current.Properties("FileName") = IPath & "\" & Selected.Tag & "\" & vf
            ' Several library picks are joined with "|". Loaded reopens only the first, so a local
            ' pick always returns a single path.
            If Filters = "Switcher" And [Select].Tag <> "LOCAL" Then
                ' Each chosen file's path as for a single one, joined by "|"
                Dim SF As New List(Of String)
                For Each LC As ListClass In FileList.SelectedItems
                    SF.Add(IPath & "\" & LC.Data & "\" & LC.Name)
                Next
                Application.Current.Properties("FileName") = String.Join("|", SF)
            End If
            ' Viewer sources are released and the temp video is deleted before hiding, so no file
            ' stays held open.
            Image.Source = Nothing
            DeleteTemp()
            Video.Source = Nothing

            FileSearch.Hide()
        End If

    End Sub

    ''' <summary>
    ''' An empty "FileName" tells the caller that nothing was chosen.
    ''' </summary>
    Private Sub Cancel_Click(sender As Object, e As RoutedEventArgs) Handles Cancel.Click
        Application.Current.Properties("FileName") = ""
        FileSearch.Hide()
    End Sub

    ''' <summary>
    ''' Gray foreground marks the placeholder text. SearchFiles and the mouse-down handler check the
    ''' colour, not the text.
    ''' </summary>
    Private Sub SearchTxt_MouseLeave(sender As Object, e As MouseEventArgs) Handles SearchTxt.MouseLeave
        If SearchTxt.Text = "" Then
            SearchTxt.Foreground = Brushes.Gray
            SearchTxt.Text = "Search for files"
        End If
    End Sub

    Private Sub SearchTxt_PreviewMouseDown(sender As Object, e As MouseButtonEventArgs) Handles SearchTxt.PreviewMouseDown
        ' Brushes are compared by their ToString colour value, because each access to Brushes.Gray
        ' may not be the same instance.
        If SearchTxt.Foreground.ToString = Brushes.Gray.ToString Then
            SearchTxt.Foreground = Brushes.Black
            SearchTxt.Text = ""
        End If
    End Sub

    Private Sub SearchTxt_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles SearchTxt.PreviewKeyDown
        If e.Key = Key.Enter Then
            SearchFiles()
        End If
    End Sub

    Private Sub SearchGo_Click(sender As Object, e As RoutedEventArgs) Handles SearchGo.Click
        SearchFiles()
    End Sub

    ''' <summary>
    ''' Case-sensitive substring search on file names across every loaded folder for the current
    ''' filter. Placeholder text and empty input do nothing.
    ''' </summary>
    Private Sub SearchFiles()
        If Not (SearchTxt.Foreground.ToString = Brushes.Gray.ToString) Then
            If Not SearchTxt.Text = "" Then
                Dim FName As String = SearchTxt.Text
                Dim CustFile As New List(Of ListClass)
                FileList.Items.Clear()
                ' Clearing the folder selection hides which folder each result came from.
                ' FolderList_SelectionChanged does not clear FileList when nothing is selected.
                FolderList.SelectedIndex = -1
                [Select].Tag = "" ' Set FileName switch to library
                Select Case Filters
                    Case "Image"
                        CustFile = ImageFiles.FindAll(Function(LName) LName.Name.Contains(FName))
                    Case "Video"
                        CustFile = VideoFiles.FindAll(Function(LName) LName.Name.Contains(FName))
                    Case "Switcher"
                        CustFile = ImageFiles.Concat(VideoFiles).Where(Function(LName) LName.Name.Contains(FName)).ToList
                End Select

                For Each LC In CustFile
                    FileList.Items.Add(LC)
                Next

            End If
        End If


    End Sub

    ''' <summary>
    ''' Lets the user pick one file from disk. It is shown as the only FileList entry, with its full
    ''' path as Data and size 0, and Select then copies it into storage.
    ''' </summary>
    Private Sub LocalFile_Click(sender As Object, e As RoutedEventArgs) Handles LocalFile.Click
        Dim ofile As New Forms.OpenFileDialog

        Dim ITarget As String = Application.Current.Properties("Customer")

        ofile.CheckFileExists = True
        ofile.CheckPathExists = True
        ofile.Multiselect = False
        ofile.Title = "Select " & Filters
        Select Case Filters
            Case "Image"
                ofile.Filter = "Image files (bmp/jpg/gif/png/tiff)|*.BMP;*.GIF;*.GIFF;*.JPG;*.JPEG;*.PNG;*.TIFF"
            Case "Video"
                ofile.Filter = "Video files (avi/mov/mpg/mp4/wmv)|*.AVI;*.MOV;*.MPG;*.MPEG;*.MP4;*.WMV"
            Case "Switcher"
                ofile.Filter = "Image and video files|*.BMP;*.GIF;*.GIFF;*.JPG;*.JPEG;*.PNG;*.TIFF;*.AVI;*.MOV;*.MPG;*.MPEG;*.MP4;*.WMV"
        End Select

        ofile.ShowDialog()
        If ofile.FileName <> "" Then

            ' This must run before [Select].Tag is set, because the folder handler it raises
            ' resets Tag to library mode.
            FolderList.SelectedIndex = -1
            FileList.Items.Clear()
            FileList.Items.Add(New ListClass(ofile.SafeFileName, ofile.FileName, 0))

            [Select].Tag = "LOCAL"

            ' Selecting the entry raises FileList_SelectionChanged, which shows the local preview
            ' with "LOCAL" already in effect.
            FileList.SelectedIndex = 0
        End If

    End Sub

    ''' <summary>
    ''' Returns False for files in folders that Globals.IsZFolderName accepts, or when the path
    ''' can't be parsed. Those files are loaded without decryption even when LREncrypt is set.
    ''' </summary>
    Private Function CheckIsContent(fURI As String) As Boolean
        Dim CV As Boolean = True
        Try
            Dim DT As DirectoryInfo = New FileInfo(fURI).Directory
            If Globals.IsZFolderName(DT.Name) Then
                CV = False
            End If

        Catch ex As Exception
            CV = False
        End Try

        Return CV

    End Function

    ''' <summary>
    ''' Clears the video source first so the player releases the file. Only files under TempPath are
    ''' deleted, so library and cache files are never removed here.
    ''' </summary>
    Private Sub DeleteTemp()
        If Not (Video.Source Is Nothing) Then
            Dim v As Uri = Video.Source
            Video.Source = Nothing
            If v.LocalPath.Contains(TempPath) Then
                ' is temp files
                Dim VTemp As FileInfo = New FileInfo(v.LocalPath)
                Try
                    If VTemp.Exists Then VTemp.Delete()
                Catch ex As Exception
                    ' suppress error

                End Try
            End If
        End If

    End Sub
    ''' <summary>
    ''' Runs a nested dispatcher loop until a Background-priority callback exits it. Work of higher
    ''' priority, such as layout and rendering of status text, is processed first.
    ''' </summary>
    Private Sub DoEvents()
        Dim Frame = New DispatcherFrame()
        Dispatcher.CurrentDispatcher.BeginInvoke(
          DispatcherPriority.Background,
          New DispatcherOperationCallback(AddressOf ExitFrame), Frame)
        Dispatcher.PushFrame(Frame)
    End Sub

    ''' <summary>
    ''' Ending the frame returns control from Dispatcher.PushFrame in DoEvents.
    ''' </summary>
    Private Function ExitFrame(f As Object) As Object
        CType(f, DispatcherFrame).Continue = False
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns a Uri for the cached copy under CPath. The cache is refreshed from IPath when the
    ''' IPath file is newer or the cache has no copy. Missing.png is returned if neither exists or
    ''' the copy fails.
    ''' </summary>
    Private Function DoUri(FName As String) As Uri
        ' Change file based on temp storage or load from highres file (needed for save image and load image)
        Try
            Dim CFile As New FileInfo(CPath & "\" & FName)
            Dim CHigh As New FileInfo(IPath & "\" & FName) ' Highres file

            If CFile.Exists And CHigh.Exists Then
                ' A newer high-res file makes the cached copy stale, so it is deleted and recopied
                ' below. If the delete fails, the stale copy is used.
                If CHigh.LastWriteTime > CFile.LastWriteTime Then
                    Try
                        CFile.Delete()
                    Catch ex As Exception
                        ' suppress errors from deleting old files
                    End Try

                End If
            End If

            If CFile.Exists Then
                ' File exists in content, use it
                [Select].IsEnabled = True
                Return New Uri(CFile.FullName)

            ElseIf CHigh.Exists Then
                ' File doesn't exists, copy from storage first
                Status.Text = "Caching content file, please wait ..."
                ' Status and cursor are shown before the copy blocks the UI thread.
                DoEvents()
                Cursor = Cursors.Wait
                DoEvents()

                Try
                    Dim Cdir As DirectoryInfo = CFile.Directory
                    If Not Cdir.Exists Then Cdir.Create()
                    FileIO.FileSystem.CopyFile(CHigh.FullName, CFile.FullName, True)
                    [Select].IsEnabled = True
                    Status.Text = ""
                    ' Assigning to the function name sets the return value, which is returned
                    ' after the cursor is reset.
                    DoUri = New Uri(CFile.FullName)
                Catch ex As Exception
                    [Select].IsEnabled = False
                    Status.Text = "Failed to cache content file ..."
                    DoUri = New Uri(CPath & "\Missing.png")
                End Try

                Cursor = Cursors.Arrow
            Else
                [Select].IsEnabled = False
                Status.Text = "Content file not found!"
                Return New Uri(CPath & "\Missing.png")
            End If
        Catch ex As Exception
            [Select].IsEnabled = False
            Status.Text = "Failed to load/cache content file ..."
            Return New Uri(CPath & "\Missing.png")
        End Try

    End Function


    ''' <summary>
    ''' Always plays from a temp file: encrypted content is decrypted into TempPath, and anything
    ''' else is copied there under a random name. DeleteTemp can then remove it without touching the
    ''' original.
    ''' </summary>
    Private Function DoUriVideo(UV As String) As String
        Try
            ' A Nothing path is passed back unchanged as Nothing.
            If UV Is Nothing Then

            ElseIf LREncrypt And CheckIsContent(UV) Then
                UV = FileDC(UV, Globals.CodeKey)
            Else
                Dim SVF As New FileInfo(UV)
                ' GetRandomFileName has its own extension, so the source extension is appended to
                ' keep the file playable by type.
                UV = TempPath & "\" & Path.GetRandomFileName & SVF.Extension

                SVF.CopyTo(UV)
            End If

            Return UV
        Catch ex As Exception

            ' Any failure, including a failed decrypt or copy, returns Nothing to the caller.
            Return Nothing
        End Try

    End Function


    ''' <summary>
    ''' Builds the TripleDES instance that FileDC and GetBitMapDecode use. The MD5 hash of the key
    ''' string gives the 16-byte key.
    ''' </summary>
    Private Function FileCD(Key As String) As TripleDES
        ' Create functions for decode/encode by file
        ' Setup encryption algo
        Dim objHasher As MD5 = New MD5CryptoServiceProvider

        Dim objDESalg As System.Security.Cryptography.TripleDES = New TripleDESCryptoServiceProvider
        ' The key string is hashed as UTF-16 bytes, so the same string must be used for encrypting
        ' and decrypting.
        objDESalg.Key = objHasher.ComputeHash(System.Text.Encoding.Unicode.GetBytes(Key))

        ' Do not change the IV (all zero bytes)
        ' Otherwise, the crypto file generated cannot be opened in this version after changed
        ReDim objDESalg.IV(objDESalg.BlockSize / 8 - 1)


        Return objDESalg

    End Function

    ''' <summary>
    ''' Decrypts cFile into a new random-named temp file that keeps the source extension, and
    ''' returns that path. On any error it returns Nothing. The source file is opened read-only with
    ''' read sharing.
    ''' </summary>
    Private Function FileDC(cFile As String, Key As String) As String
        'Target file stay the same and decrypt will use a temp file

        Dim FStream As FileStream = New FileStream(cFile, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.Read)
        Try
            Dim objDESalg As System.Security.Cryptography.TripleDES = FileCD(Key)
            Dim SrcInfo As FileInfo = New FileInfo(cFile)

            Dim DS As CryptoStream = New CryptoStream(FStream, objDESalg.CreateDecryptor, CryptoStreamMode.Read)
            ' Keeping the extension lets the media player identify the decrypted video.
            Dim fn As String = TempPath & "\" & Path.GetRandomFileName & SrcInfo.Extension
            Using FSO As FileStream = New FileStream(fn, System.IO.FileMode.Create)

            Dim b As Integer

            ' InlineAssignHelper stores each byte in b and returns it, so the loop ends at the -1
            ' end-of-stream marker.
            While InlineAssignHelper(b, DS.ReadByte) <> -1
                FSO.WriteByte(b)
            End While
            FSO.Close()
            End Using
            DS.Close()

            ' Clear all streams as we no longer access crypto file
            FStream.Close() ' Always close the current file stream for good measurement
            ' Now the temp file is ready to be opened for viewing

            FileDC = fn
        Catch ex As Exception
            ' The caller gets Nothing, which DoUriVideo returns as its result.
            FileDC = Nothing
            FStream.Close()
        End Try


        FStream.Dispose()
    End Function

    ''' <summary>
    ''' Loads a frozen image from either path: decrypted in memory, or read directly with OnLoad. A
    ''' "being used by another process" error is retried up to six attempts, 25 ms apart, and any
    ''' other error returns Nothing.
    ''' </summary>
    Private Function GetBitMap(fURI As Uri) As ImageSource
        Dim chk As Boolean = True
        Dim RC As Integer = 0
        Dim IMG As ImageSource = Nothing

        ' Add loop to retry, if error "because it is being used by another process"
        Do While (chk)
            Try

                ' Encrypted content is decoded through memory rather than a temp file.
                If LREncrypt And CheckIsContent(fURI.LocalPath) Then
                    ' Not decode directly but by memory
                    IMG = GetBitMapDecode(fURI.LocalPath, Globals.CodeKey)
                Else
                    Dim x As New BitmapImage()
                    x.BeginInit()
                    ' OnLoad reads the whole file at EndInit, so the file is not held open after
                    ' loading.
                    x.CacheOption = BitmapCacheOption.OnLoad
                    x.UriSource = fURI
                    x.EndInit()
                    ' A frozen bitmap is read-only and can be used from other threads.
                    If x.CanFreeze Then x.Freeze()

                    IMG = x
                End If
                chk = False
            Catch ex As Exception
                If ex.ToString.Contains("because it is being used by another process") Then
                    RC += 1
                    ' RC reaches 6 on the sixth failed attempt, which ends the loop with Nothing.
                    If RC > 5 Then
                        IMG = Nothing
                        chk = False
                    Else
                        System.Threading.Thread.Sleep(25)
                    End If
                Else
                    IMG = Nothing
                    chk = False
                End If

            End Try
        Loop

        Return IMG

    End Function

    ''' <summary>
    ''' Decrypts the whole file into a MemoryStream and decodes the bitmap from it. Any failure
    ''' returns Nothing, so GetBitMap does not retry this path.
    ''' </summary>
    Private Function GetBitMapDecode(fURI As String, CKey As String) As BitmapImage
        ' Temporary don't use temp file
        ' Unable to use with decoding image into temp file method
        Dim FStream As FileStream = New FileStream(fURI, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.Read)

        Try

            Dim objDESalg As TripleDES = FileCD(CKey)

            Dim DS As CryptoStream = New CryptoStream(FStream, objDESalg.CreateDecryptor, CryptoStreamMode.Read)
            Dim MS As New MemoryStream

            ' Decrypted bytes are copied one at a time until ReadByte returns -1.
            Dim b1 As Integer = DS.ReadByte
            While b1 <> -1
                MS.WriteByte(b1)
                b1 = DS.ReadByte
            End While
            DS.Close()
            DS.Dispose()
            FStream.Close()
            FStream.Dispose()

            ' The stream is rewound so the decoder reads from the first decrypted byte.
            MS.Position = 0

            Dim x As New BitmapImage()
            x.BeginInit()

            ' OnLoad decodes at EndInit, which lets the memory stream be closed right after.
            x.CacheOption = BitmapCacheOption.OnLoad
            x.StreamSource = MS

            x.EndInit()
            MS.Close()
            MS.Dispose()
            FStream.Close()
            FStream.Dispose()

            If x.CanFreeze Then x.Freeze()

            Return x
        Catch ex As Exception
            FStream.Close()
            FStream.Dispose()
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Assigns and returns in one expression, allowing the assignment inside the While condition in
    ''' FileDC.
    ''' </summary>
    Private Shared Function InlineAssignHelper(Of T)(ByRef target As T, value As T) As T
        target = value
        Return value
    End Function
End Class
