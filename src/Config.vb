' Keeps one settings object in config.xml under the local folder. On first run a fresh random Id
' is generated and saved at once, so later loads read the same Id back.
Imports System.IO
Imports System.Xml
Imports System.Xml.Serialization
Imports Miridor.Common.Library

Public Class Config

    <XmlAttribute()>
    Public Property Id As Guid

    Private Shared ReadOnly Property filename As String
        Get
            Dim result As String = String.Format("{0}\{1}", Utility.GetLocalFolder, "config.xml")
            Return (result)
        End Get
    End Property

    Public Shared Function FromXml() As Config
        Dim result As Config
        ' When the file exists it is deserialized as is; no Id is generated, even if the stored
        ' one is empty.
        If File.Exists(Config.filename) = True Then
            result = ObjectXmlSerializer(Of Config).FromXml(Config.filename)
        Else
            result = New Config
            With result
                .Id = Guid.NewGuid
            End With
            result.ToXml()
        End If
        Return (result)
    End Function


    Public Sub ToXml()
        ' Overwrites config.xml at the same path that FromXml reads.
        ObjectXmlSerializer(Of Config).ToXml(Me, Config.filename)
    End Sub
End Class
