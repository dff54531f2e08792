-- RecipeDatabase: the recipes, with the equipment and loops of each. Program holds the elements
-- of the program views; a loop that a view element names can't be deleted.
CREATE TABLE Recipe (
    RecipeID int IDENTITY(1,1) PRIMARY KEY,
    RecipeName nvarchar(50) NOT NULL,
    Description nvarchar(255),
    UsedInBatch bit NOT NULL DEFAULT 0
);
CREATE TABLE Equipment (
    EquipmentID int IDENTITY(1,1) PRIMARY KEY,
    EquipmentName nvarchar(50) NOT NULL,
    OPCServer nvarchar(255) NOT NULL,
    Description nvarchar(255),
    RecipeID int REFERENCES Recipe (RecipeID)
);
CREATE TABLE Loops (
    LoopID int IDENTITY(1,1) PRIMARY KEY,
    UserName nvarchar(50),
    LoopName nvarchar(50) NOT NULL,
    AliasName nvarchar(50),
    EquipmentID int REFERENCES Equipment (EquipmentID),
    InitialSetpoint real,
    OPCServerTagIDSP nvarchar(255),
    OPCServerTagIDPV nvarchar(255),
    OPCServerTagIDOUT nvarchar(255),
    OPCServerTagIDMODE nvarchar(255),
    OPCServerTagIDUNITS nvarchar(255),
    InActive bit NOT NULL DEFAULT 0,
    LoopShutdownable bit NOT NULL DEFAULT 0,
    LoopShutdown bit NOT NULL DEFAULT 0,
    RecipeID int REFERENCES Recipe (RecipeID)
);
CREATE TABLE EFT (
    EFTID int IDENTITY(1,1) PRIMARY KEY,
    StartTime datetime,
    EndTime datetime,
    Assumed bit NOT NULL DEFAULT 0
);
CREATE TABLE Program (
    RecordID int IDENTITY(1,1) PRIMARY KEY,
    ProgramViewName nvarchar(50),
    Element nvarchar(50),
    LoopID1 int REFERENCES Loops (LoopID),
    LoopID2 int REFERENCES Loops (LoopID),
    RecipeID int REFERENCES Recipe (RecipeID)
);
