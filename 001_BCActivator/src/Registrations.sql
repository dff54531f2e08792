-- The registration table that ValidateRegistration reads and adds to (at most three rows for one
-- serial). Its database and table names are the activator's DatabaseName and DataTableName.
CREATE TABLE Registrations (
    RegistrationID int IDENTITY(1,1) PRIMARY KEY,
    TStamp datetime,
    PreName nvarchar(20),
    FName nvarchar(50),
    LName nvarchar(50),
    FullName nvarchar(150),
    Title nvarchar(50),
    Organization nvarchar(100),
    Address nvarchar(255),
    Building nvarchar(50),
    Dept nvarchar(50),
    City nvarchar(50),
    State nvarchar(50),
    Zip nvarchar(20),
    Country nvarchar(50),
    Phone nvarchar(50),
    Fax nvarchar(50),
    Email nvarchar(100),
    SerialNum nvarchar(50) NOT NULL,
    LicenseNum nvarchar(50),
    ProductType nvarchar(50),
    IPAdder nvarchar(50)
);
