-- Player participation schema: the tables that the import fills and the six procedures it calls.
-- Runs in SQL Server as it is; the statements inside each procedure also run in SQLite.

CREATE TABLE Game (
    GameKey int NOT NULL PRIMARY KEY,
    HomeClubCode varchar(10),
    VisitClubCode varchar(10),
    GameDate datetime
);
GO

CREATE TABLE Game_Offset (
    GameKey int NOT NULL,
    EndZone varchar(10) NOT NULL,
    [Offset] int
);
GO

CREATE TABLE Game_Play (
    GameKey int NOT NULL,
    PlayId int NOT NULL,
    Sequence int,
    PlayType varchar(50),
    VideoType varchar(50),
    Down int,
    YardsToGo int,
    YardLine varchar(20),
    PlayDescription varchar(1000),
    ClockTime varchar(20),
    Quarter int,
    PossessionTeam varchar(10),
    PrePlayByPlay varchar(1000),
    TimeOfDay varchar(30),
    MatchedWithImage int,
    [Index] int,
    IsMCPlay int
);
GO

CREATE TABLE Game_Roster (
    GameKey int NOT NULL,
    ClubCode varchar(10),
    UniformNumber varchar(10),
    GSISPlayerId varchar(20),
    Name varchar(100),
    Position varchar(20),
    DelimitedPos varchar(20),
    Status varchar(20)
);
GO

CREATE TABLE Game_Play_Player (
    GameKey int NOT NULL,
    PlayId int NOT NULL,
    ClubCode varchar(10),
    InsertIndex int,
    UniformNumber varchar(10),
    PlayerId varchar(20),
    UserId varchar(50),
    InsertDate datetime
);
GO

CREATE PROCEDURE p_delGame
    @GameKey int
AS
    DELETE FROM Game_Play_Player WHERE GameKey = @GameKey;
    DELETE FROM Game_Roster WHERE GameKey = @GameKey;
    DELETE FROM Game_Play WHERE GameKey = @GameKey;
    DELETE FROM Game_Offset WHERE GameKey = @GameKey;
    DELETE FROM Game WHERE GameKey = @GameKey;
GO

CREATE PROCEDURE p_insertGame
    @GameKey int,
    @HomeClubCode varchar(10),
    @VisitClubCode varchar(10),
    @GameDate datetime
AS
    INSERT INTO Game (GameKey, HomeClubCode, VisitClubCode, GameDate)
    VALUES (@GameKey, @HomeClubCode, @VisitClubCode, @GameDate);
GO

CREATE PROCEDURE p_insertOffset
    @GameKey int,
    @EndZone varchar(10),
    @Offset int
AS
    INSERT INTO Game_Offset (GameKey, EndZone, [Offset])
    VALUES (@GameKey, @EndZone, @Offset);
GO

CREATE PROCEDURE p_insertGame_Play
    @GameKey int,
    @PlayId int,
    @Sequence int,
    @PlayType varchar(50),
    @VideoType varchar(50),
    @Down int,
    @YardsToGo int,
    @YardLine varchar(20),
    @PlayDescription varchar(1000),
    @ClockTime varchar(20),
    @Quarter int,
    @PossessionTeam varchar(10),
    @PrePlayByPlay varchar(1000),
    @TimeOfDay varchar(30),
    @MatchedWithImage int,
    @Index int,
    @IsMCPlay int
AS
    INSERT INTO Game_Play (GameKey, PlayId, Sequence, PlayType, VideoType, Down, YardsToGo,
        YardLine, PlayDescription, ClockTime, Quarter, PossessionTeam, PrePlayByPlay, TimeOfDay,
        MatchedWithImage, [Index], IsMCPlay)
    VALUES (@GameKey, @PlayId, @Sequence, @PlayType, @VideoType, @Down, @YardsToGo,
        @YardLine, @PlayDescription, @ClockTime, @Quarter, @PossessionTeam, @PrePlayByPlay, @TimeOfDay,
        @MatchedWithImage, @Index, @IsMCPlay);
GO

CREATE PROCEDURE p_insertGame_Roster
    @GameKey int,
    @ClubCode varchar(10),
    @UniformNumber varchar(10),
    @GSISPlayerId varchar(20),
    @Name varchar(100),
    @Position varchar(20),
    @DelimitedPos varchar(20),
    @Status varchar(20)
AS
    INSERT INTO Game_Roster (GameKey, ClubCode, UniformNumber, GSISPlayerId, Name, Position,
        DelimitedPos, Status)
    VALUES (@GameKey, @ClubCode, @UniformNumber, @GSISPlayerId, @Name, @Position,
        @DelimitedPos, @Status);
GO

CREATE PROCEDURE p_insertGame_Play_Player
    @GameKey int,
    @PlayId int,
    @ClubCode varchar(10),
    @InsertIndex int,
    @UniformNumber varchar(10),
    @PlayerId varchar(20),
    @UserId varchar(50),
    @InsertDate datetime
AS
    INSERT INTO Game_Play_Player (GameKey, PlayId, ClubCode, InsertIndex, UniformNumber,
        PlayerId, UserId, InsertDate)
    VALUES (@GameKey, @PlayId, @ClubCode, @InsertIndex, @UniformNumber,
        @PlayerId, @UserId, @InsertDate);
GO
