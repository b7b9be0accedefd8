-- Sample rows for the Orion database stand-in (after OrionDatabase.sql): two nodes, their interfaces and
-- the settings the alert macros read. sqlite3 orion.db < OrionDatabase.sql; sqlite3 orion.db < OrionDatabaseSample.sql
INSERT INTO StatusInfo VALUES (0, 'Unknown'), (1, 'Up'), (2, 'Down'), (3, 'Warning');
INSERT INTO Nodes (NodeID, Caption, IP_Address, SysName, Status, MachineType, LastBoot) VALUES (1, 'core-router', '10.0.0.1', 'core-router.lab', 1, 'Generic Router', '2026-12-01 08:30:00');
INSERT INTO Nodes (NodeID, Caption, IP_Address, SysName, Status, MachineType, LastBoot) VALUES (2, 'edge-switch', '10.0.0.2', 'edge-switch.lab', 2, 'Generic Switch', '2026-12-10 17:05:00');
INSERT INTO Interfaces VALUES (11, 1, 'core-router - eth0', 1, 1, 1, 100000000, 25000000, '001A2B3C4D5E');
INSERT INTO Interfaces VALUES (12, 1, 'core-router - eth1', 2, 1, 2, 0, 0, '001A2B3C4D5F');
INSERT INTO Interfaces VALUES (21, 2, 'edge-switch - port 1', 3, 1, 1, 5000000, 1200000, '00AABBCCDDEE');
INSERT INTO Websites VALUES (1, 'orion.lab', 8787, 0, 'primary');
INSERT INTO WebSettings VALUES ('DefaultEmailTo', 'noc@orion.lab'), ('DefaultEmailFrom', 'orion@orion.lab');
INSERT INTO AlertStatus VALUES ('6f9619ff-8b86-d011-b42d-00c04fc964ff', '1', 'Router O''Brien is looking at it');
INSERT INTO ModuleAlertsMap VALUES ('Node', 'N', 'Nodes', 'NodeID'), ('Interface', 'I', 'Interfaces', 'InterfaceID');
