-- Stand-in: sample data in place of the accounts and groups that the directory brings in
-- and the sites and folders that the rest of the program creates.
INSERT INTO SiteLocations VALUES (1, 'Brisbane'), (2, 'London');

INSERT INTO Users VALUES
  ('jsmith', 'John', 'Smith', 0, TRUE),
  ('mjones', 'Mary', 'Jones', 0, TRUE),
  ('pwhite', 'Paul', 'White', 0, TRUE),
  ('olduser', 'Otto', 'Left', 0, FALSE),
  ('bsmith', 'Brian', 'Smith', 1, TRUE);

INSERT INTO SecurityGroups VALUES
  (1, 'Domain Admins', TRUE, 0),
  (2, 'Helpdesk', FALSE, 0),
  (3, 'Network Team', TRUE, 0),
  (4, 'Brisbane Admins', TRUE, 1);

-- Servers propagates its permissions to Web Servers and Production below it.
INSERT INTO HostFolders VALUES
  (1, NULL, 'Servers', TRUE),
  (2, 1, 'Web Servers', FALSE),
  (3, 2, 'Production', FALSE),
  (4, NULL, 'Network', FALSE),
  (5, 4, 'Switches', FALSE);

INSERT INTO HostFolderPermissions (HostID, SecurityGroupID, UserID) VALUES
  (1, '', 'jsmith'), (1, '1', ''), (1, '2', ''),
  (2, '', 'jsmith'), (2, '1', ''), (2, '2', ''),
  (3, '', 'jsmith'), (3, '1', ''), (3, '2', ''),
  (4, '0', '0'),
  (5, '', 'mjones');
