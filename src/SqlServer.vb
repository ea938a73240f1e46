Imports Miridor.Common.Library
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Data.SqlClient


''' <summary>
''' A requirement tied to a database profile; the profile itself is kept out of the XML.
''' </summary>
Public Class SqlRequirement
    Inherits Requirement

    <XmlIgnore()>
    Public dbProfile As DbProfile
End Class

Public Class SqlServer
    Implements IComparable(Of SqlServer)

    <XmlAttribute()>
    Property Name As String

    Private _dataBases As New List(Of DataBase)
    ''' <summary>
    ''' Each read sorts the list in place using DataBase's own ordering, so callers and the
    ''' serializer get it ordered. A Nothing list is returned as is.
    ''' </summary>
    Property DataBases As List(Of DataBase)
        Get
            If Not IsNothing(_dataBases) Then
                _dataBases.Sort()
            End If
            Return _dataBases
        End Get
        Set(ByVal value As List(Of DataBase))
            _dataBases = value
        End Set
    End Property

    Public Sub New(ByVal serverName As String)
        Me.Name = serverName
    End Sub

    ''' <summary>
    ''' The parameterless constructor lets XmlSerializer create instances before filling the
    ''' attributes.
    ''' </summary>
    Public Sub New()

    End Sub

    <XmlAttribute()>
    Property Version As String

    <XmlAttribute()>
    Property ProductVersion As String

    <XmlAttribute()>
    Property ProductLevel As String

    <XmlAttribute()>
    Property Edition As String

    <XmlAttribute()>
    Property EngineEdition As String


    ''' <summary>
    ''' zorgt dat het gesorteerd wordt op Name 
    ''' </summary>
    Public Function CompareTo(other As SqlServer) As Integer Implements IComparable(Of SqlServer).CompareTo
        ' Uses VB string operators, so the order follows the Option Compare setting, and a Nothing
        ' Name compares like an empty string.
        If (Me.Name > other.Name) Then
            Return 1
        Else
            If (Me.Name < other.Name) Then
                Return -1
            Else
                Return 0
            End If
        End If
    End Function
End Class
