Imports System.IO
Imports System.Xml.Serialization
Imports System.Text

''' <summary>
''' Generic wrapper around XmlSerializer for type T: each method builds a new serializer for
''' GetType(T), and failures are written to the console rather than raised, except in ToXml.
''' </summary>
Public Class ObjectXmlSerializer(Of T)

    Public Shared Function FromXml(ByVal path As String) As T
        ' Stays Nothing (the default of T) if the file cannot be opened or its XML does not match
        ' T, so callers must check the result.
        Dim result As T = Nothing

        Try
            Using textReader As TextReader = New StreamReader(path)
                Dim xmlSerializer As New XmlSerializer(GetType(T))
                result = CType(xmlSerializer.Deserialize(textReader), T)
            End Using
        Catch ex As Exception
            Console.WriteLine(ex.Message & vbCrLf & ex.StackTrace)
        End Try

        Return result
    End Function

    Public Shared Function FromXmlString(ByVal str As String) As T
        Dim result As T = Nothing

        Try
            ' The string is encoded as UTF-16 bytes and read back from memory, so the serializer
            ' parses a stream rather than the string itself.
            Using memoryStream As New MemoryStream(Encoding.Unicode.GetBytes(str))
                Dim xmlSerializer As New XmlSerializer(GetType(T))
                result = CType(xmlSerializer.Deserialize(memoryStream), T)
            End Using
        Catch ex As Exception
            Console.WriteLine(ex.Message)
        End Try

        Return result
    End Function

    Public Shared Sub ToXml(ByVal serializableObject As T, ByVal path As String)
        Try
            Using textWriter As TextWriter = New StreamWriter(path)
                Dim xmlSerializer As New XmlSerializer(GetType(T))
                xmlSerializer.Serialize(textWriter, serializableObject)
            End Using
        Catch ex As Exception
            Console.WriteLine(ex.Message)
            ' Unlike the other three methods, write failures are rethrown after logging, so a
            ' missing folder or locked file reaches the caller.
            Throw
        End Try
    End Sub

    Public Shared Function ToXmlString(ByVal serializableObject As T) As String
        Dim result As String = String.Empty
        Try
            Dim stringWriter As StringWriter
            Dim sb As New StringBuilder()
            stringWriter = New StringWriter(sb)
            Dim xmlSerializer As New XmlSerializer(GetType(T))
            ' Output goes straight into sb; because StringWriter reports UTF-16, the XML
            ' declaration names utf-16.
            xmlSerializer.Serialize(stringWriter, serializableObject)
            stringWriter.Close()

            result = sb.ToString()
        Catch ex As Exception
            Console.WriteLine(ex.Message)
        End Try

        ' An empty string means serialization failed.
        Return result
    End Function
End Class
