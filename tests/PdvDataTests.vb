Imports Newtonsoft.Json

' Pdv_Data as the web host calls it, on databases made from the schemas in CalraRen/sql.
Public Class PdvDataTests

    ''' <summary>
    ''' Fifty-character PLU vectors. Vec33 differs from Vec0 in one position and is given only to
    ''' the dollar and euro PLUs, the two that the wide load lists in PluMonExt.
    ''' </summary>
    Const Vec0 As String = "00000000000000000000000000000000000000000000000000"
    Const Vec33 As String = "00000000000000000000000000000000100000000000000000"

    ' Accounts 1 and 3 open at L1, account 2 closed at L2; lines voided or with PLUs 888, 889 and 89;
    ' payments in pesos and dollars.
    Public Shared ReadOnly Seed As String = "
INSERT INTO PdvPrm (PdvPrm_Cve, PdvPrm_TipCam, PdvPrm_VecLic) VALUES ('0001', 19.5, '000000000000000000000000000000000000000123');
INSERT INTO PdvSuc VALUES ('001', 'Centro');
INSERT INTO PdvPlu (PdvPlu_Cve, PdvPlu_NomL, PdvPlu_NomC, PdvPlu_Vec, PdvPlu_Pre1, PdvPlu_Pre2) VALUES
 ('1001', 'Tacos', 'Tac', '" & Vec0 & "', 10.75, 0), ('1002', 'Tortas', 'Tor', '" & Vec0 & "', 40.25, 0),
 ('2001', 'Agua', 'Agu', '" & Vec0 & "', 5.25, 0), ('88801', 'Descuento', 'Dsc', '" & Vec0 & "', 0, 0),
 ('88901', 'Cortesia', 'Cor', '" & Vec0 & "', 0, 0), ('8901', 'Servicio', 'Srv', '" & Vec0 & "', 3, 0),
 ('91001', 'Efectivo', 'Efe', '" & Vec0 & "', 1, 0), ('91102', 'Dolares', 'USD', '" & Vec33 & "', 19.5, 500),
 ('91103', 'Euros', 'EUR', '" & Vec33 & "', 21.25, 300);
INSERT INTO PdvPos VALUES ('1', 'Caja 1', 'L1'), ('2', 'Caja 2', 'L2');
INSERT INTO PdvEmp VALUES ('E1', 'Juan Perez', 'Juan', '1', 'A', '0');
INSERT INTO PdvCli VALUES ('C1', 'Cliente Uno');
INSERT INTO PdvTpo VALUES ('1', 'Comedor');
INSERT INTO PdvCta (PdvCta_Con, PdvCta_Loc, PdvCta_StaAbi, PdvCta_Per, PdvCta_Abr, PdvCta_Caj, PdvCta_Cli, PdvCta_Tip, PdvCta_SubCalc, PdvCta_IvaCalc) VALUES
 (1, 'L1', '1', 2, 'E1', 'E1', 'C1', '1', 999, 99), (2, 'L2', '0', 3, 'E1', 'E1', 'C1', '1', 777, 77), (3, 'L1', '1', 1, 'E1', 'E1', NULL, '1', 0, 0);
INSERT INTO PdvCdx (PdvCdx_Cve, PdvCdx_Ptr, PdvCdx_Can, PdvCdx_Sub, PdvCdx_Iva, PdvCdx_Vod, PdvCdx_Plu, PdvCdx_Loc, PdvCdx_Fwd, PdvCdx_Pos, PdvCdx_Abr, PdvCdx_Ord, PdvCdx_SubCalc, PdvCdx_IvaCalc, PdvCdx_IepsCalc, PdvCdx_DscCalc) VALUES
 (1, 1, 2, 21.5, 3.44, '', '1001', 'L1', '0', '1', 'E1', 'E1', 21.5, 3.44, 0.5, 0),
 (2, 1, 1, 10.75, 1.72, 'V', '1001', 'L1', '0', '1', 'E1', 'E1', 10.75, 1.72, 0, 0),
 (3, 1, 1, -2.5, 0, '', '88801', 'L1', '0', '1', 'E1', 'E1', -2.5, 0, 0, 2.5),
 (4, 1, 3, 15.75, 2.52, '', '2001', 'L1', '0', '1', 'E1', 'E1', 15.75, 2.52, 0, 1.25),
 (5, 2, 1, 40.25, 6.44, '', '1002', 'L2', '0', '2', 'E1', 'E1', 40.25, 6.44, 0, 0),
 (6, 2, 1, 5.5, 0, '', '88901', 'L2', '0', '2', 'E1', 'E1', 5.5, 0, 0, 0),
 (7, 3, 1, 3.5, 0, '', '8901', 'L1', '0', '1', 'E1', 'E1', 3.5, 0, 0, 0),
 (8, 3, 1, 10.75, 1.72, '', '1001', 'L1', '0', '1', 'E1', 'E1', 10.75, 1.72, 0, 0);
INSERT INTO PdvPag (PdvPag_Con, PdvPag_Ptr, PdvPag_Loc, PdvPag_Plu, PdvPag_NomL, PdvPag_Imp, PdvPag_Pro, PdvPag_Tca, PdvPag_Abr) VALUES
 (1, 1, 'L1', '91001', 'Efectivo', 41.21, 2.5, 1, 'E1'), (2, 1, 'L1', '91102', 'Dolares', 19.5, 0, 19.5, 'E1'),
 (3, 2, 'L2', '91001', 'Efectivo', 46.69, 0, 1, 'E1'), (4, 3, 'L1', '91001', 'Efectivo', 12.47, 0, 1, 'E1');"

    ' A server folder with BDPdv made from the schema and the rows given, and the configuration
    ' beside CalraRen.dll pointing at it.
    Public Shared Function NewServer(ByVal ParamArray sql As String()) As String
        ' Each call makes a new folder and rewrites the single PdvCfg.json beside the binaries, so
        ' every later Pdv_Data call reads the server made last. The schema runs before the extra
        ' SQL so that the rows find their tables.
        Dim dir As String = NewTempDir()
        RunSql(dir & "BDPdv.db", {"CalraRen/sql/BDPdv.sql"}.Concat(sql).ToArray)
        ' Every server path points at the same folder, while the two backup paths sit under it
        ' with backslash separators, as Respaldos\ and RespaldosCs\.
        WriteConfig(BinDir & "PdvCfg.json", "PathDocsPdv", dir, "PathDocs", dir, "PdvSvrSQL", dir, "AnvSvrSQL", dir,
                    "OpeSvrSQL", dir, "AnvLic", "000999", "SierraBDBakPath", dir & "Respaldos\", "SierraBDBakCsPath", dir & "RespaldosCs\")
        Return dir
    End Function

    ' What GetData answers, and the dataset that datasetPdv carries (Base64 of the GZip of its JSON).
    Public Shared Function GetData(ByVal repNum As String, ByRef ds As DataSet) As dataGetResponse
        ' GetData answers a JSON string. Its task is waited on with Result, so each test runs it
        ' synchronously.
        Dim r As dataGetResponse = JsonConvert.DeserializeObject(Of dataGetResponse)(New Pdv_Data().GetData(repNum).Result)
        ' On a failed call datasetPdv is null and ds keeps what the caller passed, which is
        ' Nothing in these tests.
        If r.datasetPdv IsNot Nothing Then ds = JsonConvert.DeserializeObject(Of DataSet)(DecompressString(Convert.FromBase64String(r.datasetPdv)))
        Return r
    End Function

    <Fact>
    Public Sub GetData_ReturnsTheBranchTables()
        NewServer(Seed)
        Dim ds As DataSet = Nothing
        Dim r As dataGetResponse = GetData("01", ds)

        Assert.Equal("200", r.status)
        For Each t As String In {"PdvCdx", "PdvCta", "PdvPag", "PdvPlu", "PdvPos", "PdvEmp", "PdvSuc", "PdvPrm", "PdvMca", "Rep026", "Rep027", "Rep010", "PdvTip", "PdvIva", "PdvLoc", "PdvDat", "PdvSku", "PdvTbc", "PdvTbt", "PdvTpo"}
            Assert.True(ds.Tables.Contains(t), t)
        Next
        ' All eight seeded lines come back, voided and discount lines included; the filtering
        ' applies only to the report tables.
        Assert.Equal(8, ds.Tables("PdvCdx").Rows.Count)
        Assert.Equal(3, ds.Tables("PdvCta").Rows.Count)
        Assert.Equal("Centro", ds.Tables("PdvSuc").Rows(0)("PdvSuc_Nom"))

        ' Rep010: per PLU, without the voided line and the PLUs 888, 889 and 89.
        Dim rep010 As DataTable = ds.Tables("Rep010")
        Assert.Equal({"1001", "1002", "2001"}, rep010.Rows.Cast(Of DataRow).Select(Function(x) CStr(x("PLU"))).OrderBy(Function(x) x).ToArray)
        Dim tacos As DataRow = rep010.Select("PLU = '1001'")(0)
        Assert.Equal(3D, CDec(tacos("Cantidad")))
        Assert.Equal(32.25D, CDec(tacos("Total")))

        ' Rep027: the payments of the accounts with StaAbi '1' only.
        Dim efectivo As DataRow = ds.Tables("Rep027").Select("PdvPag_Plu = '91001'")(0)
        ' Payments 1 and 4 belong to the open accounts 1 and 3, while payment 3 of the closed
        ' account 2 is dropped. That leaves two payments: 41.21 + 12.47 = 53.68.
        Assert.Equal(2L, CLng(efectivo("Cantidad")))
        Assert.Equal(53.68D, CDec(efectivo("Importe")))

        ' CleanDT empties the tables again on a second call, so they go to its new dataset.
        Dim p As New Pdv_Data
        p.CleanDT("01")
        p.CleanDT("01")
    End Sub

    <Fact>
    Public Sub GetData_Fails_WithoutConfiguration()
        NewServer(Seed)
        ' Deleting the configuration after the server is made is enough to make GetData answer
        ' status 500 with no dataset.
        File.Delete(BinDir & "PdvCfg.json")
        Dim ds As DataSet = Nothing
        Dim r As dataGetResponse = GetData("01", ds)
        Assert.Equal("500", r.status)
        Assert.Null(r.datasetPdv)
    End Sub

    <Fact>
    Public Sub GetData_GivesPlaceholderRows_ForEmptyTables()
        ' With no rows, every table is empty. GetData still answers 200, and PdvCta comes back
        ' with one row of empty text and zero amounts rather than with no rows.
        NewServer()
        Dim ds As DataSet = Nothing
        Assert.Equal("200", GetData("01", ds).status)
        Dim cta As DataTable = ds.Tables("PdvCta")
        Assert.Equal(1, cta.Rows.Count)
        Assert.Equal("", cta.Rows(0)("PdvCta_Loc"))
        Assert.Equal(0D, CDec(cta.Rows(0)("PdvCta_Sub")))
    End Sub

    <Fact>
    Public Sub ValidateCalcsCta_RecomputesOpenAccounts_BothVersions()
        Dim dir As String = NewServer(Seed)
        ' Both versions get the same lines. PdvCta is read again on each pass, so the second
        ' version does not start from values the first one wrote.
        Dim cdx As DataTable = Query(dir & "BDPdv.db", "SELECT * FROM PdvCdx")
        Dim results As New List(Of DataTable)
        For Each v1 As Boolean In {False, True}
            Dim cta As DataTable = Query(dir & "BDPdv.db", "SELECT * FROM PdvCta ORDER BY PdvCta_Con")
            results.Add(If(v1, New Pdv_Data().ValidateCalcsCta_V1(cta, cdx), New Pdv_Data().ValidateCalcsCta(cta, cdx)))
        Next
        For Each cta As DataTable In results
            ' Account 1: lines 1 and 4; the voided line 2 and the PLU 88801 are left out.
            Assert.Equal(37.25D, CDec(cta.Rows(0)("PdvCta_SubCalc")))
            Assert.Equal(5.96D, CDec(cta.Rows(0)("PdvCta_IvaCalc")))
            Assert.Equal(0.5D, CDec(cta.Rows(0)("PdvCta_IepsCalc")))
            Assert.Equal(1.25D, CDec(cta.Rows(0)("PdvCta_DscCalc")))
            ' Account 2 has StaAbi "0": as it was.
            Assert.Equal(777D, CDec(cta.Rows(1)("PdvCta_SubCalc")))
            ' Account 3: a PLU 89 counts here.
            Assert.Equal(14.25D, CDec(cta.Rows(2)("PdvCta_SubCalc")))
        Next
    End Sub

End Class
