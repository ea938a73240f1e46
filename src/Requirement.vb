Imports System.Xml.Serialization

''' <summary>
''' XmlInclude lets the serializer write a SqlRequirement wherever a Requirement is declared, for
''' example in lists typed as Requirement.
''' </summary>
<XmlInclude(GetType(SqlRequirement))>
Public Class Requirement

    <XmlAttribute()>
    Public Property Name As String

    <XmlAttribute()>
    Public Property FriendlyName As String

    <XmlAttribute()>
    Public Property FriendlyVersion As String

    ''' <summary>
    ''' Version objects are not serialized directly; their text goes out through SerializableVersion
    ''' and SerializableMinimalVersion instead.
    ''' </summary>
    <XmlIgnore()>
    Public Property Version As Version
    <XmlIgnore()>
    Public Property MinimalVersion As Version

    ''' <summary>
    ''' Written as the "Version" attribute. It is Nothing when Version is unset, so the attribute is
    ''' then left out. It is output only, because assigning it throws ReadOnlyException.
    ''' </summary>
    <XmlAttribute("Version")>
    Public Property SerializableVersion As String
        Get
            Return If(Not IsNothing(Me.Version), Me.Version.ToString, Nothing)
        End Get
        Set(value As String)
            Throw New ReadOnlyException
        End Set
    End Property

    <XmlAttribute("MinimalVersion")>
    Public Property SerializableMinimalVersion As String
        Get
            Return If(Not IsNothing(Me.MinimalVersion), Me.MinimalVersion.ToString, Nothing)
        End Get
        Set(value As String)
            Throw New ReadOnlyException
        End Set
    End Property

    <XmlAttribute()>
    Public Property Status As Boolean
        Get
            ' True only when both versions are set and Version is at least MinimalVersion. For
            ' example, 2.1 against 2.0 gives True, 1.9 against 2.0 gives False, and a missing
            ' version gives False.
            Return If(Not IsNothing(Me.Version) AndAlso Not IsNothing(Me.MinimalVersion) AndAlso Me.Version.CompareTo(Me.MinimalVersion) >= 0, True, False)
        End Get
        Set(value As Boolean)
            Throw New ReadOnlyException
        End Set
    End Property
End Class
