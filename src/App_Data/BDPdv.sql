-- Database BDPdv: what the page reads. Written for SQL Server (batches split by GO) and SQLite alike.
-- PdvPrm is read by column index (Leer_Prm): keep the columns in this order.
CREATE TABLE PdvPrm (
    PdvPrm_Cve varchar(4) NOT NULL PRIMARY KEY,
    PdvPrm_Tc decimal(18,4),
    PdvPrm_VecPdv varchar(250),
    PdvPrm_SvrSmtp varchar(100),
    PdvPrm_CveSmtp varchar(100),
    PdvPrm_SegSmtp varchar(10),
    PdvPrm_PtoSmtp varchar(10),
    PdvPrm_DeEmi varchar(100),
    PdvPrm_PswEmi varchar(100),
    PdvPrm_AsuEmi varchar(250),
    PdvPrm_MsgEmi varchar(1000),
    PdvPrm_Copia varchar(250),
    PdvPrm_Pac int,
    PdvPrm_Usuario varchar(100),
    PdvPrm_PswUsuario varchar(100),
    PdvPrm_TabPagGrl varchar(10),
    PdvPrm_ForNot varchar(10),
    PdvPrm_Btn int,
    PdvPrm_VecSup varchar(8),
    PdvPrm_Col19 varchar(10),
    PdvPrm_CobExc decimal(18,2),
    PdvPrm_Col21 varchar(10),
    PdvPrm_Col22 varchar(10),
    PdvPrm_Col23 varchar(10),
    PdvPrm_VersionSvr varchar(20),
    PdvPrm_ImpSvr varchar(100),
    PdvPrm_StaFecVta varchar(1),
    PdvPrm_Min1 int,
    PdvPrm_Min2 int,
    PdvPrm_CmsGrl decimal(18,2),
    PdvPrm_Col30 varchar(10),
    PdvPrm_Col31 varchar(10),
    PdvPrm_Col32 varchar(10),
    PdvPrm_Col33 varchar(10),
    PdvPrm_Suc varchar(3),
    PdvPrm_SvrCer varchar(100),
    PdvPrm_SvrRec varchar(100),
    PdvPrm_CodSeg varchar(20),
    PdvPrm_PunReq int,
    PdvPrm_MetCanjPun varchar(1),
    PdvPrm_MetAcumPun varchar(1),
    PdvPrm_LicSie varchar(100),
    PdvPrm_SvrRfc varchar(100),
    PdvPrm_NombreEmpresa varchar(100),
    PdvPrm_SisAut varchar(1),
    PdvPrm_SisDem varchar(1),
    PdvPrm_FecOpe datetime
);
GO

-- Branches: aUrl is the branch's own SQL Server, aPsw the password of its reports.
CREATE TABLE PdvSuc (
    PdvSuc_Cve varchar(3) NOT NULL PRIMARY KEY,
    PdvSuc_Des varchar(100),
    PdvSuc_Url varchar(100),
    PdvSuc_Psw varchar(50)
);
GO

CREATE VIEW vwSuc AS
SELECT PdvSuc_Cve AS aCve, PdvSuc_Des AS aDes, PdvSuc_Url AS aUrl, PdvSuc_Psw AS aPsw
FROM PdvSuc;
GO

-- Sales of the day
CREATE TABLE PdvCdx (
    PdvCdx_Plu varchar(20),
    PdvCdx_Sub decimal(18,2),
    PdvCdx_Iva decimal(18,2),
    PdvCdx_Fwd varchar(1),
    PdvCdx_Vod varchar(1)
);
