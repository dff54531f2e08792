-- A run's database: the equipment and loops of the run, and its EFT periods (the last row is the
-- current one; an EndTime after 1800 means the run has ended).
CREATE TABLE Equipment (
    EquipmentID int IDENTITY(1,1) PRIMARY KEY,
    EquipmentName nvarchar(50) NOT NULL,
    OPCServer nvarchar(255) NOT NULL,
    Description nvarchar(255)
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
    LoopShutdown bit NOT NULL DEFAULT 0
);
CREATE TABLE EFT (
    EFTID int IDENTITY(1,1) PRIMARY KEY,
    StartTime datetime,
    EndTime datetime,
    Assumed bit NOT NULL DEFAULT 0
);
