' GetDsPdvData as a caller runs it: the wide load (pAttachBD True) and the load from a backup.
Public Class WideLoadTests

    ''' <summary>
    ''' Reads the configuration that NewServer wrote, which must succeed, then loads branch "01"
    ''' with "%" as the filter. It passes the given backup date ("now" for the live database) and
    ''' attach as pAttachBD. Callers read the loaded tables back from mDsBdPdvData.
    ''' </summary>
    Private Shared Function Load(ByVal backupDate As String, ByVal attach As Boolean) As Boolean
        Assert.True(ReadCFGJSONFile(True, "", False).Result)
        Return New Pdv_Data().GetDsPdvData("01", False, "%", backupDate, "", attach).Result
    End Function

    <Fact>
    Public Sub WideLoad_GivesCategoriesCurrenciesAndOpeTables()
        Dim dir As String = PdvDataTests.NewServer(PdvDataTests.Seed)
        ' The operations database is made in the same folder with one recipe, one input and one
        ' recipe line joining them, so the load has descriptions to join.
        RunSql(dir & "BDOpe.db", "CalraRen/sql/BDOpe.sql",
               "INSERT INTO OpeRec (OpeRec_Cve, OpeRec_Des) VALUES ('R1', 'Salsa');
                INSERT INTO OpeIns (OpeIns_Cve, OpeIns_Des) VALUES ('I1', 'Tomate');
                INSERT INTO OpeCdx (OpeCdx_Con, OpeCdx_Cve, OpeCdx_Ins, OpeCdx_Vol) VALUES ('R1', '1', 'I1', 2.5);")
        ' Whole amounts, as most menus have: 10 + 10 + 10 in category 1 and 40 in category 2; 100 at 19.
        RunSql(dir & "BDPdv.db", "UPDATE PdvCdx SET PdvCdx_Sub = CASE PdvCdx_Plu WHEN '2001' THEN 40 ELSE 10 END, PdvCdx_Iva = 0 WHERE PdvCdx_Plu < '3';
                UPDATE PdvPag SET PdvPag_Imp = 100, PdvPag_Tca = 19 WHERE PdvPag_Con = 2;")
        Assert.True(Load("now", True))
        Dim ds As DataSet = mDsBdPdvData

        ' Categories by the first one, two and three characters of the PLU, without 88 and up.
        Dim cat As DataTable = ds.Tables("salesbycategory")
        Assert.Equal({"Categoria 1", "Categoria 2"}, cat.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("name"))).ToArray)
        ' The shares are 30 / 70 = 42.857 and 40 / 70 = 57.143 percent. Prefixes of two and three
        ' characters split these PLUs the same way, so all three tables give the same pair.
        Assert.Equal(30D, CDec(cat.Rows(0)("amount")))
        For Each t As String In {"salesbycategory", "salesbysubcategory", "salesbysupercategory"}
            Assert.Equal({42.857D, 57.143D}, ds.Tables(t).Rows.Cast(Of DataRow).Select(Function(r) Decimal.Round(CDec(r("perct")), 3)).ToArray)
        Next
        ' One row per position, named from PdvPos.
        Assert.Equal({"Caja 1", "Caja 2"}, ds.Tables("salesbypos").Rows.Cast(Of DataRow).Select(Function(r) CStr(r("posname"))).ToArray)

        ' Foreign currencies: 91102 first, its rate from PdvPrm '0001', its maximum from PdvPlu.
        Dim mon As DataTable = ds.Tables("PluMonExt")
        Assert.Equal({"91102", "91103"}, mon.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("PLU"))).ToArray)
        ' The rate and maximum are compared as text formatted with 0.##, so 19.5 and 500 match
        ' whatever scale the decimals carry.
        Assert.Equal({"Dolares", "19.5", "500"}, {CStr(mon.Rows(0)("Nombre")), CDec(mon.Rows(0)("TipoCambio")).ToString("0.##"), CDec(mon.Rows(0)("Maximo")).ToString("0.##")})
        Dim pag As DataTable = ds.Tables("PdvPag")
        ' Only the dollar payment is flagged; the euro PLU is a currency but has no payment.
        Assert.Equal({"91102"}, pag.Select("PdvPag_IsForeignCurrency = 1").Select(Function(r) CStr(r("PdvPag_Plu"))).ToArray)
        Assert.Equal("Juan Perez", pag.Rows(0)("PdvPag_AbrNomL"))
        ' Payment 2 now holds 100 at rate 19, and 100 / 19 = 5.263, which the load gives as 5.26.
        Assert.Equal(5.26D, CDec(pag.Rows(1)("PdvPag_Conversion")))

        ' Open accounts recomputed from their lines; names joined.
        Dim cta As DataTable = ds.Tables("PdvCta")
        Assert.Equal(37.25D, CDec(cta.Rows(0)("PdvCta_SubCalc")))
        Assert.Equal(777D, CDec(cta.Rows(1)("PdvCta_SubCalc")))
        ' Client and type names come from PdvCli and PdvTpo through the codes C1 and 1.
        Assert.Equal({"Cliente Uno", "Comedor"}, {CStr(cta.Rows(0)("PdvCta_CliNom")), CStr(cta.Rows(0)("PdvCta_Tpo"))})

        Assert.Equal("Salsa", ds.Tables("operec").Rows(0)("OpeRec_Des"))
        ' Recipe lines carry the input description joined from OpeIns.
        Assert.Equal("Tomate", ds.Tables("opecdx").Rows(0)("OpeIns_Des"))
        Assert.Equal(1, ds.Tables("opeins").Rows.Count)

        ' With SucSis 0 PdvPrm is not read: 91102 has no rate, and the load goes on.
        mIntSucSis = 0
        Assert.True(New Pdv_Data().GetDsPdvData("01", False, "%", "now", "", True).Result)
        Assert.True(IsDBNull(mDsBdPdvData.Tables("PluMonExt").Rows(0)("TipoCambio")))
    End Sub

    ' The oldest schema that the queries take: PdvCdx_TabIva stays, as the fixed join on it needs.
    <Fact>
    Public Sub WideLoad_OlderSchema_GivesTheSameColumns()
        ' Keeps the column lists of a load on the full schema, to compare with the load after the
        ' newer columns are dropped.
        Dim dir As String = PdvDataTests.NewServer(PdvDataTests.Seed)
        Assert.True(Load("now", True))
        Dim fullCta As String() = mDsBdPdvData.Tables("PdvCta").Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName).ToArray
        Dim fullCdx As String() = mDsBdPdvData.Tables("PdvCdx").Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName).ToArray

        ' One DROP COLUMN statement per newer column of PdvCta and PdvCdx. PdvCdx_TabIva is not in
        ' either list.
        RunSql(dir & "BDPdv.db", {"PdvCta_SubCalc", "PdvCta_IvaCalc", "PdvCta_StaWeb", "PdvCta_FecImp", "PdvCta_TarCer", "PdvCta_SalCer",
               "PdvCta_PagCer", "PdvCta_TarPun", "PdvCta_SalPun", "PdvCta_StaMan", "PdvCta_IepsCalc", "PdvCta_DscCalc"}.Select(
               Function(c) "ALTER TABLE PdvCta DROP COLUMN " & c).Concat({"PdvCdx_SubCalc", "PdvCdx_IvaCalc",
               "PdvCdx_DscCalc", "PdvCdx_DscPlu", "PdvCdx_AutDsc", "PdvCdx_IepsCalc"}.Select(Function(c) "ALTER TABLE PdvCdx DROP COLUMN " & c)).ToArray)
        Assert.True(Load("now", True))
        Assert.Equal(fullCta, mDsBdPdvData.Tables("PdvCta").Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName).ToArray)
        Assert.Equal(fullCdx, mDsBdPdvData.Tables("PdvCdx").Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName).ToArray)
        ' The dropped columns still come back, filled with zero, so open account 1 recomputes to 0
        ' from lines whose calculated subtotal is 0.
        Assert.Equal(0D, CDec(mDsBdPdvData.Tables("PdvCdx").Rows(0)("PdvCdx_SubCalc")))
        Assert.Equal(0D, CDec(mDsBdPdvData.Tables("PdvCta").Rows(0)("PdvCta_SubCalc")))
    End Sub

    <Fact>
    Public Sub Backup_IsRestoredLoadedAndDropped()
        Dim dir As String = PdvDataTests.NewServer(PdvDataTests.Seed)
        ' The backup of the 15th: a BDPdv file whose branch is another, zipped under <folder><yyyy>.
        Dim bk As String = NewTempDir()
        RunSql(bk & "BDPdv.mdf", "CalraRen/sql/BDPdv.sql", "INSERT INTO PdvSuc VALUES ('002', 'Respaldo');")
        Directory.CreateDirectory(dir & "Respaldos/2026")
        ' The zip goes to Respaldos/<year>/BK<yyyyMMdd>.zip for the date passed to the load.
        ' Standard output is read to the end before waiting for 7za to exit.
        Using p As Process = Process.Start(New ProcessStartInfo("7za", "a -tzip " & dir & "Respaldos/2026/BK20261215.zip " & bk & "BDPdv.mdf") With {.UseShellExecute = False, .RedirectStandardOutput = True})
            p.StandardOutput.ReadToEnd()
            p.WaitForExit()
        End Using

        ' With attach False and a date, the load reads the restored backup instead of the live
        ' database.
        Assert.True(Load("20261215", False))
        Assert.Equal("Respaldo", mDsBdPdvData.Tables("PdvSuc").Rows(0)("PdvSuc_Nom"))
        ' After the load, no restored BDPdv2026* file stays in the server folder and tmpBD is left
        ' empty.
        Assert.Empty(Directory.GetFiles(dir, "BDPdv2026*"))
        Assert.Empty(Directory.GetDirectories(dir & "tmpBD"))

        ' A day without backup.
        Assert.False(Load("20261214", False))
        ' A missing archive makes the load return False. It logs the path under the RespaldosCs
        ' folder, with its backslash separators, to Logs/CalraRen_Error.log.
        Assert.Contains("Archivo " & dir & "RespaldosCs\2026\BK20261214.zip no se encuentra", File.ReadAllText(dir & "Logs/CalraRen_Error.log"))
    End Sub

End Class
