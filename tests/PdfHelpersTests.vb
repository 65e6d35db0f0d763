Imports System.Reflection
Imports PdfMain = GenerateRepsPDF.MainGenerateReportsPDF

' The helpers of GenerateRepsPDF that Main does not call, in the state that Main leaves: logging
' set and the run's UUID known.
Public Class PdfHelpersTests

    ''' <summary>
    ''' Points the library's document root at a fresh temporary folder, copies the repository's
    ''' report templates into its Reps/Rpt, and fills the two private shared fields that Main would
    ''' otherwise set. Every test here calls it first. Paths are joined with &amp; straight after
    ''' dir, so they rely on dir ending with a separator.
    ''' </summary>
    Private Shared Function Prepare() As String
        Dim dir As String = NewTempDir()
        GenerateRepsPDF.Libreria_32.Vars.mPathDocsPdv = dir
        Directory.CreateDirectory(dir & "Reps/Rpt")
        For Each f As String In Directory.GetFiles(Path.Combine(RepoRoot, "GenerateRepsPDF", "Reps", "Rpt"))
            File.Copy(f, dir & "Reps/Rpt/" & Path.GetFileName(f))
        Next
        ' Each pair is a field name and a value. A String field takes the value as it stands,
        ' giving the run UUID "u1". Any other field gets the log4net logger of that name.
        For Each field As String() In {New String() {"GenRepLogger", "GAppender"}, New String() {"UUID", "u1"}}
            Dim fi As FieldInfo = GetType(PdfMain).GetField(field(0), BindingFlags.NonPublic Or BindingFlags.Static)
            fi.SetValue(Nothing, If(fi.FieldType Is GetType(String), CObj(field(1)), log4net.LogManager.GetLogger(field(1))))
        Next
        Return dir
    End Function

    <Fact>
    Public Sub LocalPdf_IsWrittenUnderTheBranch_OrCopiedToCloudPath()
        Dim dir As String = Prepare()
        Dim ds As New DataSet
        ds.Tables.Add("variables").Columns.AddRange({New DataColumn("a"), New DataColumn("suc"), New DataColumn("tit"), New DataColumn("num")})
        ds.Tables("variables").Rows.Add("", "Centro", "Ventas", "01")
        ds.Tables.Add("data").Columns.AddRange({New DataColumn("Nombre"), New DataColumn("Cantidad"), New DataColumn("Importe"), New DataColumn("Porcentaje")})
        ds.Tables("data").Rows.Add("Tacos", "3", "150.5", "100")
        Dim rep As New GenerateReports.ReportsResponse With {.data = ds}

        Dim b64 As String = PdfMain.GetPdvBase64StringPDF(rep, "Rep01.pdf", Nothing, False, "Empresa", "007")
        Assert.Equal(b64, Convert.ToBase64String(File.ReadAllBytes(dir & "Reps/Pdf/007/Rep01.pdf")))
        ' The data row shows up in the PDF text as its four values joined by " | " inside
        ' parentheses, which is why the bytes are read as ASCII.
        Assert.Contains("(Tacos | 3 | 150.5 | 100)", Text.Encoding.ASCII.GetString(Convert.FromBase64String(b64)))
        Assert.Empty(Directory.GetDirectories(dir & "Reps/Pdf/007"))

        ' Given a cloud folder, the same report is also found there under its own file name.
        Assert.NotEmpty(PdfMain.GetPdvBase64StringPDF(rep, "Rep01.pdf", dir & "Cloud/", False, "Empresa", "007"))
        Assert.True(File.Exists(dir & "Cloud/Rep01.pdf"))
    End Sub

    <Fact>
    Public Sub Templates_AreCopiedForTheRun()
        Dim dir As String = Prepare()
        Assert.True(PdfMain.CheckRPTFilesPDF())
        ' The templates land in Reps/<UUID>/reps, so the count of 10 depends on the .rpt files
        ' kept in the repository's Rpt folder.
        Assert.Equal(10, Directory.GetFiles(dir & "Reps/u1/reps", "*.rpt").Length)
    End Sub

    <Fact>
    Public Sub Archive_IsExtractedWith7Zip()
        Dim dir As String = Prepare()
        File.WriteAllText(dir & "a.txt", "hola")
        ' 7za must be on the PATH. The archive holds a.txt at its root, so extracting into out
        ' gives out/a.txt.
        Process.Start(New ProcessStartInfo("7za", "a -tzip " & dir & "a.zip " & dir & "a.txt") With {.UseShellExecute = False, .RedirectStandardOutput = True}).WaitForExit()
        Assert.True(PdfMain.Extract7zLocalPDF(dir & "a.zip", dir & "out"))
        Assert.Equal("hola", File.ReadAllText(dir & "out/a.txt"))
    End Sub

End Class
