Imports System.Threading
Imports System.Windows.Forms

Public Class UpdateTests
    ''' <summary>
    ''' Setups are kept here per version, in folders such as miridor-2-1-61 that each hold a
    ''' setup.exe.
    ''' </summary>
    Private Shared ReadOnly Downloads As String = Path.Combine(Environment.GetEnvironmentVariable("MIRIDOR_WEB_STANDIN"), "download")

    Private Shared Function LocalSetup(version As String) As String
        ' This is where a downloaded setup for the given version is saved, under the common
        ' application data folder.
        Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Contoso Software", "Miridor", version, "setup.exe")
    End Function

    ''' <summary>
    ''' Only the web-side values are set: ExeDbVersion is the newest version available and
    ''' ExeMinVersion the lowest version allowed.
    ''' </summary>
    Private Shared Function Installed(newVersion As String, minimum As String) As Global.Miridor.Check.Library.Miridor
        Return New Global.Miridor.Check.Library.Miridor() With {.ExeDbVersion = newVersion, .ExeMinVersion = minimum}
    End Function

    <Fact>
    Public Sub UpdateDownloadsTheNewVersionAndStartsItsSetup()
        Dim pc As New Pc()
        pc.Init()
        ' Checking the Miridor requirement loads the installed and database versions that the
        ' dialog then shows.
        pc.CheckRequirement(pc.Requirements.Find(Function(r) r.Name = "Miridor"))
        Dim log As String = Path.Combine(Path.GetDirectoryName(LocalSetup("2.1.61")), "setup.log")
        ' The old log is deleted, so a new log proves that this run started the setup.
        If File.Exists(log) Then File.Delete(log)
        Dim shown As String() = Nothing
        Assert.True(Dialog.Drive(AddressOf pc.Miridor.Update,
            Function(form)
                ' The four boxes are read in this order: installed version, minimum, newest
                ' version and download location.
                shown = {"txtExeRegVersion", "txtexeMinVersion", "txtExeDbVersion", "txtWebFile"}.Select(Function(n) Find(Of TextBox)(form, n).Text).ToArray()
                Return Find(Of Button)(form, "btCancel").Visible
            End Function,
            Click("btOk")))
        ' The download folder is the version with its dots turned into hyphens, so 2.1.61 becomes
        ' miridor-2-1-61.
        Assert.Equal({"2.1.60.0", "2.1.55", "2.1.61", "https://download.miridor.example/miridor-2-1-61/setup.exe"}, shown)
        ' The test waits up to 10 seconds, in 100 ms steps, for the started setup to write its
        ' log.
        For i As Integer = 1 To 100
            If File.Exists(log) Then Exit For
            Thread.Sleep(100)
        Next
        Assert.True(File.Exists(log))
    End Sub

    <Fact>
    Public Sub SkipAnswersNoAndIsHiddenWhenTheUpdateIsNeeded()
        ' In DevMode the setup comes from the web service's download folder.
        Dim devMode = Installed("2.1.61", "2.1.55")
        devMode.DevMode = True
        Dim webFile As String = Nothing
        Assert.False(Dialog.Drive(AddressOf devMode.Update,
            Function(form)
                webFile = Find(Of TextBox)(form, "txtWebFile").Text
                Return True
            End Function,
            Click("btCancel")))
        Assert.Equal("https://ws.miridor.example/download/miridor-2-1-61/setup.exe", webFile)
        ' With ExeFileVersion left at its default, a minimum of 2.1.61 makes the update needed.
        Dim miridor = Installed("2.1.61", "2.1.61")
        Assert.True(miridor.IsUpdateNeeded)
        ' Versions compare part by part: 10.0 is newer than 9.9.
        Dim newer = Installed("9.9.0", "9.9.0")
        newer.ExeFileVersion = "10.0.0.0"
        Assert.False(newer.IsNewVersionAvailable)
        Assert.False(Dialog.Drive(AddressOf miridor.Update,
            Function(form)
                ' Cancel is hidden when the update is needed. The form is closed directly instead
                ' of through a button.
                Assert.False(Find(Of Button)(form, "btCancel").Visible)
                form.Close()
                Return True
            End Function))
    End Sub

    <Fact>
    Public Sub IsUpdateNeededOffersTheUpdateOnlyForAMiridorSource()
        Dim pc As New Pc()
        pc.Miridor = Installed("2.1.61", "2.1.61")
        ' Without an xmlSource, IsUpdateNeeded returns False even though the minimum is above the
        ' installed version.
        Assert.False(pc.IsUpdateNeeded())
        ' A Miridor source is assigned, so the same check now shows the update dialog.
        pc.xmlSource = New XmlSource(XmlSourceType.Miridor, "2.1.60")
        Dim shown As Boolean = False
        Assert.True(Dialog.Drive(AddressOf pc.IsUpdateNeeded, Function(form)
                                                                  shown = True
                                                                  form.Close()
                                                                  Return True
                                                              End Function))
        Assert.True(shown)
    End Sub

    <Fact>
    Public Sub CancelStopsTheDownloadAndLeavesNoFileThenUpdateStartsAgain()
        Dim folder As String = Path.GetDirectoryName(LocalSetup("9.9.9"))
        ' A download left by an earlier run is removed, so the file checks below start clean.
        If Directory.Exists(folder) Then Directory.Delete(folder, True)
        ' The setup, padded so that its download takes a while.
        Dim setup As Byte() = File.ReadAllBytes(Path.Combine(Downloads, "miridor-2-1-61", "setup.exe"))
        ' The file grows to 4,194,304 bytes, and the added bytes are zeros.
        Array.Resize(setup, 4 * 1024 * 1024)
        Directory.CreateDirectory(Path.Combine(Downloads, "miridor-9-9-9"))
        File.WriteAllBytes(Path.Combine(Downloads, "miridor-9-9-9", "setup.exe"), setup)
        ' The sequence is: start the download, wait for progress, press OK again to cancel, and
        ' wait until the button is enabled, progress is 0 and no file exists. The last OK then
        ' downloads the whole file.
        Assert.True(Dialog.Drive(AddressOf Installed("9.9.9", "2.1.55").Update,
            Click("btOk"),
            Function(form) Find(Of ProgressBar)(form, "ProgressBar1").Value > 0,
            Click("btOk"),
            Function(form) Find(Of Button)(form, "btOk").Enabled AndAlso Find(Of ProgressBar)(form, "ProgressBar1").Value = 0 AndAlso Not File.Exists(LocalSetup("9.9.9")),
            Click("btOk")))
        Assert.True(File.Exists(LocalSetup("9.9.9")))
    End Sub

    <Fact>
    Public Sub VersionWithoutSetupOnTheSiteStartsNothing()
        ' The 404 is told in a message; the dialog stays open, with no file left.
        Assert.False(Dialog.Drive(AddressOf Installed("3.0.0", "2.1.55").Update,
            Click("btOk"),
            Function(box)
                ' The update form itself is left alone here. Only the message box about the
                ' missing setup is closed.
                If box.Name = "frmUpdate" Then Return False
                box.Close()
                Return True
            End Function,
            Function(form) Find(Of Button)(form, "btOk").Text = "&Update" AndAlso Click("btCancel")(form)))
        ' A failed download leaves no setup file behind.
        Assert.False(File.Exists(LocalSetup("3.0.0")))
    End Sub
End Class
