IF NOT EXISTS (SELECT * FROM tbl_Segments WHERE SegmentID = 1)
INSERT INTO tbl_Segments (SegmentID, sSegmentName, bActive) VALUES (1, 'Fund', 0)
GO
IF NOT EXISTS (SELECT * FROM tbl_Segments WHERE SegmentID = 2)
INSERT INTO tbl_Segments (SegmentID, sSegmentName, bActive) VALUES (2, 'GL', 0)
GO
UPDATE tbl_DataDictionary SET sVersion = '2026', sBuild = '12001'
GO
