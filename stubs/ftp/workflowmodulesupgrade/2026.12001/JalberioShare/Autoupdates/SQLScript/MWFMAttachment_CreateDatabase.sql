CREATE TABLE tbl_Attachments (AttachmentID INT, sFileName NVARCHAR(255), dtmAdded DATETIME)
GO
