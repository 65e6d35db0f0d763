Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

' GenerateRepsPDF, started under Mono as its users start it, on a reportsData table made from
' GenerateRepsPDF/sql and filled as the program that sends the reports fills it.
Public Class GenerateRepsPdfTests

    ' A report as GetPdvBase64StringPDF reads it: variables (column 1 the branch, 2 the title, 3 the
    ' number, 33 the exchange rate) and its data tables.
    Private Shared Function Report(ByVal num As String, ByVal ParamArray tables As JProperty()) As JObject
        Dim vars As New JObject
        ' Every variable from v0 to v33 gets a placeholder, so any index the reader asks for
        ' exists; v1, v2, v3 and v33 are then set.
        For i As Integer = 0 To 33
            vars("v" & i) = "x" & i
        Next
        vars("v1") = "Sucursal Centro"
        vars("v2") = "Titulo " & num
        vars("v3") = num
        ' With the rate at 19.5, the 1950.0 of plu 91102 in report 27 gives the 100 that the test
        ' expects at the end of its row.
        vars("v33") = 19.5D
        ' The variables go in as a one-element array beside the named tables, all under data.
        Return New JObject(New JProperty("status", "200"), New JProperty("sucess", True),
                           New JProperty("data", New JObject(New JProperty("variables", New JArray(vars)), tables)))
    End Function

    Private Shared Function Rows(ByVal name As String, ByVal json As String) As JProperty
        ' Newtonsoft's parser accepts the unquoted names and single-quoted strings used in these
        ' literals.
        Return New JProperty(name, JArray.Parse(json))
    End Function

    ' JSON, GZip, Base64, AES-CBC, as reportesDatosTemp holds it; and back.
    Private Shared Function Pack(ByVal o As JObject) As String
        ' Unpack undoes these steps in the reverse order: decrypt, Base64-decode, decompress,
        ' parse.
        Return AesEncryption.Encrypt_CBC(Convert.ToBase64String(CompressString(o.ToString)))
    End Function

    Private Shared Function Unpack(ByVal s As Object) As JObject
        Return JObject.Parse(DecompressString(Convert.FromBase64String(AesEncryption.Decrypt_CBC(CStr(s)))))
    End Function

    Private Shared Function PdfText(ByVal rep As JToken) As String
        ' ISO-8859-1 maps every byte to one character, so any PDF decodes, and its string literals
        ' such as "(Tacos | 3 | 150.5 | 60)" can be searched as text.
        Return Text.Encoding.GetEncoding("iso-8859-1").GetString(Convert.FromBase64String(CStr(rep("pdfFile64"))))
    End Function

    ' The program's folder, holding its templates and logs, and the database of client 42 with branches 7 and 8.
    Private Shared Function Setup(ByRef db As String, ByVal ParamArray extra As JObject()) As String
        Dim dir As String = NewTempDir()
        ' DatSvrSQL is set to the temporary folder, which is where BDDat.db is created below.
        Dim prog As String = CopyProgram("GenerateRepsPDF", "DatSvrSQL", dir)
        ' The copied configuration is also loaded into the test process, and it must load.
        Assert.True(ReadCFGJSONFile(True, prog & "PdvCfg.json", False).Result)
        Dim reports As New JArray(
            New JObject(New JProperty("reportid", 1), New JProperty("reportdata", Report("01",
                Rows("data", "[{Nombre: 'Tacos', Cantidad: 3, Importe: 150.5, Porcentaje: 60}, {Nombre: 'Agua', Cantidad: 2, Importe: 100.25, Porcentaje: 40}]")))),
            New JObject(New JProperty("reportid", 27), New JProperty("reportdata", Report("27",
                Rows("data", "[{id: 1, Nombre: 'Efectivo', Cantidad: 2, Importe: 500.5, Porcentaje: 100}]"),
                Rows("data2", "[{Plu: '91102', Nombre: 'DOLARES', Cantidad: 1, Importe: 1950.0}, {Plu: '91001', Nombre: 'TOTAL COBRADO', Cantidad: 3, Importe: 2450.5}]")))),
            New JObject(New JProperty("reportid", 99), New JProperty("reportdata", Report("99", Rows("data", "[{a: 1}]")))))
        ' Extra reports come after the three fixed ones, so the first extra one sits at index 3.
        For Each r As JObject In extra
            reports.Add(r)
        Next
        Dim all As New JObject(New JProperty("cliente", "42"), New JProperty("sucursal", "7"), New JProperty("count", reports.Count), New JProperty("allReportsData", reports))
        Dim r98 As JObject = Report("98", Rows("data", "[{Descripcion: 'Centro', Plus: 12, Venta: 3000.75, Porcentaje: 100}]"))
        db = dir & "BDDat.db"
        ' Branch 8 gets a row with empty data; only branch 7 carries the reports and report 98.
        RunSql(db, "GenerateRepsPDF/sql/reportsData.sql",
               "INSERT INTO reportsData (cliente, sucursal, descripcion, reportesDatosTemp, reportesDatos98Temp) VALUES " &
               "(42, '7', 'Mi Restaurante', '" & Pack(all) & "', '" & Pack(r98) & "'), (42, '8', 'Otra', '', '')")
        Return prog
    End Function

    <Fact>
    Public Sub RendersTheReports_AndWritesThemBack()
        Dim db As String = Nothing
        Dim prog As String = Setup(db)
        RunProgram(prog & "GenerateRepsPDF.exe", "/c:42 /s:7 /u:abc", prog)

        ' Ordering by sucursal puts branch 7 in row 0.
        Dim rows As DataTable = Query(db, "SELECT * FROM reportsData ORDER BY sucursal")
        Dim reps As JArray = Unpack(rows.Rows(0)("reportesDatos"))("allReportsData")
        Dim rep1 As JToken = reps(0)("reportdata")
        Assert.Equal("Rep01.pdf", CStr(rep1("fileName")))
        Assert.StartsWith("%PDF", PdfText(rep1))
        Assert.Contains("(Tacos | 3 | 150.5 | 60)", PdfText(rep1))
        Dim rep27 As JToken = reps(1)("reportdata")
        Assert.Equal("Rep27.pdf", CStr(rep27("fileName")))
        ' The dollars of 91102 are its net at the exchange rate; TOTAL COBRADO is left out.
        Assert.Contains("(91102 | DOLARES | 1 | 1950.0 | 100)", PdfText(rep27))
        Assert.DoesNotContain("TOTAL COBRADO", PdfText(rep27))
        ' Report 99 ends with no pdfFile64 at all, unlike report 4 in the last test, which gets an
        ' empty one.
        Assert.Null(CStr(reps(2)("reportdata")("pdfFile64")))
        Assert.Equal(1L, rows.Rows(0)("status"))
        ' Report 98 goes to every branch of the client.
        For Each r As DataRow In rows.Rows
            Dim r98 As JObject = Unpack(r("reportesDatos98"))
            Assert.Equal("Rep98.pdf", CStr(r98("fileName")))
            Assert.Contains("(Centro | 12 | 3000.75 | 100)", PdfText(r98))
        Next
        Assert.True(Directory.Exists(prog & "Cloud/42"))
        ' The client folder is made under Cloud, but no folder for the padded branch 007.
        Assert.False(Directory.Exists(prog & "Cloud/42/007"))
    End Sub

    <Fact>
    Public Sub WritesNothing_WithoutArgumentsOrRow()
        Dim db As String = Nothing
        Dim prog As String = Setup(db)
        ' The first run has no arguments; the second asks for branch 9, which has no row. Neither
        ' may write either column.
        RunProgram(prog & "GenerateRepsPDF.exe", "", prog)
        RunProgram(prog & "GenerateRepsPDF.exe", "/c:42 /s:9 /u:abc", prog)
        Assert.All(Query(db, "SELECT * FROM reportsData").Rows.Cast(Of DataRow), Sub(r) Assert.True(IsDBNull(r("reportesDatos")) AndAlso IsDBNull(r("reportesDatos98"))))
        ' Client and branch are logged zero-padded to six and three digits.
        Assert.Contains("No se encontraron datos, cliente: 000042 sucursal: 009", File.ReadAllText(prog & "Logs/GenerateRepsPDF/GenerateRepsPDF.log"))
        ' The run without arguments ends normally, with its summary line.
        Assert.Contains("] 000000 000 00 ", File.ReadAllText(prog & "Logs/GenerateRepsPDF/GenerateRepsPDF_Debug.log"))
    End Sub

    <Fact>
    Public Sub ReportWithoutItsColumns_StaysWithoutPdf()
        Dim db As String = Nothing
        ' Report 4 has only Nombre and Cantidad, without the Importe and Porcentaje of the other
        ' reports.
        Dim prog As String = Setup(db, New JObject(New JProperty("reportid", 4), New JProperty("reportdata", Report("04", Rows("data", "[{Nombre: 'Noche', Cantidad: 1}]")))))
        RunProgram(prog & "GenerateRepsPDF.exe", "/c:42 /s:7 /u:abc", prog)
        Dim reps As JArray = Unpack(Query(db, "SELECT reportesDatos FROM reportsData WHERE sucursal = '7'").Rows(0)(0))("allReportsData")
        ' Report 4 is left with an empty pdfFile64, while report 1 in the same run still gets its
        ' PDF.
        Assert.Equal("", CStr(reps(3)("reportdata")("pdfFile64")))
        Assert.NotEmpty(CStr(reps(0)("reportdata")("pdfFile64")))
    End Sub

End Class
