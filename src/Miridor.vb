' Reads the App Paths registry entry for miridor.exe to find its folder and a DevMode flag, then
' takes the executable's file version from there. That version is compared with a minimum and a
' database version to derive the update flags. Update shows frmUpdate when either flag is set.
Imports System.IO
Imports System.Web.Services
Imports System.Web.Services.Description
Imports System.Xml.Serialization
Imports Miridor.Common.Library


Public Class Miridor
  Private _IsUpdateNeeded As Boolean = False

  <XmlAttribute()>
  Public Property ExeFileVersion As String

  <XmlAttribute()>
  Public Property ExeMinVersion As String

  <XmlAttribute()>
  Public Property ExeDbVersion As String

  <XmlAttribute()>
  Public Property IsUpdateNeeded As Boolean
    Get
      ' An update is needed only when a newer version exists and the installed one is also below
      ' the minimum; both tests compare the versions part by part as numbers.
      Return (IsNewVersionAvailable And (AsVersion(ExeFileVersion) < AsVersion(ExeMinVersion)))
    End Get
    Set(ByVal value As Boolean)
      ' The setter exists because XmlSerializer writes only read/write properties, so the computed
      ' value gets emitted; assigning it throws.
      Throw New ReadOnlyException
    End Set
  End Property

  <XmlAttribute()>
  Public Property IsNewVersionAvailable As Boolean
    Get
      ' Example: file 1.2.0 against database 1.10 compares the minor parts 2 < 10, so this is
      ' True.
      Return (AsVersion(ExeFileVersion) < AsVersion(ExeDbVersion))
    End Get
    Set(ByVal value As Boolean)
      Throw New ReadOnlyException
    End Set
  End Property

  ' A missing or unreadable version counts as 0.0, below any other, as an empty text did.
  Private Shared Function AsVersion(ByVal value As String) As Version
    Dim result As Version = Nothing
    If Version.TryParse(value, result) Then Return result
    Return New Version(0, 0)
  End Function

  <XmlIgnore()>
  Public Property DevMode As Boolean

  ''' <summary>
  ''' No attribute marker, so this serializes as a child element holding the raw registry text.
  ''' </summary>
  Public Property Path As String

  Public Property IniFilePath As String
    Get
      Return (Common.Library.IniFile.Path())
    End Get
    Set(ByVal value As String)
      Throw New ReadOnlyException
    End Set
  End Property

  Public Property DbProfiles As Common.Library.DbProfiles

  Public Function Update() As Boolean
    Dim res As Boolean = False
    ' Nothing is offered when no executable version was read, for example when the key or the file
    ' is missing.
    If Not (String.IsNullOrEmpty(ExeFileVersion)) Then
      If (IsNewVersionAvailable Or IsUpdateNeeded) Then
        Using frm As New frmUpdate(Me)
          ' True only when the dialog closes with Yes; the form receives this instance and is
          ' disposed afterwards.
          res = frm.ShowDialog() = DialogResult.Yes
        End Using
      End If
    End If
    Return (res)
  End Function


  Public Sub New()
    Try
      ' ************************************************************************
      Dim exeName As String = "miridor.exe"
      Dim subKey As String = String.Format("SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths\{0}", exeName)
      ' Opened read-only; without the key, Path and ExeFileVersion stay Nothing and DevMode stays
      ' False.
      Dim key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(subKey, False)
      If Not (IsNothing(key)) Then
        Dim value As Object = Nothing
        value = key.GetValue("Path")
        If Not (IsNothing(value)) Then
          Me.Path = value.ToString
        Else
          Me.Path = String.Empty
        End If
        value = key.GetValue("DevMode")
        If Not (IsNothing(value)) Then
          ' A value that CBool cannot convert throws into the catch below, after Path has already
          ' been set.
          Me.DevMode = CBool(value)
        Else
          Me.DevMode = False
        End If
        ' ************************************************************************
        If Not (String.IsNullOrEmpty(Me.Path)) Then
          ' Only the first semicolon-separated entry is used, with trailing backslashes removed:
          ' "A\;B" gives folder "A".
          Dim folder As String = Me.Path.Split(CChar(";"))(0).TrimEnd(CChar("\"))
          Dim filename As String = String.Format("{0}\{1}", folder, exeName)
          If File.Exists(filename) Then
            Dim fv As FileVersionInfo = FileVersionInfo.GetVersionInfo(filename)
            If Not (IsNothing(fv)) Then
              Me.ExeFileVersion = fv.FileVersion
            End If
          End If
        End If
      End If
      ' ************************************************************************
    Catch ex As Exception

    End Try
  End Sub

End Class
