-- Schema of the empty picture catalogue PPSqliteEmpty.sqlite (the tables of the typed DataSet dsPP).
-- PPSqliteEmpty.sqlite is made from this file (sqlite3 PPSqliteEmpty.sqlite < PPSqliteEmpty.sql); BrabeTro copies it to PPSqlite.sqlite.
-- IDs are given by the program (MAX(ID)+1). The tree's root node is keyed "Node0", the link row of the
-- root category ROOT (ID 0) to itself, so that row is shipped with ID 0.
CREATE TABLE Pictures (
    ID INTEGER NOT NULL PRIMARY KEY,
    File TEXT UNIQUE,
    Comment TEXT,
    Description TEXT,
    Name TEXT,
    DateLastChange DATETIME,
    DateCreated DATETIME,
    Width INTEGER,
    Height INTEGER,
    Size INTEGER,
    Flags INTEGER
);
CREATE TABLE Categories (
    ID INTEGER NOT NULL PRIMARY KEY,
    Name TEXT
);
CREATE TABLE CategoriesOfPictures (
    ID INTEGER NOT NULL PRIMARY KEY,
    PictureID INTEGER,
    CategoryID INTEGER,
    Position INTEGER,
    UNIQUE (PictureID, CategoryID)
);
CREATE TABLE ParentCategories (
    ID INTEGER NOT NULL PRIMARY KEY,
    CategoryID INTEGER,
    ParentCategoryID INTEGER,
    Folder TEXT,
    Options INTEGER,
    UNIQUE (CategoryID, ParentCategoryID)
);
CREATE TABLE Thumbs (
    ID INTEGER NOT NULL PRIMARY KEY,
    PictureID INTEGER,
    Size INTEGER,
    Thumb BLOB,
    UNIQUE (PictureID, Size)
);
CREATE TABLE FavFolder (
    ID INTEGER NOT NULL PRIMARY KEY,
    Name TEXT,
    ParentID INTEGER,
    UNIQUE (Name, ParentID)
);
CREATE TABLE Favorites (
    FolderID INTEGER,
    ID INTEGER NOT NULL PRIMARY KEY,
    File TEXT,
    PictureID INTEGER,
    NodePath TEXT,
    UNIQUE (FolderID, File)
);
INSERT INTO Categories (ID, Name) VALUES (0, 'ROOT');
INSERT INTO ParentCategories (ID, CategoryID, ParentCategoryID, Folder, Options) VALUES (0, 0, 0, '', 0);
