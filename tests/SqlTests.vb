''' <summary>
''' Tests the SQL Server, database schema and Miridor requirements that Pc builds from the database
''' profiles in the ini file. Execute connects with the default profile's connection string and
''' changes the registry table directly, so a test can set the schema version that Pc reads and
''' restore it afterwards. CheckAll runs Init and then checks every requirement in list order. The
''' last test swaps in its own profile set through MiridorFolder, for the scope of a Using block.
''' </summary>
Public Class SqlTests
    ' Runs sql on the database of the default profile, the one that Pc checks.
    Private Shared Sub Execute(sql As String)
        Dim profile = New Global.Miridor.Common.Library.IniFile().DbProfiles.DefaultDbProfile
        Using connection As New SqlClient.SqlConnection(New Global.Miridor.Common.Library.DbHelper(profile, False).ConnectionString)
            connection.Open()
            Using command As New SqlClient.SqlCommand(sql, connection)
                command.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Private Shared Sub CheckAll(pc As Pc)
        pc.Init()
        For Each req As Requirement In pc.Requirements
            pc.CheckRequirement(req)
        Next
    End Sub

    <Fact>
    Public Sub ServerDatabaseAndMiridorValuesComeFromTheDefaultProfilesServer()
        Dim pc As New Pc()
        CheckAll(pc)
        ' The server requirement is named by the profile's server string, host and port.
        Dim server As Requirement = pc.Requirements.Find(Function(r) r.Name = "127.0.0.1,14330")
        Assert.Equal("Microsoft SQL Server 2014", server.FriendlyVersion)
        Assert.Equal(New Version("12.0.2000.8"), server.Version)
        Assert.True(server.Status)
        Dim db As Requirement = pc.Requirements.Find(Function(r) r.Name = "AvoDb")
        ' The stored value '2.01.5500', restored by the next test, loses its trailing 00 pair and
        ' shows as 2.01.55.
        Assert.Equal("Miridor Db Schema 2.01.55", db.FriendlyVersion)
        Assert.True(db.Status)
        Dim database As DataBase = pc.SqlServers(0).DataBases(0)
        Assert.Equal({"Cabinet Dupont", "CO-4711", "3"}, {database.CabName, database.CoCode, database.VatPeriodicity})
        ' Pc's own CabName and CoCode match those of the first database on the first server.
        Assert.Equal({"Cabinet Dupont", "CO-4711"}, {pc.CabName, pc.CoCode})
        Assert.Equal({"2.1.61", "2.1.55"}, {pc.Miridor.ExeDbVersion, pc.Miridor.ExeMinVersion})
        Dim miridor As Requirement = pc.Requirements.Find(Function(r) r.Name = "Miridor")
        Assert.Equal("DordeRex Miridor 2.1.60.0", miridor.FriendlyVersion)
        Assert.True(miridor.Status)
    End Sub

    <Fact>
    Public Sub SchemaVersionDropsOneTrailingZeroPair()
        ' '2.02.0000' loses only one 00 pair. It shows as "2.02.00", and the remaining 00 becomes
        ' build 0 in Version 2.2.0.
        Execute("update avoregistry set reg_version_db = '2.02.0000'")
        Try
            Dim pc As New Pc()
            CheckAll(pc)
            Dim db As Requirement = pc.Requirements.Find(Function(r) r.Name = "AvoDb")
            Assert.Equal("Miridor Db Schema 2.02.00", db.FriendlyVersion)
            Assert.Equal(New Version(2, 2, 0), db.Version)
        Finally
            ' Restores the value that the other tests expect to read as 2.01.55.
            Execute("update avoregistry set reg_version_db = '2.01.5500'")
        End Try
    End Sub

    <Fact>
    Public Sub RefusedDatabaseAndUnreachableServerAreUnknown()
        ' The four profiles are a default valid database, a database name the server refuses, an
        ' empty database name, and a port with no server listening.
        Using New MiridorFolder("[Main]" & vbLf & "Server=127.0.0.1,14330" & vbLf & "Database=MIRIDOR" & vbLf & "User=miridor" & vbLf & "Password=miridor" & vbLf & "Default=1" & vbLf &
                                "[Gone]" & vbLf & "Server=127.0.0.1,14330" & vbLf & "Database=NOPE" & vbLf & "User=miridor" & vbLf & "Password=miridor" & vbLf &
                                "[Archive]" & vbLf & "Server=127.0.0.1,14330" & vbLf & "Database=" & vbLf & "User=miridor" & vbLf & "Password=miridor" & vbLf &
                                "[Off]" & vbLf & "Server=127.0.0.1,14339" & vbLf & "Database=MIRIDOR" & vbLf & "User=miridor" & vbLf & "Password=miridor")
            Dim pc As New Pc()
            CheckAll(pc)
            Dim databases As List(Of Requirement) = pc.Requirements.FindAll(Function(r) r.Name = "AvoDb")
            ' Each database that cannot be read gives Unknown. Only the valid one shows schema
            ' text.
            Assert.Equal({"Unknown", "Miridor Db Schema 2.01.55", "Unknown", "Unknown"}, databases.Select(Function(r) r.FriendlyVersion))
            Assert.Null(databases(2).Version)
            Assert.False(databases(2).Status)
            ' The server on 14330 still reports its version although two of its databases failed,
            ' so server and database results are kept apart.
            Assert.Equal("Microsoft SQL Server 2014", pc.Requirements.Find(Function(r) r.Name = "127.0.0.1,14330").FriendlyVersion)
            Dim off As Requirement = pc.Requirements.Find(Function(r) r.Name = "127.0.0.1,14339")
            ' An unreachable server gives Unknown and fails.
            Assert.Equal("Unknown", off.FriendlyVersion)
            Assert.False(off.Status)
        End Using
    End Sub
End Class
