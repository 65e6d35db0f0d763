' Reads one client's stored report data from SQL Server, renders each report to PDF with Crystal
' Reports, and writes the data back with each PDF embedded as a Base64 string. Main parses the /u,
' /c and /s arguments, sets up log4net, reads the configuration and selects the client's rows. For
' the chosen branch it decrypts and unpacks two payloads: a list of reports, and report 98 on its
' own. GetPdvBase64StringPDF renders each report into the shared cyrReporte1 field, and Main then
' compresses, encrypts and saves both payloads. The 7z, file-lock and template-copy helpers are
' not called from Main.
Imports System.IO
Imports System.Text
Imports System.Threading
Imports System.Runtime.CompilerServices
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports Newtonsoft.Json
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.SQLite
Imports System.Linq
Imports System.Diagnostics

''' <summary>
''' Command-line entry module. For one client and branch it decrypts the stored report data, renders
''' each report to PDF and writes the data back with the PDFs embedded. The module-level fields are
''' shared by Main and GetPdvBase64StringPDF.
''' </summary>
Module MainGenerateReportsPDF

    ''' <summary>
    ''' Filled from Environment.GetCommandLineArgs, where index 0 is the program path, so both
    ''' argument loops start at index 1.
    ''' </summary>
    Dim args() As String
    ''' <summary>
    ''' Collects every argument after index 0 only so they can be written to the debug log as one
    ''' line.
    ''' </summary>
    Dim lstArgs As List(Of String) = New List(Of String)
    ''' <summary>
    ''' Set only by CheckRPTFilesPDF, to the per-UUID folder under Reps that receives copies of the
    ''' report templates.
    ''' </summary>
    Dim strRptTmp As String = String.Empty
    ''' <summary>
    ''' Taken from the /u argument. It becomes the log4net "guid" property and is passed to
    ''' GetPdvBase64StringPDF as GUID, where it only appears in error messages.
    ''' </summary>
    Dim UUID As String
    ''' <summary>
    ''' Client number from /c. Main turns it into a canonical integer string, so "/c:0012" ends up
    ''' as "12", and pads it to six digits only for logging.
    ''' </summary>
    Dim cliente As String = String.Empty
    Dim sucursal As String = String.Empty

    ''' <summary>
    ''' Both loggers are fetched only after XmlConfigurator.Configure has run. GenRepLogger carries
    ''' progress and errors, and GenRepDebugLog gets the single summary line written at EndNow.
    ''' </summary>
    Dim GenRepLogger As log4net.ILog
    Dim GenRepDebugLog As log4net.ILog

    ''' <summary>
    ''' Shared by every GetPdvBase64StringPDF call. Each call replaces it with a new document, so
    ''' its contents are valid only during one call.
    ''' </summary>
    Dim cyrReporte1 As ReportDocument = New ReportDocument

    Sub Main()

        ' UTC start time, printed in the summary line. Run time is measured separately by the
        ' Stopwatch below.
        Dim start As DateTime = DateTime.UtcNow
        Dim InsData As New DataTable
        Dim ReportsData As New DataTable
        Dim strReportsDatos As String

        ' Later points at each list item's reportdata in turn, so it is the object passed to the
        ' renderer.
        Dim cReportsData As New ReportsResponse
        Dim rReportsData98 As New ReportsResponse
        Dim mSql As String
        Dim qReportesInsert As String
        Dim qReportes98Update As String
        Dim generatedReports As Integer = 0

        Dim sw As Stopwatch = New Stopwatch()
        sw.Start()

        ' Load App Settings
        ' CodeBase is a file: URI; Uri.LocalPath turns it into a plain path, whose folder is taken.
        Vars.CurrentDir = Path.GetDirectoryName(New Uri(Reflection.Assembly.GetExecutingAssembly().CodeBase).LocalPath)
        Vars.CurrentDir = New Uri(Vars.CurrentDir).LocalPath
        ' Datos y Reportes path

        args = Environment.GetCommandLineArgs()

        Dim debuglog As Boolean

        ' The mere presence of this marker file turns on the Info and Debug progress lines. It
        ' also keeps the CloudPath working folder from being deleted at the end of a successful
        ' run.
        If IO.File.Exists(Vars.mPathDocsPdv & "Data\genpdfdebug.dat") Then
            debuglog = True
        Else
            debuglog = False
        End If

        Try

            ' This first pass reads only /u, because the UUID must be stored in the log4net "guid"
            ' property before Configure runs. The full argument loop further down reads /u again.
            For i = 1 To args.Length - 1

                If args(i).StartsWith("/u") Then
                    ' Replace removes every "/u" in the argument, not just the prefix, and a
                    ' leading colon is then dropped, so "/u:abc" becomes "abc" and "/uabc" also
                    ' becomes "abc".
                    UUID = args(i).Replace("/u", "")
                    If UUID.StartsWith(":") Then
                        UUID = UUID.Remove(0, 1)
                    End If
                End If
            Next

            Dim LogName As String = System.Reflection.Assembly.GetExecutingAssembly().GetName().Name
            ' Creates the per-program log folder named after the assembly, so the GeneratePDF log
            ' paths set below point into a folder that exists.
            Directory.CreateDirectory(Vars.mPathDocsPdv & "Logs\" & LogName)
            ' These global properties are set before XmlConfigurator.Configure, so the log4net
            ' configuration can use them for its file names and the guid field.
            log4net.GlobalContext.Properties("LogFileName") = Vars.mPathDocsPdv & "Logs\WebApi_Pdv.log"
            log4net.GlobalContext.Properties("LogFileNameError") = Vars.mPathDocsPdv & "Logs\WebApi_Pdv_Error.log"
            log4net.GlobalContext.Properties("LogFileNameDebug") = Vars.mPathDocsPdv & "Logs\WebApi_Pdv_Debug.log"
            log4net.GlobalContext.Properties("LogFileNameGeneratePDF") = Vars.mPathDocsPdv & "Logs\" & LogName & "\" & LogName & ".log"
            log4net.GlobalContext.Properties("LogFileNameGeneratePDFDebug") = Vars.mPathDocsPdv & "Logs\" & LogName & "\" & LogName & "_Debug.log"
            log4net.GlobalContext.Properties("guid") = UUID
            ' Reads log4net settings from the application configuration. Logging through
            ' GenRepLogger is possible only from here on.
            log4net.Config.XmlConfigurator.Configure()

            GenRepLogger = log4net.LogManager.GetLogger("GAppender")
            GenRepDebugLog = log4net.LogManager.GetLogger("GDebug")

            If debuglog Then
                GenRepLogger.Info("==================> Inicio Proceso.")
            End If

            lstArgs.Clear()

            ' With no arguments nothing is read or written. Only a warning is logged and
            ' generatedReports stays 0.
            If args.Length > 1 Then

                ' Each argument is matched by prefix: /u, /c or /s, with an optional colon after
                ' the prefix. Anything else is recorded in lstArgs and otherwise ignored.
                For i = 1 To args.Length - 1

                    If args(i).StartsWith("/u") Then
                        UUID = args(i).Replace("/u", "")
                        If UUID.StartsWith(":") Then
                            UUID = UUID.Remove(0, 1)
                        End If
                    ElseIf args(i).StartsWith("/c") Then
                        cliente = args(i).Replace("/c", "")
                        If cliente.StartsWith(":") Then
                            cliente = cliente.Remove(0, 1)
                        End If
                    ElseIf args(i).StartsWith("/s") Then
                        sucursal = args(i).Replace("/s", "")
                        If sucursal.StartsWith(":") Then
                            sucursal = sucursal.Remove(0, 1)
                        End If
                    End If
                    lstArgs.Add(args(i))
                Next i

                ' CInt normalizes both numbers, so "005" becomes "5". A missing or non-numeric /c
                ' or /s makes CInt throw, which the outer Catch logs as "Main Error" before the
                ' run ends at EndNow.
                cliente = (CInt(cliente)).ToString
                sucursal = (CInt(sucursal)).ToString

                If debuglog Then
                    GenRepLogger.Debug("Argumentos: " & String.Join(" ", lstArgs.ToArray))
                End If

                ' ------------------------------------
                ' Lectura de la configuracion
                ' ------------------------------------
                Try
                    ' GetAwaiter().GetResult blocks until the configuration task finishes. A False
                    ' result or an exception skips every database step and jumps to EndNow.
                    Dim taskReadCFG As TaskAwaiter(Of Boolean) = SubsFunc_Generic.ReadCFGJSONFile(True, "", False).GetAwaiter()

                    If Not taskReadCFG.GetResult Then
                        GenRepLogger.Error("Error en lectura de configuracion.")
                        GoTo EndNow
                    End If

                Catch ex As Exception
                    GenRepLogger.Error("Error en lectura de configuracion.", ex)
                    GoTo EndNow
                End Try

                ' Starting Crystal Thread
                Try
                    ' The preload runs alongside the database read and is never waited on. It
                    ' loads a document of its own, so it never touches the cyrReporte1 field that
                    ' GetPdvBase64StringPDF replaces with a new ReportDocument on every call.
                    Dim oThreadCrystal As System.Threading.Thread = New System.Threading.Thread(AddressOf LoadCrystal)
                    ' The preload thread runs at lower priority so it competes less with the main
                    ' thread, which continues straight on to the database read.
                    oThreadCrystal.Priority = ThreadPriority.BelowNormal
                    oThreadCrystal.Start()
                Catch ex As Exception
                    GenRepLogger.Error("Error en Thread Crystal.", ex)
                End Try

                ' Per-client, per-branch working folder. For client 12 and branch 5 this is
                ' mPathDocsPdv & "Cloud\12\005\". The JSON dumps below are written here.
                Dim CloudPath As String = mPathDocsPdv &
                    "Cloud\" &
                    cliente & "\" &
                    sucursal.PadLeft(3, "0") & "\"

                Directory.CreateDirectory(CloudPath)

                ' Version of the running assembly file, logged only in debug mode.
                Dim version_number As String =
                    FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location).ProductVersion

                If debuglog Then
                    GenRepLogger.Info("Version : " & version_number)
                End If

                If debuglog Then
                    GenRepLogger.Info("Cliente : " & cliente.PadLeft(6, "0"))
                End If
                If debuglog Then
                    GenRepLogger.Info("Sucursal: " & sucursal.PadLeft(3, "0"))
                End If

                ' Printer name from configuration. It is passed on as ImpReps and assigned to each
                ' report's PrintOptions before export.
                Dim strImpresorReportes As String = mStrImpresorReportes
                ' ====================================
                '   Generar Reportes de strReportsDatos
                ' ====================================

                ' ------------------------------------
                ' Leer Datos de la bd
                ' ------------------------------------

                Try
                    ' Reads every branch row of the client with a parameterized query. The branch
                    ' is chosen afterwards, in memory. InsData is also reused at the end as the
                    ' branch count in the report 98 log line.
                    InsData = New DataTable
                    mSql =
                        "SELECT cliente, sucursal, descripcion, reportesDatosTemp, reportesDatos98Temp " &
                        "FROM reportsData where cliente = @cliente"

                    Using connM As New SqlClient.SqlConnection(mStrBDDatConn)
                        Using odaDatos As New SqlClient.SqlDataAdapter(mSql, connM)
                            Dim cmdDB = odaDatos.SelectCommand
                            cmdDB.CommandText = mSql
                            cmdDB.Parameters.AddWithValue("@cliente", cliente)
                            odaDatos.Fill(InsData)
                        End Using
                    End Using
                Catch ex As Exception
                    GenRepLogger.Error("Select Datos ", ex)
                    GoTo EndNow
                End Try

                Dim reportsData98 As String

                ReportsData = New DataTable
                ' Filters the client's rows to the branch in memory. The pattern has no wildcard,
                ' so it matches the branch value as text. When no row matches, the error is logged
                ' and the run ends without writing anything.
                Dim drReportsData() = InsData.Select("sucursal like '" & sucursal & "'")
                If drReportsData.Count > 0 Then
                    ' Only the first matching row, index 0, is read from here on.
                    ReportsData = drReportsData.CopyToDataTable
                Else
                    GenRepLogger.Error("No se encontraron datos, cliente: " &
                                       cliente.PadLeft(6, "0") &
                                       " sucursal: " &
                                       sucursal.PadLeft(3, "0"))
                    GoTo EndNow
                End If

                ' path versus file name
                Dim descripcion As String = ReportsData(0)("descripcion")

                strReportsDatos = ReportsData(0)("reportesDatosTemp")

                ' The stored text is decoded in the reverse order of the save path further down:
                ' AES-CBC decrypt, then Base64 decode, then decompress to the JSON text.
                Dim ReportsDataString = SubsFunc_Generic.DecompressString(
                    Convert.FromBase64String(
                        AesEncryption.Decrypt_CBC(
                        strReportsDatos)))

                Dim AllReportsData As AllReportsResponseSwagger
                Dim LstAllReportsData As List(Of AllReportsDataSwagger)

                ' No Iterations (98 excluded)
                AllReportsData = JsonConvert.DeserializeObject(Of AllReportsResponseSwagger)(ReportsDataString, Vars.JSONDecimalSettings)
                LstAllReportsData = AllReportsData.allReportsData

                Dim noIterations As Integer = 0

                ' Counts every item except 98, so an item 99 is counted here even though the loop
                ' below skips it. The logged total can therefore exceed the number actually
                ' attempted.
                For Each item In LstAllReportsData
                    If item.reportid <> 98 Then
                        noIterations += 1
                    End If
                Next

                If debuglog Then
                    GenRepLogger.Info("Generando " & noIterations & " reportes.")
                End If

                For Each item In LstAllReportsData

                    ' Report 98 is rendered later from its own column, and 99 is left untouched.
                    ' Only the remaining ids are rendered in this loop.
                    If item.reportid = 99 Or
                        item.reportid = 98 Then

                    Else

                        ' Reportes del 1 al 97
                        ' -------------------------------
                        ' Ciclo de generar los reportes
                        ' -------------------------------

                        ' generar el pdf y la cadena del pdf
                        Dim no As String = item.reportid.ToString.PadLeft(2, "0")
                        ' The file name comes from the report id padded to two digits, so id 5
                        ' gives "Rep05.pdf".
                        Dim pdfFileName As String = "Rep" & no & ".pdf"

                        ' >> Delete file if eisist.
                        If IO.File.Exists(CloudPath & pdfFileName) Then
                            Try
                                File.Delete(CloudPath & pdfFileName)
                            Catch ex As Exception
                                GenRepLogger.Error("Error borrando " & CloudPath & pdfFileName, ex)
                            End Try
                        End If

                        cReportsData = item.reportdata

                        ' The file name is recorded on the item whether or not a PDF is generated
                        ' in this run.
                        item.reportdata.fileName = pdfFileName

                        ' In VB an empty string compares equal to Nothing, so items whose
                        ' pdfFile64 is empty are rendered as well as those where it is null. Items
                        ' that already carry a PDF are left as they are.
                        If item.reportdata.pdfFile64 = Nothing Then

                            Dim swReportsDataPDF As Stopwatch = New Stopwatch()
                            swReportsDataPDF.Start()

                            ' CloudPdf is passed as True, so the renderer exports to memory.
                            ' CloudPath and pdfFileName matter only in its disk-export branch.
                            Dim pdfB64String = GetPdvBase64StringPDF(
                                cReportsData,
                                pdfFileName,
                                CloudPath,
                                True,
                                descripcion,
                                sucursal.PadLeft(3, "0"),
                                UUID,
                                strImpresorReportes)

                            swReportsDataPDF.Stop()

                            ' The result is stored on the item inside AllReportsData, which is how
                            ' the PDF ends up in the saved JSON. On failure an empty string is
                            ' stored.
                            item.reportdata.pdfFile64 = pdfB64String
                            Dim pdfFileNameTime As Decimal

                            Try
                                ' Milliseconds become seconds for the log line: 1534 ms gives
                                ' 1.534, which "N3" and PadLeft(7) turn into "  1.534".
                                pdfFileNameTime = swReportsDataPDF.ElapsedMilliseconds / 1000
                            Catch ex As Exception
                                GenRepLogger.Error("Rep " & no & " time error.", ex)
                                pdfFileNameTime = 0
                            End Try

                            ' GetPdvBase64StringPDF returns an empty string for every failure, so
                            ' emptiness is the only failure signal available here.
                            If String.IsNullOrEmpty(pdfB64String) Then
                                ' onFail
                                If debuglog Then
                                    GenRepLogger.Error(pdfFileNameTime.ToString("N3").PadLeft(7, " ") &
                                                   " s, Error generando PDF reporte " &
                                                   CloudPath & pdfFileName)
                                End If

                            Else
                                ' onSuccess

                                If debuglog Then
                                    GenRepLogger.Debug(pdfFileNameTime.ToString("N3").PadLeft(7, " ") &
                                                   " s, PDF Reporte " &
                                                   no & " generado en " &
                                                   CloudPath & pdfFileName)
                                End If
                                ' Main is a Sub: the count goes only into the log lines.
                                generatedReports += 1
                            End If
                        End If
                    End If
                Next

                ' ====================================
                '   Generar Reporte de reportsData98
                ' ====================================
                reportsData98 = ReportsData(0)("reportesDatos98Temp")

                ReportsDataString = SubsFunc_Generic.DecompressString(
                    Convert.FromBase64String(
                        AesEncryption.Decrypt_CBC(
                        reportsData98)))

                ' Deserialize
                rReportsData98 = JsonConvert.DeserializeObject(Of ReportsResponse)(ReportsDataString, Vars.JSONDecimalSettings)

                Dim pdfFileName98 As String = "Rep98.pdf"

                rReportsData98.fileName = pdfFileName98

                ' >> Delete file if eisist.
                If IO.File.Exists(CloudPath & pdfFileName98) Then
                    Try
                        File.Delete(CloudPath & pdfFileName98)
                    Catch ex As Exception
                        GenRepLogger.Error("Error borrando " & CloudPath & pdfFileName98, ex)
                    End Try
                End If

                ' generar el pdf y la cadena del pdf
                If rReportsData98.pdfFile64 = Nothing Then
                    ' Report 98 is rendered only when it has no PDF yet. If one is already
                    ' present, generatedReports is not incremented for it.
                    Dim pdfB64String As String = String.Empty
                    Dim swReportsDataPDF As Stopwatch = New Stopwatch()

                    swReportsDataPDF.Start()
                    ' This Try only adds a log line. GetPdvBase64StringPDF already catches its own
                    ' errors and returns an empty string.
                    Try
                        ' Path version desc
                        pdfB64String = GetPdvBase64StringPDF(
                            rReportsData98,
                            pdfFileName98,
                            CloudPath,
                            True,
                            descripcion,
                            sucursal.PadLeft(3, "0"),
                            UUID,
                            strImpresorReportes)
                    Catch ex As Exception
                        GenRepLogger.Error("Error generando b64String reporte 98 " & CloudPath & pdfFileName98)
                    End Try
                    swReportsDataPDF.Stop()

                    ' An empty result is stored too, so a failed 98 is saved with an empty
                    ' pdfFile64.
                    rReportsData98.pdfFile64 = pdfB64String
                    Dim pdfFileTime As Decimal
                    Try
                        pdfFileTime = swReportsDataPDF.ElapsedMilliseconds / 1000
                    Catch ex As Exception
                        GenRepLogger.Error("Rep 98 time error.", ex)
                        pdfFileTime = 0
                    End Try

                    If String.IsNullOrEmpty(pdfB64String) Then
                        ' break if error reporte 
                        If debuglog Then
                            GenRepLogger.Error(pdfFileTime.ToString("N3").PadLeft(7, " ") &
                                                   " s, Error generando PDF reporte " &
                                                   CloudPath & pdfFileName98)
                        End If

                    Else
                        If debuglog Then
                            GenRepLogger.Debug(pdfFileTime.ToString("N3").PadLeft(7, " ") &
                                                   " s, PDF Reporte " &
                                                   "98" & " generado en " &
                                                   CloudPath & pdfFileName98)
                        End If
                        generatedReports += 1
                    End If

                End If

                If debuglog Then
                    GenRepLogger.Info(CStr(generatedReports) & " reportes generados.")
                End If

                ' Serialize Object
                Dim ReportsDataJson As String =
                    JsonConvert.SerializeObject(AllReportsData, Formatting.Indented)

                ' Compress
                Dim strReportsDataCompress As String = String.Empty
                ' Only a placeholder. It is replaced by the array CompressString returns.
                Dim bReportsDataCompress(0) As Byte

                ' Encrypt
                Dim strReportsDataBase64Encrypted As String = String.Empty

                ' Each step runs only if the previous one succeeded: compress, then Base64, then
                ' AES-CBC encrypt, mirroring the read path in reverse. If any step fails,
                ' strReportsDataBase64Encrypted stays empty, and that empty value still reaches
                ' the files and the database below.
                Try
                    bReportsDataCompress = CompressString(ReportsDataJson)
                    Try
                        strReportsDataCompress = Convert.ToBase64String(bReportsDataCompress)
                        Try
                            strReportsDataBase64Encrypted = AesEncryption.Encrypt_CBC(strReportsDataCompress)
                        Catch ex As Exception
                            GenRepLogger.Error("Encryptar Base64", ex)
                        End Try
                    Catch ex As Exception
                        GenRepLogger.Error("Convertir String compactado a Base64", ex)
                    End Try
                Catch ex As Exception
                    GenRepLogger.Error("Compactar String", ex)
                End Try

                Try
                    ' UTF8Encoding(False) writes no byte-order mark, so each file holds exactly
                    ' the text of the string.
                    Dim utf8EncondingNo As Encoding = New UTF8Encoding(False)
                    ' These numbered dumps hold the plain JSON, the compressed Base64 and the
                    ' encrypted text. They outlast the run only in debug mode, because CloudPath
                    ' is deleted at the end otherwise.
                    Using s As StreamWriter = New StreamWriter(CloudPath & "2.2.reportsReceivedData_Pdf_Decompressed.json", False, utf8EncondingNo)
                        s.Write(ReportsDataJson)
                    End Using
                Catch ex As Exception
                    GenRepLogger.Error("No se puede grabar 2.2.reportsReceivedData_Pdf.json", ex)
                End Try

                Try
                    Dim utf8EncondingNo As Encoding = New UTF8Encoding(False)
                    Using s As StreamWriter = New StreamWriter(CloudPath & "3.2.reportsReceivedData_Pdf_Compressed.json", False, utf8EncondingNo)
                        s.Write(strReportsDataCompress)
                    End Using
                Catch ex As Exception
                    GenRepLogger.Error("No se puede grabar 3.2.reportsReceivedData_Pdf.json", ex)
                End Try

                Try
                    Dim utf8EncondingNo As Encoding = New UTF8Encoding(False)
                    Using s As StreamWriter = New StreamWriter(CloudPath & "4.2.reportsReceivedData_Pdf_Compressed_Encrypted.json", False, utf8EncondingNo)
                        s.Write(strReportsDataBase64Encrypted)
                    End Using
                Catch ex As Exception
                    GenRepLogger.Error("No se puede grabar 4.2.reportsReceivedData_Pdf.json", ex)
                End Try

                ' Report 98 goes through the same compress, Base64 and encrypt chain on its own,
                ' and is stored in the reportesDatos98 column, not reportesDatos.
                Dim ReportsDataJson98 As String =
                    JsonConvert.SerializeObject(rReportsData98, Formatting.Indented)

                Dim bReportsDataCompress98(0) As Byte
                Dim strReportsDataBase64From98 As String = String.Empty
                Dim strReportsDataBase64Encrypted98 As String = String.Empty

                Try
                    bReportsDataCompress98 = CompressString(ReportsDataJson98)
                    Try
                        strReportsDataBase64From98 = Convert.ToBase64String(bReportsDataCompress98)
                        Try
                            strReportsDataBase64Encrypted98 = AesEncryption.Encrypt_CBC(strReportsDataBase64From98)
                        Catch ex As Exception
                            GenRepLogger.Error("Encryptar Base64_98", ex)
                        End Try
                    Catch ex As Exception
                        GenRepLogger.Error("Convertir String compactado a Base64_98", ex)
                    End Try
                Catch ex As Exception
                    GenRepLogger.Error("Compactar String_98", ex)
                End Try

                Try
                    Dim utf8EncondingNo As Encoding = New UTF8Encoding(False)
                    Using s As StreamWriter = New StreamWriter(CloudPath & "5.2.reportsReceivedData_Pdf_Compressed_Encrypted_98.json", False, utf8EncondingNo)
                        s.Write(strReportsDataBase64Encrypted98)
                    End Using
                Catch ex As Exception
                    GenRepLogger.Error("No se puede grabar 5.2.reportsReceivedData_Pdf_Compressed_Encrypted_98.json", ex)
                End Try

                ' ------------------------------------
                ' Grabar Reportes en la BD
                ' ------------------------------------

                ' >> Guardar en BD

                Try

                    ' A single batch that inserts the branch row when it is missing and updates it
                    ' otherwise. It returns 1 after an insert and 0 after an update, and
                    ' ExecuteScalar reads that value. A new row gets only reportesDatos and
                    ' status. The 98 column is filled by the separate UPDATE below.
                    qReportesInsert = "
IF NOT EXISTS (SELECT * FROM reportsData WHERE cliente = @cliente AND sucursal = @sucursal)
BEGIN
INSERT INTO reportsData (cliente, sucursal,  reportesDatos, status)
VALUES (@cliente, @sucursal, @reportesDatos, @status);
SELECT 1;
END
ELSE
BEGIN
UPDATE reportsData Set cliente = @cliente, sucursal = @sucursal,
reportesDatos = @reportesDatos, status = @status
WHERE cliente = @cliente AND sucursal = @sucursal;
SELECT 0;
END
"
                    qReportes98Update = "
UPDATE reportsData Set reportesDatos98 = @reportesDatos98 WHERE cliente = @cliente AND sucursal = @sucursal;"

                    ' ============================================================================
                    Using connM As New SqlClient.SqlConnection(mStrBDDatConn)
                        Using cmmds As New SqlClient.SqlCommand
                            With cmmds
                                .Connection = connM
                                .CommandType = CommandType.Text
                                .CommandText = qReportesInsert

                                ' Client and branch go in as integers, so the strings normalized
                                ' earlier with CInt are converted back here.
                                .Parameters.Add("@cliente", SqlDbType.Int).Value = CInt(cliente)
                                .Parameters.Add("@sucursal", SqlDbType.Int).Value = CInt(sucursal)
                                .Parameters.Add("@reportesDatos", SqlDbType.Char).Value = strReportsDataBase64Encrypted
                                .Parameters.Add("@status", SqlDbType.Int).Value = 1

                                connM.Open()

                                ' The scalar is 1 or 0. Used as a condition below, any nonzero
                                ' value counts as True, which selects the "inserted" log message.
                                Dim intInserted As Integer = CInt(.ExecuteScalar)

                                .Parameters.Clear()

                                If intInserted Then
                                    If debuglog Then
                                        GenRepLogger.Debug("Nuevos Reportes Insertados en MSSQL,  cliente: " & cliente & " // sucursal: " & sucursal)
                                    End If
                                Else
                                    If debuglog Then
                                        GenRepLogger.Debug("Reportes Actualizados en MSSQL, cliente: " & cliente & " // sucursal: " & sucursal)
                                    End If
                                End If
                                connM.Close()
                            End With
                        End Using
                    End Using

                Catch ex As Exception
                    GenRepLogger.Error("Guardando Datos en MSSQL", ex)
                End Try

                ' Update Reportes 98
                Try
                    Dim rowAffects As Integer = 0

                    ' This assignment is replaced by the next one before use. The statement that
                    ' runs matches on cliente alone, so every branch row of the client gets the
                    ' same report 98 data.
                    qReportes98Update = "
                UPDATE reportsData Set reportesDatos98 = @reportesDatos98, status98 = @status98
                WHERE cliente = @cliente AND sucursal = @sucursal;"

                    qReportes98Update = "
                UPDATE reportsData Set reportesDatos98 = @reportesDatos98, status98 = @status98
                WHERE cliente = @cliente;"

                    Using connM As New SqlClient.SqlConnection(mStrBDDatConn)
                        Using cmmdUpdate As New SqlClient.SqlCommand

                            connM.Open()
                            cmmdUpdate.Connection = connM
                            cmmdUpdate.CommandType = CommandType.Text
                            cmmdUpdate.CommandText = qReportes98Update

                            With cmmdUpdate
                                .Parameters.Clear()
                                .Parameters.Add("@cliente", SqlDbType.Int).Value = CInt(cliente)
                                .Parameters.Add("@reportesDatos98", SqlDbType.Char).Value = strReportsDataBase64Encrypted98
                                .Parameters.Add("@status98", SqlDbType.Int).Value = 1
                                ' ExecuteNonQuery returns the number of rows the update touched,
                                ' which with the client-only filter is one per branch row.
                                Dim rowAffected As Integer = cmmdUpdate.ExecuteNonQuery
                                rowAffects += rowAffected
                                Try
                                    strReportsDataBase64Encrypted98 = AesEncryption.Encrypt_CBC(strReportsDataBase64From98)
                                Catch ex As Exception
                                    strReportsDataBase64Encrypted98 = ""
                                    GenRepLogger.Error("Encryptar Base64_98 client: " & cliente & ".", ex)
                                End Try
                            End With
                            connM.Close()
                        End Using
                    End Using
                    ' The logged count is replaced by the number of rows read for the client at
                    ' the start. It shows how many branch rows the client had, not what
                    ' ExecuteNonQuery returned.
                    rowAffects = InsData.Rows.Count()
                    If debuglog Then
                        GenRepLogger.Debug("Reporte 98 Actualizado en MSSQL, No de sucursales: " & CStr(rowAffects) & ", cliente: " & cliente)
                    End If

                Catch ex As Exception
                    GenRepLogger.Error("Guardando Datos98 en MSSQL", ex)
                End Try

                If Not debuglog Then
                    ' Outside debug mode the whole working folder, including the JSON dumps, is
                    ' removed recursively once the database writes have been tried.
                    Directory.Delete(CloudPath, True)
                End If

            Else
                If debuglog Then
                    GenRepLogger.Warn("No arguments.")
                End If
            End If

        Catch ex As Exception
            GenRepLogger.Error("Main Error: ", ex)
        End Try

' Reached at the normal end and from every GoTo EndNow. The summary line is written in both cases,
' with whatever client, branch and count values were set by then.
EndNow:
        ' Shut down.
        sw.Stop()
        If debuglog Then
            GenRepLogger.Info("==================> Fin Proceso - Time elapsed: " & (sw.ElapsedMilliseconds / 1000).ToString.PadLeft(8, "0") & " s")
        End If

        Dim [end] As DateTime = DateTime.UtcNow
        Dim elapsed As TimeSpan = TimeSpan.FromMilliseconds(sw.ElapsedMilliseconds)
        ' Fixed-layout summary fields: client padded to 6, branch to 3, report count to 2, then
        ' UTC start and end, the elapsed TimeSpan and the seconds. For example "000012 005 07 …".
        GenRepDebugLog.Debug(cliente.PadLeft(6, "0") & " " &
                                  sucursal.PadLeft(3, "0") & " " &
                                  generatedReports.ToString.PadLeft(2, "0") & " " &
                                  start.ToString("yyyy-MM-ddTHH:mm:ss.ffff") & " " &
                                  [end].ToString("yyyy-MM-ddTHH:mm:ss.ffff") & " " &
                                  elapsed.ToString & " " &
                                  (sw.ElapsedMilliseconds / 1000).ToString("N3"))

    End Sub

    ''' <summary>
    ''' Renders one report and returns its PDF as Base64. The report code and header values come
    ''' from the "variables" table, and the rows come from a copy of the "data" table. Its columns
    ''' are renamed to the field names the report file uses, Reps\Rpt\&lt;code&gt;.rpt is loaded
    ''' into cyrReporte1, parameters are set, and the result is exported to memory when CloudPdf is
    ''' True or to disk otherwise. Every failure is logged with the current flg value and turned
    ''' into an empty return string.
    ''' </summary>
    Public Function GetPdvBase64StringPDF(rep As ReportsResponse,
                                          pdfFileName As String,
                                          Optional CloudPath As String = Nothing,
                                          Optional CloudPdf As Boolean = False,
                                          Optional SucName As String = "",
                                          Optional SucNumber As String = "",
                                          Optional GUID As String = "",
                                          Optional ImpReps As String = "") As String

        ' returns b64string
        Dim octeto As String = String.Empty

        ' reporte
        Dim report As String = "xx"

        ' flg is updated before risky steps and written into every error log line, so a logged
        ' value shows which stage was reached.
        Dim titulo As String
        Dim tarjeta As String
        Dim terminal As String
        Dim sucursal As String
        Dim strReportPath As String

        ' cloud
        Dim pdfFileCloudPath As String = String.Empty

        ' flag
        Dim flg As Integer = 0

        '' Temporal pdf path
        Dim strPDFPathTmp As String

        ' dataTable data2
        Dim dtData2 As DataTable = New DataTable

        'dolares
        Dim dec_exchrate As Decimal

        ' Vars
        Dim NombreEmpresa As String = String.Empty
        Dim NumeroSucursal As String = String.Empty
        Try

            ' Set Nombre empresa
            If Not String.IsNullOrEmpty(SucName) Then
                NombreEmpresa = SucName
            End If

            If Not String.IsNullOrEmpty(SucNumber) Then
                NumeroSucursal = SucNumber
            End If

            '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
            flg = 1110
            ' variables and data are copied before use, so the column renames below change only
            ' the copies and not the tables held by rep.data.
            Dim ds As DataSet = rep.data
            flg = 1110
            Dim dtVariables As DataTable = ds.Tables("variables").Copy
            flg = 1110
            Dim dtData As DataTable = ds.Tables("data").Copy
            flg = 1110
            ' Column 3 of the first variables row is the report code, for example "27". It picks
            ' the Select Case branch and the .rpt file name. A missing row throws here, and the
            ' outer Catch then returns an empty string.
            report = dtVariables.Rows(0)(3).ToString

            ' Variables Globales
            flg = 1110

            ' Construccion individual de los reportes
            ' ------------------------------------------------
            ' +++++++++++++++++++++++++++++++++++++++++++++++++
            If report = "98" Then
                ' Report 98 gets the plain title without the code prefix and forces NumeroSucursal
                ' to "000", which is used only in the disk-export paths.
                flg = 1111
                ' Header del 98
                titulo = dtVariables.Rows(0)(2).ToString
                NumeroSucursal = "000"
            Else

                flg = 1111
                ' Header del resto de los reportes
                titulo = report & " " &
                    dtVariables.Rows(0)(2).ToString

            End If

            flg = 1110

            ' Column 1 of variables feeds the Sucursal report parameter, which is not set for
            ' report 27.
            sucursal = dtVariables.Rows(0)(1).ToString
            flg = 1111
            tarjeta = "9999 REPORTES MOVIL"
            terminal = "t99 L0"

            Dim fecha As String = Date.Now.ToString("dd/MM/yyyy")
            Dim hora As String = Date.Now.ToString("HH:mm")

            ' Columns are renamed only when data has rows, so with zero rows the table reaches
            ' SetDataSource under its original names.
            If dtData.Rows.Count > 0 Then

                ' Each case maps the column names of the source data to the a-prefixed field names
                ' its template binds to. If a listed column is missing, Columns() returns Nothing,
                ' the rename throws, and the call returns an empty string.
                Select Case report

                    Case "01"
                        dtData.Columns("Nombre").ColumnName = "aDes"
                        dtData.Columns("Cantidad").ColumnName = "aCan"
                        dtData.Columns("Importe").ColumnName = "aSub"
                        dtData.Columns("Porcentaje").ColumnName = "aPor"

                    Case "10"
                        dtData.Columns("Nombre").ColumnName = "aDes"
                        dtData.Columns("Cantidad").ColumnName = "aCan"
                        dtData.Columns("Total").ColumnName = "aSub"
                        dtData.Columns("Porcentaje").ColumnName = "aPor"

                    Case "14"
                        dtData.Columns("Folio").ColumnName = "aFolTxt"
                        dtData.Columns("Cuenta").ColumnName = "aCta"
                        dtData.Columns("Hora").ColumnName = "aHor"
                        dtData.Columns("Dia").ColumnName = "aDia"
                        dtData.Columns("Localizacion").ColumnName = "aLoc"
                        dtData.Columns("Mesero").ColumnName = "aNomC"
                        dtData.Columns("Venta").ColumnName = "aVtaTot"

                    Case "16"
                        dtData.Columns("Cuenta").ColumnName = "aCta"
                        dtData.Columns("Hora").ColumnName = "aHor"
                        dtData.Columns("Plu").ColumnName = "aPlu"
                        dtData.Columns("Nombre").ColumnName = "aNomL"
                        dtData.Columns("Importe").ColumnName = "aImp"
                        dtData.Columns("Cajero").ColumnName = "aOrd"

                    Case "17"
                        dtData.Columns("Cuenta").ColumnName = "aCta"
                        dtData.Columns("Nombre").ColumnName = "aNomPluL"
                        dtData.Columns("Cantidad").ColumnName = "aCan"
                        dtData.Columns("Venta").ColumnName = "aSub"
                        dtData.Columns("GerenteCancela").ColumnName = "aGteCanc"
                        dtData.Columns("MotivoCancelacion").ColumnName = "aMca"

                    Case "26"
                        dtData.Columns("Clave").ColumnName = "aCve"
                        dtData.Columns("Tipo").ColumnName = "aDes"
                        dtData.Columns("Cantidad").ColumnName = "aCan"
                        dtData.Columns("Total").ColumnName = "aSub"
                        dtData.Columns("Porcentaje").ColumnName = "aPor"

                    Case "27"
                        flg = 1112
                        ' The id column is dropped before binding, so the table passed to the
                        ' template has only the renamed columns plus anything else the data
                        ' carries.
                        dtData.Columns.Remove("id")
                        dtData.Columns("Nombre").ColumnName = "aDes"
                        dtData.Columns("Cantidad").ColumnName = "aCan"
                        dtData.Columns("Importe").ColumnName = "aSub"
                        dtData.Columns("Porcentaje").ColumnName = "aPor"

                        'dtData2
                        flg = 1113
                        ' Report 27 also builds the payment subreport from a copy of data2. It
                        ' adds a Decimal Dolares column, which is then renamed to aDls.
                        dtData2 = ds.Tables("data2").Copy
                        dtData2.Columns.Add("Dolares", GetType(Decimal))
                        dtData2.Columns("Plu").ColumnName = "aPlu"
                        dtData2.Columns("Nombre").ColumnName = "aNomL"
                        dtData2.Columns("Cantidad").ColumnName = "aCan"
                        dtData2.Columns("Dolares").ColumnName = "aDls"
                        dtData2.Columns("Importe").ColumnName = "aNet"
                        flg = 1114

                        ' The loop walks backwards because rows can be deleted inside it. Going
                        ' down from the last index keeps the remaining indexes valid if a deleted
                        ' row is removed.
                        For i = dtData2.Rows.Count - 1 To 0 Step -1

                            If dtData2.Rows(i)("aPlu") = "91102" Then

                                dec_exchrate = 0

                                ' In the in-memory path the exchange rate is read from column 33
                                ' of variables. If that read fails, the rate falls back to 1 and
                                ' the error is logged. The disk path always uses 1.
                                If CloudPdf Then
                                    Try
                                        flg = 1125
                                        dec_exchrate = dtVariables.Rows(0)(33)
                                    Catch ex As Exception
                                        flg = 1125
                                        dec_exchrate = 1
                                        WriteErrorLog("report export tipocambio -- flg:" & flg.ToString & " rpt: " & report & " G: " & GUID & " -- " & ex.Message, False, Nothing)
                                    End Try
                                Else
                                    dec_exchrate = 1
                                End If
                                ' A zero or negative rate is replaced by 1, which keeps the
                                ' division below from failing on zero.
                                If dec_exchrate <= 0 Then dec_exchrate = 1

                                flg = 11261
                                ' aDls is aNet divided by the rate. With aNet 200 and rate 20 it
                                ' is 10, and with a rate read as 0, forced to 1, it is 200.
                                dtData2.Rows(i).Item("aDls") = dtData2.Rows(i)("aNet") / dec_exchrate

                            End If

                            ' The aDls conversion runs first, so a row can be converted and then
                            ' deleted in the same pass when its aNomL is "TOTAL COBRADO".
                            If dtData2.Rows(i)("aNomL") = "TOTAL COBRADO" Then dtData2.Rows(i).Delete()

                        Next

                        flg = 1117

                    Case "98"

                        If dtData.Rows.Count = 0 Then
                            dtData.Rows.Add({0, "", "", 0, 0, 0})
                        End If

                        dtData.Columns("Descripcion").ColumnName = "aDes"
                        dtData.Columns("Plus").ColumnName = "aCan"
                        dtData.Columns("Venta").ColumnName = "aSub"
                        dtData.Columns("Porcentaje").ColumnName = "aPor"

                    Case "04"
                        dtData.Columns("Horario").ColumnName = "aDes"
                        dtData.Columns("Cantidad").ColumnName = "aCan"
                        dtData.Columns("Importe").ColumnName = "aSub"
                        dtData.Columns("Porcentaje").ColumnName = "aPor"

                    Case "05"
                        dtData.Columns("Nombre").ColumnName = "aDes"
                        dtData.Columns("Cantidad").ColumnName = "aCan"
                        dtData.Columns("Importe").ColumnName = "aSub"
                        dtData.Columns("Porcentaje").ColumnName = "aPor"

                End Select

                'end construction
                flg = 1118
            End If

            ' Cargar reporte
            flg = 1119

            ' Templates are looked up by report code, so code "27" loads mPathDocsPdv &
            ' "Reps\Rpt\27.rpt".
            strReportPath = mPathDocsPdv & _
                "Reps\Rpt\" & _
                report & _
                ".rpt"

            flg = 1120

            ' Set la fuente de Datos
            flg = 1121

            ' Export to PDF
            flg = 11214
            Try
                ' Each call creates a new ReportDocument, replacing what an earlier call left in
                ' the shared field.
                cyrReporte1 = New ReportDocument
                flg = 112141
                ' OpenReportByTempCopy opens a temporary copy of the template file instead of the
                ' file itself. A failed load is only logged here. Calls on the unloaded document
                ' then throw into the outer Catch, which returns an empty string.
                cyrReporte1.Load(strReportPath, OpenReportMethod.OpenReportByTempCopy)
            Catch ex As Exception
                WriteErrorLog("load report -- flg:" & flg.ToString & " rpt: " & report & " G: " & GUID & " -- " & ex.Message, False, Nothing)
            End Try

            flg = 1
            ' The renamed copy of data becomes the main data source. Subreports for 17 and 27 get
            ' their own tables below.
            cyrReporte1.SetDataSource(dtData)

            flg = 2
            If report = "14" Then
                ' Report 14 passes several variables columns through as string parameters, with
                ' FolCanc set empty.
                cyrReporte1.SetParameterValue("Cobrado", dtVariables.Rows(0)(8).ToString)
                cyrReporte1.SetParameterValue("Abierto", dtVariables.Rows(0)(9).ToString)
                cyrReporte1.SetParameterValue("c97", dtVariables.Rows(0)(6).ToString)
                cyrReporte1.SetParameterValue("FolCanc", "")
                cyrReporte1.SetParameterValue("DiasAnt", dtVariables.Rows(0)(10).ToString)
                cyrReporte1.SetParameterValue("CobradoDiasAnt", dtVariables.Rows(0)(12).ToString)
            End If

            If report = "17" Then
                ' This table is used without Copy, unlike data and variables, so these renames
                ' apply to the table held by ds itself.
                Dim dtMotivos As DataTable = ds.Tables("MotivosCancelacion")
                dtMotivos.Columns("Cve").ColumnName = "aCve"
                dtMotivos.Columns("Des").ColumnName = "aDes"
                cyrReporte1.Subreports.Item("MotCan").SetDataSource(dtMotivos)
            End If

            If report = "26" Then
                cyrReporte1.SetParameterValue("NumCtaW", dtVariables.Rows(0)(6).ToString)
                cyrReporte1.SetParameterValue("ImpVtaW", dtVariables.Rows(0)(7).ToString)
            End If

            If report = "27" Then
                flg = 220
                ' The Pagos subreport gets dtData2 after the aDls conversion and the TOTAL COBRADO
                ' removal.
                cyrReporte1.Subreports.Item("Pagos").SetDataSource(dtData2)
                flg = 221
                ' Report 27's many parameters each take one fixed variables column as a string.
                ' Each step moves flg to its own value, so a failure on a missing column can be
                ' traced to that exact parameter.
                cyrReporte1.SetParameterValue("c92", dtVariables.Rows(0)(14).ToString)
                flg = 222
                cyrReporte1.SetParameterValue("c93", dtVariables.Rows(0)(16).ToString)
                flg = 223
                cyrReporte1.SetParameterValue("c94", dtVariables.Rows(0)(17).ToString)
                flg = 224
                cyrReporte1.SetParameterValue("c95", dtVariables.Rows(0)(18).ToString)
                flg = 225
                cyrReporte1.SetParameterValue("c96", dtVariables.Rows(0)(19).ToString)
                flg = 226
                cyrReporte1.SetParameterValue("c97", dtVariables.Rows(0)(24).ToString)
                flg = 227
                cyrReporte1.SetParameterValue("c98", dtVariables.Rows(0)(20).ToString)
                flg = 228
                cyrReporte1.SetParameterValue("c99", dtVariables.Rows(0)(21).ToString)
                flg = 229
                cyrReporte1.SetParameterValue("cProp", dtVariables.Rows(0)(8).ToString)
                flg = 230
                cyrReporte1.SetParameterValue("Cambio", dtVariables.Rows(0)(9).ToString)
                flg = 231
                cyrReporte1.SetParameterValue("Efectivo", dtVariables.Rows(0)(11).ToString)
                flg = 232
                cyrReporte1.SetParameterValue("c94n", dtVariables.Rows(0)(17).ToString)
                flg = 233
                cyrReporte1.SetParameterValue("Iva", dtVariables.Rows(0)(6).ToString)
                flg = 234
                cyrReporte1.SetParameterValue("CorteEmp", "")
                flg = 235
                cyrReporte1.SetParameterValue("Empleado", "")
                flg = 236
                cyrReporte1.SetParameterValue("cuentas", dtVariables.Rows(0)(30).ToString)
                flg = 237
                cyrReporte1.SetParameterValue("personas", dtVariables.Rows(0)(29).ToString)
                flg = 238
                cyrReporte1.SetParameterValue("promcuenta", dtVariables.Rows(0)(32).ToString)
                flg = 239
                cyrReporte1.SetParameterValue("prompersona", dtVariables.Rows(0)(31).ToString)
            End If

            flg = 3
            ' The four header parameters are set for every report, so every template must declare
            ' them.
            cyrReporte1.SetParameterValue("Titulo", titulo)
            cyrReporte1.SetParameterValue("NombreEmpresa", NombreEmpresa)
            cyrReporte1.SetParameterValue("Tarjeta", tarjeta)
            cyrReporte1.SetParameterValue("Terminal", terminal)

            ' Report 27 does not receive Sucursal. Its template is filled without that parameter.
            If report <> "27" Then
                cyrReporte1.SetParameterValue("Sucursal", sucursal)
            End If

            ' Set printer

            flg = 7
            ' An explicit ImpReps wins. Otherwise the configured report printer is used.
            If String.IsNullOrEmpty(ImpReps) Then
                cyrReporte1.PrintOptions.PrinterName = Vars.mStrImpresorReportes
            Else
                cyrReporte1.PrintOptions.PrinterName = ImpReps

            End If

            ' Export PDF
            flg = 8
            ' ------------------------
            If Not CloudPdf Then

                ' >> Delete file if eisist.
                Try
                    ' Any earlier copy in the branch PDF folder is removed first, because the
                    ' File.Move below fails if the target already exists. Errors here are ignored.
                    If IO.File.Exists(Vars.mPathDocsPdv & _
                        "Reps\Pdf\" & _
                        NumeroSucursal & "\" & _
                        pdfFileName) Then

                        File.Delete(Vars.mPathDocsPdv & _
                    "Reps\Pdf\" & _
                    NumeroSucursal & "\" & _
                    pdfFileName)

                    End If
                Catch ex As Exception

                End Try

                ' exportando a PATH temporal
                flg = 8
                ' Each export gets its own folder named by a new GUID without dashes, for example
                ' Reps\Pdf\005\<32 hex digits>\, so two exports of the same file name cannot
                ' collide.
                strPDFPathTmp = Vars.mPathDocsPdv & _
                    "Reps\Pdf\" & _
                    NumeroSucursal & "\" & _
                    System.Guid.NewGuid.ToString.Replace("-", "") & _
                    "\"

                Directory.CreateDirectory(strPDFPathTmp)

                flg = 8
                cyrReporte1.ExportToDisk(ExportFormatType.PortableDocFormat, strPDFPathTmp & pdfFileName)

                flg = 9
                ' The document is closed and disposed before the exported file is read back.
                cyrReporte1.Close()

                flg = 10
                cyrReporte1.Dispose()

                ' conversion a base64String
                flg = 11
                octeto = String.Empty
                Try
                    If IO.File.Exists(strPDFPathTmp & pdfFileName) Then
                        ' The whole file is read into memory and Base64-encoded. A missing file is
                        ' logged and leaves the result empty.
                        octeto = Convert.ToBase64String(File.ReadAllBytes(strPDFPathTmp & pdfFileName))
                    Else
                        WriteErrorLog("Archivo " & strPDFPathTmp & pdfFileName & " G: " & GUID & " no se encontro!", False, Nothing)
                    End If
                Catch ex As Exception
                    WriteErrorLog("error pdf-bytes 1 ya fact  G: " & GUID & " -- " & ex.Message, False, Nothing)
                End Try

                ' With a CloudPath the PDF is copied there, overwriting any old copy. Without one
                ' it is moved into Reps\Pdf\<branch>\, where the delete above cleared the old
                ' file.
                If IO.File.Exists(strPDFPathTmp & pdfFileName) Then
                    If Not String.IsNullOrEmpty(CloudPath) Then
                        Directory.CreateDirectory(CloudPath)
                        Try
                            IO.File.Copy(strPDFPathTmp & pdfFileName, CloudPath & pdfFileName, True)
                        Catch ex As Exception
                            WriteErrorLog("error copying " & strPDFPathTmp & pdfFileName & " to " & CloudPath & pdfFileName & " G: " & GUID & " -- " & ex.Message, False, Nothing)
                        End Try
                    Else
                        Try
                            IO.File.Move(strPDFPathTmp & pdfFileName,
                           Vars.mPathDocsPdv &
                            "Reps\Pdf\" &
                            NumeroSucursal & "\" &
                             pdfFileName)
                        Catch ex As Exception
                            WriteErrorLog("error moving " & strPDFPathTmp & pdfFileName & " G: " & GUID & " -- " & ex.Message, False, Nothing)
                        End Try
                    End If
                End If

                ' >> delete temp dir 
                ' end of temp report path
                Try
                    ' The GUID folder is removed recursively whether the copy or move succeeded or
                    ' not.
                    Directory.Delete(strPDFPathTmp, True)
                Catch ex As Exception
                    WriteErrorLog("error deleting " & strPDFPathTmp & " G: " & GUID & " -- " & ex.Message, False, Nothing)
                End Try

                ' >> delete individual pdf file
                Try
                    If IO.File.Exists(pdfFileCloudPath) Then
                        IO.File.Delete(pdfFileCloudPath)
                    End If
                Catch ex As Exception
                    WriteErrorLog("error deleting " & pdfFileCloudPath & " G: " & GUID & " -- " & ex.Message, False, Nothing)
                End Try
            Else
                ' PDF from CLOUD

                Using s As System.IO.Stream = cyrReporte1.ExportToStream(ExportFormatType.PortableDocFormat)
                    ' VB array bounds are upper indexes, so Length - 1 gives a buffer of exactly
                    ' Length bytes for the exported PDF stream.
                    Dim bb(CInt(s.Length) - 1) As Byte
                    s.Read(bb, 0, CInt(s.Length))
                    octeto = Convert.ToBase64String(bb)
                End Using
                cyrReporte1.Dispose()

            End If


        Catch ex As Exception
            ' Any failure not handled earlier ends here. flg and the report code go to the error
            ' log, and an empty string is returned, which callers treat as failure.
            WriteErrorLog("report export -- flg:" & flg.ToString & " rpt: " & report & " G: " & GUID & " -- " & ex.Message, False, Nothing)
            octeto = String.Empty
            cyrReporte1.Dispose()
        End Try
        Return octeto
    End Function

    ''' <summary>
    ''' Runs on its own thread from Main and loads 01.rpt into a document of its own, which it
    ''' then releases. Any error is only logged, and nothing waits for it to finish.
    ''' </summary>
    Public Sub LoadCrystal()
        Try
            Dim cyrPreload As ReportDocument = New ReportDocument
            ' Loads from the same Reps\Rpt folder, with the same open method, that
            ' GetPdvBase64StringPDF uses, but only 01.rpt.
            cyrPreload.Load(Vars.mPathDocsPdv & "Reps\Rpt\01.rpt", OpenReportMethod.OpenReportByTempCopy)
            cyrPreload.Close()
            cyrPreload.Dispose()
        Catch ex As Exception
            GenRepLogger.Error("Preloading Report", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Copies every file in Reps\Rpt into Reps\&lt;UUID&gt;\reps, overwriting older copies, and
    ''' records that folder in strRptTmp. A file that fails to copy is logged and skipped. False is
    ''' returned only when creating the folders or listing the files throws.
    ''' </summary>
    Function CheckRPTFilesPDF() As Boolean
        Try
            ' Copy folder to ~reps.

            Dim pathDirReps As String =
                    mPathDocsPdv & "Reps\Rpt"

            ' Re define temp PATH
            strRptTmp = mPathDocsPdv & "Reps\" & UUID

            Directory.CreateDirectory(pathDirReps)
            Directory.CreateDirectory(strRptTmp & "\reps")

            Dim dirFuente As New System.IO.DirectoryInfo(pathDirReps)
            For Each strArchXCopiar As System.IO.FileInfo In dirFuente.GetFiles()
                Try
                    File.Copy(strArchXCopiar.FullName, strRptTmp & "\reps\" & strArchXCopiar.Name, True)
                Catch ex As Exception
                    GenRepLogger.Error("CheckRPTFilesPDF Copy - " & strArchXCopiar.FullName & " - - " & pathDirReps & "\reps\" & strArchXCopiar.Name)
                    GenRepLogger.Error("CheckRPTFilesPDF Copy", ex)
                End Try
            Next

            Return True

        Catch ex As Exception
            GenRepLogger.Error("CheckRPTFiles ", ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Tries to open the file for read-write with no sharing. Success means no other process holds
    ''' it, so the result is False. It returns True only when the IOException is recognized as a
    ''' lock error, and False for any other failure.
    ''' </summary>
    Private Function IsFileOpen(ByVal file As FileInfo) As Boolean
        Dim result As Boolean = False

        Try
            Try
                Dim stream As System.IO.FileStream = file.Open(FileMode.Open, FileAccess.ReadWrite, FileShare.None)
                result = False
                stream.Close()
            Catch ex As Exception
                If (TypeOf ex Is IOException) AndAlso IsFileLocked(ex) Then
                    result = True
                    GenRepLogger.Error("IsFileOpen FileLocked: " & file.Name, ex)
                Else
                    GenRepLogger.Error("IsFileOpen Error     : " & file.Name, ex)
                    result = False
                End If
            End Try
        Catch ex As Exception
            GenRepLogger.Error("IsFileOpen General Error: ", ex)
        End Try
        Return result
    End Function

    Private Function IsFileLocked(ByVal exception As Exception) As Boolean
        ' Keeps the low 16 bits of the exception's HRESULT. For example, 0x80070020 masks to 0x20,
        ' which is 32, so the check returns True.
        Dim errorCode As Integer = Runtime.InteropServices.Marshal.GetHRForException(exception) And ((1 << 16) - 1)
        Return errorCode = 32 OrElse errorCode = 33
    End Function

    ''' <summary>
    ''' Wraps _7zUn7zLocalPDF so that any exception it lets through becomes a logged False.
    ''' </summary>
    Function Extract7zLocalPDF(ByVal strZipname As String,
                                     ByVal strTargetDir As String,
                                     Optional strFiles As String = "") As Boolean
        Try
            Return _7zUn7zLocalPDF(strZipname, strTargetDir, strFiles)
        Catch ex As Exception
            GenRepLogger.Error("Extract7z ", ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs z7za.exe from the program's own folder to extract strFile into strDest, with tmpBD
    ''' under mPathDocsPdv as the working folder. It returns False when the executable is missing or
    ''' an exception occurs. Otherwise it returns True whatever the exit code, so callers must read
    ''' mExitCode and the captured mStr7zMsg and mStr7zMsgError text.
    ''' </summary>
    Public Function _7zUn7zLocalPDF(ByVal strFile As String,
                                          ByVal strDest As String,
                                          Optional ByVal strFiles As String = "") As Boolean
        Try

            Dim location As String
            location = Path.GetDirectoryName(New Uri(System.Reflection.Assembly.GetExecutingAssembly().CodeBase).LocalPath)
            location = New Uri(location).LocalPath
            ' The executable must sit next to the assembly. Without it the method returns False
            ' before anything is started or reset.
            If Not File.Exists(location & "\z7za.exe") Then Return False

            ' Descomprimir updates.
            Dim pr = New Process

            mStr7zMsg = ""
            mStr7zMsgError = ""

            Dim PathBD As String =
                    mPathDocsPdv &
                "tmpBD"

            Directory.CreateDirectory(PathBD)

            ' Descomprimir tmp.7z
            Dim mArgs = "-y -bb3 x " & "-r" & " " & ControlChars.Quote & strFile & ControlChars.Quote &
                   " -o" & ControlChars.Quote & strDest & ControlChars.Quote &
                   strFiles

            pr.StartInfo.Arguments = mArgs
            pr.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
            pr.StartInfo.RedirectStandardOutput = True
            pr.StartInfo.RedirectStandardError = True
            pr.StartInfo.RedirectStandardInput = True
            ' Redirecting the standard streams requires UseShellExecute to be False, and
            ' CreateNoWindow keeps a console from appearing.
            pr.StartInfo.UseShellExecute = False
            pr.StartInfo.FileName = location & "\z7za.exe"
            pr.StartInfo.WorkingDirectory = PathBD
            pr.StartInfo.Verb = "runas"
            pr.StartInfo.CreateNoWindow = True
            pr.Start()

            GenRepLogger.Debug("Un7z LocalRpt Args: " & mArgs)

            ' Leer salida
            Dim stIn As StreamWriter = pr.StandardInput
            Dim strOutput As StreamReader = pr.StandardOutput
            Dim strError As StreamReader = pr.StandardError

            ' Standard Out
            While Not strOutput.EndOfStream
                Dim LineaNext As String = strOutput.ReadLine
                mStr7zMsg &= LineaNext & vbCrLf
            End While

            ' Standard Error 
            While Not strError.EndOfStream
                Dim LineaNexterror As String = strError.ReadLine
                mStr7zMsgError &= LineaNexterror & vbCrLf
            End While

            stIn.Close()
            ' Standard input is closed and the process is waited on before ExitCode is read,
            ' because ExitCode is available only after the process has exited.
            pr.WaitForExit()

            mExitCode = pr.ExitCode
            pr.Close()

            Dim DirNameBD As String =
                        New DirectoryInfo(strDest).Name

            Return True
        Catch ex As Exception
            GenRepLogger.Error("_7zUn7zLocalPDF ", ex)
            Return False
        End Try
    End Function

End Module
