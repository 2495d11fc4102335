' Drives the conversion window, where the user picks an input file and an output path, either
' through dialogs or by typing. Each choice sets a path field, a validity flag and an error or OK
' box background. Converting packs both paths and a DXF flag into a string array and starts one of
' four background workers, chosen by the export kind and input format options. Controls stay
' disabled while a worker runs, and the shared progress and completion handlers update the bar,
' report the outcome and enable the controls again.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Imaging

''' <summary>
''' Interaction logic for MainWindow.xaml
''' </summary>
Partial Public Class MainWindow

    ''' <summary>
    ''' SelCsv and SelXyz hold the last accepted paths, and IsCsvOk and IsXyzOk say whether they may
    ''' be used. BtConvert_Click reads only these fields, not the text boxes.
    ''' </summary>
    Dim SelCsv As String
    Dim SelXyz As String
    Dim LastDir As String
    Dim IsCsvOk As Boolean
    Dim IsXyzOk As Boolean
    Dim BackGroundColorError As SolidColorBrush
    Dim BackGroundColorOK As SolidColorBrush
    ''' <summary>
    ''' WithEvents lets the progress and completion handlers below subscribe to all four workers
    ''' through Handles clauses.
    ''' </summary>
    WithEvents lorvator2xyz As New LorvatorToXYZ
    WithEvents lorvator2full As New LorvatorToFull
    WithEvents branelor2xyz As New BranelorToXYZ
    WithEvents branelor2full As New BranelorToFull

    Public Sub New()
        InitializeComponent()
        BackGroundColorError = New SolidColorBrush(System.Windows.Media.Color.FromRgb(205, 92, 92))
        BackGroundColorOK = New SolidColorBrush(System.Windows.Media.Color.FromRgb(144, 238, 144))
    End Sub

    Private Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Dim IconPath As String
        Dim IconUri As Uri
        Dim NewIcon As BitmapImage
        ' The icon is loaded from a Resources folder beside the executable; if the file is
        ' missing, the window keeps its default icon.
        IconPath = My.Application.Info.DirectoryPath
        IconPath = IconPath & "\Resources\MoonStar1.ico"
        If (IO.File.Exists(IconPath)) Then
            IconUri = New Uri(IconPath)
            NewIcon = New BitmapImage(IconUri)
            Me.Icon = NewIcon
        End If
        ' Dialogs open first on the desktop and later in the folder of the last file chosen or
        ' typed.
        LastDir = Environment.GetFolderPath(Environment.SpecialFolder.Desktop)
        SelCsv = ""
        SelXyz = ""
        IsCsvOk = False
        IsXyzOk = False
        lorvator2xyz.WorkerReportsProgress = True
        ' Cancellation is turned off for every worker, so CancellationPending stays False and each
        ' run goes to its end.
        lorvator2xyz.WorkerSupportsCancellation = False
        lorvator2full.WorkerReportsProgress = True
        lorvator2full.WorkerSupportsCancellation = False
        branelor2xyz.WorkerReportsProgress = True
        branelor2xyz.WorkerSupportsCancellation = False
        branelor2full.WorkerReportsProgress = True
        branelor2full.WorkerSupportsCancellation = False
        XyzExport.IsChecked = True
        FullExport.IsChecked = False
        BranelorCsv.IsChecked = True
        LorvatorTxt.IsChecked = False
        ' Both paths start empty, so both boxes show the error colour until valid paths are
        ' chosen.
        InCsvPath.Background = BackGroundColorError
        OutXyzPath.Background = BackGroundColorError
    End Sub

    Private Sub BtCsvPath_Click(sender As Object, e As RoutedEventArgs) Handles BtCsvPath.Click
        Dim OpenFileDlg As New Microsoft.Win32.OpenFileDialog()
        Dim SelInfo As IO.FileInfo
        OpenFileDlg.DefaultExt = "csv"
        OpenFileDlg.Filter = "Comma Separated Values (*.csv)|*.csv|Text Files (*.txt)|*.txt|All Files (*.*)|*.*"
        OpenFileDlg.FilterIndex = 1
        OpenFileDlg.Multiselect = False
        OpenFileDlg.InitialDirectory = LastDir
        If (OpenFileDlg.ShowDialog() = True) Then
            If (IO.File.Exists(OpenFileDlg.FileName)) Then
                SelInfo = New IO.FileInfo(OpenFileDlg.FileName)
                LastDir = SelInfo.DirectoryName
                ' Setting Text raises TextChanged, so InputFileChanged runs here too and reaches
                ' the same state that the following lines set again.
                InCsvPath.Text = OpenFileDlg.FileName
                SelCsv = OpenFileDlg.FileName
                IsCsvOk = True
                InCsvPath.Background = BackGroundColorOK
            Else
                ' This text also raises InputFileChanged, which marks the box invalid unless a
                ' file of that name exists.
                InCsvPath.Text = My.Resources.DefaultText
                SelCsv = ""
                IsCsvOk = False
                InCsvPath.Background = BackGroundColorError
            End If
        Else
            ' A cancelled dialog keeps the box as it is, so its flag and colour follow its text again.
            InputFileChanged()
        End If
    End Sub

    Private Sub BtXyzPath_Click(sender As Object, e As RoutedEventArgs) Handles BtXyzPath.Click
        Dim SaveFileDlg As Microsoft.Win32.SaveFileDialog
        Dim InfoIn As IO.FileInfo
        Dim DefName As String
        Dim SelInfo As IO.FileInfo
        If (IsCsvOk) Then
            InfoIn = New IO.FileInfo(SelCsv)
            ' Swaps the extension of the input name for ".xyz", so "scan.csv" becomes "scan.xyz".
            DefName = IO.Path.ChangeExtension(InfoIn.Name, "xyz")
        Else
            DefName = "output.xyz"
        End If
        SaveFileDlg = New Microsoft.Win32.SaveFileDialog()
        SaveFileDlg.DefaultExt = "xyz"
        SaveFileDlg.Filter = "XYZ Files (*.xyz)|*.xyz|All Files (*.*)|*.*"
        SaveFileDlg.FilterIndex = 1
        SaveFileDlg.AddExtension = True
        SaveFileDlg.FileName = DefName
        SaveFileDlg.InitialDirectory = LastDir
        If (SaveFileDlg.ShowDialog() = True) Then
            SelInfo = New IO.FileInfo(SaveFileDlg.FileName)
            LastDir = SelInfo.DirectoryName
            ' Setting Text runs OutputFileChanged first, which rejects an existing file. The lines
            ' after it then accept the path anyway, so an existing file picked in the dialog is
            ' accepted while the same path typed by hand is not.
            OutXyzPath.Text = SaveFileDlg.FileName
            SelXyz = SaveFileDlg.FileName
            IsXyzOk = True
            OutXyzPath.Background = BackGroundColorOK
        Else
            ' Cancelling the dialog marks the output invalid even when the box still holds a path
            ' accepted earlier, and the text is left as it was.
            IsXyzOk = False
            OutXyzPath.Background = BackGroundColorError
        End If
    End Sub

    ''' <summary>
    ''' Runs on every keystroke in the input box, so a path counts as valid only while it names an
    ''' existing file. A valid path also moves LastDir to that file's folder.
    ''' </summary>
    Private Sub InputFileChanged() Handles InCsvPath.TextChanged
        Dim SelInfo As IO.FileInfo
        If (IO.File.Exists(InCsvPath.Text)) Then
            SelInfo = New IO.FileInfo(InCsvPath.Text)
            LastDir = SelInfo.DirectoryName
            SelCsv = InCsvPath.Text
            IsCsvOk = True
            InCsvPath.Background = BackGroundColorOK
        Else
            SelCsv = ""
            IsCsvOk = False
            InCsvPath.Background = BackGroundColorError
        End If
    End Sub

    ''' <summary>
    ''' A typed output path is accepted only if it is not empty and no file exists there yet; its
    ''' folder is not checked.
    ''' </summary>
    Private Sub OutputFileChanged() Handles OutXyzPath.TextChanged
        If (IO.File.Exists(OutXyzPath.Text) Or OutXyzPath.Text = "") Then
            IsXyzOk = False
            OutXyzPath.Background = BackGroundColorError
        Else
            SelXyz = OutXyzPath.Text
            IsXyzOk = True
            OutXyzPath.Background = BackGroundColorOK
        End If
    End Sub

    Private Sub BtConvert_Click(sender As Object, e As RoutedEventArgs) Handles BtConvert.Click
        Dim InputData() As String
        If (IsCsvOk And IsXyzOk) Then
            ' ReDim with upper bound 2 gives three items: the input path, the output path and the
            ' DXF flag, "DXF" or "NO".
            ReDim InputData(2)
            InputData(0) = SelCsv
            InputData(1) = SelXyz
            If (ChkExportDfx.IsChecked) Then
                InputData(2) = "DXF"
            Else
                InputData(2) = "NO"
            End If
            ' Controls are disabled before a worker starts and enabled again only by
            ' WorkerCompleted. Each branch below that starts no worker does so because a worker is
            ' already running, so that worker's completion enables them.
            BtCsvPath.IsEnabled = False
            BtXyzPath.IsEnabled = False
            BtConvert.IsEnabled = False
            InCsvPath.IsEnabled = False
            OutXyzPath.IsEnabled = False
            ' Only the two Lorvator workers are checked here; if either is busy, the click ends
            ' without a message.
            If (lorvator2xyz.IsBusy Or lorvator2full.IsBusy) Then
                Exit Sub
            ElseIf (FullExport.IsChecked) Then
                If (BranelorCsv.IsChecked) Then
                    If (branelor2full.IsBusy) Then
                        MessageBox.Show(My.Resources.MsgErrorBgwBusy, My.Resources.MsgTitleError, MessageBoxButton.OK, MessageBoxImage.Error)
                    Else
                        branelor2full.RunWorkerAsync(InputData)
                    End If
                Else
                    If (lorvator2full.IsBusy) Then
                        MessageBox.Show(My.Resources.MsgErrorBgwBusy, My.Resources.MsgTitleError, MessageBoxButton.OK, MessageBoxImage.Error)
                    Else
                        lorvator2full.RunWorkerAsync(InputData)
                    End If
                End If
            Else
                If (BranelorCsv.IsChecked) Then
                    If (branelor2xyz.IsBusy) Then
                        MessageBox.Show(My.Resources.MsgErrorBgwBusy, My.Resources.MsgTitleError, MessageBoxButton.OK, MessageBoxImage.Error)
                    Else
                        branelor2xyz.RunWorkerAsync(InputData)
                    End If
                Else
                    If (lorvator2xyz.IsBusy) Then
                        MessageBox.Show(My.Resources.MsgErrorBgwBusy, My.Resources.MsgTitleError, MessageBoxButton.OK, MessageBoxImage.Error)
                    Else
                        lorvator2xyz.RunWorkerAsync(InputData)
                    End If
                End If
            End If
        Else
            ' Without two valid paths nothing starts, and the controls are enabled.
            BtCsvPath.IsEnabled = True
            BtXyzPath.IsEnabled = True
            BtConvert.IsEnabled = True
            InCsvPath.IsEnabled = True
            OutXyzPath.IsEnabled = True
            Exit Sub
        End If
    End Sub


    ''' <summary>
    ''' One handler serves all four workers. BackgroundWorker raises it on the thread that called
    ''' RunWorkerAsync, so the bar can be set directly.
    ''' </summary>
    Private Sub WorkerProgress(sender As Object, e As System.ComponentModel.ProgressChangedEventArgs) Handles lorvator2xyz.ProgressChanged, lorvator2full.ProgressChanged, branelor2xyz.ProgressChanged, branelor2full.ProgressChanged
        PgbConvert.Value = e.ProgressPercentage
    End Sub

    Public Sub WorkerCompleted(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs) Handles lorvator2xyz.RunWorkerCompleted, lorvator2full.RunWorkerCompleted, branelor2xyz.RunWorkerCompleted, branelor2full.RunWorkerCompleted
        ' Error and Cancelled are checked before Result because reading Result throws when the
        ' work failed or was cancelled. An error, a cancellation and a False result all show the
        ' same general message.
        If (e.Error IsNot Nothing) Then
            MessageBox.Show(My.Resources.MsgErrorGeneral, My.Resources.MsgTitleError, MessageBoxButton.OK, MessageBoxImage.Error)
        ElseIf (e.Cancelled) Then
            MessageBox.Show(My.Resources.MsgErrorGeneral, My.Resources.MsgTitleError, MessageBoxButton.OK, MessageBoxImage.Error)
        ElseIf (CBool(e.Result)) Then
            MessageBox.Show(My.Resources.MsgCompleted, My.Resources.MsgTitleCompleted, MessageBoxButton.OK, MessageBoxImage.Information)
        Else
            MessageBox.Show(My.Resources.MsgErrorGeneral, My.Resources.MsgTitleError, MessageBoxButton.OK, MessageBoxImage.Error)
        End If
        ' The controls disabled by BtConvert_Click are enabled again whatever the outcome.
        BtCsvPath.IsEnabled = True
        BtXyzPath.IsEnabled = True
        BtConvert.IsEnabled = True
        InCsvPath.IsEnabled = True
        OutXyzPath.IsEnabled = True
    End Sub

End Class
