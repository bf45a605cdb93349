IF NOT EXISTS (SELECT * FROM tbl_Settings WHERE sKey = 'SchemaVersion')
INSERT INTO tbl_Settings (sKey, sValue) VALUES ('SchemaVersion', '2026.12001')
GO
UPDATE tbl_TableInfo SET dbVersion = '2026.12001'
GO
