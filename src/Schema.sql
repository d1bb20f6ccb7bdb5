-- The destination records database: every table and column that the conversions, modConversion
-- and ConversionStorage use. Run it once on an empty database (sqlcmd -d <database> -i Schema.sql).
CREATE TABLE Options (OptionKey varchar(50) NOT NULL PRIMARY KEY, OptionValue varchar(255) NULL);
CREATE TABLE Departments (DepartmentID int IDENTITY(1,1) PRIMARY KEY, DepartmentName varchar(50) NOT NULL);
CREATE TABLE Users (UserID int IDENTITY(1,1) PRIMARY KEY, UserName varchar(50) NOT NULL);
CREATE TABLE States (StateID int IDENTITY(1,1) PRIMARY KEY, StateCode varchar(2) NOT NULL, StateName varchar(50) NOT NULL);
CREATE TABLE Cities (CityID int IDENTITY(1,1) PRIMARY KEY, CityName varchar(100) NOT NULL);
CREATE TABLE Subdivisions (SubdivisionID int IDENTITY(1,1) PRIMARY KEY, CityID int NOT NULL, SubCode varchar(10) NOT NULL,
    SubdivisionName varchar(70) NOT NULL);
CREATE TABLE Documents (DocumentID int IDENTITY(1,1) PRIMARY KEY, DocNumber varchar(20) NOT NULL, DepartmentID int NOT NULL,
    DocDate datetime NULL, RecordDateTime datetime NULL, Consideration decimal(18,2) NULL, Notes varchar(max) NULL,
    CreatorID int NULL, CreateDateTime datetime NULL, LastModDateTime datetime NULL, DateReturned datetime NULL,
    DateValidated datetime NULL, Pages int NULL, CustID int NULL, UCCDesc varchar(255) NULL, ReturnTo varchar(100) NULL,
    ReturnAddress1 varchar(100) NULL, ReturnAddress2 varchar(100) NULL, ReturnCity varchar(100) NULL,
    ReturnState varchar(50) NULL, ReturnZip varchar(10) NULL, FileNumber varchar(50) NULL, OldDocNumber varchar(50) NULL,
    Paid decimal(18,2) NULL, eVendorID int NULL, ReceivedFrom varchar(100) NULL, TitleNumber varchar(50) NULL,
    ReleasedBy varchar(100) NULL, ReceiptID int NULL);
CREATE TABLE EventLog (EventLogID int IDENTITY(1,1) PRIMARY KEY, Title varchar(50) NULL, UserID int NULL,
    EventDateTime datetime NULL, Details varchar(max) NULL, ItemType int NULL, ItemID int NULL,
    Workstation varchar(50) NULL, WorkflowTaskID int NULL);
CREATE TABLE Instruments (InstrumentID int IDENTITY(1,1) PRIMARY KEY, Name varchar(100) NULL, Code varchar(20) NULL,
    IsDocumentType bit NULL, Active bit NULL, CanRelease bit NULL, BookTypeID int NULL, Party1 varchar(50) NULL,
    Party2 varchar(50) NULL);
CREATE TABLE DocInstruments (DocInstrumentID int IDENTITY(1,1) PRIMARY KEY, DocID int NOT NULL, InstrumentID int NOT NULL,
    Book varchar(20) NULL, Page varchar(20) NULL, IsPrimary bit NULL);
CREATE TABLE Images (ImageID int IDENTITY(1,1) PRIMARY KEY, DocID int NOT NULL, RelativePath varchar(255) NULL,
    FileName varchar(255) NULL, PageNumber int NULL);
CREATE TABLE Receipts (ReceiptID int IDENTITY(1,1) PRIMARY KEY, ReceiptNumber varchar(20) NULL, ReceiptDateTime datetime NULL,
    Memo varchar(255) NULL, CustomerID int NULL, CustomerName varchar(100) NULL, Amount decimal(18,2) NULL);
CREATE TABLE ReceiptItems (ReceiptItemID int IDENTITY(1,1) PRIMARY KEY, ReceiptID int NULL, DocID int NULL,
    InstrumentID int NULL, ChargeTotal decimal(18,2) NULL);
CREATE TABLE Transactions (TransactionID int IDENTITY(1,1) PRIMARY KEY, ReceiptID int NULL, ReceiptItemID int NULL,
    DocID int NULL, AccountID int NULL, Amount decimal(18,2) NULL, PaymentType varchar(20) NULL);
CREATE TABLE Parties (PartyID int IDENTITY(1,1) PRIMARY KEY, DocumentID int NOT NULL, PartyName varchar(70) NULL,
    PartyType int NULL, SortOrder int NULL);
CREATE TABLE Legals (LegalID int IDENTITY(1,1) PRIMARY KEY, DocID int NOT NULL, CityID int NULL, SubdivisionID int NULL,
    Lot varchar(20) NULL, Block varchar(20) NULL, Twp varchar(20) NULL, Rge varchar(20) NULL, Sec varchar(20) NULL,
    Legal varchar(max) NULL, Notes varchar(max) NULL, Custom1 varchar(100) NULL, Custom2 varchar(100) NULL,
    Custom3 varchar(100) NULL, LegalSort int NULL, SurveyName varchar(100) NULL, AbstractNumber int NULL, Page int NULL,
    LegalCompare int NULL);
CREATE TABLE PartyAddresses (PartyAddressID int IDENTITY(1,1) PRIMARY KEY, PartyID int NOT NULL, Address1 varchar(100) NULL,
    Address2 varchar(100) NULL, City varchar(100) NULL, State varchar(50) NULL, Zip varchar(10) NULL);
CREATE TABLE RelatedDocs (RelatedDocsID int IDENTITY(1,1) PRIMARY KEY, RelatedDocID int NULL, DocID int NOT NULL,
    RelatedDocNumber varchar(20) NULL, PartialRelease bit NULL, FullRelease bit NULL, Released bit NULL);
CREATE TABLE AssessorNumbers (AssessorNumberID int IDENTITY(1,1) PRIMARY KEY, DocID int NOT NULL,
    AssessorNumber varchar(50) NULL, FromReceipt bit NULL);
CREATE TABLE Customers (CustomerID int IDENTITY(1,1) PRIMARY KEY, Name varchar(100) NULL, Address1 varchar(100) NULL,
    Address2 varchar(100) NULL, City varchar(100) NULL, State varchar(50) NULL, Zip varchar(10) NULL,
    Credit decimal(18,2) NULL, Debit decimal(18,2) NULL, Active bit NULL, PrintReturnLabels bit NULL,
    ExternalID varchar(50) NULL);
CREATE TABLE PartyLookup (PartyLookupID int IDENTITY(1,1) PRIMARY KEY, PartyName varchar(100) NULL,
    Address1 varchar(100) NULL, Address2 varchar(100) NULL, City varchar(100) NULL, State varchar(50) NULL,
    Zip varchar(10) NULL, PartyCode varchar(6) NULL);
CREATE TABLE MarriageLicenses (LicenseID int IDENTITY(1,1) PRIMARY KEY, DocID int NULL, ReceiptID int NULL,
    LicenseNumber varchar(20) NULL, IssuedBy int NULL, ApplicationDate datetime NULL, IssuedByCounty varchar(50) NULL,
    CeremonyCounty varchar(50) NULL, CeremonyType varchar(50) NULL, RecordedDocID int NULL, AreApplicantsRelated bit NULL,
    HowRelated varchar(100) NULL, IssuedByTitle varchar(50) NULL, MarriageLocation varchar(100) NULL,
    CeremonyCity varchar(100) NULL, CeremonyState varchar(50) NULL, RecordedByTitle varchar(50) NULL,
    MarriageDate datetime NULL, ResidenceStreet varchar(100) NULL, ResidenceCity varchar(100) NULL, ResidenceState int NULL,
    ResidenceZip varchar(10) NULL, RecordedDate datetime NULL);
CREATE TABLE MarriageParties (PartyID int IDENTITY(1,1) PRIMARY KEY, LicenseID int NULL, Type int NULL,
    LastName varchar(50) NULL, FirstName varchar(50) NULL, MiddleName varchar(50) NULL, MarriageCount int NULL,
    CourtType varchar(50) NULL, ResidenceCounty varchar(50) NULL, BirthPlace varchar(100) NULL, RaceID int NULL,
    DateEnded datetime NULL, EndReasonID int NULL, MaidenName varchar(50) NULL, MaritalStatus varchar(50) NULL,
    ProofDescription varchar(100) NULL, MaritalStatusID int NULL, SSN varchar(11) NULL,
    PreviousMarriageLocation varchar(100) NULL, FatherBirthLocation varchar(100) NULL, FatherName varchar(100) NULL,
    FatherPOB int NULL, MotherBirthLocation varchar(100) NULL, MotherName varchar(100) NULL, MotherPOB int NULL,
    Street varchar(100) NULL, City varchar(100) NULL, State int NULL, Zip varchar(10) NULL, AltCity varchar(100) NULL,
    AltCounty varchar(50) NULL, BirthName varchar(100) NULL, AltFirstName varchar(50) NULL, AltMiddleName varchar(50) NULL,
    AltLastName varchar(50) NULL, FelonyLocation varchar(100) NULL, HasFelonyConviction varchar(1) NULL);
CREATE TABLE MarriageEndReasons (EndReasonID int IDENTITY(1,1) PRIMARY KEY, Reason varchar(100) NULL, Active bit NULL);
CREATE TABLE MarriageRaces (RaceID int IDENTITY(1,1) PRIMARY KEY, Race varchar(50) NULL, Active bit NULL);
CREATE TABLE MarriagePartyParents (ParentID int IDENTITY(1,1) PRIMARY KEY, PartyID int NOT NULL, FirstName varchar(50) NULL,
    MiddleName varchar(50) NULL, LastName varchar(50) NULL, Type int NULL);
CREATE TABLE MarriageWitnesses (WitnessID int IDENTITY(1,1) PRIMARY KEY, LicenseID int NULL, Name varchar(100) NULL,
    Title varchar(50) NULL, Street varchar(100) NULL, Type int NULL, CredentialsRecorded varchar(100) NULL);
