-- The program's database: the tables it reads and writes but does not create itself.
-- RawIPMs it creates at start, and it adds eMedRenalFlag, Address2 and Address3 to PatientIFs.
CREATE TABLE Options (Description nvarchar(50) NOT NULL, Contents nvarchar(255) NULL, UserName nvarchar(50) NULL)

CREATE TABLE PatientIFs (Chart nvarchar(50) NOT NULL, PatName nvarchar(100) NULL, PatSurName nvarchar(50) NULL, PatForeName nvarchar(50) NULL,
  Sex nvarchar(10) NULL, DoB datetime NULL, Ward nvarchar(50) NULL, Clinician nvarchar(50) NULL, GP nvarchar(50) NULL,
  Address0 nvarchar(50) NULL, Address1 nvarchar(50) NULL, DateTimeAmended datetime NULL, NewEntry int NULL, Entity nvarchar(50) NULL)

CREATE TABLE POCTPatientTemp (Chart nvarchar(50) NOT NULL, ForeName nvarchar(50) NULL, SurName nvarchar(50) NULL, AlternateID nvarchar(50) NULL,
  AccountNo nvarchar(50) NULL, Visit nvarchar(50) NULL, Sex nvarchar(10) NULL, DoB datetime NULL, Location nvarchar(50) NULL,
  Doctor nvarchar(50) NULL, DateTimeOfRecord datetime NULL)

CREATE TABLE POCTPatientLive (Chart nvarchar(50) NOT NULL, ForeName nvarchar(50) NULL, SurName nvarchar(50) NULL, AlternateID nvarchar(50) NULL,
  AccountNo nvarchar(50) NULL, Visit nvarchar(50) NULL, Sex nvarchar(10) NULL, DoB datetime NULL, Location nvarchar(50) NULL,
  Doctor nvarchar(50) NULL, DateTimeOfRecord datetime NULL)

CREATE TABLE POCTPatients (Chart nvarchar(50) NOT NULL, ForeName nvarchar(50) NULL, Surname nvarchar(50) NULL, AlternateID nvarchar(50) NULL,
  AccountNo nvarchar(50) NULL, Visit nvarchar(50) NULL, Sex nvarchar(10) NULL, DOB datetime NULL, Location nvarchar(50) NULL,
  Doctor nvarchar(50) NULL, DateTimeOfRecord datetime NULL)

CREATE TABLE gps (Code nvarchar(50) NOT NULL, Text nvarchar(100) NULL)

CREATE TABLE Clinicians (Code nvarchar(50) NOT NULL, Text nvarchar(100) NULL)

CREATE TABLE Wards (Code nvarchar(50) NOT NULL, Text nvarchar(100) NULL)

CREATE TABLE HL7OptionInUse (Code nvarchar(50) NULL, Description nvarchar(100) NULL, ListType nvarchar(50) NULL,
  ApplicationType nvarchar(50) NULL, InUse int NOT NULL DEFAULT 0)
