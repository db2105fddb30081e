-- The records database: every table ObneLin reads or writes, in T-SQL.
-- A table holding a Domain class has one column per property, of the same name.
-- Departments, Instruments, States, custom fields and the resource_path option are the county data
-- and are not seeded here.

CREATE TABLE Options (
    OptionKey NVARCHAR(100),
    OptionValue NVARCHAR(MAX)
)
;

CREATE TABLE Departments (
    DepartmentID INT PRIMARY KEY,
    Name NVARCHAR(100)
)
;

CREATE TABLE States (
    StateID INT PRIMARY KEY,
    Name NVARCHAR(100)
)
;

CREATE TABLE CustomFieldGroups (
    GroupID INT PRIMARY KEY,
    Name NVARCHAR(100)
)
;

CREATE TABLE CustomFields (
    FieldID INT PRIMARY KEY,
    GroupID INT,
    Name NVARCHAR(100)
)
;

-- Written by InsertFees and UpdateConvertedReceiptItems
CREATE TABLE ReceiptItems (
    ReceiptItemID INT IDENTITY(1,1) PRIMARY KEY,
    ReceiptID INT,
    DocID INT,
    InstrumentID INT,
    DepartmentID INT,
    Amount DECIMAL(18,2)
)
;

-- Written by InsertFees and UpdateConvertedTransactions
CREATE TABLE Transactions (
    TransactionID INT IDENTITY(1,1) PRIMARY KEY,
    ReceiptID INT,
    DocID INT,
    Amount DECIMAL(18,2)
)
;

-- Written by InsertEventLogs
CREATE TABLE EventLogs (
    EventLogID INT IDENTITY(1,1) PRIMARY KEY,
    DocID INT,
    DocNumber NVARCHAR(50),
    EventType INT,
    UserID INT
)
;

-- Documents rows (Domain.Document)
CREATE TABLE Documents (
    DocID INT IDENTITY(1,1) PRIMARY KEY,
    DepartmentID INT,
    DocNumber NVARCHAR(50),
    RecordDateTime DATETIME,
    DocumentDate DATETIME,
    Notes NVARCHAR(MAX),
    Book NVARCHAR(20),
    Volume NVARCHAR(20),
    Page NVARCHAR(20),
    Pages INT,
    FilingFee DECIMAL(18,2),
    Consideration DECIMAL(18,2),
    ReceiptID INT,
    ReturnTo NVARCHAR(100),
    ReturnAdd1 NVARCHAR(100),
    ReturnAdd2 NVARCHAR(100),
    ReturnCity NVARCHAR(100),
    ReturnState NVARCHAR(100),
    ReturnZip NVARCHAR(20)
)
;

-- DocumentInstruments rows (Domain.DocumentInstrument)
CREATE TABLE DocumentInstruments (
    DocInstrumentID INT IDENTITY(1,1) PRIMARY KEY,
    DocID INT,
    InstrumentId INT
)
;

-- Instruments rows (Domain.Instrument)
CREATE TABLE Instruments (
    InstrumentID INT IDENTITY(1,1) PRIMARY KEY,
    InstrumentName NVARCHAR(100),
    Code NVARCHAR(100),
    Description NVARCHAR(100)
)
;

-- Subdivisions rows (Domain.Subdivision)
CREATE TABLE Subdivisions (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    SubdivisionName NVARCHAR(100),
    SubdivisionCode NVARCHAR(100)
)
;

-- Customers rows (Domain.Customer)
CREATE TABLE Customers (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    CustName NVARCHAR(100),
    Address1 NVARCHAR(100),
    Address2 NVARCHAR(100),
    City NVARCHAR(100),
    State NVARCHAR(100),
    Zip NVARCHAR(20),
    Phone NVARCHAR(100),
    Fax NVARCHAR(100),
    EMail NVARCHAR(100),
    Contact NVARCHAR(100),
    Credit BIT,
    Debit BIT,
    ExternalID NVARCHAR(100)
)
;

-- Receipts rows (Domain.Receipt)
CREATE TABLE Receipts (
    ReceiptID INT IDENTITY(1,1) PRIMARY KEY,
    ReceiptNumber NVARCHAR(100),
    ReceiptDateTime DATETIME,
    CreateDateTime DATETIME,
    Amount DECIMAL(18,2)
)
;

-- ConversionLogs rows (Domain.ConversionLog)
CREATE TABLE ConversionLogs (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    DocID INT,
    DocNumber NVARCHAR(MAX),
    OriginalValue NVARCHAR(MAX),
    NewValue NVARCHAR(MAX),
    Exception NVARCHAR(MAX),
    InnerException NVARCHAR(MAX),
    Comment NVARCHAR(MAX),
    ConversionSection NVARCHAR(MAX),
    Type NVARCHAR(MAX)
)
;

-- ConversionKeys rows (Domain.ConversionKey)
CREATE TABLE ConversionKeys (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    DocID INT,
    DocumentID NVARCHAR(100),
    Department NVARCHAR(100),
    AttachmentID NVARCHAR(100)
)
;

-- Parties rows (Domain.Party)
CREATE TABLE Parties (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    DocumentID INT,
    PartyName NVARCHAR(100),
    PartyType INT,
    SortOrder INT
)
;

-- Legals rows (Domain.Legal)
CREATE TABLE Legals (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    DocID INT,
    Notes NVARCHAR(MAX),
    LegalSort INT
)
;

-- CustomFieldValues rows (Domain.CustomFieldValue)
CREATE TABLE CustomFieldValues (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    FieldID INT,
    DocID INT,
    FieldValue NVARCHAR(MAX)
)
;

-- Images rows (Domain.Image)
CREATE TABLE Images (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    DocID INT,
    FileName NVARCHAR(100),
    RelativePath NVARCHAR(100),
    PageNumber INT
)
;

-- BirthAndDeath rows (Domain.BirthAndDeath)
CREATE TABLE BirthAndDeath (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    DocID INT,
    RecordType NVARCHAR(100),
    FirstName NVARCHAR(100),
    MiddleName NVARCHAR(100),
    LastName NVARCHAR(100),
    MotherName NVARCHAR(100),
    FatherName NVARCHAR(100),
    BirthDate DATETIME,
    DeathDate DATETIME
)
;

-- MarriageLicenses rows (Domain.MarriageLicense)
CREATE TABLE MarriageLicenses (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    LicenseNumber NVARCHAR(50),
    RecordedDate DATETIME,
    ApplicationDate DATETIME,
    MarriageDate DATETIME,
    MailToStreet NVARCHAR(100),
    MailToCity NVARCHAR(100),
    MailToState INT,
    MailToZip NVARCHAR(20),
    RecordedDocID INT
)
;

-- MarriageParties rows (Domain.MarriageParty)
CREATE TABLE MarriageParties (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    LicenseID INT,
    Type INT,
    FirstName NVARCHAR(100),
    MiddleName NVARCHAR(100),
    LastName NVARCHAR(100),
    Suffix NVARCHAR(100),
    AltFirstName NVARCHAR(100),
    AltMiddleName NVARCHAR(100),
    AltLastName NVARCHAR(100),
    SSN NVARCHAR(100),
    BirthName NVARCHAR(100),
    MaidenName NVARCHAR(100),
    POB NVARCHAR(100),
    Birthplace NVARCHAR(100),
    Street NVARCHAR(100),
    City NVARCHAR(100),
    State NVARCHAR(100),
    Zip NVARCHAR(20),
    ResidenceCounty NVARCHAR(100),
    PrevMarriageLocation NVARCHAR(100),
    ApproximateEndDate NVARCHAR(100),
    FelonyLocation NVARCHAR(100),
    CourtType NVARCHAR(100),
    ProofDescription NVARCHAR(100),
    BirthCounty NVARCHAR(100),
    BirthCity NVARCHAR(100),
    TelephoneNumber NVARCHAR(100),
    EmailAddress NVARCHAR(100),
    PreviousPartner NVARCHAR(100),
    ProofTypeID NVARCHAR(100),
    RaceID NVARCHAR(100),
    EndReasonID NVARCHAR(100),
    MarriageCount NVARCHAR(100),
    College NVARCHAR(100),
    Education NVARCHAR(100),
    Gender NVARCHAR(100),
    ProofAge NVARCHAR(100),
    Classification NVARCHAR(100),
    DOB NVARCHAR(100),
    DateEnded NVARCHAR(100),
    HasFelonyConviction BIT,
    IsFirstMarriage BIT,
    OtherNotMarried BIT,
    VoluntaryContribution BIT,
    EitherMarried BIT,
    RelatedToApplicant BIT,
    DelinquentSupport BIT,
    DivorcedLast30 BIT
)
;

-- MarriagePartyParents rows (Domain.MarriagePartyParent)
CREATE TABLE MarriagePartyParents (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    PartyID INT,
    Type INT,
    FullName NVARCHAR(100),
    FirstName NVARCHAR(100),
    MiddleName NVARCHAR(100),
    LastName NVARCHAR(100),
    MaidenName NVARCHAR(100),
    POB NVARCHAR(100),
    Location NVARCHAR(100),
    Address NVARCHAR(100),
    City NVARCHAR(100),
    State NVARCHAR(100),
    Zip NVARCHAR(20)
)
;

-- MarriageWitnesses rows (Domain.MarriageWitness)
CREATE TABLE MarriageWitnesses (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    LicenseID INT,
    WitnessType INT,
    FullName NVARCHAR(100),
    Street NVARCHAR(100),
    City NVARCHAR(100),
    State NVARCHAR(100),
    Zip NVARCHAR(20),
    Title NVARCHAR(100)
)
;

-- BookVault rows (Domain.BookVaultListing)
CREATE TABLE BookVault (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    Name NVARCHAR(100),
    ParentID INT
)
;

-- BookVaultImages rows (Domain.BookVaultImage)
CREATE TABLE BookVaultImages (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    BookVaultListingID INT,
    FileName NVARCHAR(100),
    RelativePath NVARCHAR(100),
    PageNumber INT
)
;

-- HistoricalIndexListings rows (Domain.HistoricalIndexListing)
CREATE TABLE HistoricalIndexListings (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    Name NVARCHAR(100),
    ParentID INT
)
;

-- HistoricalIndexImages rows (Domain.HistoricalIndexImage)
CREATE TABLE HistoricalIndexImages (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    IndexListingID INT,
    FileName NVARCHAR(100),
    RelativePath NVARCHAR(100),
    PageNumber INT
)
;
