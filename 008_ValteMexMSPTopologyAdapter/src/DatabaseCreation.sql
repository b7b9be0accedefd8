CREATE TABLE DiscoveredNodes (
    NodeID INT NOT NULL PRIMARY KEY,
    IP NVARCHAR(50) NOT NULL,
    SnmpVersion INT NOT NULL,
    SubType INT NOT NULL,
    CredentialId INT NULL,
    HostName NVARCHAR(255) NULL,
    DNS NVARCHAR(255) NULL,
    SysObjectId NVARCHAR(255) NULL,
    Vendor NVARCHAR(255) NULL,
    VendorIcon NVARCHAR(255) NULL,
    MachineType NVARCHAR(255) NULL,
    SysDescription NTEXT NULL,
    SysName NVARCHAR(255) NULL,
    SysServices INT NOT NULL,
    Location NVARCHAR(255) NULL,
    Contact NVARCHAR(255) NULL,
    SerialNumber NVARCHAR(255) NULL,
    ServiceTag NVARCHAR(255) NULL
);
CREATE TABLE DiscoveredNodeRoles (
    NodeID INT NOT NULL,
    Role INT NOT NULL,
    PRIMARY KEY (NodeID, Role)
);
CREATE TABLE DiscoveredInterfaces (
    DiscoveredInterfaceId INT NOT NULL PRIMARY KEY,
    DiscoveredNodeId INT NOT NULL,
    InterfaceIndex INT NOT NULL,
    InterfaceName NVARCHAR(255) NULL,
    InterfaceType INT NOT NULL,
    InterfaceSubType INT NOT NULL,
    InterfaceTypeName NVARCHAR(255) NULL,
    InterfaceTypeDescription NVARCHAR(255) NULL,
    OperStatus INT NOT NULL,
    AdminStatus INT NOT NULL,
    PhysicalAddress NVARCHAR(50) NULL,
    IfName NVARCHAR(255) NULL,
    InterfaceAlias NVARCHAR(255) NULL,
    InterfaceSpeed NUMERIC(20, 0) NOT NULL,
    InterfaceHighSpeed NUMERIC(20, 0) NOT NULL
);
CREATE TABLE TopologyData (
    Id INT NOT NULL PRIMARY KEY,
    ConnectionType INT NOT NULL,
    DataSourceNodeID INT NOT NULL,
    SourceNodeID INT NOT NULL,
    SourceInterfaceID INT NULL,
    MappedNodeID INT NOT NULL,
    MappedInterfaceID INT NULL,
    MappedMacAddress NVARCHAR(50) NULL,
    PortId INT NOT NULL,
    EtherchannelId INT NOT NULL,
    LayerType NVARCHAR(10) NULL,
    BaseSubnetIP NVARCHAR(50) NULL,
    BaseSubnetMask NVARCHAR(50) NULL
);
