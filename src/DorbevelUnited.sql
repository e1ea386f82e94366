CREATE TABLE Fixtures (
    FixtureID INT PRIMARY KEY,
    FixtureDate DATETIME NOT NULL,
    Opponents NVARCHAR(50) NOT NULL,
    FixtureType NVARCHAR(20) NOT NULL,
    GoalsFor INT NOT NULL DEFAULT 0,
    GoalsAgainst INT NOT NULL DEFAULT 0)
GO
CREATE TABLE Goals (
    FixtureID INT NOT NULL REFERENCES Fixtures (FixtureID),
    PlayerID INT NOT NULL,
    GoalTime INT NOT NULL)
GO
INSERT INTO Fixtures (FixtureID, FixtureDate, Opponents, FixtureType, GoalsFor, GoalsAgainst) VALUES
    (1, '2026-09-12 00:00:00', 'Mellingham Athletic', 'League', 0, 0),
    (2, '2026-08-22 00:00:00', 'Rosewood Rovers', 'League', 2, 1),
    (3, '2026-10-03 00:00:00', 'Castlebridge Town', 'Cup', 0, 0),
    (4, '2026-08-29 00:00:00', 'Harford City', 'Friendly', 1, 1)
GO
CREATE PROCEDURE usp_FixtureByDate @FixtureDate DATETIME AS
SELECT FixtureID, FixtureDate, Opponents, FixtureType, GoalsFor, GoalsAgainst
FROM Fixtures WHERE FixtureDate = @FixtureDate
GO
CREATE PROCEDURE usp_Goal @FixtureID INT, @PlayerID INT, @GoalTime INT AS
INSERT INTO Goals (FixtureID, PlayerID, GoalTime) VALUES (@FixtureID, @PlayerID, @GoalTime)
GO
CREATE PROCEDURE usp_UpdateScore @FixtureID INT, @GoalFor BIT AS
UPDATE Fixtures
SET GoalsFor = GoalsFor + CASE WHEN @GoalFor = 1 THEN 1 ELSE 0 END,
    GoalsAgainst = GoalsAgainst + CASE WHEN @GoalFor = 1 THEN 0 ELSE 1 END
WHERE FixtureID = @FixtureID
GO
