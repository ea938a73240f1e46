' Stand-in for the maker's common library: the database profiles of miridor.ini.
Public Class DbProfile
    <XmlAttribute()>
    Public Property Name As String
    <XmlAttribute()>
    Public Property Server As String
    <XmlAttribute()>
    Public Property Database As String
    <XmlAttribute()>
    Public Property User As String
    <XmlIgnore()>
    Public Property Password As String
    <XmlAttribute()>
    Public Property IntegratedSecurity As Boolean
    <XmlAttribute()>
    Public Property IsDefault As Boolean
End Class

Public Class DbProfiles
    Inherits List(Of DbProfile)

    ''' <summary>
    ''' The profile marked default, else the first.
    ''' </summary>
    Public ReadOnly Property DefaultDbProfile As DbProfile
        Get
            Dim result As DbProfile = Find(Function(p) p.IsDefault)
            Return If(result, If(Count > 0, Item(0), Nothing))
        End Get
    End Property
End Class

Public Class DbHelper
    Private ReadOnly profile As DbProfile

    Public Sub New(ByVal profile As DbProfile, ByVal devMode As Boolean)
        Me.profile = profile
    End Sub

    ''' <summary>
    ''' A System.Data.SqlClient connection string for the profile; empty without a profile.
    ''' </summary>
    Public ReadOnly Property ConnectionString As String
        Get
            If profile Is Nothing Then Return String.Empty
            Dim login As String = If(profile.IntegratedSecurity, "Integrated Security=True",
                                     String.Format("User ID={0};Password={1}", profile.User, profile.Password))
            Return String.Format("Data Source={0};Initial Catalog={1};{2}", profile.Server, profile.Database, login)
        End Get
    End Property
End Class
