CREATE TABLE [Players] (
    [Id] INT NOT NULL PRIMARY KEY,
    [Name] VARCHAR(100) NOT NULL,
    [TeamNum] INT NOT NULL,
    [EliminationDate] DATETIME NULL
);
