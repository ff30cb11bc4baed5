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

-- A date as the handheld enters it (12/25/2006, 12/25/2006 23:59) or as ISO; NULL when neither.
CREATE OR REPLACE FUNCTION SearchDate(Value VARCHAR(255)) RETURNS DATETIME DETERMINISTIC
    RETURN COALESCE(STR_TO_DATE(Value, '%m/%d/%Y %H:%i:%s'), STR_TO_DATE(Value, '%Y-%m-%d %H:%i:%s')) //

-- Lists the records of database ForD_ID that are in the connection's RecordPick table: R_ID,
-- then one column per palm field of that database, named by its Tag.
CREATE OR REPLACE PROCEDURE RecordsListPicked(IN ForD_ID VARCHAR(255))
BEGIN
    SELECT GROUP_CONCAT(CONCAT(', MAX(CASE WHEN v.F_ID = ', pf.F_ID, ' THEN v.Value END) AS `', REPLACE(pf.Tag, '`', '``'), '`')
        ORDER BY pf.DisplayOrder, pf.PF_ID SEPARATOR '')
    INTO @RecordsColumns FROM PalmFields pf WHERE pf.D_ID = ForD_ID;
    SET @RecordsSql = CONCAT('SELECT r.R_ID', IFNULL(@RecordsColumns, ''),
        ' FROM Records r JOIN RecordPick p ON p.R_ID = r.R_ID LEFT JOIN RecordValues v ON v.R_ID = r.R_ID',
        ' WHERE r.D_ID = ? GROUP BY r.R_ID ORDER BY r.R_ID');
    SET @RecordsD_ID = ForD_ID;
    PREPARE RecordsStatement FROM @RecordsSql;
    EXECUTE RecordsStatement USING @RecordsD_ID;
    DEALLOCATE PREPARE RecordsStatement;
END //

-- Starts a new search of the search's criteria for database D_ID.
CREATE OR REPLACE PROCEDURE SearchsDeleteByD_ID(IN SearchId VARCHAR(255), IN D_ID VARCHAR(255))
BEGIN
    DELETE c FROM SearchCriteria c WHERE c.SearchId = SearchId AND c.D_ID = D_ID;
    UPDATE Searchs s SET s.D_ID = D_ID WHERE s.SearchId = SearchId;
END //

-- Stores criterion number Slot when it is among the first Count of the call.
CREATE OR REPLACE PROCEDURE SearchsCriterionAdd(IN ForSearchId VARCHAR(255), IN Count INT, IN Slot INT,
    IN ForF_ID VARCHAR(255), IN Value1 VARCHAR(255), IN Value2 VARCHAR(255))
BEGIN
    IF Slot <= Count THEN
        INSERT INTO SearchCriteria (SearchId, D_ID, F_ID, Val1, Val2)
        SELECT s.SearchId, s.D_ID, ForF_ID, Value1, Value2 FROM Searchs s WHERE s.SearchId = ForSearchId;
    END IF;
END //

CREATE OR REPLACE PROCEDURE SearchsInsert(IN SearchId VARCHAR(255), IN NumberInserting INT,
    IN F_ID1 VARCHAR(255), IN F_ID1Val VARCHAR(255),
    IN F_ID2 VARCHAR(255), IN F_ID2Val VARCHAR(255),
    IN F_ID3 VARCHAR(255), IN F_ID3Val VARCHAR(255),
    IN F_ID4 VARCHAR(255), IN F_ID4Val VARCHAR(255),
    IN F_ID5 VARCHAR(255), IN F_ID5Val VARCHAR(255),
    IN F_ID6 VARCHAR(255), IN F_ID6Val VARCHAR(255),
    IN F_ID7 VARCHAR(255), IN F_ID7Val VARCHAR(255),
    IN F_ID8 VARCHAR(255), IN F_ID8Val VARCHAR(255),
    IN F_ID9 VARCHAR(255), IN F_ID9Val VARCHAR(255),
    IN F_ID10 VARCHAR(255), IN F_ID10Val VARCHAR(255),
    IN F_ID11 VARCHAR(255), IN F_ID11Val VARCHAR(255),
    IN F_ID12 VARCHAR(255), IN F_ID12Val VARCHAR(255),
    IN F_ID13 VARCHAR(255), IN F_ID13Val VARCHAR(255),
    IN F_ID14 VARCHAR(255), IN F_ID14Val VARCHAR(255),
    IN F_ID15 VARCHAR(255), IN F_ID15Val VARCHAR(255),
    IN F_ID16 VARCHAR(255), IN F_ID16Val VARCHAR(255),
    IN F_ID17 VARCHAR(255), IN F_ID17Val VARCHAR(255),
    IN F_ID18 VARCHAR(255), IN F_ID18Val VARCHAR(255),
    IN F_ID19 VARCHAR(255), IN F_ID19Val VARCHAR(255),
    IN F_ID20 VARCHAR(255), IN F_ID20Val VARCHAR(255))
BEGIN
    CALL SearchsCriterionAdd(SearchId, NumberInserting, 1, F_ID1, F_ID1Val, NULL);
    CALL SearchsCriterionAdd(SearchId, NumberInserting, 2, F_ID2, F_ID2Val, NULL);
    CALL SearchsCriterionAdd(SearchId, NumberInserting, 3, F_ID3, F_ID3Val, NULL);
    CALL SearchsCriterionAdd(SearchId, NumberInserting, 4, F_ID4, F_ID4Val, NULL);
    CALL SearchsCriterionAdd(SearchId, NumberInserting, 5, F_ID5, F_ID5Val, NULL);
    CALL SearchsCriterionAdd(SearchId, NumberInserting, 6, F_ID6, F_ID6Val, NULL);
    CALL SearchsCriterionAdd(SearchId, NumberInserting, 7, F_ID7, F_ID7Val, NULL);
    CALL SearchsCriterionAdd(SearchId, NumberInserting, 8, F_ID8, F_ID8Val, NULL);
    CALL SearchsCriterionAdd(SearchId, NumberInserting, 9, F_ID9, F_ID9Val, NULL);
    CALL SearchsCriterionAdd(SearchId, NumberInserting, 10, F_ID10, F_ID10Val, NULL);
    CALL SearchsCriterionAdd(SearchId, NumberInserting, 11, F_ID11, F_ID11Val, NULL);
    CALL SearchsCriterionAdd(SearchId, NumberInserting, 12, F_ID12, F_ID12Val, NULL);
    CALL SearchsCriterionAdd(SearchId, NumberInserting, 13, F_ID13, F_ID13Val, NULL);
    CALL SearchsCriterionAdd(SearchId, NumberInserting, 14, F_ID14, F_ID14Val, NULL);
    CALL SearchsCriterionAdd(SearchId, NumberInserting, 15, F_ID15, F_ID15Val, NULL);
    CALL SearchsCriterionAdd(SearchId, NumberInserting, 16, F_ID16, F_ID16Val, NULL);
    CALL SearchsCriterionAdd(SearchId, NumberInserting, 17, F_ID17, F_ID17Val, NULL);
    CALL SearchsCriterionAdd(SearchId, NumberInserting, 18, F_ID18, F_ID18Val, NULL);
    CALL SearchsCriterionAdd(SearchId, NumberInserting, 19, F_ID19, F_ID19Val, NULL);
    CALL SearchsCriterionAdd(SearchId, NumberInserting, 20, F_ID20, F_ID20Val, NULL);
END //

CREATE OR REPLACE PROCEDURE SearchsRangeInsert(IN SearchId VARCHAR(255), IN NumberInserting INT,
    IN F_ID1 VARCHAR(255), IN F_ID1Val1 VARCHAR(255), IN F_ID1Val2 VARCHAR(255),
    IN F_ID2 VARCHAR(255), IN F_ID2Val1 VARCHAR(255), IN F_ID2Val2 VARCHAR(255),
    IN F_ID3 VARCHAR(255), IN F_ID3Val1 VARCHAR(255), IN F_ID3Val2 VARCHAR(255),
    IN F_ID4 VARCHAR(255), IN F_ID4Val1 VARCHAR(255), IN F_ID4Val2 VARCHAR(255),
    IN F_ID5 VARCHAR(255), IN F_ID5Val1 VARCHAR(255), IN F_ID5Val2 VARCHAR(255),
    IN F_ID6 VARCHAR(255), IN F_ID6Val1 VARCHAR(255), IN F_ID6Val2 VARCHAR(255),
    IN F_ID7 VARCHAR(255), IN F_ID7Val1 VARCHAR(255), IN F_ID7Val2 VARCHAR(255),
    IN F_ID8 VARCHAR(255), IN F_ID8Val1 VARCHAR(255), IN F_ID8Val2 VARCHAR(255),
    IN F_ID9 VARCHAR(255), IN F_ID9Val1 VARCHAR(255), IN F_ID9Val2 VARCHAR(255),
    IN F_ID10 VARCHAR(255), IN F_ID10Val1 VARCHAR(255), IN F_ID10Val2 VARCHAR(255),
    IN F_ID11 VARCHAR(255), IN F_ID11Val1 VARCHAR(255), IN F_ID11Val2 VARCHAR(255),
    IN F_ID12 VARCHAR(255), IN F_ID12Val1 VARCHAR(255), IN F_ID12Val2 VARCHAR(255),
    IN F_ID13 VARCHAR(255), IN F_ID13Val1 VARCHAR(255), IN F_ID13Val2 VARCHAR(255),
    IN F_ID14 VARCHAR(255), IN F_ID14Val1 VARCHAR(255), IN F_ID14Val2 VARCHAR(255),
    IN F_ID15 VARCHAR(255), IN F_ID15Val1 VARCHAR(255), IN F_ID15Val2 VARCHAR(255),
    IN F_ID16 VARCHAR(255), IN F_ID16Val1 VARCHAR(255), IN F_ID16Val2 VARCHAR(255),
    IN F_ID17 VARCHAR(255), IN F_ID17Val1 VARCHAR(255), IN F_ID17Val2 VARCHAR(255),
    IN F_ID18 VARCHAR(255), IN F_ID18Val1 VARCHAR(255), IN F_ID18Val2 VARCHAR(255),
    IN F_ID19 VARCHAR(255), IN F_ID19Val1 VARCHAR(255), IN F_ID19Val2 VARCHAR(255),
    IN F_ID20 VARCHAR(255), IN F_ID20Val1 VARCHAR(255), IN F_ID20Val2 VARCHAR(255))
BEGIN
    CALL SearchsCriterionAdd(SearchId, NumberInserting, 1, F_ID1, F_ID1Val1, F_ID1Val2);
    CALL SearchsCriterionAdd(SearchId, NumberInserting, 2, F_ID2, F_ID2Val1, F_ID2Val2);
    CALL SearchsCriterionAdd(SearchId, NumberInserting, 3, F_ID3, F_ID3Val1, F_ID3Val2);
    CALL SearchsCriterionAdd(SearchId, NumberInserting, 4, F_ID4, F_ID4Val1, F_ID4Val2);
    CALL SearchsCriterionAdd(SearchId, NumberInserting, 5, F_ID5, F_ID5Val1, F_ID5Val2);
    CALL SearchsCriterionAdd(SearchId, NumberInserting, 6, F_ID6, F_ID6Val1, F_ID6Val2);
    CALL SearchsCriterionAdd(SearchId, NumberInserting, 7, F_ID7, F_ID7Val1, F_ID7Val2);
    CALL SearchsCriterionAdd(SearchId, NumberInserting, 8, F_ID8, F_ID8Val1, F_ID8Val2);
    CALL SearchsCriterionAdd(SearchId, NumberInserting, 9, F_ID9, F_ID9Val1, F_ID9Val2);
    CALL SearchsCriterionAdd(SearchId, NumberInserting, 10, F_ID10, F_ID10Val1, F_ID10Val2);
    CALL SearchsCriterionAdd(SearchId, NumberInserting, 11, F_ID11, F_ID11Val1, F_ID11Val2);
    CALL SearchsCriterionAdd(SearchId, NumberInserting, 12, F_ID12, F_ID12Val1, F_ID12Val2);
    CALL SearchsCriterionAdd(SearchId, NumberInserting, 13, F_ID13, F_ID13Val1, F_ID13Val2);
    CALL SearchsCriterionAdd(SearchId, NumberInserting, 14, F_ID14, F_ID14Val1, F_ID14Val2);
    CALL SearchsCriterionAdd(SearchId, NumberInserting, 15, F_ID15, F_ID15Val1, F_ID15Val2);
    CALL SearchsCriterionAdd(SearchId, NumberInserting, 16, F_ID16, F_ID16Val1, F_ID16Val2);
    CALL SearchsCriterionAdd(SearchId, NumberInserting, 17, F_ID17, F_ID17Val1, F_ID17Val2);
    CALL SearchsCriterionAdd(SearchId, NumberInserting, 18, F_ID18, F_ID18Val1, F_ID18Val2);
    CALL SearchsCriterionAdd(SearchId, NumberInserting, 19, F_ID19, F_ID19Val1, F_ID19Val2);
    CALL SearchsCriterionAdd(SearchId, NumberInserting, 20, F_ID20, F_ID20Val1, F_ID20Val2);
END //

-- The records of the search's database that meet every criterion of the search: a single value
-- equals the record's value; a range holds it, as numbers for Numeric fields, else as dates.
CREATE OR REPLACE PROCEDURE SearchsRetrieve(IN SearchId VARCHAR(255))
BEGIN
    DECLARE ForD_ID VARCHAR(255);
    SELECT s.D_ID INTO ForD_ID FROM Searchs s WHERE s.SearchId = SearchId;
    CREATE TEMPORARY TABLE IF NOT EXISTS RecordPick (R_ID INT PRIMARY KEY);
    DELETE FROM RecordPick;
    INSERT INTO RecordPick (R_ID)
    SELECT r.R_ID FROM Records r WHERE r.D_ID = ForD_ID AND NOT EXISTS (
        SELECT 1 FROM SearchCriteria c
        LEFT JOIN PalmFields pf ON pf.D_ID = ForD_ID AND pf.F_ID = c.F_ID
        LEFT JOIN RecordValues v ON v.R_ID = r.R_ID AND v.F_ID = c.F_ID
        WHERE c.SearchId = SearchId AND c.D_ID = ForD_ID AND IFNULL(CASE
            WHEN c.Val2 IS NULL THEN v.Value = c.Val1
            WHEN pf.FieldTypeCode = 'Numeric' THEN
                CAST(v.Value AS DECIMAL(38, 10)) BETWEEN CAST(c.Val1 AS DECIMAL(38, 10)) AND CAST(c.Val2 AS DECIMAL(38, 10))
            ELSE SearchDate(v.Value) BETWEEN SearchDate(c.Val1) AND SearchDate(c.Val2) END, 0) = 0);
    CALL RecordsListPicked(ForD_ID);
END //

-- Selects 0 when the user holds the right at the location for the database, else 1.
CREATE OR REPLACE PROCEDURE GroupActionsCheckUserEx(IN LocationCode VARCHAR(255), IN UserName VARCHAR(255),
    IN SecurityActionCode VARCHAR(255), IN D_ID VARCHAR(255))
BEGIN
    SELECT IF(EXISTS(SELECT 1 FROM UserRights u WHERE u.LocationCode = LocationCode AND u.UserName = UserName
        AND u.SecurityActionCode = SecurityActionCode AND u.D_ID = D_ID), 0, 1) AS Result;
END //

-- Removes the record of database D_ID with its values and prints.
CREATE OR REPLACE PROCEDURE DatabasesExpungeRecEX(IN LocationCode VARCHAR(255), IN UserName VARCHAR(255),
    IN D_ID VARCHAR(255), IN R_ID VARCHAR(255), IN ExpungeCode VARCHAR(255))
BEGIN
    DELETE v FROM RecordValues v JOIN Records r ON r.R_ID = v.R_ID WHERE r.R_ID = R_ID AND r.D_ID = D_ID;
    DELETE p FROM Prints p JOIN Records r ON r.R_ID = p.R_ID WHERE r.R_ID = R_ID AND r.D_ID = D_ID;
    DELETE r FROM Records r WHERE r.R_ID = R_ID AND r.D_ID = D_ID;
END //

-- The record RecordId of database TopD_ID.
CREATE OR REPLACE PROCEDURE RecordRetrieveId(IN TopD_ID VARCHAR(255), IN RecordId VARCHAR(255))
BEGIN
    CREATE TEMPORARY TABLE IF NOT EXISTS RecordPick (R_ID INT PRIMARY KEY);
    DELETE FROM RecordPick;
    INSERT INTO RecordPick (R_ID) SELECT r.R_ID FROM Records r WHERE r.R_ID = RecordId;
    CALL RecordsListPicked(TopD_ID);
END //

-- The records of database TopD_ID among the first NumRIDs of the ids R_ID, R_ID2 ... R_ID10.
CREATE OR REPLACE PROCEDURE RecordRetrieveGroup(IN TopD_ID VARCHAR(255), IN NumRIDs INT,
    IN R_ID VARCHAR(255), IN R_ID2 VARCHAR(255), IN R_ID3 VARCHAR(255), IN R_ID4 VARCHAR(255), IN R_ID5 VARCHAR(255), IN R_ID6 VARCHAR(255), IN R_ID7 VARCHAR(255), IN R_ID8 VARCHAR(255), IN R_ID9 VARCHAR(255), IN R_ID10 VARCHAR(255))
BEGIN
    CREATE TEMPORARY TABLE IF NOT EXISTS RecordPick (R_ID INT PRIMARY KEY);
    DELETE FROM RecordPick;
    INSERT INTO RecordPick (R_ID) SELECT r.R_ID FROM Records r WHERE r.R_ID IN (
        IF(NumRIDs >= 1, R_ID, NULL),
        IF(NumRIDs >= 2, R_ID2, NULL),
        IF(NumRIDs >= 3, R_ID3, NULL),
        IF(NumRIDs >= 4, R_ID4, NULL),
        IF(NumRIDs >= 5, R_ID5, NULL),
        IF(NumRIDs >= 6, R_ID6, NULL),
        IF(NumRIDs >= 7, R_ID7, NULL),
        IF(NumRIDs >= 8, R_ID8, NULL),
        IF(NumRIDs >= 9, R_ID9, NULL),
        IF(NumRIDs >= 10, R_ID10, NULL));
    CALL RecordsListPicked(TopD_ID);
END //

-- Stands in for the print matcher: the records of database TopD_ID whose stored print of that
-- finger holds the same image bytes.
CREATE OR REPLACE PROCEDURE SearchFingerprint(IN TopD_ID VARCHAR(255), IN Finger VARCHAR(255), IN Image LONGBLOB)
BEGIN
    SELECT p.R_ID FROM Prints p JOIN Records r ON r.R_ID = p.R_ID
    WHERE r.D_ID = TopD_ID AND p.Finger = Finger AND p.Image = Image ORDER BY p.R_ID;
END //

DELIMITER ;
