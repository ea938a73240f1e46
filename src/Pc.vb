' Collects a snapshot of the local machine and serializes it to XML: the user and OS environment,
' the .NET Framework and Office versions, and SQL Server and database details reached through
' Miridor's database profiles. The constructor loads Miridor and, when its ini file exists and
' Miridor has no profiles yet, builds the SqlServers tree of servers and databases from the ini
' profiles. CheckRequirements calls Init to rebuild the Requirements list. It then passes each
' entry to CheckRequirement, which chooses a check by name; each check fills Version and
' FriendlyVersion and also fills NetVersions, Office and the server and database objects. SendXml
' then writes the XML to disk and hands the object to Sender. CoCode and CabName read values that
' only CheckSqlRequirement stores, so they return Nothing until the checks have run.
Imports System.IO
Imports System.Reflection
Imports System.Drawing
Imports System.Windows.Forms
Imports Microsoft.Win32
Imports Miridor.Common.Library

Public Class Pc
    Inherits Class2Xml

    'config
    Private appConfig As Config = Config.FromXml()
    ''' <summary>
    ''' Comes from the loaded config rather than being generated here, so two instances built from
    ''' the same config report the same Id. Setting it throws, like every environment-derived
    ''' property below.
    ''' </summary>
    Public Property Id() As Guid
        Get
            Return appConfig.Id
        End Get
        Set(ByVal value As Guid)
            Throw New ReadOnlyException()
        End Set
    End Property

    Private _xmlSource As XmlSource
    Public Property xmlSource() As XmlSource
        Get
            Return (Me._xmlSource)
        End Get
        Set(ByVal value As XmlSource)
            Me._xmlSource = value
        End Set
    End Property

    ''' <summary>
    ''' Looks up the default profile's server by name in SqlServers, then its database by name. It
    ''' returns Nothing if Miridor, its profiles, the server or the database is missing, and also
    ''' when CheckSqlRequirement has not yet stored a CoCode on that database.
    ''' </summary>
    Public Property CoCode() As String
        Get
            Dim Result As String = Nothing
            If Not IsNothing(Miridor) AndAlso Not IsNothing(Miridor.DbProfiles) AndAlso Miridor.DbProfiles.Count > 0 Then
                Dim server As SqlServer = SqlServers.Find(Function(s) s.Name = Miridor.DbProfiles.DefaultDbProfile.Server)
                If Not IsNothing(server) Then
                    Dim db As DataBase = server.DataBases.Find(Function(d) d.Name = Miridor.DbProfiles.DefaultDbProfile.Database)
                    If Not IsNothing(db) Then
                        Result = db.CoCode
                    End If
                End If
            End If

            Return Result
        End Get
        Set(ByVal value As String)
            Throw New ReadOnlyException()
        End Set
    End Property
    ''' <summary>
    ''' Uses the same default-profile lookup as CoCode, but returns the cabinet name that
    ''' CheckSqlRequirement reads from the Cabinet table.
    ''' </summary>
    Public Property CabName() As String
        Get
            Dim Result As String = Nothing
            If Not IsNothing(Miridor) AndAlso Not IsNothing(Miridor.DbProfiles) AndAlso Miridor.DbProfiles.Count > 0 Then
                Dim server As SqlServer = SqlServers.Find(Function(s) s.Name = Miridor.DbProfiles.DefaultDbProfile.Server)
                If Not IsNothing(server) Then
                    Dim db As DataBase = server.DataBases.Find(Function(d) d.Name = Miridor.DbProfiles.DefaultDbProfile.Database)
                    If Not IsNothing(db) Then
                        Result = db.CabName
                    End If
                End If
            End If

            Return Result
        End Get
        Set(ByVal value As String)
            Throw New ReadOnlyException()
        End Set
    End Property

    ' system
    Public Property MachineName() As String
        Get
            Return Environment.MachineName
        End Get
        Set(ByVal value As String)
            Throw New ReadOnlyException()
        End Set
    End Property
    Public Property UserDomainName() As String
        Get
            Return Environment.UserDomainName
        End Get
        Set(ByVal value As String)
            Throw New ReadOnlyException()
        End Set
    End Property
    Public Property UserName() As String
        Get
            Return Environment.UserName
        End Get
        Set(ByVal value As String)
            Throw New ReadOnlyException()
        End Set
    End Property
    Public Property Is64() As Boolean
        Get
            Dim architecture As String = Environment.GetEnvironmentVariable("PROCESSOR_ARCHITECTURE")
            ' Only "AMD64" counts as 64-bit. In a 32-bit process on 64-bit Windows this
            ' variable reads "x86" and PROCESSOR_ARCHITEW6432 holds the OS's "AMD64".
            Return ((architecture = "AMD64") OrElse Environment.GetEnvironmentVariable("PROCESSOR_ARCHITEW6432") = "AMD64")
        End Get
        Set(ByVal value As Boolean)
            Throw New ReadOnlyException()
        End Set
    End Property
    Public Property IsRdp() As Boolean
        Get
            Return SystemInformation.TerminalServerSession
        End Get
        Set(ByVal value As Boolean)
            Throw New ReadOnlyException()
        End Set
    End Property
    ''' <summary>
    ''' Reads only the first processor's registry key. Registry.GetValue returns the "" default when
    ''' the value name is absent, but returns Nothing when the key itself does not exist, and CStr
    ''' passes that Nothing through.
    ''' </summary>
    Public Property CPU As String
        Get
            Return CStr(My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\HARDWARE\DESCRIPTION\System\CentralProcessor\0", "ProcessorNameString", ""))
        End Get
        Set(value As String)
            Throw New ReadOnlyException()
        End Set
    End Property
    ''' <summary>
    ''' Environment.OSVersion.VersionString combines the platform name, the version number and any
    ''' service pack text. OSVersion below is the version text from My.Computer.Info alone.
    ''' </summary>
    Public Property OSVersionString As String
        Get
            Return Environment.OSVersion.VersionString
        End Get
        Set(value As String)
            Throw New ReadOnlyException()
        End Set
    End Property
    Public Property OSVersion As String
        Get
            Return My.Computer.Info.OSVersion
        End Get
        Set(value As String)
            Throw New ReadOnlyException()
        End Set
    End Property
    Public Property OSPlatform As String
        Get
            Return My.Computer.Info.OSPlatform
        End Get
        Set(value As String)
            Throw New ReadOnlyException()
        End Set
    End Property
    Public Property OSFullName As String
        Get
            Return My.Computer.Info.OSFullName
        End Get
        Set(value As String)
            Throw New ReadOnlyException()
        End Set
    End Property
    ''' <summary>
    ''' Falls back to False when Miridor is Nothing, which happens when the constructor drops it
    ''' because the ini file is missing. CheckMiridorRequirement and CheckSqlRequirement pass this
    ''' flag to each DbHelper they create.
    ''' </summary>
    Public Property DevMode As Boolean
        Get
            Dim isDevMode As Boolean = False
            If Not IsNothing(Miridor) Then
                isDevMode = Miridor.DevMode
            End If
            Return isDevMode
        End Get
        Set(value As Boolean)
            Throw New ReadOnlyException()
        End Set
    End Property
    Public Property InstalledUICulture As String
        Get
            Return My.Computer.Info.InstalledUICulture.ToString()
        End Get
        Set(value As String)
            Throw New ReadOnlyException()
        End Set
    End Property
    ''' <summary>
    ''' Converts bytes to gigabytes, rounds to two decimals, then converts to Int32, which rounds
    ''' again to a whole number. For example, 17,041,776,640 bytes is about 15.87 GB, so the
    ''' property reports 16. A machine with 8,589,934,592 bytes reports 8.
    ''' </summary>
    Public Property TotalPhysicalMemory As Int32
        Get
            Return CType(Math.Round(My.Computer.Info.TotalPhysicalMemory / 1024 / 1024 / 1024, 2), Int32)
        End Get
        Set(value As Int32)
            Throw New ReadOnlyException()
        End Set
    End Property
    Public Property MonitorCount As Int32
        Get
            Return SystemInformation.MonitorCount
        End Get
        Set(value As Int32)
            Throw New ReadOnlyException()
        End Set
    End Property
    Public Property PrimaryMonitorSize As Size
        Get
            Return SystemInformation.PrimaryMonitorSize
        End Get
        Set(value As Size)
            Throw New ReadOnlyException()
        End Set
    End Property

    ' requirements
    Private _Requirements As List(Of Requirement)
    ''' <summary>
    ''' Stays Nothing until Init runs. Each Init call replaces it with a new list, so results from
    ''' an earlier CheckRequirements run are discarded.
    ''' </summary>
    Public Property Requirements() As List(Of Requirement)
        Get
            Return _Requirements
        End Get
        Set(value As List(Of Requirement))
            _Requirements = value
        End Set
    End Property

    ''' <summary>
    ''' Created with the instance, so CheckNetRequirement can call Clear on it without first testing
    ''' for Nothing.
    ''' </summary>
    Private _netVersions As New List(Of NetVersion)
    Public Property NetVersions As List(Of NetVersion)
        Get
            Return _netVersions
        End Get
        Set(value As List(Of NetVersion))
            _netVersions = value
        End Set
    End Property

    ''' <summary>
    ''' Stays Nothing until CheckOfficeRequirement finds at least one installed Office product and
    ''' creates it.
    ''' </summary>
    Private _office As Office
    Public Property Office As Office
        Get
            Return _office
        End Get
        Set(value As Office)
            _office = value
        End Set
    End Property

    ''' <summary>
    ''' Set by the constructor, and set to Nothing there when the ini path points to a missing file.
    ''' Nearly every other member tests it before use.
    ''' </summary>
    Private _Miridor As Miridor
    Public Property Miridor As Miridor
        Get
            Return _Miridor
        End Get
        Set(value As Miridor)
            _Miridor = value
        End Set
    End Property

    Private _sqlServers As List(Of SqlServer)
    Public Property SqlServers As List(Of SqlServer)
        Get
            ' Sorts the list in place on every read, using SqlServer's own comparison. Init
            ' therefore walks servers in sorted order, and any code holding the list sees the new
            ' order.
            If Not IsNothing(_sqlServers) Then _sqlServers.Sort()
            Return _sqlServers
        End Get
        Set(value As List(Of SqlServer))
            _sqlServers = value
        End Set
    End Property

#Region "constructor"
    Public Sub New()
        Try
            ' Assigned before anything in the Try that can fail, so xmlSource is set even when the
            ' Miridor setup below throws. It records the MiridorCheck source and this
            ' application's version.
            xmlSource = New XmlSource(XmlSourceType.MiridorCheck, My.Application.Info.Version.ToString)
            Me.Miridor = New Miridor()
            ' An empty path skips all ini handling and keeps Miridor without profiles.
            Dim iniFilePath As String = Me.Miridor.IniFilePath
            If Not String.IsNullOrEmpty(iniFilePath) Then
                If File.Exists(iniFilePath) Then
                    Dim settingsFile As New IniFile()

                    ' Profiles come from the ini file only when Miridor has none yet. If Miridor
                    ' already holds profiles, SqlServers stays Nothing and Init adds no server
                    ' or database requirements.
                    If Not IsNothing(settingsFile.DbProfiles) AndAlso IsNothing(Me.Miridor.DbProfiles) Then
                        ' fill the DbProfiles collection
                        Me.Miridor.DbProfiles = settingsFile.DbProfiles

                        ' Re-attach dbProfiles to sqlServers and dataBases
                        For Each profile As DbProfile In Me.Miridor.DbProfiles
                            ' Created only when a profile exists, so an ini file without profiles
                            ' leaves SqlServers as Nothing.
                            If IsNothing(Me.SqlServers) Then
                                Me.SqlServers = New List(Of SqlServer)
                            End If
                            ' Matching by name merges profiles that share a server. For example,
                            ' profiles (A, X) and (A, Y) produce one SqlServer A holding databases
                            ' X and Y. Two identical (server, database) pairs produce a single
                            ' DataBase.
                            Dim server As SqlServer = Me.SqlServers.Find(Function(s) s.Name = profile.Server)
                            If IsNothing(server) Then
                                server = New SqlServer(profile.Server)
                                Me.SqlServers.Add(server)
                            End If

                            If IsNothing(server.DataBases) Then
                                server.DataBases = New List(Of DataBase)
                            End If
                            ' Uses the same lookup by name, so each database name appears only
                            ' once under a given server.
                            Dim db As DataBase = server.DataBases.Find(Function(d) d.Name = profile.Database)
                            If IsNothing(db) Then
                                db = New DataBase(profile.Database)
                                server.DataBases.Add(db)
                            End If
                        Next
                    End If
                Else
                    ' An ini path that points to a missing file drops Miridor entirely. An
                    ' empty path keeps it without profiles.
                    Me.Miridor = Nothing
                End If
            End If

        Catch ex As Exception
            ' Errors are shown rather than rethrown, so the object may be left with Miridor set
            ' but SqlServers still Nothing.
            MsgBox(ex.Message & vbNewLine & ex.StackTrace)
        End Try
    End Sub
#End Region

#Region "methods"
    ''' <summary>
    ''' Builds the fixed checks in this order: OS, NET, Word, Outlook, Excel. Then, for each server,
    ''' it adds a server requirement followed by one requirement per database on that server.
    ''' Miridor always comes last. CheckRequirement later runs them in this same order.
    ''' </summary>
    Public Sub Init()
        Me.Requirements = New List(Of Requirement)
        With Me.Requirements
            .Add(New Requirement() With {
                .Name = "OS",
                .FriendlyName = "Microsoft Windows",
                .MinimalVersion = New System.Version("5.1")})
            .Add(New Requirement() With {
                .Name = "NET",
                .FriendlyName = "Microsoft .Net Framework",
                .MinimalVersion = New System.Version("4.0")})
            .Add(New Requirement() With {
                .Name = "Word",
                .FriendlyName = "Microsoft Word",
                .MinimalVersion = New System.Version("12.0")})
            .Add(New Requirement() With {
                .Name = "Outlook",
                .FriendlyName = "Microsoft Outlook",
                .MinimalVersion = New System.Version("12.0")})
            .Add(New Requirement() With {
                .Name = "Excel",
                .FriendlyName = "Microsoft Excel",
                .MinimalVersion = New System.Version("12.0")})

            ' inis & servers
            If Not IsNothing(Me.Miridor) AndAlso Not IsNothing(Me.SqlServers) Then
                ' The server requirement's Name is the server name itself. CheckSqlRequirement
                ' finds it again by that name, so it must be added before that server's databases
                ' are checked.
                For Each server As SqlServer In SqlServers
                    .Add(New Requirement() With {
                        .Name = server.Name,
                        .FriendlyName = String.Format("Sql Server : '{0}'", server.Name),
                        .MinimalVersion = New System.Version("9.0")})

                    For Each db As DataBase In server.DataBases
                        ' Find returns the first profile with this server and database pair.
                        ' CheckSqlRequirement depends on dbProfile being set, because it reads
                        ' both names from it.
                        Dim profile As DbProfile = Miridor.DbProfiles.Find(Function(d) d.Server = server.Name AndAlso d.Database = db.Name)
                        ' Every database requirement has the same Name, "AvoDb", which is what
                        ' routes it to CheckSqlRequirement. Only dbProfile tells one database
                        ' apart from another.
                        .Add(New SqlRequirement() With {
                            .Name = "AvoDb",
                            .FriendlyName = String.Format("Sql Database : '{0}'", db.Name),
                            .dbProfile = profile,
                            .MinimalVersion = New System.Version("2.01.55")})
                    Next
                Next

            End If

            ' Added even when Miridor is Nothing. CheckMiridorRequirement then fails inside its
            ' Try and shows the error.
            .Add(New Requirement() With {
                .Name = "Miridor",
                .FriendlyName = "DordeRex Miridor",
                .MinimalVersion = New System.Version("2.01.55")})

        End With
    End Sub

    ''' <summary>
    ''' Each requirement's check depends on state built up earlier in the list, such as the server
    ''' requirement filled by the first database on that server. SendXml runs only if no check
    ''' throws out of this loop.
    ''' </summary>
    Public Sub CheckRequirements()
        Dim done As Boolean = True
        Init()

        If Not IsNothing(Me.Requirements) AndAlso Me.Requirements.Count > 0 Then
            For Each req As Requirement In Me.Requirements
                CheckRequirement(req)
            Next
        End If

        SendXml()
    End Sub

    Public Function IsUpdateNeeded() As Boolean
        Dim result As Boolean = False
        ' The constructor sets the source to MiridorCheck, so this returns False unless
        ' xmlSource was replaced with an Miridor source. When True, Update has already been
        ' started before returning.
        If xmlSource.Source = XmlSourceType.Miridor AndAlso Miridor.IsUpdateNeeded Then
            result = True     'raise the flag
            Miridor.Update()
        End If
        Return result

    End Function

    ''' <summary>
    ''' Takes the text before the first "|" and upper-cases it, so "Word" becomes "WORD" and "AvoDb"
    ''' becomes "AVODB". A server requirement's name matches none of these cases and is skipped
    ''' here. CheckSqlRequirement fills it instead. The DirectCast works because Init creates every
    ''' "AvoDb" entry as a SqlRequirement.
    ''' </summary>
    Public Sub CheckRequirement(ByVal requirement As Requirement)
        Dim firstPart As String = requirement.Name.Split("|"c)(0).ToUpper()
        Select Case firstPart
            Case "OS"
                CheckOsRequirement(requirement)

            Case "NET"
                CheckNetRequirement(requirement)

            Case "WORD", "OUTLOOK", "EXCEL"
                CheckOfficeRequirement(requirement)

            Case "MIRIDOR"
                CheckMiridorRequirement(requirement)

            Case "AVODB"
                CheckSqlRequirement(DirectCast(requirement, SqlRequirement))

        End Select
    End Sub

    Private Sub CheckOsRequirement(ByVal requirement As Requirement)
        ' Bitness comes from Is64, so it follows the OS, not this process.
        requirement.FriendlyVersion = My.Computer.Info.OSFullName & " " & IIf(Is64, "64 bits", "32 bits").ToString()
        requirement.Version = Environment.OSVersion.Version
    End Sub

    ''' <summary>
    ''' Reads the NDP registry key read-only. Each subkey whose name starts with "v" either holds a
    ''' Version value itself or holds it in child keys, as profile subkeys such as Client and Full
    ''' do. All distinct versions are collected and sorted, and the highest becomes the
    ''' requirement's Version.
    ''' </summary>
    Private Sub CheckNetRequirement(ByVal requirement As Requirement)
        ' find actual net version(s) in registry
        Dim latestVersion As System.Version
        Using ndpKey As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\NET Framework Setup\NDP\", False)
            Dim versions As New List(Of System.Version)
            Dim versionString, subKeyName As String
            Dim currentVersion, ver As System.Version

            'enumerate version keys under ndp
            For Each versionItem As String In ndpKey.GetSubKeyNames()
                'only take into account versions starting with v
                If versionItem.StartsWith("v") Then
                    ' open the versionkey and get the version
                    Dim versionKey As RegistryKey = ndpKey.OpenSubKey(versionItem)
                    ' A missing Version value yields "", which sends control to the branch that
                    ' searches the child keys.
                    versionString = CType(versionKey.GetValue("Version", ""), String)
                    currentVersion = Nothing
                    If Not String.IsNullOrEmpty(versionString) Then
                        currentVersion = New System.Version(versionString)
                        ' System.Version compares by value, so a version reported by both a Client
                        ' and a Full subkey is listed once.
                        If Not versions.Contains(currentVersion) Then versions.Add(New System.Version(versionString))
                    Else
                        ' if there's no version, maybe it's in a subkey
                        For Each subKeyName In versionKey.GetSubKeyNames()
                            Dim subKey As RegistryKey = versionKey.OpenSubKey(subKeyName)
                            versionString = CType(subKey.GetValue("Version", ""), String)
                            If Not String.IsNullOrEmpty(versionString) Then
                                currentVersion = New System.Version(versionString)
                                If Not versions.Contains(currentVersion) Then versions.Add(New System.Version(versionString))
                            End If
                        Next
                    End If
                End If
            Next

            ' Sorts numerically by version parts, not as text, so 4.8.04084 sorts after 4.0.30319
            ' and the last item is the newest.
            versions.Sort()

            'enumerate
            NetVersions.Clear()
            ' NetVersions was cleared just above, so calling the check twice does not list any
            ' version twice.
            For Each ver In versions
                NetVersions.Add(New NetVersion() With {.Version = ver.ToString()})
            Next

            ' get the latest version
            latestVersion = versions.Item(versions.Count - 1)

            ' end result
            requirement.Version = latestVersion
            ' Only the major and minor parts are shown. For example, 4.8.04084 produces "Microsoft
            ' .Net Framework 4.8".
            requirement.FriendlyVersion = String.Format("Microsoft .Net Framework {0}.{1}", latestVersion.Major, latestVersion.Minor)
        End Using
    End Sub

    ''' <summary>
    ''' The requirement name is used as the COM program name, for example "Word.Application\CurVer"
    ''' under HKEY_CLASSES_ROOT. Its default value ends in the major version number. On a 64-bit OS
    ''' the bitness comes from the executable's App Paths entry; on a 32-bit OS it is always 32-bit.
    ''' </summary>
    Private Sub CheckOfficeRequirement(ByVal requirement As Requirement)
        Dim versionString, productName As String
        Dim officeVersion As System.Version = Nothing
        Dim bitness As String = String.Empty
        Dim executableFileName As String = String.Empty

        ' get version
        productName = requirement.Name
        versionString = String.Empty
        Select Case requirement.Name.ToUpper()
            Case "EXCEL"
                executableFileName = "excel.exe"
            Case "WORD"
                executableFileName = "winword.exe"
            Case "OUTLOOK"
                executableFileName = "outlook.exe"
        End Select

        Dim regKeyPath As String = String.Format("{0}.Application\CurVer", productName)
        Dim regKey As RegistryKey = Registry.ClassesRoot.OpenSubKey(regKeyPath, False)
        If Not IsNothing(regKey) Then
            Dim defaultValue As Object = regKey.GetValue(String.Empty)
            If Not IsNothing(defaultValue) Then
                Dim completeValue As String = defaultValue.ToString()
                ' Keeps the text after the last dot. For example, "Excel.Application.16" gives
                ' "16", and CInt turns that into Version 16.0. Text that is not numeric makes CInt
                ' throw, and this method has no handler for that.
                Dim defaultVersionString As String = completeValue.Substring(completeValue.LastIndexOf(".") + 1)
                officeVersion = New System.Version(CInt(defaultVersionString), 0)

                ' determine versionstring
                Select Case defaultVersionString
                    ' A number with no case here, such as 13 or anything above 16, leaves
                    ' versionString empty. The version is still recorded, but the friendly text
                    ' has no year label.
                    Case "7"
                        versionString = "95"
                    Case "8"
                        versionString = "97"
                    Case "9"
                        versionString = "2000"
                    Case "10"
                        versionString = "XP"
                    Case "11"
                        versionString = "2003"
                    Case "12"
                        versionString = "2007"
                    Case "14"
                        versionString = "2010"
                    Case "15"
                        versionString = "2013"
                    Case "16"
                        versionString = "2016"
                End Select

                ' if there's a version
                If Not IsNothing(officeVersion) Then
                    ' try to find the real & actual bitness of the active version
                    If Is64 Then
                        ' App Paths is opened in the 64-bit OS's native view only when the
                        ' registry redirection allows it. An installation path containing "(x86)"
                        ' is taken to mean a 32-bit install.
                        regKeyPath = String.Format("SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths\{0}", executableFileName)
                        regKey = Registry.LocalMachine.OpenSubKey(regKeyPath, False)
                        If Not IsNothing(regKey) Then
                            defaultValue = regKey.GetValue("Path")
                            If Not IsNothing(defaultValue) Then
                                Dim exePath As String = defaultValue.ToString()
                                If exePath.Contains("(x86)") Then
                                    bitness = "x86"
                                Else
                                    bitness = "x64"
                                End If
                            End If
                        End If
                    Else
                        ' on 32 bit os default is 32 bit
                        bitness = "x86"
                    End If

                End If
            End If
        End If

        ' When no CurVer value was found, Version is left as it was and Office is not created or
        ' updated.
        If IsNothing(officeVersion) Then
            requirement.FriendlyVersion = "Not Installed"
        Else
            requirement.Version = officeVersion
            ' Any bitness other than "x86", including an empty one when the App Paths entry is
            ' missing, is reported as 64 bits. For example, Excel 16 with no App Paths entry on a
            ' 64-bit OS reads "Microsoft Excel 2016 64 bits".
            requirement.FriendlyVersion = "Microsoft " & productName & " " & versionString & " " & IIf(bitness = "x86", "32 bits", "64 bits").ToString()

            ' set version in office object
            If IsNothing(Me.Office) Then
                Me.Office = New Office()
            End If
            ' Stores a compact form such as "2016-x64" on the shared Office object for the product
            ' being checked.
            Select Case requirement.Name.ToUpper()
                Case "EXCEL"
                    Me.Office.ExcelVersion = versionString + "-" + IIf(bitness = "x86", "x86", "x64").ToString()
                Case "WORD"
                    Me.Office.WordVersion = versionString + "-" + IIf(bitness = "x86", "x86", "x64").ToString()
                Case "OUTLOOK"
                    Me.Office.OutlookVersion = versionString + "-" + IIf(bitness = "x86", "x86", "x64").ToString()
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Reads Miridor's executable version, then uses the default profile's connection to fill
    ''' ExeDbVersion and ExeMinVersion from the avoregistry table. Any failure, including Miridor
    ''' being Nothing, is shown in a message box, and the rest of the method is skipped.
    ''' </summary>
    Private Sub CheckMiridorRequirement(ByVal requirement As Requirement)
        Try
            If Not String.IsNullOrEmpty(Me.Miridor.ExeFileVersion) Then

                ' System.Version needs two to four numeric parts, so text in any other form throws
                ' to the outer Catch.
                requirement.Version = New System.Version(Me.Miridor.ExeFileVersion)
                requirement.FriendlyVersion = String.Format("DordeRex Miridor {0}", Me.Miridor.ExeFileVersion)
            Else
                requirement.FriendlyVersion = "DordeRex Miridor Unknown Version"
            End If

            If Not IsNothing(Me.Miridor.DbProfiles) AndAlso Me.Miridor.DbProfiles.Count > 0 Then
                Dim helper As New DbHelper(Me.Miridor.DbProfiles.DefaultDbProfile, Me.DevMode)

                Dim connectionString As String = helper.ConnectionString

                If Not String.IsNullOrEmpty(connectionString) Then
                    Dim connection As New SqlClient.SqlConnection(connectionString)
                    Dim command As New SqlClient.SqlCommand

                    Try 'reg version avo
                        command.CommandText = String.Format("select reg_version_avo from avoregistry")
                        command.CommandType = CommandType.Text
                        command.Connection = connection
                        command.Connection.Open()
                        ' Convert.ToString returns "" for a Nothing or DBNull result, so an empty
                        ' table or a null column stores "" rather than throwing.
                        Me.Miridor.ExeDbVersion = Convert.ToString(command.ExecuteScalar()).Trim()
                    Finally
                        ' Closes only an open connection, so the second query can reopen the same
                        ' connection object.
                        If command.Connection.State = ConnectionState.Open Then
                            command.Connection.Close()
                        End If
                    End Try

                    Try 'reg version avo min
                        command.CommandText = String.Format("select reg_version_avo_min from avoregistry")
                        command.CommandType = CommandType.Text
                        command.Connection = connection
                        command.Connection.Open()
                        Me.Miridor.ExeMinVersion = Convert.ToString(command.ExecuteScalar()).Trim()
                    Finally
                        If command.Connection.State = ConnectionState.Open Then
                            command.Connection.Close()
                        End If
                    End Try

                End If
            End If

        Catch ex As Exception
            MsgBox(ex.Message & vbNewLine & ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Works in three phases, each with its own handler that discards errors. The first queries the
    ''' server's version details, but only once per server. The second reads the schema version into
    ''' the DataBase. The third reads the cabinet name, client code and VAT periodicity into the
    ''' DataBase.
    ''' </summary>
    Private Sub CheckSqlRequirement(ByVal requirement As SqlRequirement)
        Dim server As SqlServer = SqlServers.Find(Function(s As SqlServer) s.Name = requirement.dbProfile.Server)
        ' Finds the requirement Init added for this server, whose Name equals the server name.
        Dim requirementsServer As Requirement = Requirements.Find(Function(r As Requirement) r.Name = requirement.dbProfile.Server)

        Dim connection As New SqlClient.SqlConnection()
        Dim command As New SqlClient.SqlCommand

        ' server
        If Not IsNothing(requirementsServer) AndAlso String.IsNullOrEmpty(requirementsServer.FriendlyVersion) Then
            Try
                Dim helper As New DbHelper(requirement.dbProfile, Me.DevMode)
                Dim connectionString As String = helper.ConnectionString

                If Not String.IsNullOrEmpty(connectionString) Then
                    connection.ConnectionString = connectionString
                    command.CommandText = String.Format("select @@version, SERVERPROPERTY('productversion'), SERVERPROPERTY('ProductLevel'), SERVERPROPERTY('Edition'), SERVERPROPERTY('EngineEdition')")
                    command.CommandType = CommandType.Text
                    command.Connection = connection
                    command.Connection.Open()
                    Dim reader As SqlClient.SqlDataReader = command.ExecuteReader
                    While reader.Read()
                        Dim versionText As String = CStr(reader.Item(0))
                        If Not String.IsNullOrEmpty(versionText) Then
                            ' Keeps the text before the first hyphen of @@version. For example,
                            ' "SQL Server 2019 (RTM) - 15.0.2000.5 ..." becomes "SQL Server 2019
                            ' (RTM)".
                            server.Version = versionText.Split("-"c)(0).Trim()
                        End If
                        server.ProductVersion = CStr(reader.Item(1))
                        server.ProductLevel = CStr(reader.Item(2))
                        server.Edition = CStr(reader.Item(3))
                        server.EngineEdition = CStr(reader.Item(4))
                    End While
                    reader.Close()
                    command.Connection.Close()
                End If
            Catch sqlEx As SqlClient.SqlException
            Finally
                connection.Close()
            End Try
            If Not String.IsNullOrEmpty(server.Version) Then
                requirementsServer.FriendlyVersion = server.Version
                ' ProductVersion has numeric dotted parts, such as "15.0.2000.5", which
                ' System.Version parses directly.
                requirementsServer.Version = New Version(server.ProductVersion)
            Else
                ' Reached when the connection string is empty or the query raised a SqlException,
                ' because server.Version then stays empty.
                requirementsServer.FriendlyVersion = "Unknown"
            End If
        End If

        Dim db As DataBase = server.DataBases.Find(Function(d As DataBase) d.Name = requirement.dbProfile.Database)
        Try
            ' database version
            Dim helper As New DbHelper(requirement.dbProfile, Me.DevMode)
            Dim connectionString As String = helper.ConnectionString
            If Not String.IsNullOrEmpty(connectionString) Then
                connection = New SqlClient.SqlConnection(connectionString)
                command = New SqlClient.SqlCommand
                command.CommandText = String.Format("select reg_version_db from avoregistry")
                command.CommandType = CommandType.Text
                command.Connection = connection
                command.Connection.Open()
                ' A last part of four digits or more drops one trailing "00" pair. For example,
                ' "2.01.5500" becomes "2.01.55" and "2.01.0000" becomes "2.01.00", while
                ' "2.01.50" stays as it is.
                db.Version = System.Text.RegularExpressions.Regex.Replace(Convert.ToString(command.ExecuteScalar()).Trim(), "(\d\d)00$", "$1")
                command.Connection.Close()
                command.Connection.Dispose()
            End If
        Catch ex As Exception
        End Try
        ' An empty or failed schema query gives "Unknown" and leaves Version unset.
        If Not String.IsNullOrEmpty(db.Version) Then
            requirement.FriendlyVersion = String.Format("Miridor Db Schema {0}", db.Version)
            ' System.Version parses each part as an integer, so "2.01.55" becomes 2.1.55. That is
            ' the same value as the MinimalVersion that Init sets.
            requirement.Version = New Version(db.Version)
        Else
            requirement.FriendlyVersion = "Unknown"
        End If

        ' cocode, cabname etc
        Try
            Dim helper As New DbHelper(requirement.dbProfile, Me.DevMode)
            Dim connectionString As String = helper.ConnectionString
            If Not String.IsNullOrEmpty(connectionString) Then
                connection = New SqlClient.SqlConnection(connectionString)
                command = New SqlClient.SqlCommand

                ' isnull and rtrim turn a null name into "" and strip trailing spaces. top(1)
                ' takes the first row the server returns.
                command.CommandText = String.Format("select top(1) isnull(rtrim(cab_Name),'') from Cabinet")
                command.CommandType = CommandType.Text
                command.Connection = connection
                command.Connection.Open()
                db.CabName = Convert.ToString(command.ExecuteScalar())
                command.Connection.Close()

                ' This client code is what the CoCode property returns for the default profile's
                ' database.
                command.CommandText = String.Format("select top(1) isnull(rtrim(reg_client),'') from avoregistry")
                command.Connection.Open()
                db.CoCode = Convert.ToString(command.ExecuteScalar())
                command.Connection.Close()

                ' VatPeriodicity
                command.CommandText = String.Format("select top(1) cab_eVatPeriodicity from CABINET")
                command.Connection.Open()
                Dim value As Object = command.ExecuteScalar
                ' A null column leaves VatPeriodicity unchanged. When the table has no rows,
                ' ExecuteScalar returns Nothing, which passes this test and is stored as "".
                If Not IsDBNull(value) Then
                    db.VatPeriodicity = Convert.ToString(value)
                End If
                command.Connection.Close()
            End If
            command.Connection.Close()
            connection.Close()
            connection.ConnectionString = Nothing
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' ToXml serializes this object's current state, so it must run after the checks have filled
    ''' the requirements. The method returns the path of the local copy.
    ''' </summary>
    Public Function SendXml() As String
        ' calculate complete filename
        Dim xml As String = Me.ToXml()
        Dim timestamp As String = Now.ToString("yyyyMMdd-HHmmss")
        ' The file goes under the common application data folder, as DordeRex\Miridor
        ' Check\yyyyMMdd-HHmmss.xml. Two calls in the same second write to the same name, and
        ' WriteAllText overwrites.
        Dim filename As String = String.Format("{0}\DordeRex\Miridor Check\{1}.xml", Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), timestamp)
        Dim targetFile = New FileInfo(filename)
        ' Creates the folder on first use.
        If Not targetFile.Directory.Exists Then
            targetFile.Directory.Create()
        End If

        ' write to file
        File.WriteAllText(filename, xml)

        ' Sender receives the whole object, not the file, and SendAndUpdate runs only after the
        ' file has been written.
        Dim xmlSender As New Sender(Me)
        xmlSender.SendAndUpdate()
        Return filename
    End Function

    ''' <summary>
    ''' Reports the executing assembly's full name, its CodeBase location and the current time. The
    ''' "hh" format is a 12-hour clock with no AM or PM marker, so 14:05:09 is shown as 02:05:09.
    ''' </summary>
    Public Function HelloWorld() As String
        Dim myAssembly As [Assembly] = [Assembly].GetExecutingAssembly()
        Dim greeting As String = String.Format("Hello World from {0} in {1} @ {2}", myAssembly.FullName, myAssembly.CodeBase, Now.ToString("hh:mm:ss dd/MM/yyyy"))
        Return greeting
    End Function
#End Region
End Class
