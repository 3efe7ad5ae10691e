-- Config.db: the configuration store beside Core.dll (Config.ConfigData).
-- Made from this file with: sqlite3 Config.db < Config.sql
-- Model: one row for every plug-in class of LibArea and LibUF (fCode = class name,
-- fObject = the type Core.Common.GetObject creates, fCate = the product family).
-- Category: the product families the Model rows use.

DROP TABLE IF EXISTS Model;
DROP TABLE IF EXISTS Category;
CREATE TABLE Category (fCode TEXT PRIMARY KEY NOT NULL, fName TEXT NOT NULL);
CREATE TABLE Model (fCode TEXT PRIMARY KEY NOT NULL, fObject TEXT NOT NULL, fCate TEXT NOT NULL REFERENCES Category(fCode));

BEGIN;
INSERT INTO Category (fCode, fName) VALUES ('AY', '安易');
INSERT INTO Category (fCode, fName) VALUES ('EXCEL', 'Excel 账表');
INSERT INTO Category (fCode, fName) VALUES ('GRAND', '新中大');
INSERT INTO Category (fCode, fName) VALUES ('JSP', '金算盘');
INSERT INTO Category (fCode, fName) VALUES ('LC', '浪潮');
INSERT INTO Category (fCode, fName) VALUES ('ORACLE', 'Oracle ERP');
INSERT INTO Category (fCode, fName) VALUES ('SAP', 'SAP');
INSERT INTO Category (fCode, fName) VALUES ('SD', '速达');
INSERT INTO Category (fCode, fName) VALUES ('UF', '用友');

INSERT INTO Model (fCode, fObject, fCate) VALUES ('AY2000Oracle95', 'LibArea.AY2000Oracle95', 'AY');
INSERT INTO Model (fCode, fObject, fCate) VALUES ('AY2000Oracle97', 'LibArea.AY2000Oracle97', 'AY');
INSERT INTO Model (fCode, fObject, fCate) VALUES ('AY2000SQL95', 'LibArea.AY2000SQL95', 'AY');
INSERT INTO Model (fCode, fObject, fCate) VALUES ('AY2000SQL97', 'LibArea.AY2000SQL97', 'AY');
INSERT INTO Model (fCode, fObject, fCate) VALUES ('AY3xDBF', 'LibArea.AY3xDBF', 'AY');
INSERT INTO Model (fCode, fObject, fCate) VALUES ('AY3xGZDBF', 'LibArea.AY3xGZDBF', 'AY');
INSERT INTO Model (fCode, fObject, fCate) VALUES ('AY5xACC', 'LibArea.AY5xACC', 'AY');
INSERT INTO Model (fCode, fObject, fCate) VALUES ('AY6xSQL', 'LibArea.AY6xSQL', 'AY');
INSERT INTO Model (fCode, fObject, fCate) VALUES ('AY7xSQL', 'LibArea.AY7xSQL', 'AY');
INSERT INTO Model (fCode, fObject, fCate) VALUES ('AY8xSQL', 'LibArea.AY8xSQL', 'AY');

INSERT INTO Model (fCode, fObject, fCate) VALUES ('DZF_Excel', 'LibArea.DZF_Excel', 'EXCEL');
INSERT INTO Model (fCode, fObject, fCate) VALUES ('HSZ_Excel', 'LibArea.HSZ_Excel', 'EXCEL');
INSERT INTO Model (fCode, fObject, fCate) VALUES ('QMX_Excel', 'LibArea.QMX_Excel', 'EXCEL');
INSERT INTO Model (fCode, fObject, fCate) VALUES ('WB_Excel', 'LibArea.WB_Excel', 'EXCEL');
INSERT INTO Model (fCode, fObject, fCate) VALUES ('YD_Excel', 'LibArea.YD_Excel', 'EXCEL');
INSERT INTO Model (fCode, fObject, fCate) VALUES ('YDZ_Excel', 'LibArea.YDZ_Excel', 'EXCEL');
INSERT INTO Model (fCode, fObject, fCate) VALUES ('YQDZ_Excel', 'LibArea.YQDZ_Excel', 'EXCEL');
INSERT INTO Model (fCode, fObject, fCate) VALUES ('ZYD_Excel', 'LibArea.ZYD_Excel', 'EXCEL');

INSERT INTO Model (fCode, fObject, fCate) VALUES ('GrandA3', 'LibArea.GrandA3', 'GRAND');
INSERT INTO Model (fCode, fObject, fCate) VALUES ('GrandA3Anywhere', 'LibArea.GrandA3Anywhere', 'GRAND');
INSERT INTO Model (fCode, fObject, fCate) VALUES ('GrandA3Oracle', 'LibArea.GrandA3Oracle', 'GRAND');
INSERT INTO Model (fCode, fObject, fCate) VALUES ('GrandA3SQL', 'LibArea.GrandA3SQL', 'GRAND');
INSERT INTO Model (fCode, fObject, fCate) VALUES ('GrandA3Sybase', 'LibArea.GrandA3Sybase', 'GRAND');
INSERT INTO Model (fCode, fObject, fCate) VALUES ('Grandi6', 'LibArea.Grandi6', 'GRAND');
INSERT INTO Model (fCode, fObject, fCate) VALUES ('Grandi6AnyWhere', 'LibArea.Grandi6AnyWhere', 'GRAND');
INSERT INTO Model (fCode, fObject, fCate) VALUES ('Grandi6Oracle', 'LibArea.Grandi6Oracle', 'GRAND');
INSERT INTO Model (fCode, fObject, fCate) VALUES ('Grandi6SQL', 'LibArea.Grandi6SQL', 'GRAND');
INSERT INTO Model (fCode, fObject, fCate) VALUES ('Grandi6Sybase', 'LibArea.Grandi6Sybase', 'GRAND');
INSERT INTO Model (fCode, fObject, fCate) VALUES ('GrandNG', 'LibArea.GrandNG', 'GRAND');
INSERT INTO Model (fCode, fObject, fCate) VALUES ('GrandNGAcctBakTextCVS', 'LibArea.GrandNGAcctBakTextCVS', 'GRAND');
INSERT INTO Model (fCode, fObject, fCate) VALUES ('GrandNGAnyWhere', 'LibArea.GrandNGAnyWhere', 'GRAND');
INSERT INTO Model (fCode, fObject, fCate) VALUES ('GrandNGDBaseIII', 'LibArea.GrandNGDBaseIII', 'GRAND');
INSERT INTO Model (fCode, fObject, fCate) VALUES ('GrandNGOracle', 'LibArea.GrandNGOracle', 'GRAND');
INSERT INTO Model (fCode, fObject, fCate) VALUES ('GrandNGSQL', 'LibArea.GrandNGSQL', 'GRAND');
INSERT INTO Model (fCode, fObject, fCate) VALUES ('GrandNGSybase', 'LibArea.GrandNGSybase', 'GRAND');

INSERT INTO Model (fCode, fObject, fCate) VALUES ('JSPAcc', 'LibArea.JSPAcc', 'JSP');
INSERT INTO Model (fCode, fObject, fCate) VALUES ('JSPDJAcc', 'LibArea.JSPDJAcc', 'JSP');
INSERT INTO Model (fCode, fObject, fCate) VALUES ('JSPERPBAcc', 'LibArea.JSPERPBAcc', 'JSP');

INSERT INTO Model (fCode, fObject, fCate) VALUES ('LCDBBackTextCVS', 'LibArea.LCDBBackTextCVS', 'LC');
INSERT INTO Model (fCode, fObject, fCate) VALUES ('LCGSOracle', 'LibArea.LCGSOracle', 'LC');
INSERT INTO Model (fCode, fObject, fCate) VALUES ('LCGSSQL', 'LibArea.LCGSSQL', 'LC');
INSERT INTO Model (fCode, fObject, fCate) VALUES ('LCPSSQL', 'LibArea.LCPSSQL', 'LC');
INSERT INTO Model (fCode, fObject, fCate) VALUES ('LCStdAnywhere', 'LibArea.LCStdAnywhere', 'LC');
INSERT INTO Model (fCode, fObject, fCate) VALUES ('LCStdOracle', 'LibArea.LCStdOracle', 'LC');
INSERT INTO Model (fCode, fObject, fCate) VALUES ('LCStdSQL', 'LibArea.LCStdSQL', 'LC');
INSERT INTO Model (fCode, fObject, fCate) VALUES ('LCStdSybase', 'LibArea.LCStdSybase', 'LC');
INSERT INTO Model (fCode, fObject, fCate) VALUES ('LCZTSQL', 'LibArea.LCZTSQL', 'LC');

INSERT INTO Model (fCode, fObject, fCate) VALUES ('Oracle_OracleERP11', 'LibArea.Oracle_OracleERP11', 'ORACLE');
INSERT INTO Model (fCode, fObject, fCate) VALUES ('Oracle_OracleERP12', 'LibArea.Oracle_OracleERP12', 'ORACLE');

INSERT INTO Model (fCode, fObject, fCate) VALUES ('SAP_YW', 'LibArea.SAP_YW', 'SAP');
INSERT INTO Model (fCode, fObject, fCate) VALUES ('SAPR3', 'LibArea.SAPR3', 'SAP');
INSERT INTO Model (fCode, fObject, fCate) VALUES ('SAPR3_DB2', 'LibArea.SAPR3_DB2', 'SAP');
INSERT INTO Model (fCode, fObject, fCate) VALUES ('SAPR3_Oracle', 'LibArea.SAPR3_Oracle', 'SAP');
INSERT INTO Model (fCode, fObject, fCate) VALUES ('SAPR3_SQL', 'LibArea.SAPR3_SQL', 'SAP');
INSERT INTO Model (fCode, fObject, fCate) VALUES ('SAPR3_Sybase', 'LibArea.SAPR3_Sybase', 'SAP');

INSERT INTO Model (fCode, fObject, fCate) VALUES ('SD1000SQL', 'LibArea.SD1000SQL', 'SD');
INSERT INTO Model (fCode, fObject, fCate) VALUES ('SD2000PDX', 'LibArea.SD2000PDX', 'SD');
INSERT INTO Model (fCode, fObject, fCate) VALUES ('SD3000BasSQL', 'LibArea.SD3000BasSQL', 'SD');
INSERT INTO Model (fCode, fObject, fCate) VALUES ('SD3000Int', 'LibArea.SD3000Int', 'SD');
INSERT INTO Model (fCode, fObject, fCate) VALUES ('SD3000ProSQL', 'LibArea.SD3000ProSQL', 'SD');
INSERT INTO Model (fCode, fObject, fCate) VALUES ('SD3000StdSQL813', 'LibArea.SD3000StdSQL813', 'SD');
INSERT INTO Model (fCode, fObject, fCate) VALUES ('SD3000StdSQL852', 'LibArea.SD3000StdSQL852', 'SD');
INSERT INTO Model (fCode, fObject, fCate) VALUES ('SD3000StdSQL861', 'LibArea.SD3000StdSQL861', 'SD');
INSERT INTO Model (fCode, fObject, fCate) VALUES ('SD3000StdSQL883', 'LibArea.SD3000StdSQL883', 'SD');
INSERT INTO Model (fCode, fObject, fCate) VALUES ('SD5000Int', 'LibArea.SD5000Int', 'SD');
INSERT INTO Model (fCode, fObject, fCate) VALUES ('SDCWBasSQL', 'LibArea.SDCWBasSQL', 'SD');
INSERT INTO Model (fCode, fObject, fCate) VALUES ('SDCWProSQL630', 'LibArea.SDCWProSQL630', 'SD');
INSERT INTO Model (fCode, fObject, fCate) VALUES ('SDCWProSQL657', 'LibArea.SDCWProSQL657', 'SD');
INSERT INTO Model (fCode, fObject, fCate) VALUES ('SDCWStdSQL', 'LibArea.SDCWStdSQL', 'SD');
INSERT INTO Model (fCode, fObject, fCate) VALUES ('SDE2Int', 'LibArea.SDE2Int', 'SD');

INSERT INTO Model (fCode, fObject, fCate) VALUES ('UF6XDBF', 'LibUF.UF6XDBF', 'UF');
INSERT INTO Model (fCode, fObject, fCate) VALUES ('UF7XACC', 'LibUF.UF7XACC', 'UF');
INSERT INTO Model (fCode, fObject, fCate) VALUES ('UFCJT3PlusSQL', 'LibUF.UFCJT3PlusSQL', 'UF');
INSERT INTO Model (fCode, fObject, fCate) VALUES ('UFCJT3ProSQL', 'LibUF.UFCJT3ProSQL', 'UF');
INSERT INTO Model (fCode, fObject, fCate) VALUES ('UFCJT3SQL', 'LibUF.UFCJT3SQL', 'UF');
INSERT INTO Model (fCode, fObject, fCate) VALUES ('UFCJT3StdSQL', 'LibUF.UFCJT3StdSQL', 'UF');
INSERT INTO Model (fCode, fObject, fCate) VALUES ('UFNC2', 'LibUF.UFNC2', 'UF');
INSERT INTO Model (fCode, fObject, fCate) VALUES ('UFNC2_DB2', 'LibUF.UFNC2_DB2', 'UF');
INSERT INTO Model (fCode, fObject, fCate) VALUES ('UFNC2_Orcl', 'LibUF.UFNC2_Orcl', 'UF');
INSERT INTO Model (fCode, fObject, fCate) VALUES ('UFNC2_SQL', 'LibUF.UFNC2_SQL', 'UF');
INSERT INTO Model (fCode, fObject, fCate) VALUES ('UFNC2_Sybase', 'LibUF.UFNC2_Sybase', 'UF');
INSERT INTO Model (fCode, fObject, fCate) VALUES ('UFNC3', 'LibUF.UFNC3', 'UF');
INSERT INTO Model (fCode, fObject, fCate) VALUES ('UFNC3_DB2', 'LibUF.UFNC3_DB2', 'UF');
INSERT INTO Model (fCode, fObject, fCate) VALUES ('UFNC3_Orcl', 'LibUF.UFNC3_Orcl', 'UF');
INSERT INTO Model (fCode, fObject, fCate) VALUES ('UFNC3_SQL', 'LibUF.UFNC3_SQL', 'UF');
INSERT INTO Model (fCode, fObject, fCate) VALUES ('UFNC3_Sybase', 'LibUF.UFNC3_Sybase', 'UF');
INSERT INTO Model (fCode, fObject, fCate) VALUES ('UFNC6X', 'LibUF.UFNC6X', 'UF');
INSERT INTO Model (fCode, fObject, fCate) VALUES ('UFNC6X_DB2', 'LibUF.UFNC6X_DB2', 'UF');
INSERT INTO Model (fCode, fObject, fCate) VALUES ('UFNC6X_Orcl', 'LibUF.UFNC6X_Orcl', 'UF');
INSERT INTO Model (fCode, fObject, fCate) VALUES ('UFNC6X_SQL', 'LibUF.UFNC6X_SQL', 'UF');
INSERT INTO Model (fCode, fObject, fCate) VALUES ('UFNC6X_Sybase', 'LibUF.UFNC6X_Sybase', 'UF');
INSERT INTO Model (fCode, fObject, fCate) VALUES ('UFR9_Orcl95', 'LibUF.UFR9_Orcl95', 'UF');
INSERT INTO Model (fCode, fObject, fCate) VALUES ('UFR9_Orcl97', 'LibUF.UFR9_Orcl97', 'UF');
INSERT INTO Model (fCode, fObject, fCate) VALUES ('UFR9_SQL95', 'LibUF.UFR9_SQL95', 'UF');
INSERT INTO Model (fCode, fObject, fCate) VALUES ('UFR9_SQL97', 'LibUF.UFR9_SQL97', 'UF');
INSERT INTO Model (fCode, fObject, fCate) VALUES ('UFT3PlusSQL', 'LibUF.UFT3PlusSQL', 'UF');
INSERT INTO Model (fCode, fObject, fCate) VALUES ('UFT3StdSQL', 'LibUF.UFT3StdSQL', 'UF');
INSERT INTO Model (fCode, fObject, fCate) VALUES ('UFT6SQL', 'LibUF.UFT6SQL', 'UF');
INSERT INTO Model (fCode, fObject, fCate) VALUES ('UFU3SQL', 'LibUF.UFU3SQL', 'UF');
INSERT INTO Model (fCode, fObject, fCate) VALUES ('UFU8Acc', 'LibUF.UFU8Acc', 'UF');
INSERT INTO Model (fCode, fObject, fCate) VALUES ('UFU9SQL', 'LibUF.UFU9SQL', 'UF');
COMMIT;
