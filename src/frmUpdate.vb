Imports System.ComponentModel
Imports System.Net

Public Class frmUpdate
    ''' <summary>
    ''' One WebClient serves the whole form; WithEvents routes its progress and completion events to
    ''' the handlers below, and the cancel path calls CancelAsync on this same instance.
    ''' </summary>
    Protected WithEvents Web As New System.Net.WebClient

    Dim currentMiridor As Miridor
    ''' <summary>
    ''' Per-version download folder, set in the constructor, recreated by DownloadFile and deleted
    ''' again when a download fails or is cancelled.
    ''' </summary>
    Dim localPath As String

    Private ReadOnly Property LocalBasePath As String
        Get
            ' The trailing backslash is trimmed so the format below never produces a doubled
            ' separator.
            Dim basePath As String = System.Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData).TrimEnd("\"c)
            Return String.Format("{0}\Contoso Software\Miridor", basePath)
        End Get
    End Property

    Private ReadOnly Property RemoteBasePath As String
        Get
            Dim DevEnv As Boolean = True
            Dim basePath As String = String.Empty

            ' DevEnv is always True, so DevMode True picks the second URL and DevMode False the
            ' first.
            Select Case currentMiridor.DevMode
                Case Not DevEnv
                    basePath = "https://download.miridor.example"
                Case DevEnv
                    basePath = "https://ws.miridor.example/download"
            End Select

            Return basePath
        End Get
    End Property

    Sub New(ByVal miridorValue As Miridor)

        InitializeComponent()
        ' No is the default, so closing the form any way other than a successful setup launch
        ' reports No to the caller.
        Me.DialogResult = Windows.Forms.DialogResult.No
        Me.currentMiridor = miridorValue

        txtInfo.Text = "Une nouvelle version est disponible. Veuillez effectuer la mise à jour." & vbCrLf & _
                       "Een nieuwe versie is beschikbaar. Gelieve de update uit te voeren." & vbCrLf & _
                       "A new version is available. Please proceed with the update."

        txtExeRegVersion.Text = Me.currentMiridor.ExeFileVersion
        txtexeMinVersion.Text = Me.currentMiridor.ExeMinVersion
        txtExeDbVersion.Text = Me.currentMiridor.ExeDbVersion

        ' When the update is mandatory, the cancel button is hidden and the user can only update.
        btCancel.Visible = Not Me.currentMiridor.IsUpdateNeeded

        ' Example: ExeDbVersion "2.1.0" gives the local folder ...\Miridor\2.1.0.
        localPath = String.Format("{0}\{1}", LocalBasePath, txtExeDbVersion.Text)

        If Not IO.Directory.Exists(localPath) Then IO.Directory.CreateDirectory(localPath)

        txtLocalFile.Text = String.Format("{0}\setup.exe", localPath)  'Name of the file in the Local machine

        ' Dots become hyphens, so "2.1.0" maps to .../miridor-2-1-0/setup.exe on the remote base
        ' path.
        txtWebFile.Text = String.Format("{0}/miridor-{1}/setup.exe", RemoteBasePath, txtExeDbVersion.Text.Replace(".", "-"))  'Miridor web file path

        ' On a terminal server, a setup file already downloaded is shown as a full progress bar.
        If SystemInformation.TerminalServerSession AndAlso IO.File.Exists(txtLocalFile.Text) Then ProgressBar1.Value = 100

    End Sub

    Private Sub btOk_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btOk.Click

        ' The button caption doubles as the form's state: "&Update" starts a download and any
        ' other caption means one is running.
        If btOk.Text = "&Update" Then

            ' In dev mode or in a local session, the file is always downloaded; on a terminal
            ' server it is downloaded only once, after which users are told to ask an
            ' administrator.
            If currentMiridor.DevMode Or Not SystemInformation.TerminalServerSession Then 'devmode erlaubt updates in Terminal Server zu testen.

                DownloadFile()

            Else

                If Not IO.File.Exists(txtLocalFile.Text) Then

                    DownloadFile()

                Else

                    TerminalServerMsg()

                End If

            End If

        Else

            btOk.Text = "&Update"
            Web.CancelAsync()
            ' Stays disabled until the completion handler, raised for the cancellation, re-enables
            ' it.
            btOk.Enabled = False

        End If

    End Sub

    Public Sub DownloadFile()

        btOk.Text = "&Cancel"
        ' Hiding the control box keeps the form from being closed mid-download; the completion
        ' handler restores it.
        ControlBox = False

        If Not IO.Directory.Exists(localPath) Then IO.Directory.CreateDirectory(localPath)

        Dim uri As New Uri(txtWebFile.Text)

        ' Returns at once; progress and the outcome arrive through the Web event handlers.
        Web.DownloadFileAsync(uri, txtLocalFile.Text)

    End Sub

    Private Sub Web_DownloadFileCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs) Handles Web.DownloadFileCompleted

        ControlBox = True

        If e.Cancelled Or e.Error IsNot Nothing Then

            ' Cancellation is silent; only real errors show a message.
            If Not e.Cancelled Then MessageBox.Show("An error occured while downloading the setup program." & vbCrLf & e.Error.Message)
            btOk.Text = "&Update"
            ProgressBar1.Value = 0
            btOk.Enabled = True

            ' The partial file and then its folder are removed so a later attempt starts clean.
            If IO.File.Exists(txtLocalFile.Text) Then IO.File.Delete(txtLocalFile.Text)
            If IO.Directory.Exists(localPath) Then IO.Directory.Delete(localPath)

        Else

            ' Yes is set first and downgraded to No if the file is missing, the launch fails, or
            ' the session is a terminal server.
            DialogResult = System.Windows.Forms.DialogResult.Yes

            If currentMiridor.DevMode Or Not SystemInformation.TerminalServerSession Then

                Threading.Thread.Sleep(1000)

                If IO.File.Exists(txtLocalFile.Text) Then

                    Dim updateProcess As New Process
                    updateProcess.StartInfo.FileName = txtLocalFile.Text
                    updateProcess.StartInfo.WindowStyle = ProcessWindowStyle.Normal
                    updateProcess.StartInfo.Arguments = ""
                    ' Shell execution is required for the "runas" verb below to take effect; it
                    ' requests elevation on Windows major version 6 and later.
                    updateProcess.StartInfo.UseShellExecute = True

                    'run-as administrator für Windows Vista und Windows 7 und höher (win server 2008 R2) 

                    If Environment.OSVersion.Version.Major >= 6 Then updateProcess.StartInfo.Verb = "runas"

                    Try
                        updateProcess.Start()
                    Catch ex As Exception
                        ' Reached, for example, when the user declines the elevation prompt.
                        MessageBox.Show("An error occured while starting the setup program. Start it manually as Administrator.")
                        DialogResult = System.Windows.Forms.DialogResult.No
                    End Try

                Else

                    DialogResult = System.Windows.Forms.DialogResult.No

                End If

            Else

                TerminalServerMsg()
                DialogResult = System.Windows.Forms.DialogResult.No

            End If

            ' Closing hands DialogResult to the caller, which is Yes only when setup was started.
            Me.Close()

        End If

    End Sub

    Private Sub Web_DownloadProgressChanged(ByVal sender As Object, ByVal e As System.Net.DownloadProgressChangedEventArgs) Handles Web.DownloadProgressChanged

        ' WebClient reports progress as a percentage from 0 to 100.
        ProgressBar1.Value = e.ProgressPercentage

    End Sub

    Public Sub TerminalServerMsg()
        MessageBox.Show("A new miridor update is available on your terminal server." & vbCrLf &
                        "Ask you administrator to proceed it !")
    End Sub

    Private Sub btCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btCancel.Click

        Me.DialogResult = DialogResult.No
        Me.Close()

    End Sub

End Class
