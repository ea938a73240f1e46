Imports System.Threading
Imports System.Xml.Linq
Imports Miridor.Check.Library.MiridorWS

''' <summary>
''' The web service used here is configured through the folder named by an environment variable.
''' Each GetInfoUser call it receives is stored as an XML file under calls, and the text of
''' commands.sql is returned as the answer.
''' </summary>
Public Class SendTests
    Private Shared ReadOnly Web As String = Environment.GetEnvironmentVariable("MIRIDOR_WEB_STANDIN")
    ''' <summary>
    ''' CheckRequirements writes its report files here. The report whose name sorts last is compared
    ''' with the PcXml that was sent.
    ''' </summary>
    Private Shared ReadOnly Reports As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "DordeRex", "Miridor Check")

    ' The next GetInfoUser call that the web stand-in keeps.
    Private Shared Function NextCall(known As Integer) As XElement
        ' The loop polls every 100 ms, 300 times, so it waits about 30 seconds. Files are sorted
        ' by name, so index known is the first call after those already counted.
        Dim calls As String = Path.Combine(Web, "calls")
        For i As Integer = 1 To 300
            Dim files As String() = Directory.GetFiles(calls).OrderBy(Function(f) f).ToArray()
            If files.Length > known Then Thread.Sleep(100) : Return XElement.Load(files(known))
            Thread.Sleep(100)
        Next
        Throw New TimeoutException("no GetInfoUser call")
    End Function

    <Fact>
    Public Sub CheckRequirementsWritesAndSendsTheReportThenRunsTheAnsweredCommands()
        ' Calls left by earlier tests are counted first, so that this test reads only its own
        ' calls by index.
        Dim known As Integer = Directory.GetFiles(Path.Combine(Web, "calls")).Length
        ' A GO line splits the answer into two statements, an insert and then an update. The loop
        ' below waits for the update to show.
        File.WriteAllText(Path.Combine(Web, "commands.sql"), "insert into ClientLog values ('PC-TEST', 'test', 'Sender', '2026-12-14')" & vbCrLf & "GO" & vbCrLf &
                                                            "update ClientLog set program = 'Sender GOOD' where host = 'PC-TEST'")
        Dim pc As New Pc()
        Try
            pc.CheckRequirements()
            Dim sent As XElement = NextCall(known)
            ' The answer is removed right after the first call, so the later SendXml calls get no
            ' commands back and the insert is not run again.
            File.Delete(Path.Combine(Web, "commands.sql"))
            Dim ns As XNamespace = "http://tempuri.org/"
            Assert.Equal(pc.Id.ToString(), sent.Element(ns + "id").Value)
            Assert.Equal("2.1.60.0", sent.Element(ns + "MiridorVersion").Value)
            ' Max over the paths picks the file whose name sorts last, taken as the report just
            ' written.
            Assert.Equal(File.ReadAllText(Directory.GetFiles(Reports, "*.xml").Max()), sent.Element(ns + "PcXml").Value)
            Assert.Contains("FriendlyVersion=""Microsoft SQL Server 2014""", sent.Element(ns + "PcXml").Value)
            Assert.Contains("<Client Host=""PC-ACCOUNTING""", sent.Element(ns + "DbXml").Value)
            ' The commands run after the call: a later report's SqlClientLog shows them.
            For i As Integer = 1 To 20
                pc.SendXml()
                If NextCall(known + i).Element(ns + "DbXml").Value.Contains("<Client Host=""PC-TEST"" Login=""test"" Program=""Sender GOOD""") Then Return
            Next
            ' Reached only if none of the 20 snapshots showed the updated program value.
            Assert.Fail("the answered commands did not change the database")
        Finally
            File.Delete(Path.Combine(Web, "commands.sql"))
        End Try
    End Sub

    <Fact>
    Public Sub GetInfoUserAsyncRaisesCompletedWithTheAnswer()
        File.WriteAllText(Path.Combine(Web, "commands.sql"), "select 1")
        Try
            ' The event-based async call returns at once. The handler stores e.Result and signals
            ' the event, and the test waits up to 30 seconds for that signal.
            Dim service As New MiridorWS.Miridor()
            Dim answer As String = Nothing
            Dim done As New ManualResetEvent(False)
            AddHandler service.GetInfoUserCompleted, Sub(sender, e)
                                                         answer = e.Result
                                                         done.Set()
                                                     End Sub
            service.GetInfoUserAsync(Guid.NewGuid(), "domain", "machine", "user", "2.1.60.0", "<Pc />", "")
            Assert.True(done.WaitOne(30000))
            ' The answer is the exact text of commands.sql.
            Assert.Equal("select 1", answer)
        Finally
            File.Delete(Path.Combine(Web, "commands.sql"))
        End Try
    End Sub
End Class
