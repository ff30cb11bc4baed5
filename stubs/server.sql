-- Stand-in for the records server's database: the tables the server's stored procedures read
-- and those procedures, named and with parameters named as BrateBex passes them. Loading this
-- file empties the tables. Procedures keep the sql_mode they were created under, so values that
-- are not numbers or dates compare as no match instead of failing the call.
SET SESSION sql_mode = 'NO_ENGINE_SUBSTITUTION';

DROP TABLE IF EXISTS PalmFields, Codes, FingerFields, Searchs, SearchCriteria, Records, RecordValues, UserRights, Prints;

-- The fields a database shows on the handheld; CT_ID names the code table of a SingleSelectList.
CREATE TABLE PalmFields (
    PF_ID INT AUTO_INCREMENT PRIMARY KEY,
    D_ID INT NOT NULL,
    F_ID INT NOT NULL,
    FieldTypeCode VARCHAR(32) NOT NULL,
    Prompt VARCHAR(64) NOT NULL,
    Tag VARCHAR(64) NOT NULL,
    CT_ID INT NULL,
    MaxLen INT NOT NULL DEFAULT 0,
    DisplayOrder INT NOT NULL DEFAULT 0,
    Disabled TINYINT NOT NULL DEFAULT 0
);

-- The codes of each code table, per location.
CREATE TABLE Codes (
    C_ID INT AUTO_INCREMENT PRIMARY KEY,
    CT_ID INT NOT NULL,
    LocationCode VARCHAR(32) NOT NULL,
    Code VARCHAR(32) NOT NULL,
    Description VARCHAR(64) NOT NULL,
    Disabled TINYINT NOT NULL DEFAULT 0
);

-- The fingerprint image field of a database, where it has one.
CREATE TABLE FingerFields (
    D_ID INT NOT NULL,
    ImageD_ID INT NOT NULL,
    ImageF_ID INT NOT NULL,
    ImagePrompt VARCHAR(64) NOT NULL,
    ImageTag VARCHAR(64) NOT NULL
);

-- A search and the database its criteria were last saved for.
CREATE TABLE Searchs (
    SearchId INT AUTO_INCREMENT PRIMARY KEY,
    Top_D_ID INT NULL,
    D_ID INT NULL
);

-- One criterion of a search: a single value (Val2 NULL) or a range from Val1 to Val2.
CREATE TABLE SearchCriteria (
    SearchId INT NOT NULL,
    D_ID INT NULL,
    F_ID INT NOT NULL,
    Val1 VARCHAR(255) NOT NULL,
    Val2 VARCHAR(255) NULL
);

-- Records of each database, with one value per field as it was entered.
CREATE TABLE Records (
    R_ID INT AUTO_INCREMENT PRIMARY KEY,
    D_ID INT NOT NULL
);

CREATE TABLE RecordValues (
    R_ID INT NOT NULL,
    F_ID INT NOT NULL,
    Value VARCHAR(255) NOT NULL,
    PRIMARY KEY (R_ID, F_ID)
);

-- The rights a user holds at a location for a database.
CREATE TABLE UserRights (
    LocationCode VARCHAR(32) NOT NULL,
    UserName VARCHAR(64) NOT NULL,
    SecurityActionCode VARCHAR(32) NOT NULL,
    D_ID INT NOT NULL
);

-- The stored fingerprint images of a record, per finger.
CREATE TABLE Prints (
    R_ID INT NOT NULL,
    Finger VARCHAR(8) NOT NULL,
    Image LONGBLOB NOT NULL
);

DELIMITER //

CREATE OR REPLACE PROCEDURE PalmFieldsRetrieveByDB(IN D_ID VARCHAR(255))
BEGIN
    SELECT pf.PF_ID, pf.F_ID, pf.FieldTypeCode, pf.Prompt, pf.Disabled, pf.DisplayOrder, pf.Tag, pf.CT_ID, pf.MaxLen
    FROM PalmFields pf WHERE pf.D_ID = D_ID ORDER BY pf.DisplayOrder, pf.PF_ID;
END //

CREATE OR REPLACE PROCEDURE CodeRetrieveAllSorted(IN LocationCode VARCHAR(255), IN CT_ID VARCHAR(255))
BEGIN
    SELECT c.C_ID, c.Code, c.Description, c.Disabled
    FROM Codes c WHERE c.CT_ID = CT_ID AND c.LocationCode = LocationCode ORDER BY c.Description, c.C_ID;
END //

CREATE OR REPLACE PROCEDURE PalmFingerFieldsRetrieve(IN D_ID VARCHAR(255))
BEGIN
    SELECT ff.ImageD_ID, ff.ImageF_ID, ff.ImagePrompt, ff.ImageTag FROM FingerFields ff WHERE ff.D_ID = D_ID;
END //

CREATE OR REPLACE PROCEDURE SearchsCreate(IN Top_D_ID VARCHAR(255), OUT SearchId INT)
BEGIN
    INSERT INTO Searchs (Top_D_ID) VALUES (Top_D_ID);
    SET SearchId = LAST_INSERT_ID();
END //

CREATE OR REPLACE PROCEDURE SearchsDelete(IN SearchId VARCHAR(255))
BEGIN
    DELETE c FROM SearchCriteria c WHERE c.SearchId = SearchId;
    DELETE s FROM Searchs s WHERE s.SearchId = SearchId;
END //

DELIMITER ;
