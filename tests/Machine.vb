Imports Microsoft.Win32
Imports System.Windows.Forms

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

    Public Sub New(ini As String)
        Directory.CreateDirectory(Folder)
        File.Copy(Path.Combine(saved, "miridor.exe"), Path.Combine(Folder, "miridor.exe"))
        File.WriteAllText(Path.Combine(Folder, "miridor.ini"), ini)
        Using key = Registry.LocalMachine.CreateSubKey(AppPaths)
            key.SetValue("Path", Folder & "\;D:\other")
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Using key = Registry.LocalMachine.CreateSubKey(AppPaths)
            key.SetValue("Path", saved)
        End Using
        Directory.Delete(Folder, True)
    End Sub
End Class

''' <summary>
''' Shows a dialog through show() and plays the steps on the topmost form from a timer: each step runs on
''' every tick until it answers True. The topmost form is closed when a step, or the end of the steps,
''' has waited 30 seconds.
''' </summary>
Public Module Dialog
    Public Function Drive(Of T)(show As Func(Of T), ParamArray steps As Func(Of Form, Boolean)()) As T
        Dim index As Integer = 0
        Dim started As DateTime = DateTime.Now
        Using timer As New Timer With {.Interval = 50}
            AddHandler timer.Tick, Sub()
                                       Dim form As Form = Application.OpenForms.OfType(Of Form).LastOrDefault(Function(f) f.Visible)
                                       If form Is Nothing Then Return
                                       If index < steps.Length AndAlso steps(index)(form) Then
                                           index += 1 : started = DateTime.Now
                                       ElseIf (DateTime.Now - started).TotalSeconds > 30 Then
                                           form.Close()
                                       End If
                                   End Sub
            timer.Start()
            Dim result As T = show()
            Assert.Equal(steps.Length, index)
            Return result
        End Using
    End Function

    Public Function Find(Of TControl As Control)(form As Form, name As String) As TControl
        Return DirectCast(form.Controls.Find(name, True)(0), TControl)
    End Function

    Public Function Click(name As String) As Func(Of Form, Boolean)
        Return Function(form)
                   Find(Of Button)(form, name).PerformClick()
                   Return True
               End Function
    End Function
End Module
