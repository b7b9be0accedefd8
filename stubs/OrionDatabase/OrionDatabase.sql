-- Schema of the Orion database stand-in (stubs/OrionDatabase), SQLite form: the tables the code reads and
-- writes, only the columns it uses. Create a database with: sqlite3 orion.db < OrionDatabase.sql

-- alert-macro processor (004)
CREATE TABLE StatusInfo (StatusId INTEGER PRIMARY KEY, ShortDescription TEXT);
CREATE TABLE Nodes (NodeID INTEGER PRIMARY KEY, Caption TEXT, IP_Address TEXT, SysName TEXT, Status INTEGER,
  MachineType TEXT, LastBoot TEXT);
CREATE TABLE Interfaces (InterfaceID INTEGER PRIMARY KEY, NodeID INTEGER, Caption TEXT, Status INTEGER,
  AdminStatus INTEGER, OperStatus INTEGER, InBps REAL, OutBps REAL, PhysicalAddress TEXT);
CREATE TABLE Websites (WebsiteID INTEGER PRIMARY KEY, ServerName TEXT, Port INTEGER, SSLEnabled INTEGER, Type TEXT);
CREATE TABLE WebSettings (SettingName TEXT PRIMARY KEY, SettingValue TEXT);
CREATE TABLE AlertStatus (AlertDefID TEXT COLLATE NOCASE, ActiveObject TEXT, Notes TEXT);
CREATE TABLE ModuleAlertsMap (ObjectType TEXT PRIMARY KEY COLLATE NOCASE, NetObjectPrefix TEXT, TableName TEXT, IDField TEXT);
CREATE TABLE Events (EventID INTEGER PRIMARY KEY AUTOINCREMENT, EventTime TEXT, EventType INTEGER, Message TEXT);
