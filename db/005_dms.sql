-- 005 DMS file database (SteHelper.GetFileBase64 / DownloadFileFromDb, reached through its own connection
-- string): the file tables in their plainest working form. Global GMX_DMSTABLENAME_ISGMXDATEI (main
-- database) = '1' selects TbDmsBlob, else TbGMXFileVersion.
CREATE TABLE TbDmsBlob (
  TbGmxDatei_ID int NOT NULL PRIMARY KEY,
  Datei varbinary(max),
  DateiTyp varchar(10)
);

CREATE TABLE TbGMXFileVersion (
  TbGMXFileVersion_ID int NOT NULL PRIMARY KEY,
  TbGMXFile_ID int NOT NULL,
  FileObject varbinary(max),
  FileType varchar(10),
  LastVersion bit NOT NULL DEFAULT 0
);
