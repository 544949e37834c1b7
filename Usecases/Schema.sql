-- The settings database (SQLite). Enum columns hold the member's name, Booleans 0/1,
-- colours "#AARRGGBB".
CREATE TABLE IF NOT EXISTS Setting(Name TEXT PRIMARY KEY, Value TEXT);
CREATE TABLE IF NOT EXISTS AutoOutput(ID INTEGER PRIMARY KEY, AutoViewID INTEGER, OutputPath TEXT);
CREATE TABLE IF NOT EXISTS AutoView(ID INTEGER PRIMARY KEY, Title TEXT);
CREATE TABLE IF NOT EXISTS AutoViewConfig(ID INTEGER PRIMARY KEY, AutoViewID INTEGER, ViewID INTEGER,
    RefreshCycle INTEGER, IsCycleDisplay INTEGER, DisplayOrder INTEGER);
CREATE TABLE IF NOT EXISTS View(ID INTEGER PRIMARY KEY, Title TEXT, TitleFileName TEXT, Width INTEGER,
    Height INTEGER);
CREATE TABLE IF NOT EXISTS ViewParts(ID INTEGER PRIMARY KEY, ViewID INTEGER, ViewPartsType TEXT,
    ResourceID INTEGER, Left REAL, Top REAL, Width REAL, Height REAL, OriginalWidth REAL,
    OriginalHeight REAL, XRatio REAL, YRatio REAL, Angle REAL, ZIndex INTEGER);
CREATE TABLE IF NOT EXISTS UniqueKey(ID INTEGER PRIMARY KEY, ViewPartsID INTEGER,
    ColumnDefinitionID INTEGER, Value TEXT, IsParameter INTEGER);
CREATE TABLE IF NOT EXISTS ViewContents(ID INTEGER PRIMARY KEY, ViewPartsID INTEGER,
    ViewContentsType TEXT, Left REAL, Top REAL, Width REAL, Height REAL, Angle REAL, ZIndex INTEGER);
CREATE TABLE IF NOT EXISTS BindSetting(ViewContentsID INTEGER, Name TEXT, DefaultValue TEXT,
    ColumnDefinitionID INTEGER, PRIMARY KEY (ViewContentsID, Name));
CREATE TABLE IF NOT EXISTS ViewContentsColumnProperty(ID INTEGER PRIMARY KEY, ViewContentsID INTEGER,
    ColumnDefinitionID INTEGER, IsVisible INTEGER, HeaderName TEXT, HorizontalAlignment TEXT,
    DisplayFormat TEXT, BackgroundColor TEXT);
CREATE TABLE IF NOT EXISTS Parameter(ID INTEGER PRIMARY KEY, AutoViewConfigID INTEGER,
    ViewContentsID INTEGER, Name TEXT, Value TEXT);
CREATE TABLE IF NOT EXISTS Resource(ID INTEGER PRIMARY KEY, Name TEXT, TableName TEXT);
CREATE TABLE IF NOT EXISTS ColumnDefinition(ID INTEGER PRIMARY KEY, ResourceID INTEGER,
    ColumnName TEXT, Key INTEGER);
