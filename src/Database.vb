' Describes a database entry whose settings serialize as XML attributes and which sorts by Name
' alone.
Imports System.Web.Services
Imports System.Web.Services.Description
Imports System.Xml.Serialization
Imports Miridor.Common.Library

Public Class DataBase
    Implements IComparable(Of DataBase)

    <XmlAttribute()>
    Public Property Name As String

    <XmlAttribute()>
    Public Property Version As String

    <XmlAttribute()>
    Public Property CoCode As String

    <XmlAttribute()>
    Public Property CabName As String

    <XmlAttribute()>
    Public Property VatPeriodicity As String

    ''' <summary>
    ''' XmlSerializer needs this parameterless constructor to create instances.
    ''' </summary>
    Public Sub New()

    End Sub

    Public Sub New(ByVal dataBaseName As String)
        Me.Name = dataBaseName
    End Sub


    Public Function CompareTo(other As DataBase) As Integer Implements IComparable(Of DataBase).CompareTo
        ' Uses VB string operators, so order follows the Option Compare setting, and entries with
        ' equal names compare as 0 whatever their other fields.
        If Me.Name > other.Name Then Return 1
        If Me.Name < other.Name Then Return -1
        Return 0
    End Function
End Class
