' Stand-in for the Jet OLE DB provider and JRO, which can't be had off Windows (Mono's OleDb
' throws everywhere). Only the members that domaininfo calls; the work is handed on to SQLite.
' Like OleDb with Jet, parameters bind by position, and Jet's SELECT TOP n and DELETE * FROM are taken.
Imports System.Data.Common
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace System.Data.OleDb

    Public Class OleDbConnection
        Friend ReadOnly Sqlite As New SqliteConnection

        Public Sub New()
        End Sub

        Public Sub New(ByVal connectionString As String)
            Sqlite.ConnectionString = "Data Source=" & DataSource(connectionString)
        End Sub

        Friend Shared Function DataSource(ByVal connectionString As String) As String
            Return New DbConnectionStringBuilder With {.ConnectionString = connectionString}("Data Source")
        End Function

        Public Sub Open()
            Sqlite.Open()
        End Sub

        Public Sub Close()
            Sqlite.Close()
        End Sub
    End Class

    Public Class OleDbParameter
        Public Value As Object
    End Class

    Public Class OleDbParameterCollection
        Inherits List(Of OleDbParameter)

        Public Function AddWithValue(ByVal name As String, ByVal value As Object) As OleDbParameter
            Dim parameter As OleDbParameter = Add(name, OleDbType.Variant)
            parameter.Value = value
            Return parameter
        End Function

        Public Overloads Function Add(ByVal name As String, ByVal type As OleDbType, Optional ByVal size As Integer = 0) As OleDbParameter
            Dim parameter As New OleDbParameter
            Add(parameter)
            Return parameter
        End Function
    End Class

    Public Class OleDbCommand
        Public ReadOnly Parameters As New OleDbParameterCollection
        Private ReadOnly Text As String
        Private ReadOnly Connection As OleDbConnection

        Public Sub New()
        End Sub

        Public Sub New(ByVal commandText As String, ByVal connection As OleDbConnection)
            Text = commandText
            Me.Connection = connection
        End Sub

        Friend Function ToSqlite() As SqliteCommand
            Dim sql As String = Regex.Replace(Text, "^\s*SELECT\s+TOP\s+(\d+)\s+(.*)$", "SELECT $2 LIMIT $1", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            sql = Regex.Replace(sql, "^\s*DELETE\s+\*\s+FROM\b", "DELETE FROM", RegexOptions.IgnoreCase)
            Dim command As New SqliteCommand(Regex.Replace(sql, "@\w+", "?"), Connection.Sqlite)
            For Each parameter As OleDbParameter In Parameters
                command.Parameters.Add(New SqliteParameter With {.Value = parameter.Value})
            Next
            Return command
        End Function

        Public Function ExecuteNonQuery() As Integer
            Return ToSqlite().ExecuteNonQuery()
        End Function
    End Class

    Public Class OleDbDataAdapter
        Private ReadOnly Command As OleDbCommand

        Public Sub New(ByVal selectCommand As OleDbCommand)
            Command = selectCommand
        End Sub

        Public Function Fill(ByVal table As DataTable) As Integer
            Return New SqliteDataAdapter(Command.ToSqlite()).Fill(table)
        End Function
    End Class

End Namespace

Namespace JRO

    <ProgId("JRO.JetEngine")>
    Public Class JetEngine
        ' Writes a compacted copy of the source database at the destination's Data Source.
        Public Sub CompactDatabase(ByVal source As String, ByVal destination As String)
            Dim connection As New System.Data.OleDb.OleDbConnection(source)
            Dim command As New System.Data.OleDb.OleDbCommand("VACUUM INTO @file", connection)
            command.Parameters.AddWithValue("@file", System.Data.OleDb.OleDbConnection.DataSource(destination))
            connection.Open()
            Try
                command.ExecuteNonQuery()
            Finally
                connection.Close()
            End Try
        End Sub
    End Class

End Namespace
