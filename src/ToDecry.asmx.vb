Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Data
Imports System.Data.SqlClient
Imports System.Configuration
Imports System.Web

''' <summary>
''' Web service whose methods each open their own connection from the named connection string, so
''' calls share no state and may come in any order.
''' </summary>
Public Class FixturesService


    ''' <summary>
    ''' Returns every fixture, oldest first, as one table named Fixtures. Fill opens the closed
    ''' connection itself and closes it again, so no explicit Open is needed here.
    ''' </summary>
    <WebMethod()> _
    Public Function GetFixtures() As DataSet

        Dim connection As New SqlConnection( _
            ConfigurationManager.ConnectionStrings("DorbevelUnited").ConnectionString)

        Dim adapter As New SqlDataAdapter( _
            "SELECT FixtureDate, Opponents, FixtureType, GoalsFor, GoalsAgainst " & _
            "FROM Fixtures ORDER BY FixtureDate", connection)

        Dim dataSet As New DataSet

        adapter.Fill(dataSet, "Fixtures")

        Return dataSet

    End Function

    <WebMethod()> _
    Public Function GetFixturesByDate(ByVal fixtureDate As Date) As DataSet

        Dim connection As New SqlConnection( _
            ConfigurationManager.ConnectionStrings("DorbevelUnited").ConnectionString)

        Dim adapter As New SqlDataAdapter( _
            "usp_FixtureByDate", connection)

        ' Without this the name would be run as SQL text. The date goes in as a typed DateTime
        ' parameter rather than being concatenated into the command.
        adapter.SelectCommand.CommandType = CommandType.StoredProcedure

        adapter.SelectCommand.Parameters.Add("@FixtureDate", SqlDbType.DateTime).Value = fixtureDate

        Dim dataSet As New DataSet

        adapter.Fill(dataSet, "Fixtures")

        Return dataSet

    End Function

    ''' <summary>
    ''' Inserts one goal through usp_Goal. The three integers reach the procedure unchecked, so any
    ''' range rules are left to the database.
    ''' </summary>
    <WebMethod()> _
    Public Sub AddGoal(ByVal fixtureID As Integer, ByVal playerID As Integer, ByVal goalTime As Integer)

        Dim connection As New SqlConnection( _
            ConfigurationManager.ConnectionStrings("DorbevelUnited").ConnectionString)

        Dim command As New SqlCommand( _
            "usp_Goal", connection)

        command.CommandType = CommandType.StoredProcedure

        command.Parameters.Add("@FixtureID", SqlDbType.Int).Value = fixtureID

        command.Parameters.Add("@PlayerID", SqlDbType.Int).Value = playerID

        command.Parameters.Add("@GoalTime", SqlDbType.Int).Value = goalTime

        ' ExecuteNonQuery needs an open connection. The Finally closes it even when the procedure
        ' raises an error, and that error still reaches the caller.
        connection.Open()

        Try

            command.ExecuteNonQuery()

        Finally

            connection.Close()

        End Try

    End Sub

    ''' <summary>
    ''' The score changes for either side, but playerID and goalTime are only used when goalFor is
    ''' True.
    ''' </summary>
    <WebMethod()> _
    Public Sub UpdateScore(ByVal fixtureID As Integer, ByVal goalFor As Boolean, ByVal playerID As Integer, ByVal goalTime As Integer)

        Dim connection As New SqlConnection( _
            ConfigurationManager.ConnectionStrings("DorbevelUnited").ConnectionString)

        Dim command As New SqlCommand( _
            "usp_UpdateScore", connection)

        command.CommandType = CommandType.StoredProcedure

        command.Parameters.Add("@FixtureID", SqlDbType.Int).Value = fixtureID

        command.Parameters.Add("@GoalFor", SqlDbType.Bit).Value = goalFor

        connection.Open()

        Try

            command.ExecuteNonQuery()

        Finally

            connection.Close()

        End Try

        ' The goal row is written only after the score update has run and its connection has
        ' closed. It uses a separate connection with no shared transaction, so if AddGoal throws,
        ' the score change already stands.
        If goalFor Then

            AddGoal(fixtureID, playerID, goalTime)

        End If

    End Sub

End Class
