-- BDPdv: the point of sale's live database (T-SQL; sqlite3 also runs it for the stand-in).
-- Columns read by position: PdvPrm 1 (exchange rate of row '0001') and 77 to 81 (4-week, week,
-- month and year sales bases, guests target); PdvPlu 1 (name) and 6 (maximum of a currency).
-- The last columns of PdvCta and PdvCdx are the optional ones of newer versions.
CREATE TABLE PdvPrm (
    PdvPrm_Cve VARCHAR(4), PdvPrm_TipCam DECIMAL(18,4), PdvPrm_VecLic VARCHAR(100), PdvPrm_SvrAnv VARCHAR(200),
    PdvPrm_VtaUltAno2 DECIMAL(18,2), PdvPrm_VtaUltAno3 DECIMAL(18,2), PdvPrm_VtaUltAno4 DECIMAL(18,2),
    PdvPrm_Pac SMALLINT, PdvPrm_MaxPer SMALLINT,
    PdvPrm_Par09 VARCHAR(50),
    PdvPrm_Par10 VARCHAR(50),
    PdvPrm_Par11 VARCHAR(50),
    PdvPrm_Par12 VARCHAR(50),
    PdvPrm_Par13 VARCHAR(50),
    PdvPrm_Par14 VARCHAR(50),
    PdvPrm_Par15 VARCHAR(50),
    PdvPrm_Par16 VARCHAR(50),
    PdvPrm_Par17 VARCHAR(50),
    PdvPrm_Par18 VARCHAR(50),
    PdvPrm_Par19 VARCHAR(50),
    PdvPrm_Par20 VARCHAR(50),
    PdvPrm_Par21 VARCHAR(50),
    PdvPrm_Par22 VARCHAR(50),
    PdvPrm_Par23 VARCHAR(50),
    PdvPrm_Par24 VARCHAR(50),
    PdvPrm_Par25 VARCHAR(50),
    PdvPrm_Par26 VARCHAR(50),
    PdvPrm_Par27 VARCHAR(50),
    PdvPrm_Par28 VARCHAR(50),
    PdvPrm_Par29 VARCHAR(50),
    PdvPrm_Par30 VARCHAR(50),
    PdvPrm_Par31 VARCHAR(50),
    PdvPrm_Par32 VARCHAR(50),
    PdvPrm_Par33 VARCHAR(50),
    PdvPrm_Par34 VARCHAR(50),
    PdvPrm_Par35 VARCHAR(50),
    PdvPrm_Par36 VARCHAR(50),
    PdvPrm_Par37 VARCHAR(50),
    PdvPrm_Par38 VARCHAR(50),
    PdvPrm_Par39 VARCHAR(50),
    PdvPrm_Par40 VARCHAR(50),
    PdvPrm_Par41 VARCHAR(50),
    PdvPrm_Par42 VARCHAR(50),
    PdvPrm_Par43 VARCHAR(50),
    PdvPrm_Par44 VARCHAR(50),
    PdvPrm_Par45 VARCHAR(50),
    PdvPrm_Par46 VARCHAR(50),
    PdvPrm_Par47 VARCHAR(50),
    PdvPrm_Par48 VARCHAR(50),
    PdvPrm_Par49 VARCHAR(50),
    PdvPrm_Par50 VARCHAR(50),
    PdvPrm_Par51 VARCHAR(50),
    PdvPrm_Par52 VARCHAR(50),
    PdvPrm_Par53 VARCHAR(50),
    PdvPrm_Par54 VARCHAR(50),
    PdvPrm_Par55 VARCHAR(50),
    PdvPrm_Par56 VARCHAR(50),
    PdvPrm_Par57 VARCHAR(50),
    PdvPrm_Par58 VARCHAR(50),
    PdvPrm_Par59 VARCHAR(50),
    PdvPrm_Par60 VARCHAR(50),
    PdvPrm_Par61 VARCHAR(50),
    PdvPrm_Par62 VARCHAR(50),
    PdvPrm_Par63 VARCHAR(50),
    PdvPrm_Par64 VARCHAR(50),
    PdvPrm_Par65 VARCHAR(50),
    PdvPrm_Par66 VARCHAR(50),
    PdvPrm_Par67 VARCHAR(50),
    PdvPrm_Par68 VARCHAR(50),
    PdvPrm_Par69 VARCHAR(50),
    PdvPrm_Par70 VARCHAR(50),
    PdvPrm_Par71 VARCHAR(50),
    PdvPrm_Par72 VARCHAR(50),
    PdvPrm_Par73 VARCHAR(50),
    PdvPrm_Par74 VARCHAR(50),
    PdvPrm_Par75 VARCHAR(50),
    PdvPrm_Par76 VARCHAR(50),
    PdvPrm_VtaSem4 DECIMAL(18,2), PdvPrm_VtaSem DECIMAL(18,2), PdvPrm_VtaMes DECIMAL(18,2),
    PdvPrm_VtaAno DECIMAL(18,2), PdvPrm_MetPer INT
);
CREATE TABLE PdvSuc (PdvSuc_Cve VARCHAR(10), PdvSuc_Nom VARCHAR(100));
CREATE TABLE PdvPlu (
    PdvPlu_Cve VARCHAR(10), PdvPlu_NomL VARCHAR(100), PdvPlu_NomC VARCHAR(30), PdvPlu_Vec VARCHAR(100),
    PdvPlu_Tab VARCHAR(10), PdvPlu_Pre1 DECIMAL(18,4), PdvPlu_Pre2 DECIMAL(18,4), PdvPlu_Pre3 DECIMAL(18,4),
    PdvPlu_Pre4 DECIMAL(18,4), PdvPlu_Pre5 DECIMAL(18,4), PdvPlu_Pre6 DECIMAL(18,4), PdvPlu_Pre7 DECIMAL(18,4),
    PdvPlu_Pre8 DECIMAL(18,4), PdvPlu_Pre9 DECIMAL(18,4), PdvPlu_Mod VARCHAR(10), PdvPlu_CanPlu SMALLINT
);
CREATE TABLE PdvEmp (PdvEmp_Cve VARCHAR(10), PdvEmp_NomL VARCHAR(100), PdvEmp_NomC VARCHAR(30), PdvEmp_Aut VARCHAR(10), PdvEmp_Sta VARCHAR(10), PdvEmp_Vec VARCHAR(100));
CREATE TABLE PdvCli (PdvCli_Cve VARCHAR(10), PdvCli_Nom VARCHAR(100));
CREATE TABLE PdvCta (
    PdvCta_Con INT, PdvCta_Hor VARCHAR(8), PdvCta_Fec DATETIME, PdvCta_Pos VARCHAR(10), PdvCta_Cta VARCHAR(10),
    PdvCta_Per INT, PdvCta_Not VARCHAR(10), PdvCta_Abr VARCHAR(10), PdvCta_Cla VARCHAR(10), PdvCta_Cli VARCHAR(10),
    PdvCta_Sub DECIMAL(18,2), PdvCta_Iva DECIMAL(18,2), PdvCta_Cre DECIMAL(18,2), PdvCta_Cam DECIMAL(18,2),
    PdvCta_Caj VARCHAR(10), PdvCta_Fol VARCHAR(10), PdvCta_Loc VARCHAR(10), PdvCta_Hrc VARCHAR(8), PdvCta_Sta VARCHAR(1),
    PdvCta_Env VARCHAR(1), PdvCta_NomCta VARCHAR(50), PdvCta_NumImp INT, PdvCta_TipVxt VARCHAR(10), PdvCta_StaAbi VARCHAR(1),
    PdvCta_Pro DECIMAL(18,2), PdvCta_91 DECIMAL(18,2), PdvCta_92 DECIMAL(18,2), PdvCta_93 DECIMAL(18,2), PdvCta_94 DECIMAL(18,2),
    PdvCta_95 DECIMAL(18,2), PdvCta_96 DECIMAL(18,2), PdvCta_97 DECIMAL(18,2), PdvCta_98 DECIMAL(18,2), PdvCta_99 DECIMAL(18,2),
    PdvCta_FolTxt VARCHAR(20), PdvCta_Dia VARCHAR(10), PdvCta_Tip VARCHAR(10), PdvCta_Hom VARCHAR(10), PdvCta_Fwd VARCHAR(1),
    PdvCta_Nota VARCHAR(100), PdvCta_StaEsEfe VARCHAR(1), PdvCta_NumPro VARCHAR(10),
    PdvCta_SubCalc DECIMAL(18,2), PdvCta_IvaCalc DECIMAL(18,2), PdvCta_StaWeb INT, PdvCta_FecImp DATETIME,
    PdvCta_TarCer VARCHAR(20), PdvCta_SalCer DECIMAL(18,2), PdvCta_PagCer DECIMAL(18,2), PdvCta_TarPun VARCHAR(20),
    PdvCta_SalPun DECIMAL(18,2), PdvCta_StaMan VARCHAR(1), PdvCta_IepsCalc DECIMAL(18,2), PdvCta_DscCalc DECIMAL(18,2)
);
CREATE TABLE PdvCdx (
    PdvCdx_Cve INT, PdvCdx_Ptr INT, PdvCdx_Hor VARCHAR(8), PdvCdx_Fec DATETIME, PdvCdx_Pos VARCHAR(10),
    PdvCdx_Cta VARCHAR(10), PdvCdx_Not VARCHAR(10), PdvCdx_StaEnv VARCHAR(1), PdvCdx_Can DECIMAL(18,3),
    PdvCdx_Uni DECIMAL(18,2), PdvCdx_Sub DECIMAL(18,2), PdvCdx_Vod VARCHAR(1), PdvCdx_GteCanc VARCHAR(10),
    PdvCdx_HorCanc VARCHAR(8), PdvCdx_Plu VARCHAR(10), PdvCdx_Iva DECIMAL(18,2), PdvCdx_Abr VARCHAR(10),
    PdvCdx_Ord VARCHAR(10), PdvCdx_Loc VARCHAR(10), PdvCdx_Mca VARCHAR(10), PdvCdx_Reo VARCHAR(10),
    PdvCdx_NomL VARCHAR(100), PdvCdx_NomC VARCHAR(30), PdvCdx_VodImp DECIMAL(18,2), PdvCdx_StaAbi VARCHAR(1),
    PdvCdx_Fwd VARCHAR(1), PdvCdx_Sku VARCHAR(10), PdvCdx_NumVen VARCHAR(10), PdvCdx_Bono DECIMAL(18,2),
    PdvCdx_StaCort VARCHAR(1),
    PdvCdx_TabIva VARCHAR(10), PdvCdx_SubCalc DECIMAL(18,2), PdvCdx_IvaCalc DECIMAL(18,2), PdvCdx_DscCalc DECIMAL(18,2),
    PdvCdx_DscPlu DECIMAL(18,2), PdvCdx_AutDsc VARCHAR(10), PdvCdx_IepsCalc DECIMAL(18,2)
);
CREATE TABLE PdvPag (
    PdvPag_Con INT, PdvPag_Ptr INT, PdvPag_Hor VARCHAR(8), PdvPag_Fec DATETIME, PdvPag_Pos VARCHAR(10),
    PdvPag_Cta VARCHAR(10), PdvPag_Not VARCHAR(10), PdvPag_StaEnv VARCHAR(1), PdvPag_Abr VARCHAR(10),
    PdvPag_Ord VARCHAR(10), PdvPag_Loc VARCHAR(10), PdvPag_Plu VARCHAR(10), PdvPag_NomL VARCHAR(100),
    PdvPag_NomC VARCHAR(30), PdvPag_Imp DECIMAL(18,2), PdvPag_Pro DECIMAL(18,2), PdvPag_Tca DECIMAL(18,4),
    PdvPag_Nota VARCHAR(100), PdvPag_Ext VARCHAR(10)
);
CREATE TABLE PdvPos (PdvPos_Cve VARCHAR(10), PdvPos_Des VARCHAR(50), PdvPos_Loc VARCHAR(10));
CREATE TABLE PdvMca (PdvMca_Cve VARCHAR(10), PdvMca_Des VARCHAR(100));
CREATE TABLE PdvTip (PdvTip_Cve VARCHAR(10), PdvTip_Des VARCHAR(50));
CREATE TABLE PdvTpo (PdvTpo_Cve VARCHAR(10), PdvTpo_Des VARCHAR(50));
CREATE TABLE PdvIva (PdvIva_Cve VARCHAR(10), PdvIva_Porc DECIMAL(18,4));
CREATE TABLE PdvIeps (PdvIeps_Cve VARCHAR(2), PdvIeps_Porc DECIMAL(18,4));
CREATE TABLE PdvLoc (PdvLoc_Cve VARCHAR(10), PdvLoc_Des VARCHAR(50));
CREATE TABLE PdvDat (PdvDat_Cve VARCHAR(10), PdvDat_Des VARCHAR(100));
CREATE TABLE PdvSku (PdvSku_Cve VARCHAR(10), PdvSku_NomL VARCHAR(100), PdvSku_NomC VARCHAR(30), PdvSku_TabIva VARCHAR(10), PdvSku_Vec VARCHAR(100));
CREATE TABLE PdvTbc (PdvTbc_Cve VARCHAR(10), PdvTbc_Des VARCHAR(50));
CREATE TABLE PdvTbt (PdvTbt_Cve VARCHAR(10), PdvTbt_Des VARCHAR(50));
