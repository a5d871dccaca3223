-- The tables and columns that RegisterKey reads, in SQL that both SQL Server and SQLite take.
-- The user admin logs on with the password admin (usrPw is clsKeyCode.GetPasswordEncrypt of it).
CREATE TABLE TCodeUser (
    usrid INT NOT NULL PRIMARY KEY,
    usrLoginName NVARCHAR(40) NOT NULL,
    usrPw NVARCHAR(100) NOT NULL,
    usrComp NVARCHAR(100) NOT NULL
);

CREATE TABLE TCompany (
    cmpName NVARCHAR(100) NOT NULL,
    cmpFullAddr NVARCHAR(400) NOT NULL,
    cmpActComName NVARCHAR(100) NOT NULL
);

-- comid: 0 the key code (enumCommon.Common_KeyCode), 1 the module licence code (Common_Module).
CREATE TABLE TCommon (
    comid INT NOT NULL PRIMARY KEY,
    comString NVARCHAR(1000) NOT NULL,
    comInt32 INT NULL
);

CREATE TABLE TPntInfo (
    piid INT NOT NULL PRIMARY KEY,
    piType INT NOT NULL
);

CREATE TABLE TTrnHdr (
    trnid INT NOT NULL PRIMARY KEY
);

INSERT INTO TCodeUser (usrid, usrLoginName, usrPw, usrComp) VALUES (1, 'admin', 'I2I3KGFHL0', 'RegisterKey');
INSERT INTO TCommon (comid, comString, comInt32) VALUES (0, '', NULL);
INSERT INTO TCommon (comid, comString, comInt32) VALUES (1, '', NULL);
