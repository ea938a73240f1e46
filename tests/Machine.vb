Imports Microsoft.Win32

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Points App Paths\miridor.exe at a folder of the test's own, with the given miridor.ini and
''' the example's miridor.exe, and puts the entry that stubs/run laid back on Dispose.
''' </summary>
Public Class MiridorFolder
    Implements IDisposable
    Const AppPaths As String = "SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths\miridor.exe"
    Private ReadOnly saved As String = CStr(Registry.LocalMachine.OpenSubKey(AppPaths).GetValue("Path"))
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())

    Public Sub New(ini As String, Optional devMode As Boolean = False)
        Directory.CreateDirectory(Folder)
        File.Copy(Path.Combine(saved, "miridor.exe"), Path.Combine(Folder, "miridor.exe"))
        File.WriteAllText(Path.Combine(Folder, "miridor.ini"), ini)
        Using key = Registry.LocalMachine.CreateSubKey(AppPaths)
            key.SetValue("Path", Folder & "\;D:\other")
            key.SetValue("DevMode", devMode.ToString())
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Using key = Registry.LocalMachine.CreateSubKey(AppPaths)
            key.SetValue("Path", saved)
            key.SetValue("DevMode", "False")
        End Using
        Directory.Delete(Folder, True)
    End Sub
End Class
