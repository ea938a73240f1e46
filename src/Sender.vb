Imports Miridor.Common.Library
Imports System.Data
Imports System.Threading

Imports System.Data.SqlClient
Imports System.Web.Services.Protocols
Imports Miridor.Check.Library.MiridorWS


''' <summary>
''' Sends this pc's description and a SQL log to the MiridorWS service on a background thread, then
''' runs any SQL script the service sends back against the default database profile.
''' </summary>
Public Class Sender
    Property pc() As Pc

    Dim _connectionstring As String = String.Empty
    ''' <summary>
    ''' Rebuilt from the default DbProfile on each read when profiles exist. Otherwise it returns
    ''' the last built value, which starts empty. An empty value makes GetSqlXml and
    ''' ExecuteSqlCommand do nothing.
    ''' </summary>
    Private ReadOnly Property ConnectionString() As String
        Get
            If Not IsNothing(pc.Miridor) AndAlso Not IsNothing(pc.Miridor.DbProfiles) AndAlso pc.Miridor.DbProfiles.Count > 0 Then
                _connectionstring = New Common.Library.DbHelper(pc.Miridor.DbProfiles.DefaultDbProfile, pc.DevMode).ConnectionString
            End If
            Return _connectionstring
        End Get

    End Property

    ''' <summary>
    ''' Falls back to an empty string when Miridor or its ExeFileVersion is missing, so the service
    ''' call never gets Nothing for the version.
    ''' </summary>
    Private ReadOnly Property AvoVersion As String
        Get
            'maak eerst een lege versie aan
            Dim version As String = String.Empty
            If Not IsNothing(pc.Miridor) AndAlso Not IsNothing(pc.Miridor.ExeFileVersion) Then version = pc.Miridor.ExeFileVersion
            Return version
        End Get
    End Property


    Public Sub New(ByVal pc As Pc)
        Me.pc = pc
    End Sub


    ''' <summary>
    ''' Returns at once. Callers get no result or error back, since all work and error reporting
    ''' happen on the new thread.
    ''' </summary>
    Public Sub SendAndUpdate()
        Dim updateThread As Thread = New Thread(AddressOf SendAndUpdateAsync)
        updateThread.Start()
    End Sub

    ''' <summary>
    ''' Exceptions from building the XML or calling the service are shown in a message box from the
    ''' worker thread. SQL failures in ExecuteSqlCommand never reach this handler.
    ''' </summary>
    Private Sub SendAndUpdateAsync()
        Try
            Dim avo As New MiridorWS.Miridor()
            Dim pcXml = pc.ToXml
            Dim sqlXml As String = GetSqlXml()
            ' The reply is treated as a SQL script to run locally. An empty reply means there is
            ' nothing to do.
            Dim updateCommand As String = avo.GetInfoUser(pc.Id, pc.UserDomainName, pc.MachineName, pc.UserName, AvoVersion, pcXml, sqlXml)

            If Not String.IsNullOrEmpty(updateCommand) Then
                ' GO separates the commands only on a line of its own
                Dim commands As String() = System.Text.RegularExpressions.Regex.Split(updateCommand, "^[ \t]*GO[ \t]*\r?$", System.Text.RegularExpressions.RegexOptions.Multiline)
                For Each command As String In commands
                    ' Each batch opens its own connection. A failing batch is silently skipped and
                    ' the following batches still run.
                    ExecuteSqlCommand(command)
                Next
            End If


        Catch ex As Exception
            MsgBox("SendAndUpdateAsync" & vbNewLine & ex.Message)
        Finally

        End Try
    End Sub

    ''' <summary>
    ''' Returns the result of TopSystem.SqlClientLog() as text. It returns an empty string when
    ''' there is no connection string or when a SqlException occurs.
    ''' </summary>
    Private Function GetSqlXml() As String
        Dim xmlValue As String = String.Empty
        If Not String.IsNullOrEmpty(ConnectionString) Then
            Try

                Dim con As SqlConnection = New SqlConnection
                Dim Command = New SqlCommand
                con.ConnectionString = ConnectionString
                Command.CommandText = "select TopSystem.SqlClientLog()"
                Command.CommandType = CommandType.Text
                Command.Connection = con
                Command.Parameters.Add(New SqlParameter("@RETURN_VALUE", SqlDbType.Int, 4, ParameterDirection.ReturnValue, False, 0, 0, String.Empty, System.Data.DataRowVersion.Current, Nothing))
                Command.Connection.Open()
                xmlValue = Command.ExecuteScalar.ToString()
                Command.Connection.Close()
            Catch sqlEx As SqlException

            Finally

            End Try
        End If
        Return xmlValue
    End Function

    ''' <summary>
    ''' Runs one batch as plain text. Every exception is caught and ignored, so callers cannot tell
    ''' whether it ran.
    ''' </summary>
    Sub ExecuteSqlCommand(ByVal commandString As String)
        If Not String.IsNullOrEmpty(ConnectionString) Then
            Try
                Dim con As SqlConnection = New SqlConnection
                Dim Command = New SqlCommand
                con.ConnectionString = ConnectionString
                Command.CommandText = commandString
                Command.CommandType = CommandType.Text
                Command.Connection = con
                Command.Parameters.Add(New SqlParameter("@RETURN_VALUE", SqlDbType.Int, 4, ParameterDirection.ReturnValue, False, 0, 0, String.Empty, System.Data.DataRowVersion.Current, Nothing))
                Command.Connection.Open()
                Command.ExecuteNonQuery()
                Command.Connection.Close()
            Catch ex As Exception

            End Try
        End If
    End Sub

End Class
