-- The ERP's database (firm A01) for the SQL Server stand-in: sqlite3 DIR/CONCEPT.db < Concept.sql
-- Each table holds just the columns that the program and the stand-ins read or write.
CREATE TABLE SYS_CFG (KEYCF nvarchar(100) NOT NULL, CFUSR nvarchar(20) NOT NULL DEFAULT '', CFVAL nvarchar(1000), USMDF nvarchar(50), DTMDF datetime, PRIMARY KEY (KEYCF, CFUSR));
CREATE TABLE SYS_LIC (LICOD nvarchar(10) PRIMARY KEY, LIAZE nvarchar(20));
-- Translated texts: one a firm, table, row key, field and language.
CREATE TABLE SYS_LNG (CDAZI nvarchar(3), TBNAM nvarchar(50), TBKEY nvarchar(50), FDNAM nvarchar(20), CDLIN nvarchar(5), LNTXT nvarchar(4000), PRIMARY KEY (CDAZI, TBNAM, TBKEY, FDNAM, CDLIN));
-- Stored procedures: the SQL text that a call by name runs, with the call's parameters bound.
CREATE TABLE SQL_PROCEDURES (NAME nvarchar(128) PRIMARY KEY, BODY nvarchar(4000));

CREATE TABLE A01_ART_ICO (
    CDART nvarchar(50) PRIMARY KEY, ARDES nvarchar(100), ARDE2 nvarchar(100), ARCDR nvarchar(100), ARNOT nvarchar(255),
    ARCLA nvarchar(5), ARUMS nvarchar(5), ARUM2 nvarchar(5), ARUMP nvarchar(5), ARCOE float, ARCOP float, ARMAG bit,
    ARMAA nvarchar(1), ARTPG nvarchar(2), ARIVA nvarchar(3), ARSD2 bit, ARANN bit DEFAULT 0, AROBS bit DEFAULT 0, ARINV datetime,
    ARDMX float, ARDMY float, ARDMZ float, ARPSL float, ARPSN float, ARVOL float, ARSMN float, ARSMX float, ARBAR nvarchar(50),
    ARCOS float, ARPRZ float, USINS nvarchar(50), DTINS datetime, DTMDF datetime);
CREATE TABLE A01_ART_COD (CDART nvarchar(50), CDCOD nvarchar(50), COTIP nvarchar(1), COTPC nvarchar(3), COCON nvarchar(20), CODES nvarchar(100), USINS nvarchar(50), DTINS datetime);
CREATE TABLE A01_ART_FOR (CDART nvarchar(50), CDCON nvarchar(20), AFABI bit, USINS nvarchar(50), DTINS datetime);
CREATE TABLE A01_CON_TRO (CDCON nvarchar(20) PRIMARY KEY, CORAS nvarchar(100));
-- Book balance of an article in a store.
CREATE TABLE A01_ART_SAL (CDART nvarchar(50), TPMAG nvarchar(1), CDMAG nvarchar(5), SQLAV int, SAGIA float DEFAULT 0);
-- Stock of an article in a location.
CREATE TABLE A01_ART_SAU (
    RECORD_ID INTEGER PRIMARY KEY, TPMAG nvarchar(1), CDMAG nvarchar(5), CDART nvarchar(50), CDFMT nvarchar(10), SQLAV int,
    CDLAV nvarchar(10), TPDET nvarchar(5), CDDET nvarchar(20), CDUBI nvarchar(50), SUGIA float);
CREATE TABLE A01_UBI_MAG (CDUBI nvarchar(50) PRIMARY KEY, UBDES nvarchar(100), CDMAG nvarchar(5), UBAUT bit, USINS nvarchar(50), DTINS datetime);
-- Movement causes: CASEG +1 loads the store, -1 takes from it.
CREATE TABLE A01_CAU_MAG (CDCAU nvarchar(5) PRIMARY KEY, CADES nvarchar(100), CASEG int);
CREATE TABLE A01_MOV_MAG (
    MMID INTEGER PRIMARY KEY, MMDAT datetime, MMINV bit, MMCON nvarchar(20), MRTPM nvarchar(1), MRMAG nvarchar(5), MRCAM nvarchar(5),
    MRSTA nvarchar(2), MRART nvarchar(50), MRDES nvarchar(100), MRUMS nvarchar(5), MRCFQ float, MRQTA float, USINS nvarchar(50));

-- Records a movement and moves the article's balance by MRQTA in the direction of the cause's sign;
-- returns the new movement's id, or no row for an unknown cause.
INSERT INTO SQL_PROCEDURES (NAME, BODY) VALUES ('A01_XSP_MOV_MAG_NEW', '
INSERT INTO A01_ART_SAL (CDART, TPMAG, CDMAG, SQLAV, SAGIA)
SELECT @MRART, @MRTPM, @MRMAG, -1, 0
WHERE NOT EXISTS (SELECT 1 FROM A01_ART_SAL WHERE CDART = @MRART AND TPMAG = @MRTPM AND CDMAG = @MRMAG AND SQLAV = -1);
INSERT INTO A01_MOV_MAG (MMDAT, MMINV, MMCON, MRTPM, MRMAG, MRCAM, MRSTA, MRART, MRDES, MRUMS, MRCFQ, MRQTA, USINS)
SELECT @MMDAT, @MMINV, @MMCON, @MRTPM, @MRMAG, @MRCAM, @MRSTA, @MRART, @MRDES, @MRUMS, @MRCFQ, @MRQTA, @USER
FROM A01_CAU_MAG WHERE CDCAU = @MRCAM;
UPDATE A01_ART_SAL SET SAGIA = SAGIA + @MRQTA * IFNULL((SELECT CASEG FROM A01_CAU_MAG WHERE CDCAU = @MRCAM), 0)
WHERE CDART = @MRART AND TPMAG = @MRTPM AND CDMAG = @MRMAG AND SQLAV = -1;
SELECT MMID FROM A01_MOV_MAG WHERE EXISTS (SELECT 1 FROM A01_CAU_MAG WHERE CDCAU = @MRCAM) ORDER BY MMID DESC LIMIT 1;
');
