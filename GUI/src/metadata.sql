-- The program's metadata database (Capture.MetaDataBase.Location): its application forms, their
-- scanned pages, the mapping of scanned fields to XML elements, and the status texts. The build
-- makes metadata.mdb from this file beside the program.
CREATE TABLE ApplicationForms (ID_AppForm INTEGER PRIMARY KEY, NameOfForm TEXT COLLATE NOCASE,
  XMLDocumentTemplate TEXT COLLATE NOCASE, DataSpaceXMLDocument TEXT COLLATE NOCASE, SendToEmailAddress TEXT COLLATE NOCASE);
CREATE TABLE AppFormPages (ID_AppFormPage INTEGER PRIMARY KEY, ID_AppForm INTEGER, TemplateID TEXT COLLATE NOCASE, PageNumber TEXT COLLATE NOCASE);
CREATE TABLE XMLdocFields (ID_XMLDocField INTEGER PRIMARY KEY, XMLElementName TEXT COLLATE NOCASE, XMLParentage TEXT COLLATE NOCASE);
CREATE TABLE Fields (ID_Field INTEGER PRIMARY KEY, ID_AppFormPage INTEGER, ScanImageFieldName TEXT COLLATE NOCASE,
  XMLElementName TEXT COLLATE NOCASE, XMLParentage TEXT COLLATE NOCASE, QuestionText TEXT COLLATE NOCASE, ID_XMLDocField INTEGER);
CREATE TABLE SAS_StatusCodes (ID_StatusCode INTEGER PRIMARY KEY, Description TEXT COLLATE NOCASE);

INSERT INTO ApplicationForms VALUES (1, 'Planning Application', 'PlanningApplication.xml', 'PlanningWrapper.xml', 'planning@localhost');
INSERT INTO AppFormPages VALUES (1, 1, '10001', '1');
INSERT INTO AppFormPages VALUES (2, 1, '10002', '2');
INSERT INTO XMLdocFields VALUES (1, 'ApplicantName', 'Applicant|');
INSERT INTO XMLdocFields VALUES (2, 'SiteAddress', 'Site|');
INSERT INTO XMLdocFields VALUES (3, 'ProposalDescription', 'Proposal|');
INSERT INTO Fields VALUES (1, 1, 'fld1', 'Title', 'Applicant|', 'Applicant title', NULL);
INSERT INTO Fields VALUES (2, 1, 'fld2', 'Surname', 'Applicant|', 'Applicant surname', 1);
INSERT INTO Fields VALUES (3, 1, 'fld3', 'Street', 'SiteLocation|', 'Site street', 2);
INSERT INTO Fields VALUES (4, 1, 'fld4', 'Town', 'SiteLocation|', 'Site town', NULL);
INSERT INTO Fields VALUES (5, 1, 'fld5', 'PostCode', 'SiteLocation|', 'Site post code', NULL);
INSERT INTO Fields VALUES (6, 1, 'fld6', 'Description', 'Development|', 'Work to be done', 3);
INSERT INTO SAS_StatusCodes VALUES (0, 'Not yet submitted');
INSERT INTO SAS_StatusCodes VALUES (1, 'Submission generated');
