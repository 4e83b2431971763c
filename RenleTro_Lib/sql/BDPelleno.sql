-- BDPelleno: the catalogues, the clients' policies and offices, the sales and the service sheets.
CREATE DATABASE BDPelleno
GO
USE BDPelleno
GO
CREATE TABLE PellenoSis (PellenoSis_Cve VARCHAR(3) PRIMARY KEY, PellenoSis_Des VARCHAR(60));
CREATE TABLE PellenoSer (PellenoSer_Cve VARCHAR(3) PRIMARY KEY, PellenoSer_Des VARCHAR(60));
CREATE TABLE PellenoAse (PellenoAse_Cve VARCHAR(4) PRIMARY KEY, PellenoAse_Nol VARCHAR(80), PellenoAse_Noc VARCHAR(30),
    PellenoAse_Zon VARCHAR(3), PellenoAse_Ema VARCHAR(80), PellenoAse_Sta VARCHAR(1));
CREATE TABLE PellenoCli (PellenoCli_Cve VARCHAR(5) PRIMARY KEY, PellenoCli_Ofi VARCHAR(60),
    PellenoCli_PsiSta INT, PellenoCli_PsoSta INT, PellenoCli_PellenoAct INT);
CREATE TABLE PellenoZon (PellenoZon_Cve VARCHAR(3) PRIMARY KEY, PellenoZon_Des VARCHAR(60));
CREATE TABLE PellenoVta (PellenoVta_Fol INT, PellenoVta_Cli INT);
CREATE TABLE PellenoHse (PellenoHse_Cve VARCHAR(10) PRIMARY KEY, PellenoHse_Tip VARCHAR(2), PellenoHse_Fol VARCHAR(8),
    PellenoHse_Fec DATETIME, PellenoHse_Cli VARCHAR(5), PellenoHse_Nom VARCHAR(120), PellenoHse_NomCom VARCHAR(120),
    PellenoHse_Zon VARCHAR(3), PellenoHse_NomZon VARCHAR(60), PellenoHse_Gpo VARCHAR(3), PellenoHse_NomGpo VARCHAR(60),
    PellenoHse_Ase VARCHAR(4), PellenoHse_Ser VARCHAR(3), PellenoHse_Hor DECIMAL(10, 2), PellenoHse_Tra VARCHAR(4000),
    PellenoHse_StaF VARCHAR(1), PellenoHse_Imp DECIMAL(18, 2), PellenoHse_StaFac VARCHAR(1), PellenoHse_NomSol VARCHAR(120),
    PellenoHse_NumSis VARCHAR(3), PellenoHse_NomSis VARCHAR(60), PellenoHse_StaPellenoSis VARCHAR(1),
    PellenoHse_StaPellenoSop VARCHAR(1), PellenoHse_FecReg DATETIME, PellenoHse_StaCan VARCHAR(1));
GO
-- TicketToHS reads the policy flags as polcli, SeekClient as PellenoCli: one table, two names.
CREATE VIEW polcli AS SELECT PellenoCli_Cve AS polcli_cve,
    PellenoCli_PsiSta, PellenoCli_PsoSta, PellenoCli_PellenoAct FROM PellenoCli
GO
