-- Sample rows for the stand-in server, so the example has a database to show: database 1 with
-- one field of each type, two records, user admin at location HQ with the DataDelete right, and
-- prints: 'print-one' of finger 1 for both records, 'print-two' of finger 2 for record 1.
INSERT INTO PalmFields (D_ID, F_ID, FieldTypeCode, Prompt, Tag, CT_ID, MaxLen, DisplayOrder) VALUES
    (1, 11, 'Alphanumeric', 'Last Name', 'LastName', NULL, 30, 1),
    (1, 12, 'SingleSelectList', 'Sex', 'Sex', 1, 0, 2),
    (1, 13, 'Numeric', 'Age', 'Age', NULL, 3, 3),
    (1, 14, 'Date', 'Birth Date', 'BirthDate', NULL, 10, 4),
    (1, 15, 'DateTime', 'Booked', 'Booked', NULL, 16, 5);
INSERT INTO Codes (C_ID, CT_ID, LocationCode, Code, Description) VALUES
    (1, 1, 'HQ', 'M', 'Male'), (2, 1, 'HQ', 'F', 'Female');
INSERT INTO FingerFields VALUES (1, 1, 16, 'Print', 'Print');
INSERT INTO Records (R_ID, D_ID) VALUES (1, 1), (2, 1);
INSERT INTO RecordValues VALUES
    (1, 11, 'Smith'), (1, 12, '1'), (1, 13, '40'), (1, 14, '12/25/1966'), (1, 15, '12/25/2006 10:30'),
    (2, 11, 'Jones'), (2, 12, '2'), (2, 13, '31'), (2, 14, '03/01/1975'), (2, 15, '12/26/2006 08:00');
INSERT INTO UserRights VALUES ('HQ', 'admin', 'DataDelete', 1);
INSERT INTO Prints VALUES (1, '1', 'print-one'), (2, '1', 'print-one'), (1, '2', 'print-two');
