-- lorbefen: the database BraleTra works on (MariaDB, or MySQL 5.7).
-- Written from the SQL the program runs (src/*.vb). Load it as root into a server with
--   lower_case_table_names=1   (the code also writes User, Digital, Template, TempObject)
--   sql_mode without ONLY_FULL_GROUP_BY and NO_BACKSLASH_ESCAPES (all quoting is \')
-- e.g.  mariadb -u root < sql/lorbefen.sql   (on a server that has no lorbefen database yet).
--
-- Several jobs read `SELECT *` by position: the column order of customer, custsite, user,
-- player, schedule, digital, template, product and productprice is part of the schema.
-- Columns named SpareN are never named by the program; they only hold those positions.
-- No foreign keys: the program deletes parents before children and uses 0 for "none".

CREATE DATABASE IF NOT EXISTS lorbefen DEFAULT CHARACTER SET utf8mb4;
USE lorbefen;

-- Companies. SELECT *: 0 CID, 1 Name, 2 URL, 3 LID, 4 (unnamed), 5 EPOS.
CREATE TABLE customer (
  CID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  Name VARCHAR(255) NOT NULL DEFAULT '',
  URL VARCHAR(255) NULL,
  LID INT NOT NULL DEFAULT 0,
  Spare1 VARCHAR(255) NULL,
  EPOS TINYINT NOT NULL DEFAULT 0
);

-- Sites. SELECT *: 0 SID, 1 Name, 2-5 Add1-4, 6 PostCode, 7 Phone, 8 Fax (holds the install
-- date as text yyyy-MM-dd), 9 HQ, 16 PayNotes, 23 Email.
CREATE TABLE custsite (
  SID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  Name VARCHAR(255) NOT NULL DEFAULT '',
  Add1 VARCHAR(255) NULL,
  Add2 VARCHAR(255) NULL,
  Add3 VARCHAR(255) NULL,
  Add4 VARCHAR(255) NULL,
  PostCode VARCHAR(50) NOT NULL DEFAULT '',
  Phone VARCHAR(100) NULL,
  Fax VARCHAR(100) NULL,
  HQ TINYINT NOT NULL DEFAULT 0,
  CID INT NOT NULL DEFAULT 0,
  ActivePayment SMALLINT NOT NULL DEFAULT 0,
  IsLive TINYINT NOT NULL DEFAULT 0,
  Spare1 VARCHAR(255) NULL,
  Spare2 VARCHAR(255) NULL,
  Spare3 VARCHAR(255) NULL,
  PayNotes TEXT NULL,
  Spare4 VARCHAR(255) NULL,
  Spare5 VARCHAR(255) NULL,
  Spare6 VARCHAR(255) NULL,
  Spare7 VARCHAR(255) NULL,
  Spare8 VARCHAR(255) NULL,
  Spare9 VARCHAR(255) NULL,
  Email VARCHAR(255) NULL
);

-- Licence / support levels (LID 3 also shows the operator's master templates).
CREATE TABLE custlic (
  LID INT NOT NULL PRIMARY KEY,
  Item VARCHAR(100) NOT NULL DEFAULT ''
);

CREATE TABLE custsub (
  LSID INT NOT NULL PRIMARY KEY,
  SubType VARCHAR(100) NOT NULL DEFAULT ''
);

CREATE TABLE custpaystatus (
  CSID INT NOT NULL PRIMARY KEY,
  CSStatus VARCHAR(100) NOT NULL DEFAULT ''
);

-- Application users; UserName is also the MySQL account name. SELECT *: 0 UID, 1 UserName,
-- 2 FullName, 3 Phone, 4 Mobile, 5 Email, 6 CID, 7 Access (9 digits), 8 MainContact, 9 Notes.
-- PData: AES_ENCRYPT(TxtEC of the password, UserName), for "Reveal password".
CREATE TABLE user (
  UID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  UserName VARCHAR(80) NOT NULL DEFAULT '',
  FullName VARCHAR(255) NOT NULL DEFAULT '',
  Phone VARCHAR(100) NULL,
  Mobile VARCHAR(100) NULL,
  Email VARCHAR(255) NULL,
  CID INT NOT NULL DEFAULT 0,
  Access VARCHAR(9) NOT NULL DEFAULT '000000000',
  MainContact TINYINT NOT NULL DEFAULT 0,
  Notes TEXT NULL,
  PData VARBINARY(255) NULL
);

-- Players: exactly these 22 columns in this order (player.* is read up to ordinal 21, then
-- custsite.ActivePayment and custsite.CID at 22 and 23). MainControl: player type, -7 ... 5.
-- STID: one size code (screentype.STID) per screen, then one ScrnConfig character per screen.
CREATE TABLE player (
  PID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  Name VARCHAR(255) NOT NULL DEFAULT '',
  ScreenNo INT NOT NULL DEFAULT 1,
  SNCPU VARCHAR(100) NOT NULL DEFAULT '',
  SNLAN VARCHAR(100) NOT NULL DEFAULT '',
  SNHD VARCHAR(100) NOT NULL DEFAULT '',
  Expires DATE NULL,
  OnStop TINYINT NOT NULL DEFAULT 0,
  IPAddress VARCHAR(100) NULL,
  Spare1 VARCHAR(255) NULL,
  Spare2 VARCHAR(255) NULL,
  SID INT NOT NULL DEFAULT 0,
  LastConnect DATETIME NULL,
  Reboot VARCHAR(5) NOT NULL DEFAULT '',
  STID VARCHAR(28) NOT NULL DEFAULT '',
  MainControl SMALLINT NOT NULL DEFAULT 0,
  State VARCHAR(50) NOT NULL DEFAULT '',
  Hardware VARCHAR(255) NOT NULL DEFAULT '',
  SentUSB TINYINT NOT NULL DEFAULT 0,
  DemoTID INT NOT NULL DEFAULT 0,
  BitCode SMALLINT NOT NULL DEFAULT 0,
  Network VARCHAR(255) NOT NULL DEFAULT ''
);

-- Devices on a player's screens (PID 0 = not assigned). Updated: stamp UserName+yyyyMMddHHmmss.
CREATE TABLE playunit (
  PUID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  PID INT NOT NULL DEFAULT 0,
  ScreenNo INT NOT NULL DEFAULT 0,
  DeviceID VARCHAR(255) NOT NULL DEFAULT '',
  Updated VARCHAR(100) NULL,
  ChangeNo INT NOT NULL DEFAULT 0,
  LastConnect DATETIME NULL
);

-- Weekly schedule: one row per player, day (Sunday = 1) and screen bar (SNo); T00-T47 are the
-- half hours, each 0 (empty / not trading) or a digital.DID. SELECT *: 0 HID, 1-48 T00-T47.
CREATE TABLE schedule (
  HID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  T00 INT NOT NULL DEFAULT 0, T01 INT NOT NULL DEFAULT 0, T02 INT NOT NULL DEFAULT 0,
  T03 INT NOT NULL DEFAULT 0, T04 INT NOT NULL DEFAULT 0, T05 INT NOT NULL DEFAULT 0,
  T06 INT NOT NULL DEFAULT 0, T07 INT NOT NULL DEFAULT 0, T08 INT NOT NULL DEFAULT 0,
  T09 INT NOT NULL DEFAULT 0, T10 INT NOT NULL DEFAULT 0, T11 INT NOT NULL DEFAULT 0,
  T12 INT NOT NULL DEFAULT 0, T13 INT NOT NULL DEFAULT 0, T14 INT NOT NULL DEFAULT 0,
  T15 INT NOT NULL DEFAULT 0, T16 INT NOT NULL DEFAULT 0, T17 INT NOT NULL DEFAULT 0,
  T18 INT NOT NULL DEFAULT 0, T19 INT NOT NULL DEFAULT 0, T20 INT NOT NULL DEFAULT 0,
  T21 INT NOT NULL DEFAULT 0, T22 INT NOT NULL DEFAULT 0, T23 INT NOT NULL DEFAULT 0,
  T24 INT NOT NULL DEFAULT 0, T25 INT NOT NULL DEFAULT 0, T26 INT NOT NULL DEFAULT 0,
  T27 INT NOT NULL DEFAULT 0, T28 INT NOT NULL DEFAULT 0, T29 INT NOT NULL DEFAULT 0,
  T30 INT NOT NULL DEFAULT 0, T31 INT NOT NULL DEFAULT 0, T32 INT NOT NULL DEFAULT 0,
  T33 INT NOT NULL DEFAULT 0, T34 INT NOT NULL DEFAULT 0, T35 INT NOT NULL DEFAULT 0,
  T36 INT NOT NULL DEFAULT 0, T37 INT NOT NULL DEFAULT 0, T38 INT NOT NULL DEFAULT 0,
  T39 INT NOT NULL DEFAULT 0, T40 INT NOT NULL DEFAULT 0, T41 INT NOT NULL DEFAULT 0,
  T42 INT NOT NULL DEFAULT 0, T43 INT NOT NULL DEFAULT 0, T44 INT NOT NULL DEFAULT 0,
  T45 INT NOT NULL DEFAULT 0, T46 INT NOT NULL DEFAULT 0, T47 INT NOT NULL DEFAULT 0,
  PID INT NOT NULL DEFAULT 0,
  Day TINYINT NOT NULL DEFAULT 1,
  SNo SMALLINT NOT NULL DEFAULT 1
);

-- Presentations. SELECT *: 0 DID, 1 Name, 2 CID.
CREATE TABLE digital (
  DID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  Name VARCHAR(255) NOT NULL DEFAULT '',
  CID INT NOT NULL DEFAULT 0
);

-- The templates of a presentation, in OLevel order. Updated: stamp of the last save.
CREATE TABLE digilist (
  DLID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  OLevel INT NOT NULL DEFAULT 0,
  RunTime INT NOT NULL DEFAULT 0,
  Transition VARCHAR(100) NOT NULL DEFAULT '',
  TransSecs INT NOT NULL DEFAULT 0,
  DID INT NOT NULL DEFAULT 0,
  TID INT NOT NULL DEFAULT 0,
  Updated VARCHAR(100) NOT NULL DEFAULT ''
);

-- Templates. SELECT *: 0 TID, 1 Name, 2 BackGround (brush string), 3 CID (0 = group
-- sub-template "<TID>GROUP<OID>"), 4 Main (main DB's TID on a player DB, 0 = local),
-- 5 Lck (number of screens), 6 STID (portrait flag).
CREATE TABLE template (
  TID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  Name VARCHAR(255) NOT NULL DEFAULT '',
  BackGround TEXT NULL,
  CID INT NOT NULL DEFAULT 0,
  Main INT NOT NULL DEFAULT 0,
  Lck SMALLINT NOT NULL DEFAULT 1,
  STID TINYINT NOT NULL DEFAULT 0
);

-- Objects on a template, in the order of the loader's select list (TempLoadDBObject).
-- Updated: stamp of the save that wrote the row (rows not saved again are deleted).
CREATE TABLE tempobject (
  OID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  OLevel INT NOT NULL DEFAULT 0,
  Type VARCHAR(100) NOT NULL DEFAULT '',
  Name VARCHAR(255) NOT NULL DEFAULT '',
  Lft INT NOT NULL DEFAULT 0,
  Top INT NOT NULL DEFAULT 0,
  Width INT NOT NULL DEFAULT 0,
  Height INT NOT NULL DEFAULT 0,
  Opaque DOUBLE NOT NULL DEFAULT 1,
  Rotation SMALLINT NOT NULL DEFAULT 0,
  BackColour TEXT NULL,
  ForeColour TEXT NULL,
  Source LONGTEXT NULL,
  TextJustify VARCHAR(50) NULL,
  FontFamily VARCHAR(255) NOT NULL DEFAULT '',
  FontSize SMALLINT NOT NULL DEFAULT 0,
  FontStyle VARCHAR(50) NOT NULL DEFAULT '',
  FontWeight VARCHAR(50) NOT NULL DEFAULT '',
  Side SMALLINT NOT NULL DEFAULT 0,
  InnerD INT NOT NULL DEFAULT 0,
  BoxRX INT NOT NULL DEFAULT 0,
  BoxRY INT NOT NULL DEFAULT 0,
  Stretch VARCHAR(50) NOT NULL DEFAULT '',
  Direction VARCHAR(50) NOT NULL DEFAULT '',
  Seconds INT NOT NULL DEFAULT 0,
  BorderColour TEXT NULL,
  BorderThickness DOUBLE NOT NULL DEFAULT 0,
  Lck SMALLINT NOT NULL DEFAULT 0,
  TID INT NOT NULL DEFAULT 0,
  Updated VARCHAR(100) NOT NULL DEFAULT ''
);

-- The effect of an object (joined on OID; Type NULL or 'None' = no effect).
CREATE TABLE tempeffect (
  EID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  OID INT NOT NULL DEFAULT 0,
  TID INT NOT NULL DEFAULT 0,
  Type VARCHAR(100) NULL,
  Delay DOUBLE NOT NULL DEFAULT 0,
  Duration DOUBLE NOT NULL DEFAULT 0,
  Lop INT NOT NULL DEFAULT 0,
  Reverse SMALLINT NOT NULL DEFAULT 0,
  Frm DOUBLE NOT NULL DEFAULT 0,
  Too DOUBLE NOT NULL DEFAULT 0,
  VFrom VARCHAR(255) NOT NULL DEFAULT '',
  VTo VARCHAR(255) NOT NULL DEFAULT '',
  Lck SMALLINT NOT NULL DEFAULT 0
);

CREATE TABLE productgroup (
  PGID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  CID INT NOT NULL DEFAULT 0,
  PGName VARCHAR(300) NOT NULL DEFAULT ''
);

-- Products. SELECT *: 0 PDID, 1 CID, 2 PDName, 3 PDOrder, 4 PDCUPID (the customer's own
-- product id, '' = none), 5 PDSource, 6 PDDetail, 7 PGID.
CREATE TABLE product (
  PDID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  CID INT NOT NULL DEFAULT 0,
  PDName VARCHAR(300) NOT NULL DEFAULT '',
  PDOrder INT NOT NULL DEFAULT 0,
  PDCUPID VARCHAR(300) NOT NULL DEFAULT '',
  PDSource VARCHAR(255) NULL,
  PDDetail TEXT NULL,
  PGID INT NULL DEFAULT 0
);

-- Price bands of a product; every product has a 'Default' band. Prices are text.
-- SELECT *: 0 PPID, 1 CID, 2 PDID, 3-5 PPPrice1-3, 6 PPSoldOut, 7 PPBCName.
CREATE TABLE productprice (
  PPID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  CID INT NOT NULL DEFAULT 0,
  PDID INT NOT NULL DEFAULT 0,
  PPPrice1 VARCHAR(20) NOT NULL DEFAULT '',
  PPPrice2 VARCHAR(20) NOT NULL DEFAULT '',
  PPPrice3 VARCHAR(20) NOT NULL DEFAULT '',
  PPSoldOut TINYINT NOT NULL DEFAULT 0,
  PPBCName VARCHAR(100) NOT NULL DEFAULT 'Default'
);

-- Queue of commands to players and render PCs (Type 'MOD'), notes ('NOTE') and e-mails
-- ('EMAIL'). Ok = 1 when done; Pect, ErrLog, RTID are filled by the receiving machine.
CREATE TABLE mods (
  MID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  Type VARCHAR(20) NOT NULL DEFAULT 'MOD',
  Command TEXT NULL,
  Item TEXT NOT NULL,
  PID INT NOT NULL DEFAULT 0,
  Ok INT NOT NULL DEFAULT 0,
  Updated DATETIME NULL,
  Error TEXT NULL,
  Pect INT NOT NULL DEFAULT 0,
  ErrLog TEXT NULL,
  RTID INT NULL
);

-- Render tasks and their log, written by the render machines.
CREATE TABLE rendertask (
  RTID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  MID INT NOT NULL DEFAULT 0,
  PID INT NOT NULL DEFAULT 0,
  RTStatus VARCHAR(50) NOT NULL DEFAULT '',
  RTTitle VARCHAR(255) NOT NULL DEFAULT '',
  RTPect INT NOT NULL DEFAULT 0,
  RTUpdate DATETIME NULL
);

CREATE TABLE renderlog (
  RLID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  RTID INT NOT NULL DEFAULT 0,
  RLType VARCHAR(50) NOT NULL DEFAULT '',
  RLLog TEXT NULL,
  RLUpdate DATETIME NULL
);

-- Every statement the program executes, written by the logIt account.
CREATE TABLE log (
  GID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  Who VARCHAR(80) NULL,
  What LONGTEXT NULL,
  `When` DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP
);

-- Settings: Type 'TCText' = the terms and conditions (RTF), Type 'TCCID' = a company's
-- acceptance, Value "<CID>|<UserName>|<Company>|<Name>|<Title>", confirmed when the log-in inserts it.
CREATE TABLE system (
  Type VARCHAR(50) NOT NULL DEFAULT '',
  Value LONGTEXT NULL,
  Version VARCHAR(50) NULL,
  Updated DATETIME NULL,
  Confirmed TINYINT NOT NULL DEFAULT 1
);

-- Preview files on the server, written by other programs (FLLastWrite = yyyyMMddHHmmss).
CREATE TABLE files (
  FLPath VARCHAR(1000) NOT NULL DEFAULT '',
  FLLastWrite BIGINT NOT NULL DEFAULT 0
);

-- Screen sizes: STID is the one-digit size code kept in player.STID; ScrnX (the width in mm)
-- orders the list, largest first.
CREATE TABLE screentype (
  STID CHAR(1) NOT NULL PRIMARY KEY,
  ScrnDesc VARCHAR(100) NOT NULL DEFAULT '',
  ScrnX INT NOT NULL DEFAULT 0
);

-- Views
CREATE VIEW playlist AS
  SELECT player.PID, player.Name, player.IPAddress, custsite.CID, player.MainControl, player.ScreenNo
  FROM player LEFT JOIN custsite ON player.SID = custsite.SID;

-- The first nine columns are custsite's, in custsite's order (SELECT * reads them by position).
CREATE VIEW customerlist AS
  SELECT custsite.SID, custsite.Name, custsite.Add1, custsite.Add2, custsite.Add3, custsite.Add4,
         custsite.PostCode, custsite.Phone, custsite.Fax, customer.Name AS CustName,
         custsite.CID, custsite.HQ
  FROM custsite INNER JOIN customer ON custsite.CID = customer.CID;

CREATE VIEW digisignlist AS
  SELECT digilist.DID, template.Name
  FROM digilist INNER JOIN template ON digilist.TID = template.TID;

-- Seed data
INSERT INTO custlic (LID, Item) VALUES (1, 'Standard'), (2, 'Extended'), (3, 'Full');
INSERT INTO custsub (LSID, SubType) VALUES (1, 'Monthly'), (2, 'Annual');
INSERT INTO custpaystatus (CSID, CSStatus) VALUES (0, 'None'), (1, 'Paid'), (2, 'Due'), (3, 'Overdue');

-- Size code 4 (the default) is the 42" TV, fifth in the list as new players expect.
INSERT INTO screentype (STID, ScrnDesc, ScrnX) VALUES
  ('0', '65" TV', 1439), ('1', '55" TV', 1218), ('2', '50" TV', 1107), ('3', '46" TV', 1018),
  ('4', '42" TV', 930), ('5', '32" TV', 708), ('6', '24" Monitor', 531), ('7', '19" Monitor', 410);

-- CID 1: the operator company (owns the master templates, its users administer everything).
-- CID 15: owns the demo templates offered to demo players.
INSERT INTO customer (CID, Name, URL, LID, EPOS) VALUES (1, 'LorbeFen', '', 3, 0), (15, 'Demo', '', 1, 0);

-- UID 1: the first administrator (never listed in the Users tab). Access 444444414: every
-- area at its highest level. Its MySQL account is created below.
INSERT INTO user (UID, UserName, FullName, Phone, Mobile, Email, CID, Access, MainContact, Notes, PData)
  VALUES (1, 'admin', 'Administrator', '', '', '', 1, '444444414', 1, '',
          AES_ENCRYPT('Rto5eUfnLbEq4r0ZQ4jhwALCKYrHgCwW', 'admin'));

-- The terms and conditions shown to a company's first user on the main database; the
-- placeholders keep the backslashes the program's own editor stores (\%\%NAME\%\%).
INSERT INTO system (Type, Value, Version, Updated, Confirmed) VALUES
  ('TCText', CONCAT(
    '{\\rtf1\\ansi\\deff0{\\fonttbl{\\f0 Arial;}}\\f0\\fs20\r\n',
    '{\\pard\\b Terms and Conditions\\b0\\par}\r\n',
    '{\\pard Customer: \\%\\%CUSTOMERNAME\\%\\%\\par}\r\n',
    '{\\pard Address: \\%\\%CUSTOMERADDRESS1\\%\\%, \\%\\%CUSTOMERADDRESS2\\%\\%, \\%\\%CUSTOMERADDRESS3\\%\\%, \\%\\%CUSTOMERADDRESS4\\%\\%, \\%\\%CUSTOMERPOSTCODE\\%\\%\\par}\r\n',
    '{\\pard Contact: \\%\\%CUSTOMERCONTACT\\%\\%, \\%\\%CUSTOMERTELEPHONE\\%\\%, \\%\\%CUSTOMEREMAIL\\%\\%\\par}\r\n',
    '{\\pard\\b Sites\\b0\\par}\r\n',
    '{\\pard \\%\\%CUSTOMERSITES\\%\\%\\par}\r\n',
    '{\\pard\\b Subscriptions\\b0\\par}\r\n',
    '{\\pard \\%\\%CUSTOMERSUBS\\%\\%\\par}\r\n',
    '{\\pard\\b Software\\b0\\par}\r\n',
    '{\\pard \\%\\%CUSTOMERSOFTWARE\\%\\%\\par}\r\n',
    '{\\pard\\b Support\\b0\\par}\r\n',
    '{\\pard \\%\\%CUSTOMERSUPPORT\\%\\%\\par}\r\n',
    '{\\pard Edit this text in System, Terms and Conditions.\\par}\r\n',
    '}'), '', NULL, 0),
  ('TCCID', '1|admin|LorbeFen|Administrator|Administrator', '', NOW(), 1);

-- Accounts. logIt writes the log (password as in Globals.LogItDo). The first user's password
-- is what the log-in derives from the typed password BraleTra1: the first 16 characters of
-- TxtEC("BraleTra1", "admin"). Further users are added in the Users tab, which runs the GRANTs.
DROP USER IF EXISTS 'logIt'@'%';
CREATE USER 'logIt'@'%' IDENTIFIED BY 'YOUR_LOG_PASSWORD';
GRANT INSERT ON lorbefen.log TO 'logIt'@'%';

DROP USER IF EXISTS 'admin'@'%';
CREATE USER 'admin'@'%' IDENTIFIED BY 'Rto5eUfnLbEq4r0Z';
GRANT ALL ON *.* TO 'admin'@'%' WITH GRANT OPTION;
FLUSH PRIVILEGES;
