-- The hosts page's tables, with sample rows. Site 0 is Internal.
CREATE TABLE sites (siteid int PRIMARY KEY, sitelocation text NOT NULL);
CREATE TABLE hosttypes (hosttypeid int PRIMARY KEY, hosttype text NOT NULL);
CREATE TABLE operatingsystems (hosttypeid int NOT NULL REFERENCES hosttypes, operatingsystem text NOT NULL);
CREATE TABLE hosts (hostid serial PRIMARY KEY, hostname text NOT NULL, hosttypeid int NOT NULL REFERENCES hosttypes,
  operatingsystem text NOT NULL, siteid int NOT NULL, virtualmachine boolean NOT NULL, internetfacing boolean NOT NULL,
  databaseserver boolean NOT NULL, notes text);
CREATE TABLE hostfolders (hostid int PRIMARY KEY, foldername text NOT NULL, siteid int NOT NULL);
CREATE TABLE treeviewstate (hostid int NOT NULL REFERENCES hosts, folderhostid int NOT NULL REFERENCES hostfolders);
CREATE TABLE gridsettings (gridname text, screenresolution text, pagesize int NOT NULL, PRIMARY KEY (gridname, screenresolution));

INSERT INTO sites VALUES (1, 'Head Office'), (2, 'Branch Office');
INSERT INTO hosttypes VALUES (1, 'Server'), (2, 'Workstation'), (3, 'Network Device'), (4, 'Storage');
INSERT INTO operatingsystems VALUES (1, 'Linux'), (1, 'Windows Server'), (2, 'Linux'), (2, 'Windows 11'), (3, 'Cisco IOS');
INSERT INTO hosts (hostname, hosttypeid, operatingsystem, siteid, virtualmachine, internetfacing, databaseserver, notes) VALUES
  ('app01', 1, 'Linux', 1, true, false, false, NULL),
  ('app02', 1, 'Linux', 1, true, false, false, NULL),
  ('db01', 1, 'Linux', 1, true, false, true, '<script>alert(1)</script>Main <i>database</i>'),
  ('db02', 1, 'Linux', 1, false, false, true, NULL),
  ('dc01', 1, 'Windows Server', 1, false, false, false, NULL),
  ('web01', 1, 'Linux', 1, true, true, false, 'Public <b>web</b> server'),
  ('sql01', 1, 'Windows Server', 1, true, false, true, NULL),
  ('ws01', 2, 'Windows 11', 1, false, false, false, NULL),
  ('ws02', 2, 'Linux', 1, true, false, false, NULL),
  ('sw01', 3, 'Cisco IOS', 1, false, false, false, NULL),
  ('web02', 1, 'Linux', 2, true, true, false, NULL),
  ('ws03', 2, 'Windows 11', 2, false, false, false, NULL),
  ('vpn01', 3, 'Cisco IOS', 0, false, true, false, NULL);
INSERT INTO hostfolders VALUES (100, 'Head Office Servers', 1), (101, 'Branch Office', 2), (102, 'Internal', 0);
