-- Lookup list upgrade v4: adds the 'Shift template' list. Database.Initialize runs this inside
-- its own transaction when the stored LookupOptions definition lacks that list. Rows and their
-- Ids are kept; an older table is rebuilt under the new list check.
CREATE TABLE IF NOT EXISTS LookupOptions(
    Id INTEGER PRIMARY KEY AUTOINCREMENT,
    ListName TEXT NOT NULL CHECK(ListName IN ('Timesheet note','Leave hours','Rank / title','Division')),
    Value TEXT NOT NULL COLLATE NOCASE,
    Active INTEGER NOT NULL DEFAULT 1 CHECK(Active IN (0,1)),
    UNIQUE(ListName,Value));
ALTER TABLE LookupOptions RENAME TO LookupOptions_v3;
CREATE TABLE LookupOptions(
    Id INTEGER PRIMARY KEY AUTOINCREMENT,
    ListName TEXT NOT NULL CHECK(ListName IN ('Timesheet note','Leave hours','Rank / title','Division','Shift template')),
    Value TEXT NOT NULL COLLATE NOCASE,
    Active INTEGER NOT NULL DEFAULT 1 CHECK(Active IN (0,1)),
    UNIQUE(ListName,Value));
INSERT INTO LookupOptions(Id,ListName,Value,Active) SELECT Id,ListName,Value,Active FROM LookupOptions_v3;
DROP TABLE LookupOptions_v3;
