Imports System.Diagnostics
Imports System.IO
Imports System.IO.Compression
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Threading
Public Class StingrayVersion
    Implements System.ComponentModel.INotifyPropertyChanged
    Public Property Username As String
    Public Property Hostname As String
    Public Property UpgradeSource As String
    Private Property _SourceVersion As String
    Private Property _TargetVersion As String
    Private Property _Status As String
    Private Property _Location As String
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Public Property SourceVersion As String
        Get
            Return _SourceVersion
        End Get
        Set(value As String)
            _SourceVersion = value
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("SourceVersion"))
        End Set
    End Property

    Public Property TargetVersion As String
        Get
            Return _TargetVersion
        End Get
        Set(value As String)
            _TargetVersion = value
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("TargetVersion"))
        End Set
    End Property

    Public Property Status As String
        Get
            Return _Status
        End Get
        Set(value As String)
            _Status = value
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("Status"))
        End Set
    End Property

    Public Property Location As String
        Get
            Return _Location
        End Get
        Set(value As String)
            _Location = value
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("Location"))
        End Set
    End Property

End Class

Public Class MainWindow
    ''' <summary>
    ''' File version of this updater, read in Window_Loaded and shown only in the window title.
    ''' </summary>
    Dim strAppVersion As String
    ''' <summary>
    ''' Element 0 is the updater's own path, so the four values passed by a caller sit at indexes 1
    ''' to 4 and give a length of 5.
    ''' </summary>
    Dim arrParams() As String = System.Environment.GetCommandLineArgs
    ''' <summary>
    ''' Set by either branch of Window_Loaded and read once at AllDone to decide whether btnUpgrade
    ''' is enabled.
    ''' </summary>
    Dim blnUpgrade As Boolean = False
    Dim InstalledVersion As String
    Private _appversion As New StingrayVersion
    Public Property appversion As StingrayVersion
        Set(ByVal value As StingrayVersion)
            _appversion = value
        End Set
        Get
            Return _appversion
        End Get
    End Property
    Public Sub New()
        InitializeComponent()
        ' Binding to the window itself lets the XAML reach appversion and see its change
        ' notifications.
        DataContext = Me
    End Sub
    Private Function GetInstalledVersion(strPath As String) As String
        ' strPath is joined directly to the file name, so it must already end with a separator;
        ' both paths passed from Window_Loaded do.
        Return FileVersionInfo.GetVersionInfo(strPath & "Stingray.exe").FileVersion
    End Function
    Private Sub btnExit_Click(sender As Object, e As RoutedEventArgs) Handles btnExit.Click
        Close()
    End Sub
    ''' <summary>
    ''' Returns True only when LVersion is strictly newer than IVersion, so equal versions report no
    ''' upgrade.
    ''' </summary>
    Private Function IsUpgrade(ByVal IVersion As String, LVersion As String) As Boolean
        Dim intI As Integer
        Dim intL As Integer
        Dim verI As Version = Nothing
        Dim verL As Version = Nothing
        ' Version compares each part as a number, so "1.2.9" against "1.2.10" gives True because
        ' 10 > 9 in the last part.
        If Version.TryParse(IVersion, verI) AndAlso Version.TryParse(LVersion, verL) Then
            Return verL > verI
        End If
        ' Used only when either string is not a valid Version; the dots are removed and the text
        ' is implicitly converted to Integer, so "2.0" becomes 20 and "10" stays 10, and 10 > 20
        ' is False.
        intI = IVersion.Replace(".", "")
        intL = LVersion.Replace(".", "")
        If intL > intI Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Async Sub, so btnUpgrade_Click returns at the first Await; disabling the button first keeps
    ''' a second click from starting another download.
    ''' </summary>
    Private Async Sub DownloadAndUnzip()

        appversion.Status = "Downloading"
        btnUpgrade.IsEnabled = False

        Try
            Await Generic.DownloadFileAsync("https://updates.example/stingray/download/stingray-portable-upgrade.zip", appversion.Location & "\stingray-portable-upgrade.zip")

            ' Extraction overwrites files in the install folder, so the loop waits until no
            ' Stingray process is running, re-checking each time the user dismisses the message.
            While Process.GetProcessesByName("Stingray").Length > 0
                Await Generic.ShowMessageBox("Please close Stingray to continue the upgrade")
            End While

            ' The overwrite flag replaces existing files; the zip is deleted only after a
            ' successful extract, so a failure leaves it in place.
            ZipFile.ExtractToDirectory(appversion.Location & "\stingray-portable-upgrade.zip", appversion.Location, True)
            File.Delete(appversion.Location & "\stingray-portable-upgrade.zip")
            appversion.Status = "Upgrade complete"
            btnUpgrade.IsEnabled = False
            ' Logged only on success; any exception from the download, extraction or delete skips
            ' this and goes to the Catch block.
            WriteToWebLog(appversion)
            Call Generic.ShowMessageBox("Upgrade complete")
        Catch ex As Exception
            Call Generic.ShowMessageBox("Error upgrading!")
            appversion.Status = "Couldn't upgrade due to error"
            ' Re-enabled only on failure so the user can retry; on success it stays disabled.
            btnUpgrade.IsEnabled = True
        End Try

    End Sub
    Private Sub WriteToWebLog(details As StingrayVersion)
        ' Each value is escaped with Uri.EscapeDataString so spaces or ampersands cannot split the
        ' query; the action text is fixed.
        Generic.MakeWebCall("https://updates.example/stingray/php/adddownloadlog.php?username=" & Uri.EscapeDataString(details.Username) & "&source=" & Uri.EscapeDataString(details.UpgradeSource) & "&action=" & _
                            "Upgraded Stingray" & "&hostname=" & Uri.EscapeDataString(details.Hostname) & "&from=" & Uri.EscapeDataString(details.SourceVersion) & "&to=" & Uri.EscapeDataString(details.TargetVersion))
    End Sub

    Private Sub btnUpgrade_Click(sender As Object, e As RoutedEventArgs) Handles btnUpgrade.Click
        DownloadAndUnzip()
    End Sub

    ''' <summary>
    ''' Called when the window loads. With exactly four arguments it takes the caller's values as
    ''' given. Otherwise it finds Stingray.exe, reads its file version, fetches the latest version
    ''' and compares the two.
    ''' </summary>
    Private Async Sub Window_Loaded(sender As Object, e As RoutedEventArgs)

        Dim strAppPath As String
        Dim execAssembly As [Assembly] = [Assembly].GetExecutingAssembly()
        Dim ver = execAssembly.GetCustomAttribute(Of AssemblyFileVersionAttribute)()
        strAppVersion = If(ver?.Version, "0.0.0.0")

        Title = "Stingray Updater v" & strAppVersion

        appversion.Hostname = Environment.MachineName

        If arrParams.Length - 1 = 4 Then
            With appversion
                .Username = arrParams(1)
                ' Single quotes are removed from the path, in case the caller wrapped it in them.
                .Location = arrParams(2).Replace("'", "")
                .SourceVersion = arrParams(3)
                .TargetVersion = arrParams(4)
                .UpgradeSource = "Updater"
            End With
            blnUpgrade = True
            ' Skips the search and the version check and jumps to AllDone with blnUpgrade already
            ' True.
            GoTo AllDone
        End If

        appversion.Status = "Checking..."
        strAppPath = AppContext.BaseDirectory

        ' The updater's own folder is checked first and the fixed Program Files folder only as a
        ' fallback.
        If File.Exists(strAppPath & "Stingray.exe") Then
            appversion.Location = strAppPath
        Else
            strAppPath = "C:\Program Files\Stingray\"
            If System.IO.File.Exists(strAppPath & "Stingray.exe") Then
                appversion.Location = strAppPath
            Else
                Call Generic.ShowMessageBox("Stingray was not found, can't upgrade!")
                appversion.Status = "Stingray not found"
                Exit Sub
            End If
        End If

        InstalledVersion = GetInstalledVersion(strAppPath)

        With appversion
            .Username = "Updater"
            .Location = strAppPath
            .SourceVersion = InstalledVersion
            .TargetVersion = Await Generic.GetWebRequestAsync("https://updates.example/stingray/php/getversioninfo.php")
            .UpgradeSource = "Updater"
        End With

        ' Nothing means no latest version came back; the method ends before AllDone, leaving
        ' btnUpgrade as it was.
        If appversion.TargetVersion Is Nothing Then
            appversion.Status = "Couldn't get the latest version"
            Exit Sub
        End If

        blnUpgrade = IsUpgrade(InstalledVersion, appversion.TargetVersion)

AllDone:

        ' btnUpgrade is enabled only here, before any download, so the user must confirm before
        ' DownloadAndUnzip runs.
        If blnUpgrade = True Then
            btnUpgrade.IsEnabled = True
            appversion.Status = "Ready to upgrade"
        Else
            appversion.Status = "Latest version already installed"
        End If

        Exit Sub

    End Sub
End Class
