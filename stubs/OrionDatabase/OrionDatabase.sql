-- Schema of the Orion database stand-in (stubs/OrionDatabase), SQLite form: the tables the code reads and
-- writes, only the columns it uses. Create a database with: sqlite3 orion.db < OrionDatabase.sql

-- alert-macro processor (004)
CREATE TABLE StatusInfo (StatusId INTEGER PRIMARY KEY, ShortDescription TEXT);
CREATE TABLE Nodes (NodeID INTEGER PRIMARY KEY, Caption TEXT, IP_Address TEXT, SysName TEXT, Status INTEGER,
  MachineType TEXT, LastBoot DATETIME);
CREATE TABLE Interfaces (InterfaceID INTEGER PRIMARY KEY, NodeID INTEGER, Caption TEXT, Status INTEGER,
  AdminStatus INTEGER, OperStatus INTEGER, InBps REAL, OutBps REAL, PhysicalAddress TEXT);
CREATE TABLE Websites (WebsiteID INTEGER PRIMARY KEY, ServerName TEXT, Port INTEGER, SSLEnabled INTEGER, Type TEXT);
CREATE TABLE WebSettings (SettingName TEXT PRIMARY KEY, SettingValue TEXT);
CREATE TABLE AlertStatus (AlertDefID TEXT COLLATE NOCASE, ActiveObject TEXT, Notes TEXT);
CREATE TABLE ModuleAlertsMap (ObjectType TEXT PRIMARY KEY COLLATE NOCASE, NetObjectPrefix TEXT, TableName TEXT, IDField TEXT);
CREATE TABLE Events (EventID INTEGER PRIMARY KEY AUTOINCREMENT, EventTime TEXT, EventType INTEGER, Message TEXT);

-- VIM discovery plug-ins (006) and the Orion server's services they call
ALTER TABLE Nodes ADD COLUMN ObjectSubType TEXT;
ALTER TABLE Nodes ADD COLUMN EntityType TEXT;
ALTER TABLE Nodes ADD COLUMN Vendor TEXT;
ALTER TABLE Nodes ADD COLUMN VendorIcon TEXT;
CREATE TABLE Settings (SettingID TEXT PRIMARY KEY COLLATE NOCASE, CurrentValue TEXT);
CREATE TABLE Pollers (PollerID INTEGER PRIMARY KEY AUTOINCREMENT, NetObjectType TEXT, NetObjectID INTEGER, PollerType TEXT);
CREATE TABLE Indications (IndicationID INTEGER PRIMARY KEY AUTOINCREMENT, IndicationType TEXT, IndicationTime TEXT, Properties TEXT);
CREATE TABLE VIM_ServiceURIs (ID INTEGER PRIMARY KEY AUTOINCREMENT, URI TEXT);
INSERT INTO VIM_ServiceURIs (URI) VALUES ('https://{0}/sdk');
CREATE TABLE VIM_DiscoveryPluginNodes (ID INTEGER PRIMARY KEY AUTOINCREMENT, NodeID INTEGER, ProfileID INTEGER, Platform INTEGER,
  ServiceURIID INTEGER, CredentialID INTEGER, IsVMwareESX INTEGER, ParentVCenterIP TEXT, ProductName TEXT, ProductVersion TEXT, IPAddresses TEXT);
CREATE TABLE VIM_Hosts (HostID INTEGER PRIMARY KEY AUTOINCREMENT, NodeID INTEGER, HostName TEXT, Platform INTEGER, HostStatus INTEGER,
  ManagedStatus INTEGER, PollingMethod INTEGER);
CREATE TABLE VIM_Notifications (Platform INTEGER PRIMARY KEY, NewNodesCount INTEGER, LastChange TEXT);
CREATE TABLE VIM_OldDiscoveryProfiles (ProfileID INTEGER PRIMARY KEY, PollEsx INTEGER);
CREATE TABLE VIM_OldDiscoveryProfileCredentials (ProfileID INTEGER, CredentialID INTEGER);
-- shared credential store and licence source (stubs/OrionServer)
CREATE TABLE Credential (ID INTEGER PRIMARY KEY AUTOINCREMENT, Name TEXT, Description TEXT, CredentialType TEXT,
  CredentialOwner TEXT, Username TEXT, Password TEXT);
CREATE TABLE ModuleExtensions (ModuleName TEXT PRIMARY KEY);
