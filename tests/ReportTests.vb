''' <summary>
''' Tests Pc's requirement checks and the XML report built from their results, on a machine whose
''' software the test environment fixes. Checked creates the requirement list on first use, picks
''' one requirement by name and checks it in place. CheckRequirement writes its results back into
''' that Requirement and into Pc's own NetVersions and Office data. The report test checks several
''' requirements before calling ToXml, because ToXml writes out whatever those checks filled in. The
''' last test needs no Pc and exercises only Requirement's comparison of Version with
''' MinimalVersion.
''' </summary>
Public Class ReportTests
    Private Shared Function Checked(pc As Pc, name As String) As Requirement
        ' Init runs only while the list is still Nothing, so several calls on one Pc share a
        ' single list and its earlier results.
        If pc.Requirements Is Nothing Then pc.Init()
        Dim req As Requirement = pc.Requirements.Find(Function(r) r.Name = name)
        pc.CheckRequirement(req)
        Return req
    End Function

    <Fact>
    Public Sub ReportHoldsMachineFactsAndCheckedRequirements()
        Dim pc As New Pc()
        For Each name As String In {"OS", "NET", "Word", "Outlook", "Excel"}
            Checked(pc, name)
        Next
        Dim xml As String = pc.ToXml()
        Assert.Contains(String.Format("<MachineName>{0}</MachineName>", Environment.MachineName), xml)
        ' The expected CPU text is the part after the colon on the first "model name" line of
        ' /proc/cpuinfo. Only the start of the CPU element is matched.
        Assert.Contains("<CPU>" & File.ReadAllLines("/proc/cpuinfo").First(Function(l) l.StartsWith("model name")).Split(":"c)(1).Trim(), xml)
        Assert.Contains("<NetVersion Version=""4.8.9032"" />", xml)
        ' Each product is written as year-bitness, the same facts the friendly versions give as
        ' "2016 32 bits" and "2013 64 bits".
        Assert.Contains("<Office WordVersion=""2016-x86"" ExcelVersion=""2013-x64"" />", xml)
        ' Version 16.0 meets MinimalVersion 12.0, so Status is written as lowercase true.
        Assert.Contains("<Requirement Name=""Word"" FriendlyName=""Microsoft Word"" FriendlyVersion=""Microsoft Word 2016 32 bits"" Version=""16.0"" MinimalVersion=""12.0"" Status=""true"" />", xml)
        ' A source without a version leaves its Version attribute out.
        pc.xmlSource = New XmlSource(XmlSourceType.Miridor, Nothing)
        ' ToXml is called again so that the report picks up the source assigned after the first
        ' one was built.
        Assert.Contains("<xmlSource Name=""Miridor"" />", pc.ToXml())
    End Sub

    <Fact>
    Public Sub NetVersionsAreListedSortedAndTheLatestChecked()
        Dim pc As New Pc()
        Dim req As Requirement = Checked(pc, "NET")
        ' The list is in ascending order, and its last entry is the version the requirement
        ' reports.
        Assert.Equal({"2.0.50727.4927", "3.5.30729.4926", "4.0.0.0", "4.8.9032"}, pc.NetVersions.Select(Function(v) v.Version))
        ' Version parses each part as an integer, so "4.8.09032" has build 9032 and equals the
        ' listed 4.8.9032.
        Assert.Equal(New Version("4.8.09032"), req.Version)
        Assert.Equal("Microsoft .Net Framework 4.8", req.FriendlyVersion)
        Assert.True(req.Status)
    End Sub

    <Fact>
    Public Sub OfficeVersionsComeFromCurVerAndBitnessFromAppPaths()
        Dim pc As New Pc()
        Assert.Equal("Microsoft Word 2016 32 bits", Checked(pc, "Word").FriendlyVersion)
        Dim excel As Requirement = Checked(pc, "Excel")
        Assert.Equal("Microsoft Excel 2013 64 bits", excel.FriendlyVersion)
        ' The friendly text carries the release year, while Version carries the product number,
        ' 15.0 for the 2013 release.
        Assert.Equal(New Version(15, 0), excel.Version)
        Assert.True(excel.Status)
        Assert.Equal("2013-x64", pc.Office.ExcelVersion)
    End Sub

    <Fact>
    Public Sub ProductWithoutCurVerIsNotInstalledAndFails()
        Dim pc As New Pc()
        Dim outlook As Requirement = Checked(pc, "Outlook")
        Assert.Equal("Not Installed", outlook.FriendlyVersion)
        Assert.Null(outlook.Version)
        Assert.False(outlook.Status)
        ' Checking only a product that is not installed leaves Pc.Office unset.
        Assert.Null(pc.Office)
    End Sub

    <Fact>
    Public Sub StatusComparesVersionWithMinimum()
        ' "2.01.55" parses to 2.1.55, so 2.1.54 falls below the minimum and fails, while 2.1.55
        ' equals it and passes: an equal version meets the minimum.
        Dim req As New Requirement With {.MinimalVersion = New Version("2.01.55"), .Version = New Version("2.1.54")}
        Assert.False(req.Status)
        req.Version = New Version("2.1.55")
        Assert.True(req.Status)
    End Sub
End Class
