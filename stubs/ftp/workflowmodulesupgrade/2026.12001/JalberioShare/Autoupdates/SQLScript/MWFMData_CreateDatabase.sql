CREATE TABLE tbl_DataDictionary (CompanyID INT, Org_ID NVARCHAR(20), oName NVARCHAR(100), fyend NVARCHAR(30), sSerialNo NVARCHAR(50), sActivationCode NVARCHAR(50), sVersion NVARCHAR(10), sBuild NVARCHAR(10))
GO
INSERT INTO tbl_DataDictionary (CompanyID, sActivationCode) VALUES (0, 'NEW-INSTALL')
GO
CREATE TABLE tbl_Segments (SegmentID INT, sSegmentName NVARCHAR(50), bActive BIT)
GO
