''' <summary>
''' An XML-serializable record naming a source kind, written as the Name attribute, with an optional
''' version written as the Version attribute. The serializer ignores the Version object and sees it
''' only through its string form.
''' </summary>
Public Class XmlSource
    Private _Source As XmlSourceType
    <Xml.Serialization.XmlAttribute("Name")>
    Public Property Source As XmlSourceType
        Get
            Return _Source
        End Get
        Set(value As XmlSourceType)
            _Source = value
        End Set
    End Property

    Private _Version As Version
    <Xml.Serialization.XmlIgnore()>
    Public Property Version As Version
        Get
            Return _Version
        End Get
        Set(value As Version)
            _Version = value
        End Set
    End Property
    <Xml.Serialization.XmlAttribute("Version")>
    Public Property SerializableVersion() As String
        Get
            ' Without a Version the attribute is left out.
            Return If(Version Is Nothing, Nothing, Version.ToString)
        End Get
        Set(value As String)
            ' Setting the string always throws, including when the serializer meets a Version
            ' attribute. Version is meant to be set through the constructor.
            Throw New System.Data.ReadOnlyException
        End Set
    End Property
    Public Sub New()

    End Sub
    Public Sub New(ByVal source As XmlSourceType, ByVal version As String)
        Me.Source = source
        ' For example, "1.2.3" gives Version 1.2.3. Null or empty leaves Version as Nothing, and a
        ' malformed string makes the Version constructor throw.
        If String.IsNullOrEmpty(version) = False Then
            Me.Version = New Version(version)
        End If
    End Sub
End Class
Public Enum XmlSourceType
    Miridor
    MiridorCheck
End Enum
