' GetData("99"): the sales dashboard from BDPdv and BDAnv_<licence>_<year>, and PdvWeb.dat.
Public Class DashboardTests

    ' Licence 000123 at characters 37 to 42, yearly base 50000 at position 80, guests target 20 at 81;
    ' lines of today (live total 116.58 without the voided, 88 and up, and forwarded ones); guests
    ' 4 + 6 on closed accounts, 3 on an open one.
    Const Seed As String = "
INSERT INTO PdvPrm (PdvPrm_Cve, PdvPrm_VecLic, PdvPrm_VtaAno, PdvPrm_MetPer) VALUES ('0001', '000000000000000000000000000000000000000123', 50000, 20);
INSERT INTO PdvSuc VALUES ('001', 'Centro');
INSERT INTO PdvCdx (PdvCdx_Cve, PdvCdx_Plu, PdvCdx_Sub, PdvCdx_Iva, PdvCdx_Vod, PdvCdx_Fwd, PdvCdx_Loc) VALUES
 (1, '1001', 100.5, 16.08, '', '0', 'L1'), (2, '1001', 50.25, 8.04, 'V', '0', 'L1'), (3, '88801', -10.5, 0, '', '0', 'L1'),
 (4, '91001', 116.58, 0, '', '0', 'L1'), (5, '2001', 20.75, 3.32, '', 'f', 'L1');
INSERT INTO PdvCta (PdvCta_Con, PdvCta_Per, PdvCta_StaAbi, PdvCta_Loc) VALUES (1, 4, '0', 'L1'), (2, 6, '0', 'L1'), (3, 3, '1', 'L1');"
    Const Live As Decimal = 116.58D

    Private Shared Function Week(ByVal d As Date) As Integer
        Return DatePart(DateInterval.WeekOfYear, d, FirstDayOfWeek.Monday, FirstWeekOfYear.Jan1)
    End Function

    Private Shared Function Line(ByVal r As DataRow, ByVal fmt As String) As String
        Return String.Join("|", r.ItemArray.Select(Function(v) Format(CDec(v), fmt)))
    End Function

    <Fact>
    Public Sub GetData99_BuildsTheDashboard()
        Dim dir As String = PdvDataTests.NewServer(Seed)
        Directory.CreateDirectory(dir & "Pdv")
        Dim today As Date = Date.Today
        ' Yesterday, the Monday of this week and the 10th of the month before, when they fall in this
        ' year and before yesterday.
        Dim sales As New Dictionary(Of Date, Decimal)
        If today.DayOfYear > 1 Then sales(today.AddDays(-1)) = 1000.25D
        Dim monday As Date = today.AddDays(-((today.DayOfWeek + 6) Mod 7))
        If monday.Year = today.Year AndAlso monday < today.AddDays(-1) Then sales(monday) = 200.5D
        If today.Month > 1 Then sales(New Date(today.Year, today.Month - 1, 10)) = 5000.75D
        RunSql(dir & "BDAnv_000123_" & today.Year & ".db", {"CalraRen/sql/BDAnv.sql"}.Concat(
               sales.Select(Function(kv) "INSERT INTO AnvVtaTot VALUES ('" & kv.Key.ToString("yyyy-MM-dd") & " 00:00:00', " & kv.Value.ToString(Globalization.CultureInfo.InvariantCulture) & ")")).ToArray)

        Dim ds As DataSet = Nothing
        Assert.Equal("200", PdvDataTests.GetData("99", ds).status)

        ' Daily: Monday to Sunday of this week, today's slot the live total.
        Dim diario As DataRow = ds.Tables("diario").Rows(0)
        For i As Integer = 1 To 7
            Dim d As Date = monday.AddDays(i - 1)
            Assert.Equal(If(d = today, Live, If(sales.ContainsKey(d), sales(d), 0D)), CDec(diario("d" & i)))
        Next
        ' This week, the last four weeks and this month add the live total to their stored days;
        ' semanal shows weeks 1 to 52 only.
        Dim w As Integer = Week(today)
        Dim thisWeek As Decimal = sales.Where(Function(kv) Week(kv.Key) = w).Sum(Function(kv) kv.Value) + Live
        If w <= 52 Then Assert.Equal(thisWeek, CDec(ds.Tables("semanal").Rows(0)("s" & w)))
        Assert.Equal(thisWeek, CDec(ds.Tables("ultimas4semanas").Rows(0)("u4")))
        For m As Integer = 1 To today.Month
            Assert.Equal(sales.Where(Function(kv) kv.Key.Month = m).Sum(Function(kv) kv.Value) + If(m = today.Month, Live, 0D), CDec(ds.Tables("mensual").Rows(0)("m" & m)))
        Next
        Dim thisMonth As Decimal = sales.Where(Function(kv) kv.Key.Month = today.Month).Sum(Function(kv) kv.Value) + Live
        ' Guests: closed, open, target, closed against the target.
        Assert.Equal({10D, 3D, 20D, 50D}, ds.Tables("comensales").Rows(0).ItemArray.Select(Function(v) CDec(v)).ToArray)
        ' Summary: today and its change against yesterday, week, month, year and its change against
        ' the yearly base.
        Dim year As Decimal = sales.Values.Sum() + Live
        Dim resumen As DataRow = ds.Tables("resumen").Rows(0)
        Assert.Equal(Live, CDec(resumen("r1")))
        If today.DayOfYear > 1 Then Assert.Equal(Decimal.Round((Live - 1000.25D) / 1000.25D * 100, 2), CDec(resumen("r2")))
        Assert.Equal(thisWeek, CDec(resumen("r3")))
        Assert.Equal(thisMonth, CDec(resumen("r5")))
        Assert.Equal(year, CDec(resumen("r7")))
        Assert.Equal(Decimal.Round((year - 50000) / 50000 * 100, 2), CDec(resumen("r8")))
        Assert.Equal({year, 50000D, 0D, 0D, 0D}, ds.Tables("anual").Rows(0).ItemArray.Select(Function(v) CDec(v)).ToArray)

        Dim lines As String() = File.ReadAllLines(dir & "Pdv" & Path.DirectorySeparatorChar & "PdvWeb.dat")
        Assert.Equal(7, lines.Length)
        Assert.Equal(Line(diario, "##0.00"), lines(0))
        Assert.Equal(Line(ds.Tables("ultimas4semanas").Rows(0), "##0.00"), lines(2))
        Assert.Equal("10|3|20|50.0", lines(4))
    End Sub

    <Fact>
    Public Sub GetData99_WithoutBDAnv_KeepsPrmAndSuc()
        Dim dir As String = PdvDataTests.NewServer(Seed)
        Directory.CreateDirectory(dir & "Pdv")
        Dim ds As DataSet = Nothing
        Assert.Equal("200", PdvDataTests.GetData("99", ds).status)

        For Each t As String In {"diario", "semanal", "ultimas4semanas", "mensual", "comensales", "resumen", "anual"}
            Assert.Equal(0, ds.Tables(t).Rows.Count)
        Next
        Assert.Equal("0001", ds.Tables("PdvPrm").Rows(0)("PdvPrm_Cve"))
        Assert.Equal("Centro", ds.Tables("PdvSuc").Rows(0)("PdvSuc_Nom"))
        Dim lines As String() = File.ReadAllLines(dir & "Pdv" & Path.DirectorySeparatorChar & "PdvWeb.dat")
        Assert.Equal({"10|3|20|50.0", Format(Live, "##0.00") & "|0.0|0.00|0.0|0.00|0.0|0.00|0.0"}, lines.Take(2).ToArray)
        Assert.Equal(3, lines.Length)
    End Sub

End Class
