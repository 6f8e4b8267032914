-- The tables and stored procedure of the SQL store (DataRepository Sql). The index tables are
-- empty until the first crawl replaces them. Run once on the database; with a SqlTablePrefix
-- or SqlSprocPrefix, put the prefix before the table and procedure names.
CREATE TABLE SearchIndex (S_Title nvarchar(max) NULL, S_CustomMetaData nvarchar(max) NULL);
CREATE TABLE Areas (AreaId int NULL, AreaName nvarchar(max) NULL);
CREATE TABLE Tracking (Start datetime NULL, Finish datetime NULL, Progress datetime NULL, [Current] int NULL, Total int NULL, TablePrefix nvarchar(50) NULL);
INSERT INTO Tracking ([Current], Total) VALUES (0, 0);
GO
CREATE PROCEDURE SiteSearch_IndexSaved @TablePrefix nvarchar(50) AS UPDATE Tracking SET TablePrefix = @TablePrefix
GO
