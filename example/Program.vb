Imports System.IO
Imports Miridor.Check.Library

' Does what the Miridor program does with the library: check, report, offer the update.
Module Program
    Sub Main()
        Dim pc As New Pc()
        pc.CheckRequirements()
        Dim folder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "DordeRex", "Miridor Check")
        Console.WriteLine("Report: {0}", Directory.GetFiles(folder, "*.xml").Max())
        For Each req As Requirement In pc.Requirements
            Console.WriteLine("{0}: {1} ({2})", req.FriendlyName, req.FriendlyVersion, If(req.Status, "OK", "not OK"))
        Next
        Console.WriteLine("Update: {0}", pc.Miridor.Update())
    End Sub
End Module
