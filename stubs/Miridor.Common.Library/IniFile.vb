' Stand-in for the maker's common library: reads the database profiles of miridor.ini.
' A profile is a section with a Server and a Database key, e.g.
'   [Demo]
'   Server=127.0.0.1,14330
'   Database=MIRIDOR
'   User=sa
'   Password=...
'   Default=1
' Without User the profile uses integrated security.
Public Class IniFile
    Public Property DbProfiles As DbProfiles

    ''' <summary>
    ''' miridor.ini in the first folder that App Paths\miridor.exe names; empty when Miridor is
    ''' not registered.
    ''' </summary>
    Public Shared Function Path() As String
        Using key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths\miridor.exe", False)
            Dim value As Object = If(key Is Nothing, Nothing, key.GetValue("Path"))
            If value Is Nothing OrElse value.ToString() = String.Empty Then Return String.Empty
            Return String.Format("{0}\miridor.ini", value.ToString().Split(";"c)(0).TrimEnd("\"c))
        End Using
    End Function

    Public Sub New()
        DbProfiles = New DbProfiles()
        Dim filename As String = Path()
        If filename = String.Empty OrElse Not File.Exists(filename) Then Return
        Dim sections As New List(Of Dictionary(Of String, String))
        For Each line As String In File.ReadAllLines(filename)
            line = line.Trim()
            If line.StartsWith("[") AndAlso line.EndsWith("]") Then
                sections.Add(New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {{"Name", line.Trim("["c, "]"c)}})
            ElseIf line.Contains("=") AndAlso sections.Count > 0 AndAlso Not line.StartsWith(";") Then
                Dim parts As String() = line.Split(New Char() {"="c}, 2)
                sections(sections.Count - 1)(parts(0).Trim()) = parts(1).Trim()
            End If
        Next
        For Each section As Dictionary(Of String, String) In sections
            If Not (section.ContainsKey("Server") AndAlso section.ContainsKey("Database")) Then Continue For
            Dim profile As New DbProfile With {.Name = section("Name"), .Server = section("Server"), .Database = section("Database")}
            If section.ContainsKey("User") Then profile.User = section("User")
            If section.ContainsKey("Password") Then profile.Password = section("Password")
            profile.IntegratedSecurity = String.IsNullOrEmpty(profile.User)
            profile.IsDefault = section.ContainsKey("Default") AndAlso section("Default") = "1"
            DbProfiles.Add(profile)
        Next
    End Sub
End Class
