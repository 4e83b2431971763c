-- The operational database BDOpe_<licence>_<year>: run it after USE of that database.
CREATE TABLE OpeCli (OpeCli_Cve VARCHAR(5) PRIMARY KEY, OpeCli_Rfc VARCHAR(13), OpeCli_Nom VARCHAR(120),
    OpeCli_NomCom VARCHAR(120), OpeCli_Mun VARCHAR(60), OpeCli_Ema VARCHAR(80), OpeCli_CC VARCHAR(80),
    OpeCli_Tel VARCHAR(20), OpeCli_Zon VARCHAR(3), OpeCli_Gpo VARCHAR(3));
CREATE TABLE OpeGpo (OpeGpo_Clave VARCHAR(3) PRIMARY KEY, OpeGpo_Desc VARCHAR(60));
CREATE TABLE OpeZon (OpeZon_Cve VARCHAR(3) PRIMARY KEY, OpeZon_Des VARCHAR(60));
