-- edoka schema for LORBEVIO: the tables, stored procedures and code tables that the import
-- reads and writes, in T-SQL. Statements are separated by GO.
CREATE TABLE partner (
    nrpar00 int NOT NULL PRIMARY KEY, validto varchar(10) NULL, CDVIG00 varchar(10) NULL,
    saldiert bit NULL, cdvsa00 int NULL, azepl00 int NULL, nrparad varchar(20) NULL,
    IDMSG00 varchar(10) NULL, BKPAR00 varchar(255) NULL,
    TXADZ011 varchar(255) NULL, TXADZ021 varchar(255) NULL, TXADZ031 varchar(255) NULL,
    TXADZ041 varchar(255) NULL, TXADZ051 varchar(255) NULL, TXADZ061 varchar(255) NULL,
    TXADZ071 varchar(255) NULL, TXADZ012 varchar(255) NULL, TXADZ022 varchar(255) NULL,
    TXADZ032 varchar(255) NULL, TXADZ042 varchar(255) NULL, TXADZ052 varchar(255) NULL,
    TXADZ062 varchar(255) NULL, TXADZ072 varchar(255) NULL,
    BEBAN011 varchar(150) NULL, BEBAN21 varchar(150) NULL, BEBAN012 varchar(150) NULL,
    BEBAN022 varchar(150) NULL, SAVRS00 varchar(1) NULL, CDBAL00 varchar(1) NULL, NRADR00 int NULL,
    TSMUT00 varchar(26) NULL, VDMUTER varchar(20) NULL)
GO
CREATE TABLE etparn (
    nrpar00 int NOT NULL PRIMARY KEY, BEBERAL varchar(255) NULL, DMGEB00 varchar(10) NULL,
    NRSEX00 int NULL, SAREC00 int NULL, NRABE00 int NULL, NRVRN00 int NULL, DMGEBJJ varchar(4) NULL,
    DMTODJJ int NULL, BEGEB00 varchar(50) NULL, BEBGO00 varchar(50) NULL, NRZVS00 int NULL,
    NRGST00 int NULL, NRABD00 int NULL, NRBER01 int NULL, NRBER02 int NULL, NRERW00 int NULL,
    CDAHV00 varchar(20) NULL, NRBVG00 int NULL, CDIPA00 varchar(1) NULL,
    CDMUTER varchar(20) NULL, TSMUT00 varchar(26) NULL, DMERF00 varchar(10) NULL)
GO
CREATE TABLE Etparu (
    nrpar00 int NOT NULL PRIMARY KEY, DMGRD00 varchar(10) NULL, DMGRDJJ varchar(4) NULL,
    CDNOG01 varchar(6) NULL, SAREC00 int NULL, NRVRN00 int NULL, DMAFLJJ int NULL,
    CDIPA00 varchar(1) NULL, CDSWI00 varchar(11) NULL, NRSIC00 int NULL,
    CDMUTER varchar(20) NULL, TSMUT00 varchar(26) NULL, DMERF00 varchar(10) NULL)
GO
CREATE TABLE edoka_EtPar0 (
    nrpar00 int NOT NULL PRIMARY KEY, NRBEU01 varchar(20) NULL, NRDOM00 int NULL, NRNAT01 int NULL,
    CDPAW00 varchar(1) NULL, NRSPA00 int NULL, SAREC00 int NULL, BKPAR00 varchar(255) NULL,
    NRVRN00 int NULL, DMPAREO varchar(30) NULL, NRERF00 int NULL, NRAFG00 int NULL, NRRST00 int NULL,
    NRGSR00 int NULL, NRBON00 int NULL, NRBBG00 int NULL, CDDOMKT varchar(5) NULL, NRDOMRI int NULL,
    NRDOMGE int NULL, NRNAT02 int NULL, SAWBG00 varchar(1) NULL, NRBEE00 int NULL,
    SAINT00 varchar(1) NULL, BKPARSQ varchar(255) NULL, CDPARSQ varchar(255) NULL, SAKTRNA int NULL,
    CDMUTER varchar(20) NULL, TSMUT00 varchar(26) NULL, DMERF00 varchar(10) NULL)
GO
CREATE TABLE partner_Hauptadresse (
    nrpar00 int NOT NULL PRIMARY KEY, CDPAW00 varchar(1) NULL,
    BENAM01 varchar(255) NULL, BENAM02 varchar(255) NULL, BENAM03 varchar(255) NULL,
    BENNM01 varchar(255) NULL, BENNM02 varchar(255) NULL, BENNMZ1 varchar(255) NULL,
    BETRZNN varchar(255) NULL, BEVNM01 varchar(255) NULL, BEVNM02 varchar(255) NULL,
    BEVNM03 varchar(255) NULL, BEVNM04 varchar(255) NULL, BEBAN01 varchar(150) NULL,
    BEBAN02 varchar(150) NULL, NRHAU00 varchar(6) NULL, BEORTPT varchar(255) NULL,
    BEORTZS varchar(255) NULL, CDPLZ00 varchar(10) NULL, BESTR00 varchar(255) NULL,
    BEWEI00 varchar(255) NULL, NRFOG01 varchar(10) NULL, NRTTV00 int NULL, NRTTZ00 int NULL,
    NRLND00 int NULL, SAREC00 int NULL,
    CDMUTER varchar(20) NULL, TSMUT00 varchar(26) NULL, DMERF00 varchar(10) NULL)
GO
CREATE TABLE edoka_etbez0 (
    NRBEZ00 int NOT NULL PRIMARY KEY, NRPAR00 int NOT NULL, NRBEU01 varchar(20) NULL,
    NRVRN00 int NULL, NRBEO00 int NULL, SAREC00 int NULL,
    CDMUTER varchar(20) NULL, TSMUT00 varchar(26) NULL, DMERF00 varchar(10) NULL)
GO
CREATE TABLE edoka_etmia0_data (
    NRPAR00 int NOT NULL PRIMARY KEY, NRVRN00 int NULL, CDIDF00 varchar(20) NULL, NRSPA00 int NULL,
    BKMIA00 varchar(50) NULL, NRBTI00 int NULL, NRTEL00 varchar(30) NULL, NRTFX00 varchar(30) NULL,
    SABEU00 varchar(1) NULL, BEEML00 varchar(100) NULL, SAREC00 int NULL,
    CDMUTER varchar(20) NULL, TSMUT00 varchar(26) NULL, DMERF00 varchar(10) NULL)
GO
CREATE TABLE etmia0 (NRPAR00 int NOT NULL PRIMARY KEY)
GO
CREATE TABLE edoka_etvip0_data (
    NRPAR00 int NOT NULL PRIMARY KEY, NRVRN00 int NULL, NRVIP00 int NULL, SAREC00 int NULL,
    CDMUTER varchar(20) NULL, TSMUT00 varchar(26) NULL, DSMUT00 varchar(26) NULL)
GO
CREATE TABLE vv (
    NRVVG00 int NOT NULL PRIMARY KEY, NRPAR00 int NULL, NEVVG00 varchar(16) NULL,
    NAVVG00 varchar(16) NULL, NRPRD00 int NULL, BEPRDLG varchar(35) NULL, TXRBK00 varchar(35) NULL,
    SAREC00 int NULL, validto varchar(10) NULL)
GO
CREATE TABLE AVQ_PnrMapping (
    adressid varchar(50) NOT NULL, nrpar00 int NOT NULL, PRIMARY KEY (adressid, nrpar00))
GO
CREATE TABLE partner_uid (nrpar00 int NOT NULL PRIMARY KEY, uid varchar(255) NOT NULL)
GO
CREATE TABLE edex_bl_blpartner (nrpar00 int NOT NULL PRIMARY KEY, nradr00 int NOT NULL)
GO
CREATE TABLE av_Partner_Mapping (
    Element varchar(50) NOT NULL, Wert1 varchar(50) NOT NULL, Wert2 varchar(50) NULL,
    PRIMARY KEY (Element, Wert1))
GO
CREATE TABLE etxsex (avcode varchar(10) NOT NULL PRIMARY KEY, nrsex00 int NOT NULL)
GO
CREATE TABLE etxttv (NRTTV00 int NOT NULL PRIMARY KEY, BETTV00 varchar(50) NOT NULL, SAREC00 int NOT NULL)
GO
CREATE TABLE etxttz (NRTTZ00 int NOT NULL PRIMARY KEY, BETTZ00 varchar(50) NOT NULL, SAREC00 int NOT NULL)
GO
CREATE TABLE etxttn (NRTTN00 int NOT NULL PRIMARY KEY, BETTN00 varchar(50) NOT NULL, SAREC00 int NOT NULL)
GO
CREATE TABLE etxlnd (CDLND00 varchar(16) NOT NULL PRIMARY KEY, NRLND00 int NOT NULL)
GO
-- Status codes of a message: AKTIV (SAREC00 2) and SALDIERT (SAREC00 7, closed out).
INSERT INTO av_Partner_Mapping (Element, Wert1, Wert2) VALUES
    ('cardone2SAREC00', 'AKTIV', '2'), ('cardone2SAREC00', 'SALDIERT', '7'),
    ('cardone2saldiert', 'AKTIV', '0'), ('cardone2saldiert', 'SALDIERT', '1'),
    ('cardone2CDVIG00', 'STANDARD', '0'), ('cardone2CDVIG00', 'AUSNAHME', '1'),
    ('cardone2SAVRS00', 'Y', 'Y'), ('cardone2SAVRS00', 'N', 'N'),
    ('cardone2CDBAL00', 'Y', 'Y'), ('cardone2CDBAL00', 'N', 'N')
GO
INSERT INTO etxsex (avcode, nrsex00) VALUES ('M', 1), ('W', 2)
GO
INSERT INTO etxttv (NRTTV00, BETTV00, SAREC00) VALUES (1, 'Dr.', 2), (2, 'Prof.', 2), (3, 'Prof. Dr.', 2)
GO
INSERT INTO etxttz (NRTTZ00, BETTZ00, SAREC00) VALUES (1, 'von', 2), (2, 'de', 2)
GO
INSERT INTO etxttn (NRTTN00, BETTN00, SAREC00) VALUES (1, 'lic. iur.', 2), (2, 'dipl. Ing.', 2)
GO
INSERT INTO etxlnd (CDLND00, NRLND00) VALUES
    ('CH', 756), ('Schweiz', 756), ('DE', 276), ('Deutschland', 276), ('AT', 40),
    ('Oesterreich', 40), ('FR', 250), ('Frankreich', 250), ('IT', 380), ('Italien', 380)
GO
CREATE PROCEDURE dbo.sp_lorbevio_get_nationalitaet @code varchar(16), @land varchar(16) OUTPUT AS
SELECT @land = COALESCE((SELECT MAX(NRLND00) FROM etxlnd WHERE CDLND00 = @code), 756)
GO
CREATE PROCEDURE dbo.sp_saldierter_partner @nrpar00 int AS
UPDATE partner SET saldiert = 1 WHERE nrpar00 = @nrpar00;
UPDATE etparn SET SAREC00 = 7 WHERE nrpar00 = @nrpar00;
UPDATE Etparu SET SAREC00 = 7 WHERE nrpar00 = @nrpar00;
UPDATE edoka_EtPar0 SET SAREC00 = 7 WHERE nrpar00 = @nrpar00
GO
CREATE PROCEDURE dbo.sp_partneruid @nrpar00 int, @uid varchar(255) AS
DELETE FROM partner_uid WHERE nrpar00 = @nrpar00 AND @uid <> '';
INSERT INTO partner_uid (nrpar00, uid) SELECT @nrpar00, @uid WHERE @uid <> ''
GO
