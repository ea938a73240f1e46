' Holds a .NET version string, serialized as the Version XML attribute.
Imports System.Xml.Serialization

Public Class NetVersion

    <XmlAttribute("Version")>
    Public Property Version As String


End Class
