' Holds Word, Outlook and Excel version strings, each serialized as an XML attribute.
Imports System.Xml.Serialization

Public Class Office


    <XmlAttribute()>
    Public Property WordVersion As String

    <XmlAttribute()>
    Public Property OutlookVersion As String

    <XmlAttribute()>
    Public Property ExcelVersion As String


End Class
