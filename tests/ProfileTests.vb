''' <summary>
''' Runs Pc against a miridor.ini written into a MiridorFolder and checks how the profiles become
''' servers, databases and requirements.
''' </summary>
Public Class ProfileTests
    <Fact>
    Public Sub ProfilesBecomeSortedServersWithTheirDatabases()
        Using folder As New MiridorFolder("[One]" & vbLf & "Server=srvB" & vbLf & "Database=DB2" & vbLf &
                                          "[Two]" & vbLf & "Server=srvA" & vbLf & "Database=DB1" & vbLf & "Default=1" & vbLf &
                                          "[Three]" & vbLf & "Server=srvB" & vbLf & "Database=DB1" & vbLf &
                                          "[Options]" & vbLf & "Language=nl")
            Dim pc As New Pc()
            Assert.Equal(folder.Folder & "\miridor.ini", pc.Miridor.IniFilePath)
            Assert.Equal("2.1.60.0", pc.Miridor.ExeFileVersion)
            Assert.Equal(3, pc.Miridor.DbProfiles.Count)
            Assert.Equal("srvA", pc.Miridor.DbProfiles.DefaultDbProfile.Server)
            ' srvA comes first although it is second in the file, and srvB's databases come out as
            ' DB1 then DB2, so both lists are expected sorted by name.
            Assert.Equal({"srvA", "srvB"}, pc.SqlServers.Select(Function(s) s.Name))
            Assert.Equal({"DB1", "DB2"}, pc.SqlServers(1).DataBases.Select(Function(d) d.Name))
            pc.Init()
            ' One AvoDb follows its server for each database on it: one for srvA and two for srvB.
            Assert.Equal({"OS", "NET", "Word", "Outlook", "Excel", "srvA", "AvoDb", "srvB", "AvoDb", "AvoDb", "Miridor"},
                         pc.Requirements.Select(Function(r) r.Name))
            Assert.Contains("<DbProfile Name=""Two"" Server=""srvA"" Database=""DB1"" IntegratedSecurity=""true"" IsDefault=""true"" />", pc.ToXml())
        End Using
    End Sub

    <Fact>
    Public Sub MissingIniFileDropsMiridor()
        Using folder As New MiridorFolder("")
            ' MiridorFolder always writes miridor.ini, so the file is deleted here to leave App
            ' Paths naming a folder without one.
            File.Delete(Path.Combine(folder.Folder, "miridor.ini"))
            Assert.Null(New Pc().Miridor)
        End Using
    End Sub
End Class
