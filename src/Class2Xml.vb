' Serializes the runtime type of any derived instance into indented XML with no declaration. Any
' failure during serialization is swallowed and yields an empty string.
Imports System.IO
Imports System.Xml
Imports System.Xml.Serialization

Public MustInherit Class Class2Xml
  Public Function ToXml() As String
    Dim result As String = String.Empty
    Try
      Dim objType As Type = Me.GetType
      Dim serializer As New XmlSerializer(objType)
      Dim settings As New XmlWriterSettings With {
          .OmitXmlDeclaration = True,
          .Indent = True
          }
      Dim sw As New StringWriter
      Using writer As XmlWriter = XmlWriter.Create(sw, settings)
        Dim names As New XmlSerializerNamespaces
        ' An empty prefix mapped to an empty namespace keeps the output free of xsi and xsd
        ' namespace declarations.
        names.Add(String.Empty, String.Empty)
        serializer.Serialize(writer, Me, names)
      End Using
      result = sw.ToString
    Catch ex As Exception
    End Try
    Return (result)
  End Function
End Class
