-- Schema and seed data of the Am5Web database (SQLite, read through the System.Data.OleDb stand-in).
-- The start script makes App_Data/am5.db from this file and names this machine in PC.PC_Name.
-- Declared types give the .NET types the code expects: INT -> Integer, INTEGER -> Long, BIT -> Boolean,
-- DATETIME -> Date. Texts compare without case, as on the SQL Server the code was written for.

CREATE TABLE Parameters (Lang TEXT COLLATE NOCASE);
CREATE TABLE soc (ID INT PRIMARY KEY, Name TEXT);
CREATE TABLE [user] (ID INT PRIMARY KEY, Name TEXT COLLATE NOCASE, PwdHash TEXT, Level INT);
CREATE TABLE AUTLVL (ID INT PRIMARY KEY, Name TEXT, AllScreen INT);
-- Mode per screen (Menu): 0 no access, 1 full access, 2 read-only.
CREATE TABLE AUTSCN (Authlvl INT, Menu INT, Mode INT);
CREATE TABLE userSOC (USER_ID INT, SOC_ID INT, Mode INT);
-- wsType 1 is the access-control server; Webclients is the web users limit of the PC running Am5Web.
CREATE TABLE PC (ID INT PRIMARY KEY, PC_Name TEXT COLLATE NOCASE, wsType INT, isRunning INT, RunTimeDate DATETIME, Webclients INT);
CREATE TABLE Multilang (Field TEXT COLLATE NOCASE, Screen TEXT COLLATE NOCASE, Lang TEXT COLLATE NOCASE, Caption TEXT);
CREATE TABLE Log_Events (ID INT, Lang TEXT COLLATE NOCASE, Caption TEXT);
CREATE TABLE ActionChoice (ID INT, Lang TEXT COLLATE NOCASE, Caption TEXT);
CREATE TABLE empType (ID INT, Lang TEXT COLLATE NOCASE, Caption TEXT COLLATE NOCASE);
CREATE TABLE LOG (ID INTEGER PRIMARY KEY, Date DATETIME, Trn_Type INT, From_Name TEXT, Desc1 INT, Desc2 TEXT, Desc3 TEXT,
  Reader INTEGER DEFAULT 0, mInput INTEGER DEFAULT 0, Controller INTEGER DEFAULT 0, Cardholder INTEGER DEFAULT 0, User INTEGER DEFAULT 0,
  Soc INTEGER DEFAULT 1, CH_Trans BIT DEFAULT 0, Acknowledged BIT DEFAULT 0, Confirmed BIT DEFAULT 0, tmpStyle INT DEFAULT 0,
  NoLogHistory BIT DEFAULT 0, EmpPhoto TEXT DEFAULT '', Soc2 INTEGER DEFAULT 0, CameraID INTEGER DEFAULT 0,
  isDoorContact BIT DEFAULT 0, isRTX BIT DEFAULT 0, DoorName TEXT DEFAULT '');
CREATE TABLE QueueMsgAPI (ID INTEGER PRIMARY KEY AUTOINCREMENT, DateCreated DATETIME, ServerName TEXT, Cmd TEXT, Msg TEXT, Status INT);
-- What the manual actions and the cardholder form list (ID, Name, Soc as IDName.SelectList reads them).
CREATE TABLE Process (ID INT PRIMARY KEY, Name TEXT, Soc INT);
CREATE TABLE Action (ID INT PRIMARY KEY, Name TEXT, Soc INT);
CREATE TABLE Relay (ID INT PRIMARY KEY, Name TEXT, Soc INT);
CREATE TABLE InputGroup (ID INT PRIMARY KEY, Name TEXT, Soc INT);
CREATE TABLE Department (ID INT PRIMARY KEY, Name TEXT, Soc INT);
CREATE TABLE AccessGroup (ID INT PRIMARY KEY, Name TEXT, Soc INT);
CREATE TABLE Employee (ID INT PRIMARY KEY, Last_Name TEXT, First_Name TEXT, Num TEXT, Type INT, Department INT,
  Start_Date DATETIME, To_Date DATETIME, Valid BIT, myPhoto TEXT, Soc INT);
CREATE TABLE EmpAccessGroup (Employee INT, AccessGroup INT);
-- Employee is NULL for a badge not given to anybody.
CREATE TABLE Badge (ID INT PRIMARY KEY, Code TEXT, Employee INT, Soc INT);

CREATE VIEW rptJournalSimple AS
  SELECT LOG.ID AS LogID, LOG.Date AS EventDate, Log_Events.Caption AS EventCaption, LOG.From_Name AS [From],
         LOG.Desc3 AS Data, LOG.Soc AS mSoc, LOG.Soc2 AS mSoc2
  FROM LOG LEFT JOIN Log_Events ON Log_Events.ID = LOG.Trn_Type AND Log_Events.Lang = (SELECT Lang FROM Parameters);
CREATE VIEW rptCardholders AS
  SELECT e.ID AS isID, e.Last_Name || ' ' || e.First_Name AS EmpName, e.Last_Name, e.First_Name, e.Num, b.Code,
         t.Caption, e.myPhoto, d.Name AS DPT_Name,
         (SELECT group_concat(a.Name, ';') FROM EmpAccessGroup g JOIN AccessGroup a ON a.ID = g.AccessGroup WHERE g.Employee = e.ID) AS AG_Name,
         e.Start_Date, e.To_Date AS TO_Date, e.Valid, e.Soc AS mSoc
  FROM Employee e LEFT JOIN Badge b ON b.Employee = e.ID
       LEFT JOIN empType t ON t.ID = e.Type AND t.Lang = (SELECT Lang FROM Parameters)
       LEFT JOIN Department d ON d.ID = e.Department;

INSERT INTO Parameters VALUES ('EN');
INSERT INTO soc VALUES (1, 'Head office'), (2, 'Warehouse');
-- admin / admin sees every screen; guard / guard has the reports read-only and the relays, not the
-- cardholders, and only the head office's records. PwdHash is ClsSHA256 of the password.
INSERT INTO AUTLVL VALUES (1, 'Administrator', 1), (2, 'Guard', 0);
INSERT INTO AUTSCN VALUES (2, 11, 0), (2, 70, 1), (2, 88, 0), (2, 95, 2);
INSERT INTO [user] VALUES (1, 'admin', '8C6976E5B5410415BDE908BD4DEE15DFB167A9C873FC4BB8A81F6F2AB448A918', 1),
                          (2, 'guard', 'A9D4034DA07D8EF31DB1CD4119B6A4552FDFBD19787E2848E71C8EE3B47703A7', 2);
INSERT INTO userSOC VALUES (1, 1, 1), (1, 2, 1), (2, 1, 1), (2, 2, 0);
INSERT INTO PC VALUES (1, 'localhost', 1, 1, datetime('now', 'localtime'), 3);

INSERT INTO Multilang VALUES
 ('Nam', 'Web', 'EN', 'Access control'),
 ('lblLabels_0', 'frmLogin', 'EN', 'User:'), ('lblLabels_1', 'frmLogin', 'EN', 'Password:'), ('btnLogin', 'frmLogin', 'EN', '&Sign in'),
 ('Home', 'Web', 'EN', 'Latest events'), ('ID_Cardholders', 'Menu', 'EN', 'Cardholders'), ('ID_Intervention', 'Menu', 'EN', 'Manual actions'),
 ('ID_Report', 'Menu', 'EN', 'Reports'), ('ID_Logoff', 'Menu', 'EN', 'Log off'), ('Disconnect', 'Web', 'EN', 'Log off'),
 ('Incorrect login or password', 'Web', 'EN', 'Incorrect user name or password'),
 ('FromRdr', 'All', 'EN', 'at reader'), ('JobCode', 'All', 'EN', 'job code'), ('FromInput', 'All', 'EN', 'on input'),
 ('InputDelayed1', 'All', 'EN', 'delayed'), ('DoorDelayed1', 'All', 'EN', 'door held open'), ('DoorRTX', 'All', 'EN', 'request to exit'),
 ('FromCtr', 'All', 'EN', 'on controller'), ('FromChk', 'All', 'EN', 'at checkpoint'), ('FromGuard', 'All', 'EN', 'by guard'),
 ('InScreen', 'All', 'EN', 'in screen'), ('ID_User', 'Menu', 'EN', 'User'), ('ID_InputGroup', 'Menu', 'EN', 'Input group'),
 ('Label8', 'frmAction', 'EN', 'seconds'), ('SatelliteAlarm1', 'All', 'EN', 'tamper'), ('SatelliteAlarm2', 'All', 'EN', 'power failure'),
 ('SatelliteAlarm0', 'All', 'EN', 'communication lost'), ('SatAlarmType1', 'All', 'EN', '(satellite)'),
 ('Denied1', 'All', 'EN', 'unknown card'), ('Denied2', 'All', 'EN', 'wrong time zone'), ('Denied4', 'All', 'EN', 'card expired'),
 ('Denied8', 'All', 'EN', 'anti-passback'), ('DeniedEscort1', 'All', 'EN', 'escort missing'), ('Denied251', 'All', 'EN', 'card blocked'),
 ('notApprovedYet', 'All', 'EN', '(not approved yet)');

INSERT INTO Log_Events VALUES
 (1, 'EN', 'Access granted'), (2, 'EN', 'Access granted with job code'), (3, 'EN', 'Access denied'), (4, 'EN', 'Access denied (escort)'),
 (10, 'EN', 'Start of alarm'), (11, 'EN', 'End of alarm'), (12, 'EN', 'Input normal'), (13, 'EN', 'Input disarmed'),
 (14, 'EN', 'Input armed'), (15, 'EN', 'Input cut'), (16, 'EN', 'Input short-circuit'), (17, 'EN', 'Alarm acknowledged'),
 (22, 'EN', 'Controller on line'), (23, 'EN', 'Controller off line'), (25, 'EN', 'Controller reset'), (31, 'EN', 'Mains restored'),
 (32, 'EN', 'Mains failure'), (33, 'EN', 'Satellite alarm'), (34, 'EN', 'Door forced'), (35, 'EN', 'Door closed'),
 (51, 'EN', 'Message'), (61, 'EN', 'Card read'), (62, 'EN', 'Card read (enrolment)'), (70, 'EN', 'Record added'),
 (71, 'EN', 'Record changed'), (72, 'EN', 'Record deleted'), (73, 'EN', 'Manual action'), (74, 'EN', 'Process executed'),
 (81, 'EN', 'User logged in'), (82, 'EN', 'User logged off'), (90, 'EN', 'Guard tour started'), (91, 'EN', 'Checkpoint reached'),
 (94, 'EN', 'Guard tour ended');
INSERT INTO ActionChoice VALUES (1, 'EN', 'Normal'), (2, 'EN', 'Activate for a delay'), (3, 'EN', 'Constant on'), (4, 'EN', 'Constant off'),
 (13, 'EN', 'Disarm'), (18, 'EN', 'Arm');
INSERT INTO empType VALUES (0, 'EN', 'Visitor'), (1, 'EN', 'Cardholder'), (2, 'EN', 'Guard'), (3, 'EN', 'Deleted');

-- One record of each layout of LogRecord.PollingAnalyse, the newest last; Soc 2 records are the
-- warehouse's, which guard does not see. Trn_Type 61 are card readings.
INSERT INTO LOG (Date, Trn_Type, From_Name, Desc1, Desc2, Desc3, Soc, mInput, EmpPhoto, isDoorContact, isRTX, DoorName) VALUES
 (datetime('now', 'localtime', '-60 minutes'), 81, 'Web', 0, '', '', 1, 0, 'admin', 0, 0, ''),
 (datetime('now', 'localtime', '-58 minutes'), 1, 'Main entrance', 0, '', 'SMITH John', 1, 0, '', 0, 0, ''),
 (datetime('now', 'localtime', '-56 minutes'), 2, 'Main entrance', 26, '', 'DOE Jane', 1, 0, '', 0, 0, ''),
 (datetime('now', 'localtime', '-54 minutes'), 3, 'Car park', 0, '5', 'BROWN Paul', 1, 0, '', 0, 0, ''),
 (datetime('now', 'localtime', '-52 minutes'), 4, 'Car park', 0, '257', 'GREEN Ann', 1, 3, '', 0, 0, ''),
 (datetime('now', 'localtime', '-50 minutes'), 10, 'Back door contact', 1, '', 'Zone A', 1, 0, 'Bus2', 1, 0, 'Back door'),
 (datetime('now', 'localtime', '-48 minutes'), 12, 'Back door contact', 0, '', 'Zone A', 1, 0, '', 0, 0, ''),
 (datetime('now', 'localtime', '-46 minutes'), 25, 'Controller 1', 0, '', '', 1, 0, '', 0, 0, ''),
 (datetime('now', 'localtime', '-44 minutes'), 32, 'Controller 2', 0, '', 'Mains', 2, 0, '', 0, 0, ''),
 (datetime('now', 'localtime', '-42 minutes'), 31, 'Controller 2', 0, '', 'Mains', 2, 0, '', 0, 0, ''),
 (datetime('now', 'localtime', '-40 minutes'), 33, 'Controller 1', 1, '3', 'Satellite 4', 1, 0, '', 0, 0, ''),
 (datetime('now', 'localtime', '-38 minutes'), 34, 'Back door', 0, '', '', 1, 0, '', 0, 0, ''),
 (datetime('now', 'localtime', '-36 minutes'), 51, 'Server', 0, '', 'Backup done', 1, 0, '', 0, 0, ''),
 (datetime('now', 'localtime', '-34 minutes'), 90, 'Checkpoint 1', 0, '', 'Night tour', 1, 0, '', 0, 0, ''),
 (datetime('now', 'localtime', '-32 minutes'), 94, 'Night tour', 0, '', 'WHITE Tom', 1, 0, '', 0, 0, ''),
 (datetime('now', 'localtime', '-30 minutes'), 71, 'Cardholders', 0, '', 'SMITH John', 1, 0, 'admin', 0, 0, ''),
 (datetime('now', 'localtime', '-28 minutes'), 73, 'Barrier relay', 2, '', '5', 1, 0, 'admin', 0, 0, ''),
 (datetime('now', 'localtime', '-26 minutes'), 74, 'Open all doors', 0, '', '', 1, 0, 'admin', 0, 0, ''),
 (datetime('now', 'localtime', '-20 minutes'), 61, 'Enrolment reader', 0, '', '00A1B2C3', 1, 0, '', 0, 0, ''),
 (datetime('now', 'localtime', '-15 minutes'), 61, 'Enrolment reader', 0, '', '00D4E5F6', 1, 0, '', 0, 0, ''),
 (datetime('now', 'localtime', '-10 minutes'), 1, 'Main entrance', 0, '', 'DOE Jane', 1, 0, '', 0, 0, ''),
 (datetime('now', 'localtime', '-5 minutes'), 61, 'Enrolment reader', 0, '', '00778899', 1, 0, '', 0, 0, '');

INSERT INTO Process VALUES (1, 'Open all doors', 1), (2, 'Lock down', 1), (3, 'Warehouse night mode', 2);
INSERT INTO Action VALUES (1, 'Sound the siren', 1), (2, 'Print the attendance', 1);
INSERT INTO Relay VALUES (1, 'Barrier relay', 1), (2, 'Main door strike', 1), (3, 'Dock door', 2);
INSERT INTO InputGroup VALUES (1, 'Ground floor', 1), (2, 'Warehouse', 2);
INSERT INTO Department VALUES (1, 'Administration', 1), (2, 'Logistics', 1), (3, 'Security', 2);
INSERT INTO AccessGroup VALUES (1, 'All doors', 1), (2, 'Office hours', 1), (3, 'Warehouse', 2);
INSERT INTO Employee VALUES
 (1, 'SMITH', 'John', 'E001', 1, 1, '2026-01-01 00:00:00', NULL, 1, '', 1),
 (2, 'DOE', 'Jane', 'E002', 1, 2, '2026-01-01 00:00:00', '2027-12-31 23:59:59', 1, '', 1),
 (3, 'WHITE', 'Tom', 'G001', 2, 3, NULL, NULL, 1, '', 2),
 (4, 'GREEN', 'Ann', 'V001', 0, NULL, NULL, NULL, 0, '', 1);
INSERT INTO EmpAccessGroup VALUES (1, 1), (2, 2), (3, 3), (4, 2);
INSERT INTO Badge VALUES (1, '00112233', 1, 1), (2, '00445566', 2, 1), (3, '00A1B2C3', NULL, 1), (4, '00D4E5F6', NULL, 1);

-- Cardholders and manual actions: more cardholders (two pages of the list for admin) and viewer / viewer,
-- who has the cardholders read-only and the actions and processes, not the relays.
INSERT INTO Employee VALUES
 (5, 'BLACK', 'Ed', 'E003', 1, 1, NULL, NULL, 1, '', 1), (6, 'KING', 'Lea', 'E004', 1, 2, NULL, NULL, 1, '', 1),
 (7, 'LANE', 'Max', 'E005', 1, 2, NULL, NULL, 1, '', 1), (8, 'MOORE', 'Ida', 'E006', 1, 1, NULL, NULL, 1, '', 1),
 (9, 'NASH', 'Roy', 'E007', 1, 2, NULL, NULL, 1, '', 1), (10, 'PRICE', 'Amy', 'E008', 1, 1, NULL, NULL, 1, '', 1),
 (11, 'REED', 'Sam', 'E009', 1, 2, NULL, NULL, 1, '', 1), (12, 'STONE', 'Zoe', 'E010', 1, 1, NULL, NULL, 1, '', 1);
INSERT INTO AUTLVL VALUES (3, 'Viewer', 0);
INSERT INTO AUTSCN VALUES (3, 11, 2), (3, 70, 0), (3, 88, 1), (3, 95, 0);
INSERT INTO [user] VALUES (3, 'viewer', 'D35CA5051B82FFC326A3B0B6574A9A3161DEE16B9478A199EE39CD803CE5B799', 3);
INSERT INTO userSOC VALUES (3, 1, 1);
