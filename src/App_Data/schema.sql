DROP TABLE IF EXISTS HostFolderPermissions, HostFolders, SecurityGroups, Users, SiteLocations;

-- Site 0, Internal, is the application's own and has no row here.
CREATE TABLE SiteLocations (
  SiteID INT PRIMARY KEY,
  SiteLocation VARCHAR(100) NOT NULL
);

CREATE TABLE Users (
  UserID VARCHAR(100) PRIMARY KEY,
  FirstName VARCHAR(50) NOT NULL,
  Surname VARCHAR(50) NOT NULL,
  SiteID INT NOT NULL DEFAULT 0,
  AccountEnabled BOOLEAN NOT NULL DEFAULT TRUE
);

CREATE TABLE SecurityGroups (
  SecurityGroupID INT AUTO_INCREMENT PRIMARY KEY,
  SecurityGroupName VARCHAR(100) NOT NULL,
  ADSecurityGroup BOOLEAN NOT NULL,
  SiteID INT NOT NULL DEFAULT 0
);

CREATE TABLE HostFolders (
  HostID INT AUTO_INCREMENT PRIMARY KEY,
  ParentHostID INT NULL REFERENCES HostFolders (HostID),
  FolderName VARCHAR(100) NOT NULL,
  PropagatePermissions BOOLEAN NOT NULL DEFAULT FALSE
);

-- A user's permission has SecurityGroupID '', a security group's has UserID '', and all users and security groups have UserID '0' and SecurityGroupID '0'.
CREATE TABLE HostFolderPermissions (
  HostID INT NOT NULL REFERENCES HostFolders (HostID),
  SecurityGroupID VARCHAR(20) NOT NULL DEFAULT '',
  UserID VARCHAR(100) NOT NULL DEFAULT '',
  PRIMARY KEY (HostID, SecurityGroupID, UserID)
);
