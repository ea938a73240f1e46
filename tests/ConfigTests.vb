''' <summary>
''' Checks that Config creates the machine id once in config.xml and rereads it afterwards, that
''' HelloWorld names the library assembly, and that ObjectXmlSerializer round-trips a DataBase.
''' </summary>
Public Class ConfigTests
    <Fact>
    Public Sub MachineIdIsCreatedOnceThenLoaded()
        Dim first As Config = Config.FromXml()
        Assert.NotEqual(Guid.Empty, first.Id)
        Assert.True(File.Exists(Path.Combine(Utility.GetLocalFolder(), "config.xml")))
        ' A second FromXml and a new Pc must both return the stored id instead of making a new
        ' one; that is what separates loading from creating.
        Assert.Equal(first.Id, Config.FromXml().Id)
        Assert.Equal(first.Id, New Pc().Id)
    End Sub

    <Fact>
    Public Sub HelloWorldNamesTheAssembly()
        Dim greeting As String = New Pc().HelloWorld()
        Assert.StartsWith("Hello World from Miridor.Check.Library, Version=", greeting)
        Assert.Contains("Miridor.Check.Library.dll @ ", greeting)
    End Sub

    <Fact>
    Public Sub ObjectXmlSerializerRoundTripsThroughFileAndString()
        Dim db As New DataBase("MIRIDOR") With {.Version = "2.01.55", .CabName = "Cabinet Dupont"}
        Dim filename As String = Path.GetTempFileName()
        ObjectXmlSerializer(Of DataBase).ToXml(db, filename)
        Dim fromFile As DataBase = ObjectXmlSerializer(Of DataBase).FromXml(filename)
        Dim fromString As DataBase = ObjectXmlSerializer(Of DataBase).FromXmlString(ObjectXmlSerializer(Of DataBase).ToXmlString(db))
        For Each copy As DataBase In {fromFile, fromString}
            Assert.Equal({"MIRIDOR", "2.01.55", "Cabinet Dupont"}, {copy.Name, copy.Version, copy.CabName})
        Next
        ' A path beneath an existing file cannot be written, so ToXml is expected to let an
        ' IOException or a subclass of it through.
        Assert.ThrowsAny(Of IOException)(Sub() ObjectXmlSerializer(Of DataBase).ToXml(db, Path.Combine(filename, "db.xml")))
        File.Delete(filename)
    End Sub
End Class
