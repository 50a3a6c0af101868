-- SportDB schema (SQL Server): the tables, columns and keys that SportDB and SportStats read and
-- write, the reference rows the display code names, and procedure sp_res1.
-- Flags (HIDDEN, ISTEAM) are 0/1 numbers. Ids: EVENTID is sport (2), season (4), class (1),
-- zone (3), type (2), number (2); RACEID adds category (2) and discipline (2).

CREATE TABLE SPORTS (SPORTID varchar(2) NOT NULL PRIMARY KEY, SPORT nvarchar(50));
CREATE TABLE SEASONS (SEASONID varchar(4) NOT NULL PRIMARY KEY, SEASON nvarchar(20), ORD int);
CREATE TABLE CURRENTS (SPORTID varchar(2) NOT NULL PRIMARY KEY, SEASONID varchar(4));
CREATE TABLE EVENTCLASSES (EVENTCLASSID varchar(1) NOT NULL PRIMARY KEY, EVENTCLASS nvarchar(50), ORD int);
CREATE TABLE EVENTZONES (EVENTZONEID varchar(3) NOT NULL PRIMARY KEY, EVENTZONE nvarchar(50), ORD int);
CREATE TABLE EVENTTYPES (EVENTTYPEID varchar(2) NOT NULL PRIMARY KEY, EVENTTYPE nvarchar(50), ORD int);
CREATE TABLE CATEGORIES (CATID varchar(2) NOT NULL PRIMARY KEY, CATEGORY nvarchar(50));
CREATE TABLE DISCIPLINES (DISID varchar(2) NOT NULL PRIMARY KEY, DISCIPLINE nvarchar(50));
CREATE TABLE GENDERS (GENID varchar(1) NOT NULL PRIMARY KEY, GENDER nvarchar(20));
CREATE TABLE RACESTATUS (STATUSID int NOT NULL PRIMARY KEY, STATUS nvarchar(30));
CREATE TABLE ARCHIVES (ARCHIVID int NOT NULL PRIMARY KEY, ARCHIVE nvarchar(30));
CREATE TABLE NOC (NOC varchar(3) NOT NULL PRIMARY KEY, COUNTRY nvarchar(50));
CREATE TABLE ORGANIZERS (ORGANIZERID varchar(10) NOT NULL PRIMARY KEY, ORGANIZER nvarchar(100), NOC varchar(3),
    ADDRESS nvarchar(200), PHONE nvarchar(30), FAX nvarchar(30), EMAIL nvarchar(100), HOMEPAGE nvarchar(100));
CREATE TABLE VENUES (VENUEID varchar(10) NOT NULL PRIMARY KEY, VENUE nvarchar(100), PLACE nvarchar(100), NOC varchar(3));

CREATE TABLE EVENTS (EVENTID varchar(14) NOT NULL PRIMARY KEY, SPORTID varchar(2), SEASONID varchar(4),
    EVENTCLASSID varchar(1), EVENTZONEID varchar(3), EVENTTYPEID varchar(2), EVENTNR int,
    VENUE nvarchar(100) NOT NULL, STARTDATE datetime, ENDDATE datetime NOT NULL,
    ORGANIZERID varchar(10) NOT NULL, SUBORGANIZERID varchar(10), HIDDEN bit NOT NULL DEFAULT 0, MEDSETID varchar(14));
CREATE TABLE RACES (RACEID varchar(20) NOT NULL PRIMARY KEY, EVENTID varchar(14) NOT NULL, DISID varchar(2),
    CATID varchar(2), RUNNR int, RESID varchar(16), STYLEID varchar(2), FACILITY nvarchar(50), STARTTIME datetime,
    KM float, STATUSID int NOT NULL DEFAULT 1, HIDDEN bit NOT NULL DEFAULT 0, VENUEID varchar(10));
CREATE TABLE ATHLETES (IBUID varchar(16) NOT NULL PRIMARY KEY, REPORTFAMILYNAME nvarchar(50), REPORTGIVENNAME nvarchar(50),
    NOC varchar(3), BIRTHDATE datetime, GENID varchar(1), ARCHIVID int NOT NULL DEFAULT 0, ISTEAM bit NOT NULL DEFAULT 0,
    ATTRIBUTES nvarchar(200) NOT NULL DEFAULT '');
CREATE TABLE RESULTS (RACEID varchar(20) NOT NULL, ROWINDEX int NOT NULL, IBUID varchar(16), RANK int, RNK varchar(5),
    BIB varchar(5), LEG varchar(2), STATUS varchar(3), RESNOC varchar(3), STARTTIME varchar(12), TOTALTIME varchar(12),
    BEHIND varchar(12), SHOOTINGS varchar(8), SHOOTINGTOTAL varchar(4), SPARESHOOTINGS varchar(8),
    PRIMARY KEY (RACEID, ROWINDEX));

CREATE TABLE CUPS (CUPID varchar(24) NOT NULL PRIMARY KEY, CUPNAME nvarchar(100), SEASONID varchar(4), SPORTID varchar(2),
    EVENTZONEID varchar(3), RESID varchar(16));
CREATE TABLE CUPRACES (CUPID varchar(24) NOT NULL, RACEID varchar(20) NOT NULL, ORDNR int, PRIMARY KEY (CUPID, RACEID));
CREATE TABLE CUPRESULTS (CUPID varchar(24) NOT NULL, IBUID varchar(16) NOT NULL, RNKIDX int, PRIMARY KEY (CUPID, IBUID));

CREATE TABLE ENTRIES (EVENTID varchar(14) NOT NULL, IBUID varchar(16) NOT NULL, FUNCID varchar(3) NOT NULL,
    PRIMARY KEY (EVENTID, IBUID, FUNCID));
CREATE TABLE NOCENTRIES (EVENTID varchar(14) NOT NULL, NOC varchar(3) NOT NULL, PRIMARY KEY (EVENTID, NOC));
CREATE TABLE JURIES (EVENTID varchar(14) NOT NULL, IBUID varchar(16) NOT NULL, ORDNR int, PRIMARY KEY (EVENTID, IBUID));
CREATE TABLE MEDALRESULTS (MEDSETID varchar(14) NOT NULL, NOC varchar(3) NOT NULL, GOLD_RANK_NO int, PRIMARY KEY (MEDSETID, NOC));

CREATE TABLE RESOURCES (RESID varchar(16) NOT NULL, LANID varchar(2) NOT NULL, TEXT nvarchar(200), SHORTTEXT nvarchar(50),
    PRIMARY KEY (RESID, LANID));
CREATE TABLE BIOSCONTENTS (BIOSID varchar(16) NOT NULL PRIMARY KEY, PERSDBFIELD varchar(30), DATATYPE varchar(1));
CREATE TABLE BIOS (IBUID varchar(16) NOT NULL, BIOSID varchar(16) NOT NULL, BITDATA bit, DATA nvarchar(200),
    PRIMARY KEY (IBUID, BIOSID));
CREATE TABLE CHANGELOG (TABELLE varchar(30), PRIMARYKEY varchar(30), UPDATED datetime, USERNAME nvarchar(50));
CREATE TABLE STATVALUES (STATID varchar(10) NOT NULL, DISID varchar(2), IBUID varchar(16) NOT NULL, SEASONID varchar(4) NOT NULL,
    STATVALUE int, STATTEXT nvarchar(200));
GO

INSERT INTO DISCIPLINES VALUES ('SP', 'Sprint'), ('IN', 'Individual'), ('PU', 'Pursuit'), ('MS', 'Mass Start'),
    ('MB', 'Mass Start'), ('RL', 'Relay'), ('TM', 'Team'), ('PT', 'Patrol');
INSERT INTO CATEGORIES VALUES ('SM', 'Men'), ('SW', 'Women'), ('JM', 'Junior Men'), ('JW', 'Junior Women'), ('MX', 'Mixed');
INSERT INTO GENDERS VALUES ('M', 'Men'), ('W', 'Women');
INSERT INTO RACESTATUS VALUES (1, 'Scheduled'), (2, 'Entered'), (3, 'Start List'), (4, 'Coming Up'), (5, 'Delayed'),
    (6, 'Canceled'), (7, 'Postponed'), (8, 'In Progress'), (9, 'Delayed In Progress'), (10, 'Completed'), (11, 'Final'),
    (12, 'Revised');
GO

-- The resource texts of language 1, English.
CREATE PROCEDURE sp_res1 @resID varchar(16), @text nvarchar(200) OUTPUT, @short nvarchar(50) OUTPUT
AS
SELECT @text = TEXT, @short = SHORTTEXT FROM RESOURCES WHERE RESID = @resID AND LANID = 'EN';
GO
