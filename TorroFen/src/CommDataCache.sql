-- The tables that TorroFen's DBWriter fills and GardaVan's trend reads, one for each line of
-- ComListConfig.js: fID numbers the rows, fSaveTime is the time of the insert, and each item has
-- a column f<dataAddress>.
CREATE DATABASE CommDataCache
GO
USE CommDataCache
GO
CREATE TABLE tLine1 (fID int IDENTITY(1,1) NOT NULL PRIMARY KEY, fSaveTime datetime NOT NULL DEFAULT getdate(), f0340 float NULL, f0342 float NULL, f0344 float NULL);
CREATE TABLE tLine2 (fID int IDENTITY(1,1) NOT NULL PRIMARY KEY, fSaveTime datetime NOT NULL DEFAULT getdate(), f0350 float NULL, f0352 float NULL, f0354 float NULL);
