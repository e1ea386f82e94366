Imports System.Data.SqlClient
Imports System.IO
Imports System.Xml.Linq
Imports Xunit

' The web service ToDecry.asmx through HTTP POST, on the SQL Server stand-in (stubs/tds).
Public Class FixturesServiceTests

    Private Shared Function Rows(ByVal dataSet As String) As List(Of XElement)
        Return XDocument.Parse(dataSet).Descendants().Where(Function(e) e.Name.LocalName = "Fixtures").ToList()
    End Function

    Private Shared ReadOnly ConnectionString As String = XDocument.Load(Path.Combine(Root, "src", "web.config")).Descendants("add").First(Function(e) e.@name = "DorbevelUnited").@connectionString

    ' Reads one number from the stand-in through SqlClient.
    Private Shared Function Scalar(ByVal sql As String) As Integer
        Using connection As New SqlConnection(ConnectionString)
            Dim command As New SqlCommand(sql, connection)
            command.Parameters.AddWithValue("@FixtureID", 1)
            connection.Open()
            Return command.ExecuteScalar()
        End Using
    End Function

    Private Shared Function Goals() As Integer
        Return Scalar("SELECT COUNT(*) FROM Goals WHERE FixtureID = @FixtureID")
    End Function

    <Fact>
    Public Sub GetFixturesListsAllInDateOrder()
        Dim dates As List(Of Date) = Rows(Post("GetFixtures")).Select(Function(e) CDate(e.Element("FixtureDate").Value)).ToList()
        Assert.Equal(Scalar("SELECT COUNT(*) FROM Fixtures"), dates.Count)
        Assert.Equal(dates.OrderBy(Function(d) d), dates)
    End Sub

    <Fact>
    Public Sub GetFixturesByDateListsThatDatesFixture()
        Dim fixtures As List(Of XElement) = Rows(Post("GetFixturesByDate", "fixtureDate", "2026-09-12"))
        Assert.Equal("Mellingham Athletic", fixtures.Single().Element("Opponents").Value)
        Assert.Empty(Rows(Post("GetFixturesByDate", "fixtureDate", "2026-09-13")))
    End Sub

    <Fact>
    Public Sub AddGoalRecordsAGoal()
        Dim before As Integer = Goals()
        Post("AddGoal", "fixtureID", "1", "playerID", "7", "goalTime", "33")
        Assert.Equal(before + 1, Goals())
    End Sub

    <Fact>
    Public Sub UpdateScoreCountsTheGoalForTheRightSide()
        Dim goalsFor As Integer = Scalar("SELECT GoalsFor FROM Fixtures WHERE FixtureID = @FixtureID")
        Dim goalsAgainst As Integer = Scalar("SELECT GoalsAgainst FROM Fixtures WHERE FixtureID = @FixtureID")
        Dim before As Integer = Goals()
        Post("UpdateScore", "fixtureID", "1", "goalFor", "true", "playerID", "9", "goalTime", "50")
        Assert.Equal(goalsFor + 1, Scalar("SELECT GoalsFor FROM Fixtures WHERE FixtureID = @FixtureID"))
        Assert.Equal(before + 1, Goals())
        Post("UpdateScore", "fixtureID", "1", "goalFor", "false", "playerID", "9", "goalTime", "60")
        Assert.Equal(goalsAgainst + 1, Scalar("SELECT GoalsAgainst FROM Fixtures WHERE FixtureID = @FixtureID"))
        Assert.Equal(goalsFor + 1, Scalar("SELECT GoalsFor FROM Fixtures WHERE FixtureID = @FixtureID"))
        Assert.Equal(before + 1, Goals())
    End Sub

End Class
