-- BDOpe: recipes and stock of the kitchen (T-SQL; sqlite3 also runs it for the stand-in).
CREATE TABLE OpeRec (
    OpeRec_Cve VARCHAR(10), OpeRec_Des VARCHAR(100), OpeRec_Uni VARCHAR(10), OpeRec_Gpo VARCHAR(10),
    OpeRec_Sel VARCHAR(1), OpeRec_Img VARCHAR(100), OpeRec_Pre DECIMAL(18,4), OpeRec_Cto DECIMAL(18,4),
    OpeRec_Tip VARCHAR(10), OpeRec_Dsp VARCHAR(10), OpeRec_Man VARCHAR(100), OpeRec_Ven VARCHAR(10),
    OpeRec_Co1 VARCHAR(50), OpeRec_Co2 VARCHAR(50), OpeRec_Fil VARCHAR(10)
);
CREATE TABLE OpeBas (
    OpeBas_Cve VARCHAR(10), OpeBas_Des VARCHAR(100), OpeBas_Uni VARCHAR(10), OpeBas_Gpo VARCHAR(10),
    OpeBas_Sel VARCHAR(1), OpeBas_Img VARCHAR(100), OpeBas_Pre DECIMAL(18,4), OpeBas_Cto DECIMAL(18,4),
    OpeBas_Fil VARCHAR(10), OpeBas_Fr DECIMAL(18,4)
);
CREATE TABLE OpeCdx (
    OpeCdx_Con VARCHAR(10), OpeCdx_Cve VARCHAR(10), OpeCdx_Ins VARCHAR(10), OpeCdx_Vol DECIMAL(18,4),
    OpeCdx_Pde DECIMAL(18,4), OpeCdx_Ext VARCHAR(10)
);
CREATE TABLE OpeStk (OpeStk_Con VARCHAR(10), OpeStk_Gpo VARCHAR(10), OpeStk_Ins VARCHAR(10), OpeStk_Max DECIMAL(18,4), OpeStk_Pes DECIMAL(18,4));
CREATE TABLE OpeGpo (OpeGpo_Clave VARCHAR(10), OpeGpo_Desc VARCHAR(100), OpeGpo_Ins VARCHAR(10), OpeGpo_Can DECIMAL(18,4), OpeGpo_Scv VARCHAR(10));
CREATE TABLE OpeIns (
    OpeIns_Cve VARCHAR(10), OpeIns_Des VARCHAR(100), OpeIns_Pco DECIMAL(18,4), OpeIns_Uco VARCHAR(10),
    OpeIns_Pan DECIMAL(18,4), OpeIns_Uan VARCHAR(10), OpeIns_Fco DECIMAL(18,4), OpeIns_Fec DATETIME,
    OpeIns_Prv VARCHAR(10), OpeIns_Upc DECIMAL(18,4), OpeIns_Gpo VARCHAR(10), OpeIns_Tip VARCHAR(10),
    OpeIns_Sel VARCHAR(1), OpeIns_Img VARCHAR(100), OpeIns_Iva VARCHAR(10), OpeIns_Spo DECIMAL(18,4),
    OpeIns_Vcr DECIMAL(18,4), OpeIns_Min DECIMAL(18,4), OpeIns_Max DECIMAL(18,4), OpeIns_Pve DECIMAL(18,4),
    OpeIns_Pre DECIMAL(18,4), OpeIns_Pes DECIMAL(18,4), OpeIns_Pr4 DECIMAL(18,4), OpeIns_Pr5 DECIMAL(18,4),
    OpeIns_Pov DECIMAL(18,4), OpeIns_Por DECIMAL(18,4), OpeIns_Poe DECIMAL(18,4), OpeIns_Po4 DECIMAL(18,4),
    OpeIns_Po5 DECIMAL(18,4), OpeIns_Ped DECIMAL(18,4), OpeIns_Cd0 VARCHAR(10), OpeIns_Pd1 DECIMAL(18,4),
    OpeIns_Pd2 DECIMAL(18,4), OpeIns_Pd3 DECIMAL(18,4), OpeIns_Pd4 DECIMAL(18,4), OpeIns_Pd5 DECIMAL(18,4),
    OpeIns_Tca DECIMAL(18,4), OpeIns_CatSat VARCHAR(20), OpeIns_UniSat VARCHAR(10)
);
