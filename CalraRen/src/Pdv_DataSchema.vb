Option Compare Text

Imports System.Data.SqlClient
Imports System.IO

Partial Public Class Pdv_Data

    Public Async Function GetDsPdvData(ByVal pRepCve As String, ByVal pSkipCheckBD As Boolean, ByVal pSucursal As String, ByVal pBackupDate As String, ByVal pBackupFilePath As String, ByVal pAttachBD As Boolean) As Task(Of Boolean)
        ' flg is overwritten before each major read, and its last value goes into the error log
        ' written by the Catch. When adding a new read, set flg first so the log keeps pointing at
        ' the step that failed.
        Dim flg As String = String.Empty
        Dim blnBdAnvExist As Boolean = False
        Dim bolStaAttach As Boolean = False
        Dim strBkFilePath As String = String.Empty
        Dim strBKDatabase As String = String.Empty

        ' mDsBdPdvData is emptied here and only receives the new copy after a complete load, so
        ' after a failed call it holds an empty DataSet rather than the previous result.
        mDsBdPdvData = New DataSet
        ' Every table below is recreated on each call. A DataTable can belong to only one DataSet,
        ' so adding last call's tables to this new dsPdvDta would throw, and fresh tables also
        ' keep rows from a previous location or date out of this result.
        dsPdvDta = New DataSet
        dtPdvPrm = New DataTable
        dtPdvSuc = New DataTable
        davVta = New DataView
        dasVta = New DataSet
        datVta = New DataTable
        dtDiario = New DataTable
        dtSemanal = New DataTable
        dtUltimas4Semanas = New DataTable
        dtMensual = New DataTable
        dtComensales = New DataTable
        dtResumen = New DataTable
        dtAnual = New DataTable
        dtPdvCta = New DataTable
        dtPdvCdx = New DataTable
        dtPdvPag = New DataTable
        dtPdvPlu = New DataTable
        dtPdvEmp = New DataTable
        dtPdvPos = New DataTable
        dtPdvMca = New DataTable
        dtRep026 = New DataTable
        dtRep027 = New DataTable
        dtRep010 = New DataTable
        dtPdvTip = New DataTable
        dtPdvIva = New DataTable
        dtPdvLoc = New DataTable
        dtPdvDat = New DataTable
        dtPdvSku = New DataTable
        dtPdvTbc = New DataTable
        dtPdvTbt = New DataTable
        dtPdvTpo = New DataTable
        dtPluMonExt = New DataTable
        dtSuperCat = New DataTable
        dtCat = New DataTable
        dtSubCat = New DataTable
        dtVtaPos = New DataTable
        dtOpeBas = New DataTable
        dtOpeCdx = New DataTable
        dtOpeRec = New DataTable
        dtOpeStk = New DataTable
        dtOpeGpo = New DataTable
        dtOpeIns = New DataTable

        ' The same GUID names a private extraction folder under mPathDocsPdv, which is deleted
        ' again at the end of the method, on a failed restore and in the Catch.
        Dim tmpRnd As String = Guid.NewGuid.ToString()
        ' Relative folder with a trailing backslash; it is concatenated directly onto mPathDocsPdv
        ' wherever the folder is created, extracted into or deleted.
        Dim strRndDir As String = "tmpBD\" & tmpRnd & "\"

        Try
            ' Under Option Compare Text, 'NOW' or 'Now' also selects the live database. Report 99
            ' always reads the live BDPdv, even when a backup date is passed, and in that case no
            ' archive is touched.
            If pBackupDate = "now" Or pRepCve = "99" Then
                strBKDatabase = "BDPdv"
                mStrBDRepConn = "Server=" & mStrPdvSvrSQL & ";uid=" & uid & ";pwd=" & pwd & ";database=BDPdv;Connection Timeout=" & mIntSQLTimeOut
            Else
                ' The unique name is BDPdv, the backup date, an underscore and the last GUID group
                ' of twelve hex characters, so two restores of the same date never collide on the
                ' server. Splitting this name on the underscore later gives back the name without
                ' the suffix.
                strBKDatabase = "BDPdv" & pBackupDate & "_" & tmpRnd.Split("-"c)(4)
                ' strBKFile is a class-level field; only the archive file name, not its folder, is
                ' stored in it.
                strBKFile = "BK" & pBackupDate & ".zip"

                ' The archive path is the backup root, the first four characters of pBackupDate as
                ' a year folder, and BK plus the date plus .zip. A pBackupDate shorter than four
                ' characters makes Substring throw, which the Catch turns into False. If the file
                ' is missing under the main root, the secondary root is tried with the same
                ' layout.
                strBkFilePath = mStrSierraBDBakPath & pBackupDate.Substring(0, 4) & "\BK" & pBackupDate & ".zip"
                If Not File.Exists(strBkFilePath) Then
                    strBkFilePath = mStrSierraBDBakCsPath & pBackupDate.Substring(0, 4) & "\BK" & pBackupDate & ".zip"
                End If

                'BackupPath
                If Not String.IsNullOrEmpty(pBackupFilePath) Then
                    ' A non-empty pBackupFilePath wins over both roots even if the archive was
                    ' found under one of them, and it is used exactly as given, so it needs its
                    ' own trailing separator. If the file is absent there, the method logs and
                    ' returns False without trying the other roots.
                    strBkFilePath = pBackupFilePath & pBackupDate.Substring(0, 4) & "\BK" & pBackupDate & ".zip"
                End If

                If File.Exists(strBkFilePath) Then
                    ' The extraction folder is created only after the archive is known to exist,
                    ' so the missing-file branch below has nothing to delete.
                    Directory.CreateDirectory(mPathDocsPdv & strRndDir)
                    ' SQLCmdDrop receives the name without the GUID suffix, that is BDPdv followed
                    ' by the backup date; a pBackupDate that itself held an underscore would be
                    ' cut earlier. Extraction and attach run only when this call returns True;
                    ' otherwise the folder is removed and False returned.
                    If SQLCmdDrop(strBKDatabase.Split("_"c)(0)) Then
                        ' The archive is unpacked into the private GUID folder, so two calls for
                        ' the same date extract into separate folders. The third argument is
                        ' passed as an empty string.
                        If Extract7zLocal(strBkFilePath, mPathDocsPdv & strRndDir, "") Then
                            ' On a successful attach, mStrBDRepConn, which every later read of the
                            ' restored data uses, is pointed at the uniquely named database.
                            ' bolStaAttach is the only signal that lets control continue to
                            ' AttachOK.
                            If SqlCmdAttach(strBKDatabase, mPathDocsPdv & strRndDir) Then
                                mStrBDRepConn = "Server=" & mStrPdvSvrSQL & ";uid=" & uid & ";pwd=" & pwd & ";database=" & strBKDatabase & ";Connection Timeout=" & mIntSQLTimeOut
                                bolStaAttach = True
                            End If
                        End If
                        ' GoTo jumps past the remaining branch. Every other path out of this block
                        ' removes the extraction folder and returns False.
                        If bolStaAttach = True Then GoTo AttachOK
                        Directory.Delete(mPathDocsPdv & strRndDir, True)
                        Return False
                        Exit Function
                    End If
                    Directory.Delete(mPathDocsPdv & strRndDir, True)
                    Return False
                    Exit Function
                Else
                    ' The missing archive is written to the error log, and False is returned
                    ' before any folder or database has been created.
                    WriteErrorLog("Archivo " & strBkFilePath & " no se encuentra", True)
                    Return False
                    Exit Function
                End If
            End If

' Reached by falling through from the live branch and by the GoTo after a successful attach; from
' here on mStrBDRepConn names the database to read.
AttachOK:

            ' Unless pSkipCheckBD is True, the target database, BDPdv or the restored name, must
            ' exist on mStrPdvSvrSQL, or the method returns False before any table is read.
            If Not pSkipCheckBD AndAlso Not CheckDatabaseExists(mStrPdvSvrSQL, strBKDatabase) Then
                Return False
                Exit Function
            End If

            flg = "PdvPrm 1"

            ' strSvrAnv, strVecLic and strBkAnv locate the per-year history database used only by
            ' the statistics branch; they stay empty when mIntSucSis is neither 0 nor 1.
            Dim strSvrAnv As String = String.Empty
            Dim strVecLic As String = String.Empty
            Dim strBkAnv As String = String.Empty

            ' strSQLQuery is a class-level field reused by every query in the method. Each block
            ' assigns its text just before building its command, so no block can rely on the text
            ' a previous block left.
            strSQLQuery = "SELECT * FROM PdvPrm"

            'PdvPrm Servidor Sistema/Servidor Cadena
            If mIntSucSis = 1 Then
                Try
                    Using cnn1SierraSvr As New SqlConnection(mStrBDRepConn)
                        Using cmdSierraSvr As New SqlCommand(strSQLQuery, cnn1SierraSvr)
                            cmdSierraSvr.CommandType = CommandType.Text
                            Using sdaSierraSvr As New SqlDataAdapter(cmdSierraSvr)
                                ' FillSchema creates the columns before any row exists.
                                ' DataColumn.DataType can only be changed while the table holds no
                                ' data, so the two retypings must stay between FillSchema and
                                ' Fill; after Fill they would throw.
                                sdaSierraSvr.FillSchema(dtPdvPrm, SchemaType.Source)

                                If dtPdvPrm.Columns.Contains("PdvPrm_Pac") Then dtPdvPrm.Columns("PdvPrm_Pac").DataType = GetType(Integer)
                                If dtPdvPrm.Columns.Contains("PdvPrm_MaxPer") Then dtPdvPrm.Columns("PdvPrm_MaxPer").DataType = GetType(Integer)

                                ' Fill is synchronous, so it runs on the thread pool and is
                                ' awaited. The adapter opens and closes the connection itself,
                                ' which is why no Open call appears around it.
                                Await Task.Run(Function() sdaSierraSvr.Fill(dtPdvPrm))
                            End Using
                        End Using
                    End Using

                Catch ex As Exception
                    ' A failure only logs. dtPdvPrm may then have columns but no rows, or no
                    ' columns at all, and the code below checks Rows.Count and Columns.Contains
                    ' before reading it.
                    WriteErrorLog("Stats PdvPrm PdvPrm_Pac PdvPrm_MaxPer --- ", False, ex)
                End Try
                Try
                    ' Defaults are license code 000999 and the local POS server; they are kept
                    ' whenever PdvPrm has no row or lacks the columns.
                    strVecLic = "000999"
                    strSvrAnv = mStrPdvSvrSQL
                    If dtPdvPrm.Rows.Count > 0 Then
                        If dtPdvPrm.Columns.Contains("PdvPrm_VecLic") Then
                            If Not IsDBNull(dtPdvPrm(0)("PdvPrm_VecLic")) Then
                                strVecLic = dtPdvPrm(0)("PdvPrm_VecLic")
                            Else
                                strVecLic = "000999"
                            End If
                            ' The six characters starting at index 36 of the vector become the
                            ' license part of the history database name. A value shorter than 42
                            ' characters, including the 000999 default taken for a null, makes
                            ' Substring throw; the Catch then logs and restores both defaults, and
                            ' PdvPrm_SvrAnv is not read in that case.
                            strVecLic = strVecLic.Substring(36, 6)
                        End If
                        If dtPdvPrm.Columns.Contains("PdvPrm_SvrAnv") Then
                            If Not IsDBNull(dtPdvPrm(0)("PdvPrm_SvrAnv")) Then
                                strSvrAnv = dtPdvPrm(0)("PdvPrm_SvrAnv")
                            Else
                                strSvrAnv = mStrPdvSvrSQL
                            End If
                        End If
                    Else
                        strVecLic = "000999"
                        strSvrAnv = mStrPdvSvrSQL
                    End If

                Catch ex As Exception
                    WriteErrorLog("Stats PdvPrm - " & ex.Message, False)
                    strVecLic = "000999"
                    strSvrAnv = mStrPdvSvrSQL

                End Try

                ' Trim removes padding from a fixed-width value before it becomes the Server part
                ' of the history connection string.
                strSvrAnv = strSvrAnv.Trim

                ' With mIntReportsSucBdPdv 1 the preset history server, license and database name
                ' replace what PdvPrm gave, and mStrBDAnvConn is not rebuilt here. Otherwise the
                ' name is BDAnv_, the license, an underscore and the current year, for example
                ' BDAnv_000999_ followed by the four-digit year, and the connection string is
                ' rebuilt for it.
                If mIntReportsSucBdPdv = 1 Then
                    strSvrAnv = mStrAnvSvrSQL
                    strVecLic = mStrAnvLic
                    strBkAnv = mStrBDAnv
                Else
                    strBkAnv = "BDAnv_" & strVecLic & "_" & Date.Now.Year
                    mStrBDAnvConn = "Server=" & strSvrAnv & ";uid=" & uid & ";pwd=" & pwd & ";database=" & strBkAnv & ";Connection Timeout=" & mIntSQLTimeOut
                End If

                ' PdvSuc is read without a location filter, and only when mIntSucSis is 1.
                strSQLQuery = "SELECT * FROM PdvSuc"
                Using cnn1SierraSvr As New SqlConnection(mStrBDRepConn)
                    Using cmdSierraSvr As New SqlCommand(strSQLQuery, cnn1SierraSvr)
                        cmdSierraSvr.CommandType = CommandType.Text
                        Using sdaSierraSvr As New SqlDataAdapter(cmdSierraSvr)
                            Await Task.Run(Function() sdaSierraSvr.Fill(dtPdvSuc))
                        End Using
                    End Using
                End Using
            Else
                ' mIntSucSis 0 takes the preset history server, license and database name without
                ' reading PdvPrm, and mStrBDAnvConn is not rebuilt on this path.
                If mIntSucSis = 0 Then
                    strSvrAnv = mStrAnvSvrSQL
                    strVecLic = mStrAnvLic
                    strBkAnv = mStrBDAnv
                End If
            End If

            ' Report 99 produces the statistics tables and PdvWeb.dat; every other report code
            ' goes to the Else branch that loads the detail and catalog tables.
            If pRepCve = "99" Then

                ' The same live BDPdv string built at the top for this report; rebuilding it here
                ' keeps the statistics reading BDPdv.
                mStrBDRepConn = "Server=" & mStrPdvSvrSQL & ";uid=" & uid & ";pwd=" & pwd & ";database=BDPdv;Connection Timeout=" & mIntSQLTimeOut
                flg = "98"

                ' VB array sizes give the upper index, so these arrays hold 8, 55 and 13 slots.
                ' Slot 0 is never filled. Days run Monday = 1 to Sunday = 7, weeks 1 to 54 (the
                ' semanal section shows 1 to 52), months 1 to 12.
                Dim arrTotImpStatsDsDiario(7) As Decimal
                Dim arrTotImpStatsDsSemanal(54) As Decimal
                Dim arrTotImpStatsDsMensual(12) As Decimal
                ' lstNewDt collects one pipe-separated line per section in this order: diario,
                ' semanal, ultimas4semanas, mensual, comensales, resumen, anual. The list becomes
                ' PdvWeb.dat, so any reader of that file depends on this order.
                Dim lstNewDt As New List(Of String)
                Dim newDtVal As String

                'Todas las Ventas
                Dim intDiaSem As Integer
                Dim dblStatsDsDiario As Decimal
                Dim intDiaMes As Integer
                Dim intDiaYear As Integer

                Dim intSemYear As Integer
                Dim dblStatsDsSemanal As Decimal

                Dim intMesYear As Integer
                Dim dblStatsDsMensual As Decimal

                Dim dblStatsDsMensualCrdBan As Decimal
                Dim dblStatsDsSemCrdBan As Decimal
                Dim dblStatsDsSem4CrdBan As Decimal
                Dim dblStatsDsAnoCrdBan As Decimal
                Dim dblStatsDsAnoAnt As Decimal
                Dim dblStatsDsAnoAnt2 As Decimal
                Dim dblStatsDsAnoAnt3 As Decimal

                Dim intStatsDSPer4 As Integer
                Dim intCtasCerradas As Integer
                Dim intCtasAbiertas As Integer

                ' Percent changes: pPer1 today against the previous day, pPer2 this week against
                ' the previous week, pPer3 this month against the previous month, pPer4
                ' intCtasCerradas as a share of intStatsDSPer4, and pPer5 the running year total
                ' against dblStatsDsAnoCrdBan. Each stays 0 when its step is skipped or its
                ' divisor is zero.
                Dim pPer1 As Decimal
                Dim pPer2 As Decimal
                Dim pPer3 As Decimal
                Dim pPer4 As Decimal
                Dim pPer5 As Decimal

                Dim intDiaSemPas As Integer

                ' dblVSVM12 is a scratch value shared by all the history loops: it holds each
                ' row's stored amount while the arrays are filled, and then the previous period's
                ' amount used as the divisor of a percentage.
                Dim dblVSVM12 As Decimal
                ' dblVtaSecMensual becomes the running year total: the stored monthly sums plus
                ' today's live total.
                Dim dblVtaSecMensual As Decimal

                Dim inti As Integer
                Dim intj As Integer

                ' PdvPrm columns 77 to 81 are read by position, so they depend on the column order
                ' returned by SELECT *. Each read has its own Try, so a missing column, a failed
                ' conversion or an empty dtPdvPrm, where dtPdvPrm(0) throws, only leaves that
                ' value at its fallback.
                If mIntSucSis = 1 Then
                    Try
                        Try
                            ' Columns 77, 78 and 79 go to dblStatsDsSem4CrdBan,
                            ' dblStatsDsSemCrdBan and dblStatsDsMensualCrdBan; a null or a failure
                            ' keeps 0.
                            If Not IsDBNull(dtPdvPrm(0)(77)) Then dblStatsDsSem4CrdBan = CDec(dtPdvPrm(0)(77))
                        Catch ex As Exception

                        End Try

                        Try
                            If Not IsDBNull(dtPdvPrm(0)(78)) Then dblStatsDsSemCrdBan = CDec(dtPdvPrm(0)(78))
                        Catch ex As Exception

                        End Try

                        Try
                            If Not IsDBNull(dtPdvPrm(0)(79)) Then dblStatsDsMensualCrdBan = CDec(dtPdvPrm(0)(79))
                        Catch ex As Exception

                        End Try

                        Try
                            ' Column 80 is the base for pPer5 and the a1 value of the anual
                            ' section; a null or a failure gives 0, which also disables pPer5.
                            If IsDBNull(dtPdvPrm(0)(80)) Then
                                dblStatsDsAnoCrdBan = 0
                            Else
                                dblStatsDsAnoCrdBan = CDec(dtPdvPrm(0)(80))
                            End If
                        Catch ex As Exception
                            dblStatsDsAnoCrdBan = 0
                        End Try

                        Try
                            If IsDBNull(dtPdvPrm(0)(81)) Then
                                intStatsDSPer4 = 0
                            Else
                                ' Column 81 is the divisor for pPer4 and the c3 value. A null
                                ' gives 0, which skips pPer4, but a failed read gives 100, so for
                                ' example 45 guests would then yield a pPer4 of 45.
                                intStatsDSPer4 = CInt(dtPdvPrm(0)(81))
                            End If
                        Catch ex As Exception
                            intStatsDSPer4 = 100
                        End Try

                        Try
                            ' The three prior-year totals are read by column name and fill a2 to
                            ' a4 of the anual section; a null or a failure gives 0.
                            If IsDBNull(dtPdvPrm(0)("PdvPrm_VtaUltAno2")) Then
                                dblStatsDsAnoAnt = 0
                            Else
                                dblStatsDsAnoAnt = CDec(dtPdvPrm(0)("PdvPrm_VtaUltAno2"))
                            End If
                        Catch ex As Exception
                            dblStatsDsAnoAnt = 0
                        End Try

                        Try
                            If IsDBNull(dtPdvPrm(0)("PdvPrm_VtaUltAno3")) Then
                                dblStatsDsAnoAnt2 = 0
                            Else
                                dblStatsDsAnoAnt2 = CDec(dtPdvPrm(0)("PdvPrm_VtaUltAno3"))
                            End If
                        Catch ex As Exception
                            dblStatsDsAnoAnt2 = 0
                        End Try

                        Try
                            If IsDBNull(dtPdvPrm(0)("PdvPrm_VtaUltAno4")) Then
                                dblStatsDsAnoAnt3 = 0
                            Else
                                dblStatsDsAnoAnt3 = CDec(dtPdvPrm(0)("PdvPrm_VtaUltAno4"))
                            End If
                        Catch ex As Exception
                            dblStatsDsAnoAnt3 = 0
                        End Try
                    Catch ex As Exception

                    End Try
                End If

                ' These date parts drive every lookup below: the day of year for the daily and
                ' previous-day rows, the week for the weekly rows and the month for the monthly
                ' rows.
                intDiaMes = Now.Day
                ' DayOfWeek counts Sunday as 0 through Saturday as 6; Sunday is remapped to 7
                ' before the daily section so the week runs Monday 1 to Sunday 7.
                intDiaSem = CType(Now.DayOfWeek, Integer)
                ' Weeks start on Monday, and week 1 is the week that holds January 1, so values
                ' run from 1 to 53, or 54 in a leap year that starts on a Sunday. For example, when
                ' January 1 is a Sunday, January 2 starts week 2.
                intSemYear = DatePart(DateInterval.WeekOfYear, Now, FirstDayOfWeek.Monday, FirstWeekOfYear.Jan1)
                intMesYear = Now.Month
                intDiaYear = Now.DayOfYear

                If mIntSucSis = 1 Then

                    ' Today's live total is subtotal plus tax over PdvCdx for the location. PLUs
                    ' whose first two characters sort at or above '88' as strings, so 88, 89 and
                    ' any 9x code, are excluded, as are lines with Vod 'V' or Fwd 'f'.
                    strSQLQuery = "SELECT SUM(PdvCdx.PdvCdx_Sub+PdvCdx.PdvCdx_Iva) AS aSub " _
                        & "FROM PdvCdx " _
                        & "WHERE (NOT (SUBSTRING(PdvCdx.PdvCdx_Plu, 1, 2) >= '88')) " _
                        & "AND (NOT (PdvCdx.PdvCdx_Vod = 'V')) " _
                        & "AND (NOT (PdvCdx.PdvCdx_Fwd = 'f')) " _
                        & "AND PdvCdx.PdvCdx_Loc LIKE @Loc"

                    dblStatsDsDiario = 0
                    Try
                        Using cnn1SierraSvr As New SqlConnection(mStrBDRepConn)
                            Using cmdSierraSvr As New SqlCommand(strSQLQuery, cnn1SierraSvr)
                                cmdSierraSvr.CommandType = CommandType.Text
                                ' If() sends an empty string instead of Nothing, since a parameter
                                ' added with a Nothing value is not sent and the command would
                                ' fail.
                                cmdSierraSvr.Parameters.AddWithValue("@Loc", If(pSucursal, String.Empty))
                                Await cnn1SierraSvr.OpenAsync()
                                ' SUM over no matching rows still returns one NULL value, which
                                ' arrives as DBNull and becomes 0.
                                Dim totimpStats As Object = Await cmdSierraSvr.ExecuteScalarAsync()
                                If IsDBNull(totimpStats) Then
                                    dblStatsDsDiario = 0
                                Else
                                    dblStatsDsDiario = CDec(totimpStats)
                                End If
                                ' Close is explicit because the connection was opened explicitly;
                                ' the Using blocks would also close it on dispose.
                                cnn1SierraSvr.Close()
                            End Using
                        End Using

                    Catch ex As Exception
                        ' Any failure zeroes today's total. Because that total is added into the
                        ' current week, the current month and the year total, those then contain
                        ' only stored history.
                        dblStatsDsDiario = 0
                    End Try

                Else
                    If mIntSucSis = 0 Then

                        Try
                            ' With mIntSucSis 0 today's total comes from dtOrderTransactions, an
                            ' in-memory table not loaded in this method: the sum of Amount plus
                            ' the sum of Tax over rows whose PLU does not start with 9, whose Void
                            ' is not 'V' and whose St is '1'. Compute returns DBNull when no row
                            ' matches, which counts as 0.
                            Dim totimpStats As Object = dtOrderTransactions.Compute("Sum(Amount)", "(PLU NOT LIKE '9%' AND Void <> 'V' AND St = '1')")
                            If IsDBNull(totimpStats) Then
                                dblStatsDsDiario = 0
                            Else
                                dblStatsDsDiario = CDec(totimpStats)
                            End If
                            totimpStats = dtOrderTransactions.Compute("Sum(Tax)", "(PLU NOT LIKE '9%' AND Void <> 'V' AND St = '1')")
                            If IsDBNull(totimpStats) Then
                                dblStatsDsDiario += 0
                            Else
                                dblStatsDsDiario += totimpStats
                            End If
                        Catch ex As Exception
                            dblStatsDsDiario = 0
                        End Try

                    End If
                End If

                'Comprueba si existe BDAnv
                blnBdAnvExist = CheckDatabaseExists(strSvrAnv, strBkAnv)
                ' If the derived BDAnv database is missing, the lookup retries with the preset
                ' server and license for the current year. mStrBDAnvConn is rebuilt only when that
                ' fallback exists. If neither exists, the history sections are skipped. dtDiario to
                ' dtMensual then stay the empty tables made at the top, and PdvWeb.dat gets only the
                ' comensales, resumen and anual lines, each moved up four positions.
                If blnBdAnvExist = False Then
                    strSvrAnv = mStrAnvSvrSQL
                    strVecLic = mStrAnvLic
                    strBkAnv = "BDAnv_" & mStrAnvLic & "_" & Date.Now.Year().ToString
                    blnBdAnvExist = CheckDatabaseExists(strSvrAnv, strBkAnv)
                    If blnBdAnvExist = True Then
                        mStrBDAnvConn = "Server=" & strSvrAnv & ";uid=" & uid & ";pwd=" & pwd & ";database=" & strBkAnv & ";Connection Timeout=" & mIntSQLTimeOut
                    End If
                End If

                ' AnvVtaTot supplies one stored total per day; everything until the Else fills
                ' dtDiario to dtMensual and pPer1 to pPer3 and pPer5.
                If blnBdAnvExist = True Then
                    ' Reads every stored daily amount with its day of month and day of year. The
                    ' history database is per year, so the day of year alone identifies a day.
                    strSQLQuery = "SELECT AnvVtaTot_Importe AS aImp, DAY(AnvVtaTot_Fecha) AS aDia, { fn DAYOFYEAR(AnvVtaTot_Fecha) } AS aDiaAno FROM AnvVtaTot"

                    Using cnn0SierraSvr As New SqlConnection(mStrBDAnvConn)
                        Using cmdSierraSvr As New SqlCommand(strSQLQuery, cnn0SierraSvr)
                            cmdSierraSvr.CommandType = CommandType.Text
                            Using sdaSierraSvr As New SqlDataAdapter(cmdSierraSvr)
                                ' A new DataSet for each query keeps Fill from appending to the
                                ' previous query's tblVta rows, which would mix days, weeks and
                                ' months in one table.
                                dasVta = New DataSet

                                Await Task.Run(Function() sdaSierraSvr.Fill(dasVta, "tblVta"))

                                ' datVta and davVta refer to the same table and DefaultView is
                                ' live, so the zero row added to datVta below is also seen by the
                                ' loops over davVta.
                                datVta = dasVta.Tables("tblVta")
                                If Not dasVta Is Nothing Then
                                    davVta = dasVta.Tables("tblVta").DefaultView
                                End If
                            End Using
                        End Using
                    End Using

                    ' When no stored row exists for today, a zero row is added so the daily loop
                    ' still finds today and puts the live total in its slot.
                    If datVta.Select("aDiaAno = '" & intDiaYear & "'", "").Count = 0 Then
                        Dim newDiaRow As DataRow = datVta.NewRow
                        ' Values are set by position in the query's column order: aImp, aDia,
                        ' aDiaAno.
                        newDiaRow(0) = 0
                        newDiaRow(1) = Date.Now.Day
                        newDiaRow(2) = Date.Now.DayOfYear
                        datVta.Rows.Add(newDiaRow)
                    End If

                    If intDiaSem = 0 Then intDiaSem = 7

                    ' intDiaSemPas starts at the day of year of this week's Monday. For example on
                    ' a Wednesday, intDiaSem 3, that is day 100, Monday is day 98 and slots 1 to 7
                    ' take days 98 to 104; days without a stored row, such as the rest of this
                    ' week, stay 0.
                    intDiaSemPas = intDiaYear - (intDiaSem - 1)
                    For inti = 1 To 7
                        For intj = 0 To davVta.Count - 1
                            If davVta(intj)("aDiaAno") = intDiaSemPas Then
                                Try
                                    dblVSVM12 = CDec(davVta(intj)("aImp"))
                                Catch ex As Exception
                                    dblVSVM12 = 0
                                End Try

                                ' Today's slot uses the live total instead of the stored amount,
                                ' so it reflects sales not yet written to the history.
                                If davVta(intj)("aDiaAno") = intDiaYear Then
                                    dblVSVM12 = dblStatsDsDiario
                                End If

                                ' Only the first row with a matching day of year counts; any later
                                ' row for the same day is ignored.
                                arrTotImpStatsDsDiario(inti) = dblVSVM12
                                Exit For
                            End If
                        Next
                        intDiaSemPas += 1
                    Next

                    ' The stored amount for the previous day of year becomes the comparison base
                    ' for pPer1.
                    For intj = 0 To davVta.Count - 1
                        If davVta(intj)("aDiaAno") = intDiaYear - 1 Then
                            Try
                                dblVSVM12 = CDec(davVta(intj)("aImp"))
                            Catch ex As Exception
                                dblVSVM12 = 0
                            End Try
                            Exit For
                        End If
                    Next

                    Try
                        ' For example today 1,200 against 1,000 the day before gives ((1200 -
                        ' 1000) / 1000) * 100 = 20. Decimal division by zero throws, and the Catch
                        ' turns a zero base into pPer1 0.
                        pPer1 = ((dblStatsDsDiario - dblVSVM12) / dblVSVM12) * 100
                    Catch ex As Exception
                        pPer1 = 0
                    End Try

                    'Sección Diaria
                    newDtVal = ""
                    dtDiario = New DataTable
                    For inti = 1 To 7 Step 1
                        ' Columns d1 to d7 map to Monday through Sunday.
                        dtDiario.Columns.Add("d" & inti.ToString, GetType(Decimal))
                    Next

                    Dim dtRowDiario = dtDiario.NewRow()

                    For inti = 1 To 7 Step 1
                        ' The table keeps values rounded to two decimals; the file line uses
                        ' Format ##0.00, which also gives two decimals, no thousands separator and
                        ' the current culture's decimal separator.
                        dtRowDiario("d" & inti) = Decimal.Round(arrTotImpStatsDsDiario(inti), 2)
                        newDtVal = newDtVal & Format(arrTotImpStatsDsDiario(inti), "##0.00")
                        If inti <> 7 Then newDtVal = newDtVal & "|"
                    Next

                    dtDiario.Rows.Add(dtRowDiario)
                    lstNewDt.Add(newDtVal)

                    ' SET DATEFIRST 1 makes Monday the first day of the week for this batch, as
                    ' FirstDayOfWeek.Monday does for intSemYear, so aSem and intSemYear number the
                    ' weeks the same way.
                    strSQLQuery = "SET DATEFIRST 1; SELECT SUM(AnvVtaTot_Importe) AS aImp, { fn WEEK(AnvVtaTot_Fecha) } AS aSem FROM  AnvVtaTot GROUP BY { fn WEEK(AnvVtaTot_Fecha) }"

                    Using cnn0SierraSvr As New SqlConnection(mStrBDAnvConn)
                        Using cmdSierraSvr As New SqlCommand(strSQLQuery, cnn0SierraSvr)
                            cmdSierraSvr.CommandType = CommandType.Text
                            Using sdaSierraSvr As New SqlDataAdapter(cmdSierraSvr)
                                dasVta = New DataSet

                                Await Task.Run(Function() sdaSierraSvr.Fill(dasVta, "tblVta"))

                                datVta = dasVta.Tables("tblVta")
                                If Not dasVta Is Nothing Then
                                    davVta = dasVta.Tables("tblVta").DefaultView
                                End If
                            End Using
                        End Using
                    End Using

                    ' Adds a zero row for the current week when none is stored, so the week loop
                    ' reaches it and adds today's total.
                    If datVta.Select("aSem = '" & intSemYear & "'", "").Count = 0 Then
                        Dim newSemRow As DataRow = datVta.NewRow
                        newSemRow(0) = 0
                        newSemRow(1) = intSemYear
                        datVta.Rows.Add(newSemRow)
                    End If

                    ' Slots 1 to 54 take each week's stored sum, and the current week also gets
                    ' today's live total; for example 3,500 stored plus 1,200 today gives 4,700.
                    For inti = 1 To 54
                        For intj = 0 To davVta.Count - 1
                            If davVta(intj)("aSem") = inti Then
                                Try
                                    dblVSVM12 = CDec(davVta(intj)("aImp"))
                                Catch ex As Exception
                                    dblVSVM12 = 0
                                End Try

                                If intSemYear = inti Then
                                    dblVSVM12 = dblVSVM12 + dblStatsDsDiario
                                End If
                                arrTotImpStatsDsSemanal(inti) = dblVSVM12
                                Exit For
                            End If
                        Next
                    Next

                    Try
                        ' dblStatsDsSemanal is the current week including today; intSemYear lies
                        ' within the array, so the Catch is a fallback only.
                        dblStatsDsSemanal = arrTotImpStatsDsSemanal(intSemYear)
                    Catch ex As Exception
                        dblStatsDsSemanal = 0
                    End Try

                    For intj = 0 To davVta.Count - 1
                        ' The previous week's stored sum is read from the view, so it never
                        ' includes today's total; in week 1 there is no week 0 row to find.
                        If davVta(intj)("aSem") = intSemYear - 1 Then
                            Try
                                dblVSVM12 = CDec(davVta(intj)("aImp"))
                            Catch ex As Exception
                                dblVSVM12 = 0
                            End Try
                            Exit For
                        End If
                    Next

                    Try
                        ' Same percentage rule as pPer1, with a zero previous week giving 0.
                        pPer2 = ((arrTotImpStatsDsSemanal(intSemYear) - dblVSVM12) / dblVSVM12) * 100
                    Catch ex As Exception
                        pPer2 = 0
                    End Try

                    'Sección Semanal
                    dtSemanal = New DataTable
                    For inti = 1 To 52 Step 1
                        dtSemanal.Columns.Add("s" & inti.ToString, GetType(Decimal))
                    Next

                    Dim dtRowSemanal = dtSemanal.NewRow()
                    newDtVal = ""

                    For inti = 1 To 52 Step 1
                        dtRowSemanal("s" & inti) = Decimal.Round(arrTotImpStatsDsSemanal(inti), 2)
                        newDtVal = newDtVal & Format(arrTotImpStatsDsSemanal(inti), "##0.00")
                        If inti <> 52 Then newDtVal = newDtVal & "|"
                    Next

                    dtSemanal.Rows.Add(dtRowSemanal)
                    lstNewDt.Add(newDtVal)
                    'Sección Semanal

                    'Sección ultimas4semanas
                    newDtVal = ""
                    ' The last four weeks run oldest first: intj counts down from 3 to 0, so u1 to
                    ' u4 take weeks intSemYear - 3 to intSemYear. In week 10 that is weeks 7, 8, 9
                    ' and 10, with week 10 including today.
                    dtUltimas4Semanas = New DataTable
                    For inti = 1 To 4 Step 1
                        dtUltimas4Semanas.Columns.Add("u" & inti.ToString, GetType(Decimal))
                    Next
                    Dim dtRowUltimas4Semanas = dtUltimas4Semanas.NewRow()
                    intj = 3
                    For inti = 1 To 4
                        Try
                            ' In week 3 the oldest value reads slot 0, which is always 0; in weeks
                            ' 1 and 2 the index goes negative, and the Catch supplies 0.
                            dblVSVM12 = arrTotImpStatsDsSemanal(intSemYear - intj)
                        Catch ex As Exception
                            dblVSVM12 = 0
                        End Try
                        dtRowUltimas4Semanas("u" & inti) = Decimal.Round(dblVSVM12, 2)
                        newDtVal = newDtVal & Format(dblVSVM12, "##0.00")
                        If inti <> 4 Then newDtVal = newDtVal & "|"
                        intj -= 1
                    Next

                    dtUltimas4Semanas.Rows.Add(dtRowUltimas4Semanas)
                    lstNewDt.Add(newDtVal)

                    ' Monthly sums grouped by MONTH, so aMes runs from 1 to 12.
                    strSQLQuery = "SELECT SUM(AnvVtaTot_Importe) AS aImp, MONTH(AnvVtaTot_Fecha) AS aMes FROM  AnvVtaTot GROUP BY MONTH(AnvVtaTot_Fecha)"
                    Using cnn0SierraSvr As New SqlConnection(mStrBDAnvConn)
                        Using cmdSierraSvr As New SqlCommand(strSQLQuery, cnn0SierraSvr)
                            cmdSierraSvr.CommandType = CommandType.Text
                            Using sdaSierraSvr As New SqlDataAdapter(cmdSierraSvr)
                                dasVta = New DataSet

                                Await Task.Run(Function() sdaSierraSvr.Fill(dasVta, "tblVta"))

                                datVta = dasVta.Tables("tblVta")
                                If Not dasVta Is Nothing Then
                                    davVta = dasVta.Tables("tblVta").DefaultView
                                End If
                            End Using
                        End Using
                    End Using

                    ' Adds a zero row for the current month when none is stored, so today's total
                    ' is still added to it.
                    If datVta.Select("aMes = '" & intMesYear & "'", "").Count = 0 Then
                        Dim newMesRow As DataRow = datVta.NewRow
                        newMesRow(0) = 0
                        newMesRow(1) = intMesYear
                        datVta.Rows.Add(newMesRow)
                    End If

                    For inti = 1 To 12
                        For intj = 0 To davVta.Count - 1
                            If davVta(intj)("aMes") = inti Then
                                Try
                                    dblVSVM12 = CDec(davVta(intj)("aImp"))
                                Catch ex As Exception
                                    dblVSVM12 = 0
                                End Try
                                If intMesYear = inti Then
                                    ' The current month gets today's live total on top of its
                                    ' stored sum.
                                    dblVSVM12 = dblVSVM12 + dblStatsDsDiario
                                End If
                                arrTotImpStatsDsMensual(inti) = dblVSVM12
                                Exit For
                            End If
                        Next
                    Next

                    Try
                        dblStatsDsMensual = arrTotImpStatsDsMensual(intMesYear)
                    Catch ex As Exception
                        dblStatsDsMensual = 0
                    End Try

                    For intj = 0 To davVta.Count - 1
                        ' The previous month's stored sum is the base for pPer3; in January there
                        ' is no month 0 row.
                        If davVta(intj)("aMes") = intMesYear - 1 Then
                            Try
                                dblVSVM12 = CDec(davVta(intj)("aImp"))
                            Catch ex As Exception
                                dblVSVM12 = 0
                            End Try
                            Exit For
                        End If
                    Next

                    Try
                        pPer3 = ((arrTotImpStatsDsMensual(intMesYear) - dblVSVM12) / dblVSVM12) * 100
                    Catch ex As Exception
                        pPer3 = 0
                    End Try

                    'Sección mensual
                    newDtVal = ""
                    ' dblVtaSecMensual adds the stored monthly sums read again from the view,
                    ' without today's total, and adds today once after the loop. For example
                    ' months of 10,000, 12,000 and 5,000 plus 1,200 today give 28,200.
                    dblVtaSecMensual = 0
                    dtMensual = New DataTable
                    For inti = 1 To 12 Step 1
                        dtMensual.Columns.Add("m" & inti.ToString, GetType(Decimal))
                    Next
                    Dim dtRowMensual = dtMensual.NewRow()
                    For inti = 1 To 12
                        Dim arrImpMensual() As DataRow
                        Try
                            ' ToTable copies the view into a new table for each month; column 0 of
                            ' the matching row is aImp.
                            arrImpMensual = davVta.ToTable.Select("aMes = '" & inti & "'", "")
                            If arrImpMensual.Count > 0 Then
                                dblVSVM12 = arrImpMensual(0)(0)
                            Else
                                dblVSVM12 = 0
                            End If
                        Catch ex As Exception
                            dblVSVM12 = 0
                        End Try
                        dblVtaSecMensual = dblVtaSecMensual + dblVSVM12
                        ' The mensual section itself uses the array, which already includes today
                        ' in the current month.
                        dtRowMensual("m" & inti) = Decimal.Round(arrTotImpStatsDsMensual(inti), 2)
                        newDtVal = newDtVal & Format(arrTotImpStatsDsMensual(inti), "##0.00")
                        If inti <> 12 Then newDtVal = newDtVal & "|"
                    Next

                    dblVtaSecMensual = dblVtaSecMensual + dblStatsDsDiario
                    dtMensual.Rows.Add(dtRowMensual)
                    lstNewDt.Add(newDtVal)

                    Try
                        ' pPer5 compares the running year total with dblStatsDsAnoCrdBan; for
                        ' example 28,200 against 30,000 gives -6. With a zero base the step is
                        ' skipped and pPer5 stays 0.
                        If dblStatsDsAnoCrdBan <> 0 Then
                            pPer5 = ((dblVtaSecMensual - dblStatsDsAnoCrdBan) / dblStatsDsAnoCrdBan) * 100
                        End If
                    Catch ex As Exception
                        pPer5 = 0
                    End Try

                Else
                    'Ventas Pasadas
                    WriteErrorLog("503 - " & strBkAnv & " no se encuentra!!")
                End If

                'Resumen de Cta Pagadas Cta Abiertas ....
                strSQLQuery = "SELECT SUM(PdvCta_Per) AS aPer FROM PdvCta WHERE PdvCta_StaAbi = '0' AND PdvCta_Loc LIKE @Loc"

                Try
                    Using cnn4SierraSvr As New SqlConnection(mStrBDRepConn)
                        Using cmdSierraSvr As New SqlCommand(strSQLQuery, cnn4SierraSvr)
                            cmdSierraSvr.CommandType = CommandType.Text
                            cmdSierraSvr.Parameters.AddWithValue("@Loc", If(pSucursal, String.Empty))
                            Await cnn4SierraSvr.OpenAsync()
                            Dim totSum As Object = Await cmdSierraSvr.ExecuteScalarAsync()
                            If IsDBNull(totSum) Then
                                intCtasCerradas = 0
                            Else
                                ' CInt of the SUM; a NULL, a failed query or a failed conversion
                                ' all give 0.
                                intCtasCerradas = CInt(totSum)
                            End If
                            cnn4SierraSvr.Close()
                        End Using
                    End Using

                Catch ex As Exception
                    intCtasCerradas = 0
                End Try

                If mIntSucSis = 1 Then

                    Try
                        ' With mIntSucSis 1 the second figure is the same sum for accounts with
                        ' PdvCta_StaAbi '1'.
                        strSQLQuery = "SELECT SUM(PdvCta_Per) AS aPer FROM PdvCta WHERE PdvCta_StaAbi = '1' AND PdvCta_Loc LIKE @Loc"
                        Using cnn4SierraSvr As New SqlConnection(mStrBDRepConn)
                            Using cmdSierraSvr As New SqlCommand(strSQLQuery, cnn4SierraSvr)
                                cmdSierraSvr.CommandType = CommandType.Text
                                cmdSierraSvr.Parameters.AddWithValue("@Loc", If(pSucursal, String.Empty))
                                Await cnn4SierraSvr.OpenAsync()
                                Dim totSum As Object = Await cmdSierraSvr.ExecuteScalarAsync()
                                If IsDBNull(totSum) Then
                                    intCtasAbiertas = 0
                                Else
                                    intCtasAbiertas = CInt(totSum)
                                End If
                                cnn4SierraSvr.Close()
                            End Using
                        End Using

                    Catch ex As Exception
                        intCtasAbiertas = 0
                    End Try
                Else
                    If mIntSucSis = 0 Then

                        Try
                            ' With mIntSucSis 0 the second figure is the sum of Guests over
                            ' dtOrderRecs rows with St '1'; no match gives DBNull and therefore 0.
                            Dim totSum As Object = dtOrderRecs.Compute("Sum(Guests)", "St = '1'")
                            If IsDBNull(totSum) Then
                                intCtasAbiertas = 0
                            Else
                                intCtasAbiertas = CInt(totSum)
                            End If

                        Catch ex As Exception
                            intCtasAbiertas = 0
                        End Try
                    End If
                End If

                'Resumen de Cta Pagadas Cta Abiertas ....

                Try
                    ' pPer4 is intCtasCerradas as a percentage of intStatsDSPer4; VB's / divides
                    ' in floating point before CDec. For example 45 against 60 gives 75. A divisor
                    ' of 0 skips the step, so pPer4 stays 0.
                    If intStatsDSPer4 <> 0 Then pPer4 = CDec(intCtasCerradas / intStatsDSPer4 * 100)
                Catch ex As Exception
                    pPer4 = 0
                End Try

                'Sección Comensales
                newDtVal = ""
                dtComensales = New DataTable
                For inti = 1 To 4 Step 1
                    dtComensales.Columns.Add("c" & inti.ToString, GetType(Decimal))
                Next
                Dim dtRowComensales = dtComensales.NewRow()
                ' Columns c1 to c4 hold intCtasCerradas, intCtasAbiertas, intStatsDSPer4 and
                ' pPer4; the file line formats pPer4 with one decimal while the table keeps two.
                dtRowComensales(0) = intCtasCerradas
                dtRowComensales(1) = intCtasAbiertas
                dtRowComensales(2) = intStatsDSPer4
                dtRowComensales(3) = Decimal.Round(pPer4, 2)
                newDtVal = intCtasCerradas.ToString & "|" & intCtasAbiertas.ToString & "|" & intStatsDSPer4.ToString & "|" & Format(pPer4, "##0.0")
                dtComensales.Rows.Add(dtRowComensales)
                lstNewDt.Add(newDtVal)

                'Sección Resumen
                newDtVal = ""
                ' The resumen fields are: daily total, pPer1, week, pPer2, month, pPer3, running
                ' year total, pPer5. dtResumen columns r1 to r8 follow the same order.
                newDtVal = Format(dblStatsDsDiario, "##0.00") & "|" _
                    & Format(pPer1, "##0.0") & "|" _
                    & Format(dblStatsDsSemanal, "##0.00") & "|" _
                    & Format(pPer2, "##0.0") & "|" _
                    & Format(dblStatsDsMensual, "##0.00") & "|" _
                    & Format(pPer3, "##0.0") & "|" _
                    & Format(dblVtaSecMensual, "##0.00") & "|" _
                    & Format(pPer5, "##0.0")

                dtResumen = New DataTable
                For inti = 1 To 8 Step 1
                    dtResumen.Columns.Add("r" & inti.ToString, GetType(Decimal))
                Next
                Dim dtRowResumen = dtResumen.NewRow()

                ' Each value is rounded to two decimals in the table, while the file line formats
                ' amounts with two decimals and percentages with one.
                dtRowResumen(0) = Decimal.Round(dblStatsDsDiario, 2)
                dtRowResumen(1) = Decimal.Round(pPer1, 2)
                dtRowResumen(2) = Decimal.Round(dblStatsDsSemanal, 2)
                dtRowResumen(3) = Decimal.Round(pPer2, 2)
                dtRowResumen(4) = Decimal.Round(dblStatsDsMensual, 2)
                dtRowResumen(5) = Decimal.Round(pPer3, 2)
                dtRowResumen(6) = Decimal.Round(dblVtaSecMensual, 2)
                dtRowResumen(7) = Decimal.Round(pPer5, 2)
                dtResumen.Rows.Add(dtRowResumen)
                lstNewDt.Add(newDtVal)

                'Sección Anual
                dtAnual = New DataTable
                ' Unlike the other sections the anual columns are numbered from a0: a0 the running
                ' year total, a1 the column 80 base, and a2 to a4 the three prior-year totals.
                For inti = 0 To 4 Step 1
                    dtAnual.Columns.Add("a" & inti.ToString, GetType(Decimal))
                Next

                Dim dtRowAnual = dtAnual.NewRow()
                dtRowAnual(0) = Decimal.Round(dblVtaSecMensual, 2)
                dtRowAnual(1) = Decimal.Round(dblStatsDsAnoCrdBan, 2)
                dtRowAnual(2) = Decimal.Round(dblStatsDsAnoAnt, 2)
                dtRowAnual(3) = Decimal.Round(dblStatsDsAnoAnt2, 2)
                dtRowAnual(4) = Decimal.Round(dblStatsDsAnoAnt3, 2)
                dtAnual.Rows.Add(dtRowAnual)

                newDtVal = Format(dblVtaSecMensual, "##0.00") & "|" _
                    & Format(dblStatsDsAnoCrdBan, "##0.00") & "|" _
                    & Format(dblStatsDsAnoAnt, "##0.00") & "|" _
                    & Format(dblStatsDsAnoAnt2, "##0.00") & "|" _
                    & Format(dblStatsDsAnoAnt3, "##0.00")

                lstNewDt.Add(newDtVal)

                ' These names are how consumers find each section in dsPdvDta and in its copy;
                ' they must stay distinct or Tables.Add throws.
                dtDiario.TableName = "diario"
                dtSemanal.TableName = "semanal"
                dtUltimas4Semanas.TableName = "ultimas4semanas"
                dtMensual.TableName = "mensual"
                dtComensales.TableName = "comensales"
                dtResumen.TableName = "resumen"
                dtAnual.TableName = "anual"

                dsPdvDta.Tables.Add(dtDiario)
                dsPdvDta.Tables.Add(dtSemanal)
                dsPdvDta.Tables.Add(dtUltimas4Semanas)
                dsPdvDta.Tables.Add(dtMensual)
                dsPdvDta.Tables.Add(dtComensales)
                dsPdvDta.Tables.Add(dtResumen)
                dsPdvDta.Tables.Add(dtAnual)

                ' PdvPrm and PdvSuc are also returned in this branch; they hold rows only when
                ' mIntSucSis is 1 and their reads succeeded.
                dtPdvPrm.TableName = "PdvPrm"
                dsPdvDta.Tables.Add(dtPdvPrm)

                dtPdvSuc.TableName = "PdvSuc"
                dsPdvDta.Tables.Add(dtPdvSuc)

                ' Without the history database, CleanDT is called with the report code before the
                ' file is written.
                If Not blnBdAnvExist Then CleanDT(pRepCve)

                Try
                    ' WriteAllLines replaces PdvWeb.dat under mPathDocs with one line per section;
                    ' a write failure is only logged, and the method can still return True.
                    File.WriteAllLines(mPathDocs & "Pdv\PdvWeb.dat", lstNewDt)
                Catch ex As Exception
                    WriteErrorLog("GetDSPdv - " & ex.Message)
                End Try

            Else
                'Todas las Normales

                '01 ....................................PdvPlu
                flg = "01,10....  PdvPlu"

                ' The currency list, the three category breakdowns, sales by POS and the
                ' operations tables are loaded only with pAttachBD; otherwise those tables stay
                ' empty but are still added to dsPdvDta.
                If pAttachBD Then

                    ' Lists PLUs starting with 91, except 91102, whose PdvPlu_Vec has '1' at
                    ' position 33, with Pre1 as TipoCambio and Pre2 as Maximo. 91102 is inserted
                    ' separately as the first row further down.
                    strSQLQuery = "
SELECT
	PdvPlu_Cve AS PLU,
	PdvPlu_NomL AS Nombre,
	PdvPlu_Pre1 AS TipoCambio,
	PdvPlu_Pre2 AS Maximo
FROM
	PdvPlu
WHERE
	PdvPlu_Cve NOT LIKE '91102'
	AND PdvPlu_Cve LIKE '91%'
	AND SUBSTRING (PdvPlu_Vec, 33, 1) = '1'
ORDER BY
	PLU ASC;"

                    Using cnn1SierraSvr As New SqlConnection(mStrBDRepConn)
                        Using cmdSierraSvr As New SqlCommand(strSQLQuery, cnn1SierraSvr)
                            cmdSierraSvr.CommandType = CommandType.Text
                            Using sdaSierraSvr As New SqlDataAdapter(cmdSierraSvr)
                                ' FillSchema gives dtPluMonExt its columns even when no PLU
                                ' matches, so the 91102 row can still be built from NewRow.
                                sdaSierraSvr.FillSchema(dtPluMonExt, SchemaType.Source)

                                Await Task.Run(Function() sdaSierraSvr.Fill(dtPluMonExt))
                            End Using
                        End Using
                    End Using

                    'Agrupamos por Categorias
                    strSQLQuery = "
SELECT
	--ROW_NUMBER() OVER(ORDER BY SUBSTRING ( PdvCdx.PdvCdx_Plu, 1, 1 ) ASC) AS id,
	CAST(SUBSTRING ( PdvCdx.PdvCdx_Plu, 1, 1 ) AS INTEGER) AS category,
	'Categoria ' + SUBSTRING ( PdvCdx.PdvCdx_Plu, 1, 1 ) AS name,
	SUM ( PdvCdx.PdvCdx_Can ) AS qty,
	SUM ( PdvCdx.PdvCdx_Sub ) AS amount,
	SUM ( PdvCdx.PdvCdx_Sub + PdvCdx.PdvCdx_Iva ) * 100 / SUM ( SUM ( PdvCdx.PdvCdx_Sub + PdvCdx.PdvCdx_Iva ) ) OVER ( ) AS perct
FROM
	PdvCdx
	INNER JOIN PdvPlu ON PdvCdx.PdvCdx_Plu = PdvPlu.PdvPlu_Cve
WHERE
	( NOT ( SUBSTRING ( PdvCdx.PdvCdx_Plu, 1, 2 ) >= '88' ) )
	AND ( NOT ( PdvCdx.PdvCdx_Vod = 'V' ) )
	AND ( NOT ( PdvCdx.PdvCdx_Fwd = 'f' ) )
	AND ( PdvCdx.PdvCdx_Loc LIKE @Loc)
GROUP BY
	SUBSTRING ( PdvCdx.PdvCdx_Plu, 1, 1 ),
	SUBSTRING ( PdvPlu.PdvPlu_Vec, 47, 1 )
HAVING
	( SUBSTRING ( PdvPlu.PdvPlu_Vec, 47, 1 ) = '0' )
	AND SUM ( PdvCdx.PdvCdx_Can ) > 0
ORDER BY
	category ASC;"

                    ' Sales grouped by the first character of the PLU. Only PLUs whose PdvPlu_Vec
                    ' has '0' at position 47 and groups with a positive quantity are kept. perct
                    ' is each group's subtotal plus tax over the total of the kept groups, since
                    ' the windowed SUM OVER() is evaluated after GROUP BY and HAVING; groups of
                    ' 600 and 400 give 60 and 40. amount holds the subtotal without tax.
                    Using cnn1SierraSvr As New SqlConnection(mStrBDRepConn)
                        Using cmdSierraSvr As New SqlCommand(strSQLQuery, cnn1SierraSvr)
                            cmdSierraSvr.CommandType = CommandType.Text
                            cmdSierraSvr.Parameters.AddWithValue("@Loc", If(pSucursal, String.Empty))
                            Using sdaSierraSvr As New SqlDataAdapter(cmdSierraSvr)
                                Await Task.Run(Function() sdaSierraSvr.Fill(dtCat))
                            End Using
                        End Using
                    End Using

                    'Agrupamos por SubCategorias
                    strSQLQuery = "
SELECT
	--ROW_NUMBER() OVER(ORDER BY SUBSTRING ( PdvCdx.PdvCdx_Plu, 1, 2 ) ASC) AS id,
	CAST(SUBSTRING ( PdvCdx.PdvCdx_Plu, 1, 2 ) AS INTEGER) AS category,
	'Categoria ' + SUBSTRING ( PdvCdx.PdvCdx_Plu, 1, 2 ) AS name,
	SUM ( PdvCdx.PdvCdx_Can ) AS qty,
	SUM ( PdvCdx.PdvCdx_Sub ) AS amount,
	SUM ( PdvCdx.PdvCdx_Sub + PdvCdx.PdvCdx_Iva ) * 100 / SUM ( SUM ( PdvCdx.PdvCdx_Sub + PdvCdx.PdvCdx_Iva ) ) OVER ( ) AS perct
FROM
	PdvCdx
	INNER JOIN PdvPlu ON PdvCdx.PdvCdx_Plu = PdvPlu.PdvPlu_Cve
WHERE
	( NOT ( SUBSTRING ( PdvCdx.PdvCdx_Plu, 1, 2 ) >= '88' ) )
	AND ( NOT ( PdvCdx.PdvCdx_Vod = 'V' ) )
	AND ( NOT ( PdvCdx.PdvCdx_Fwd = 'f' ) )
	AND ( PdvCdx.PdvCdx_Loc LIKE @Loc)
GROUP BY
	SUBSTRING ( PdvCdx.PdvCdx_Plu, 1, 2 ),
	SUBSTRING ( PdvPlu.PdvPlu_Vec, 47, 1 )
HAVING
	( SUBSTRING ( PdvPlu.PdvPlu_Vec, 47, 1 ) = '0' )
	AND SUM ( PdvCdx.PdvCdx_Can ) > 0
ORDER BY
	category ASC;"

                    ' The same grouping by the first two PLU characters; these rows are returned
                    ' as salesbysubcategory.
                    Using cnn1SierraSvr As New SqlConnection(mStrBDRepConn)
                        Using cmdSierraSvr As New SqlCommand(strSQLQuery, cnn1SierraSvr)
                            cmdSierraSvr.CommandType = CommandType.Text
                            cmdSierraSvr.Parameters.AddWithValue("@Loc", If(pSucursal, String.Empty))
                            Using sdaSierraSvr As New SqlDataAdapter(cmdSierraSvr)
                                Await Task.Run(Function() sdaSierraSvr.Fill(dtSubCat))
                            End Using
                        End Using
                    End Using

                    'Agrupamos por SuperCategorias
                    strSQLQuery = "
SELECT
	--ROW_NUMBER() OVER(ORDER BY SUBSTRING ( PdvCdx.PdvCdx_Plu, 1, 3 ) ASC) AS id,
	CAST(SUBSTRING ( PdvCdx.PdvCdx_Plu, 1, 3 ) AS INTEGER) AS category,
	'Categoria ' + SUBSTRING ( PdvCdx.PdvCdx_Plu, 1, 3 ) AS name,
	SUM ( PdvCdx.PdvCdx_Can ) AS qty,
	SUM ( PdvCdx.PdvCdx_Sub ) AS amount,
	SUM ( PdvCdx.PdvCdx_Sub + PdvCdx.PdvCdx_Iva ) * 100 / SUM ( SUM ( PdvCdx.PdvCdx_Sub + PdvCdx.PdvCdx_Iva ) ) OVER ( ) AS perct
FROM
	PdvCdx
	INNER JOIN PdvPlu ON PdvCdx.PdvCdx_Plu = PdvPlu.PdvPlu_Cve
WHERE
	( NOT ( SUBSTRING ( PdvCdx.PdvCdx_Plu, 1, 2 ) >= '88' ) )
	AND ( NOT ( PdvCdx.PdvCdx_Vod = 'V' ) )
	AND ( NOT ( PdvCdx.PdvCdx_Fwd = 'f' ) )
	AND ( PdvCdx.PdvCdx_Loc LIKE @Loc)
GROUP BY
	SUBSTRING ( PdvCdx.PdvCdx_Plu, 1, 3 ),
	SUBSTRING ( PdvPlu.PdvPlu_Vec, 47, 1 )
HAVING
	( SUBSTRING ( PdvPlu.PdvPlu_Vec, 47, 1 ) = '0' )
	AND SUM ( PdvCdx.PdvCdx_Can ) > 0
ORDER BY
	category ASC;"

                    ' The same grouping by the first three PLU characters, returned as
                    ' salesbysupercategory. CAST AS INTEGER throws for a non-numeric prefix, and
                    ' the outer Catch then fails the whole load.
                    Using cnn1SierraSvr As New SqlConnection(mStrBDRepConn)
                        Using cmdSierraSvr As New SqlCommand(strSQLQuery, cnn1SierraSvr)
                            cmdSierraSvr.CommandType = CommandType.Text
                            cmdSierraSvr.Parameters.AddWithValue("@Loc", If(pSucursal, String.Empty))
                            Using sdaSierraSvr As New SqlDataAdapter(cmdSierraSvr)
                                Await Task.Run(Function() sdaSierraSvr.Fill(dtSuperCat))
                            End Using
                        End Using
                    End Using

                    'Ventas por Pos
                    strSQLQuery = "
SELECT
	PdvCdx.PdvCdx_Pos AS pos,
	PdvPos.PdvPos_Des AS posname,
	SUM ( PdvCdx.PdvCdx_Can ) AS pospluscount,
	SUM ( PdvCdx.PdvCdx_Sub ) AS posplussub,
	SUM ( PdvCdx.PdvCdx_Iva ) AS posplusiva,
	SUM ( PdvCdx.PdvCdx_Sub + PdvCdx.PdvCdx_Iva ) AS posplustotal,
	SUM ( PdvCdx.PdvCdx_Sub + PdvCdx.PdvCdx_Iva ) * 100 / SUM ( SUM ( PdvCdx.PdvCdx_Sub + PdvCdx.PdvCdx_Iva ) ) OVER ( ) AS pospluspercent
FROM
	PdvCdx
	JOIN PdvPos ON PdvCdx.PdvCdx_Pos = PdvPos.PdvPos_Cve
WHERE
	PdvCdx.PdvCdx_Vod NOT LIKE 'V' AND PdvCdx.PdvCdx_Fwd = '0' AND PdvCdx.PdvCdx_Plu NOT LIKE '889%' AND PdvCdx.PdvCdx_Loc LIKE @Loc
GROUP BY
	PdvCdx.PdvCdx_Pos, PdvPos.PdvPos_Des
ORDER BY
	PdvCdx.PdvCdx_Pos ASC;"

                    ' Sales per POS with its description. The filter differs from the category
                    ' queries: Fwd must be '0' and only PLUs starting with 889 are excluded.
                    ' pospluspercent is each POS's share of the total, by the same windowed sum.
                    Using cnn1SierraSvr As New SqlConnection(mStrBDRepConn)
                        Using cmdSierraSvr As New SqlCommand(strSQLQuery, cnn1SierraSvr)
                            cmdSierraSvr.CommandType = CommandType.Text
                            cmdSierraSvr.Parameters.AddWithValue("@Loc", If(pSucursal, String.Empty))
                            Using sdaSierraSvr As New SqlDataAdapter(cmdSierraSvr)
                                Await Task.Run(Function() sdaSierraSvr.Fill(dtVtaPos))
                            End Using
                        End Using
                    End Using

                    ' The operations tables come from a separate database through mStrBDOpeConn
                    ' and are read only when mStrBDOpe exists on mStrOpeSvrSQL. A failure in
                    ' OpeRec, OpeBas or OpeCdx ends the whole load in the outer Catch, while
                    ' OpeStk, OpeGpo and OpeIns each catch their own error, log it to
                    ' OpeStkGpoDebug.log and let the load continue.
                    If CheckDatabaseExists(mStrOpeSvrSQL, mStrBDOpe) Then
                        'OpeRecs
                        strSQLQuery =
"
SELECT [OpeRec_Cve]
	  ,[OpeRec_Des]
	  ,[OpeRec_Uni]
	  ,[OpeRec_Gpo]
	  ,[OpeRec_Sel]
	  ,[OpeRec_Img]
	  ,[OpeRec_Pre]
	  ,[OpeRec_Cto]
	  ,[OpeRec_Tip]
	  ,[OpeRec_Dsp]
	  ,[OpeRec_Man]
	  ,[OpeRec_Ven]
	  ,[OpeRec_Co1]
	  ,[OpeRec_Co2]
	  ,[OpeRec_Fil]
  FROM [OpeRec]
  ORDER BY OpeRec_Cve ASC;"

                        Using cnn1Ope As New SqlConnection(mStrBDOpeConn)
                            Using cmdOpe As New SqlCommand(strSQLQuery, cnn1Ope)
                                cmdOpe.CommandType = CommandType.Text
                                Using sdaOpe As New SqlDataAdapter(cmdOpe)
                                    Await Task.Run(Function() sdaOpe.Fill(dtOpeRec))
                                End Using
                            End Using
                        End Using

                        'OpeBase
                        strSQLQuery =
"
SELECT [OpeBas_Cve]
	  ,[OpeBas_Des]
	  ,[OpeBas_Uni]
	  ,[OpeBas_Gpo]
	  ,[OpeBas_Sel]
	  ,[OpeBas_Img]
	  ,[OpeBas_Pre]
	  ,[OpeBas_Cto]
	  ,[OpeBas_Fil]
	  ,[OpeBas_Fr]
  FROM [OpeBas]
  ORDER BY OpeBas_Cve ASC;"

                        Using cnn1Ope As New SqlConnection(mStrBDOpeConn)
                            Using cmdOpe As New SqlCommand(strSQLQuery, cnn1Ope)
                                cmdOpe.CommandType = CommandType.Text
                                Using sdaOpe As New SqlDataAdapter(cmdOpe)
                                    Await Task.Run(Function() sdaOpe.Fill(dtOpeBas))
                                End Using
                            End Using
                        End Using

                        'OpeCdx
                        strSQLQuery =
"
SELECT
	OpeCdx.OpeCdx_Con,
	OpeCdx.OpeCdx_Cve,
	OpeCdx.OpeCdx_Ins,
	OpeIns.OpeIns_Des,
	OpeIns.OpeIns_Pco,
	OpeIns.OpeIns_Uco,
	OpeIns.OpeIns_Pan,
	OpeIns.OpeIns_Uan,
	OpeIns.OpeIns_Fco,
	OpeCdx.OpeCdx_Vol,
	OpeCdx.OpeCdx_Pde,
	OpeCdx.OpeCdx_Ext
FROM
	OpeCdx
	LEFT JOIN
	OpeIns
	ON
		OpeCdx.OpeCdx_Ins = OpeIns.OpeIns_Cve
ORDER BY
	OpeCdx.OpeCdx_Con ASC, OpeCdx.OpeCdx_Cve ASC;"

                        ' The LEFT JOIN keeps OpeCdx rows whose OpeCdx_Ins has no OpeIns match,
                        ' with the OpeIns columns null.
                        Using cnn1Ope As New SqlConnection(mStrBDOpeConn)
                            Using cmdOpe As New SqlCommand(strSQLQuery, cnn1Ope)
                                cmdOpe.CommandType = CommandType.Text
                                Using sdaOpe As New SqlDataAdapter(cmdOpe)
                                    Await Task.Run(Function() sdaOpe.Fill(dtOpeCdx))
                                End Using
                            End Using
                        End Using

                        'OpeStk
                        Try
                            strSQLQuery =
"
SELECT [OpeStk_Con]
	  ,[OpeStk_Gpo]
	  ,[OpeStk_Ins]
	  ,[OpeStk_Max]
	  ,[OpeStk_Pes]
  FROM [OpeStk]
  ORDER BY OpeStk_Con ASC;"

                            Using cnn1Ope As New SqlConnection(mStrBDOpeConn)
                                Using cmdOpe As New SqlCommand(strSQLQuery, cnn1Ope)
                                    cmdOpe.CommandType = CommandType.Text
                                    Using sdaOpe As New SqlDataAdapter(cmdOpe)
                                        Await Task.Run(Function() sdaOpe.Fill(dtOpeStk))
                                    End Using
                                End Using
                            End Using
                            ' Each successful read logs its row count to OpeStkGpoDebug.log, and
                            ' each failure logs the full exception text to the same file.
                            WriteOpeFile(mPathDocsPdv & "Logs\OpeStkGpoDebug.log", "OpeStk leido OK, filas: " & dtOpeStk.Rows.Count.ToString)
                        Catch ex As Exception
                            WriteOpeFile(mPathDocsPdv & "Logs\OpeStkGpoDebug.log", "ERROR leyendo OpeStk: " & ex.ToString())
                        End Try

                        'OpeGpo
                        Try
                            strSQLQuery =
"
SELECT [OpeGpo_Clave]
	  ,[OpeGpo_Desc]
	  ,[OpeGpo_Ins]
	  ,[OpeGpo_Can]
	  ,[OpeGpo_Scv]
  FROM [OpeGpo]
  ORDER BY OpeGpo_Clave ASC;"

                            Using cnn1Ope As New SqlConnection(mStrBDOpeConn)
                                Using cmdOpe As New SqlCommand(strSQLQuery, cnn1Ope)
                                    cmdOpe.CommandType = CommandType.Text
                                    Using sdaOpe As New SqlDataAdapter(cmdOpe)
                                        Await Task.Run(Function() sdaOpe.Fill(dtOpeGpo))
                                    End Using
                                End Using
                            End Using
                            WriteOpeFile(mPathDocsPdv & "Logs\OpeStkGpoDebug.log", "OpeGpo leido OK, filas: " & dtOpeGpo.Rows.Count.ToString)
                        Catch ex As Exception
                            WriteOpeFile(mPathDocsPdv & "Logs\OpeStkGpoDebug.log", "ERROR leyendo OpeGpo: " & ex.ToString())
                        End Try

                        'OpeIns
                        Try
                            strSQLQuery =
"
SELECT [OpeIns_Cve]
	  ,[OpeIns_Des]
	  ,[OpeIns_Pco]
	  ,[OpeIns_Uco]
	  ,[OpeIns_Pan]
	  ,[OpeIns_Uan]
	  ,[OpeIns_Fco]
	  ,[OpeIns_Fec]
	  ,[OpeIns_Prv]
	  ,[OpeIns_Upc]
	  ,[OpeIns_Gpo]
	  ,[OpeIns_Tip]
	  ,[OpeIns_Sel]
	  ,[OpeIns_Img]
	  ,[OpeIns_Iva]
	  ,[OpeIns_Spo]
	  ,[OpeIns_Vcr]
	  ,[OpeIns_Min]
	  ,[OpeIns_Max]
	  ,[OpeIns_Pve]
	  ,[OpeIns_Pre]
	  ,[OpeIns_Pes]
	  ,[OpeIns_Pr4]
	  ,[OpeIns_Pr5]
	  ,[OpeIns_Pov]
	  ,[OpeIns_Por]
	  ,[OpeIns_Poe]
	  ,[OpeIns_Po4]
	  ,[OpeIns_Po5]
	  ,[OpeIns_Ped]
	  ,[OpeIns_Cd0]
	  ,[OpeIns_Pd1]
	  ,[OpeIns_Pd2]
	  ,[OpeIns_Pd3]
	  ,[OpeIns_Pd4]
	  ,[OpeIns_Pd5]
	  ,[OpeIns_Tca]
	  ,[OpeIns_CatSat]
	  ,[OpeIns_UniSat]
  FROM [OpeIns]
  ORDER BY OpeIns_Cve ASC;"

                            Using cnn1Ope As New SqlConnection(mStrBDOpeConn)
                                Using cmdOpe As New SqlCommand(strSQLQuery, cnn1Ope)
                                    cmdOpe.CommandType = CommandType.Text
                                    Using sdaOpe As New SqlDataAdapter(cmdOpe)
                                        Await Task.Run(Function() sdaOpe.Fill(dtOpeIns))
                                    End Using
                                End Using
                            End Using
                            WriteOpeFile(mPathDocsPdv & "Logs\OpeStkGpoDebug.log", "OpeIns leido OK, filas: " & dtOpeIns.Rows.Count.ToString)
                        Catch ex As Exception
                            WriteOpeFile(mPathDocsPdv & "Logs\OpeStkGpoDebug.log", "ERROR leyendo OpeIns: " & ex.ToString())
                        End Try
                    End If
                End If

                ' PdvPlu is read whole in every mode; besides being returned, it supplies the
                ' 91102 row for the currency list.
                strSQLQuery = "SELECT * FROM PdvPlu"

                Using cnn1SierraSvr As New SqlConnection(mStrBDRepConn)
                    Using cmdSierraSvr As New SqlCommand(strSQLQuery, cnn1SierraSvr)
                        cmdSierraSvr.CommandType = CommandType.Text
                        Using sdaSierraSvr As New SqlDataAdapter(cmdSierraSvr)
                            sdaSierraSvr.FillSchema(dtPdvPlu, SchemaType.Source)

                            ' PdvPlu_CanPlu is retyped to Integer between FillSchema and Fill, for
                            ' the same reason as the PdvPrm columns.
                            If dtPdvPlu.Columns.Contains("PdvPlu_CanPlu") Then dtPdvPlu.Columns("PdvPlu_CanPlu").DataType = GetType(Integer)

                            Await Task.Run(Function() sdaSierraSvr.Fill(dtPdvPlu))
                        End Using
                    End Using
                End Using

                '01 ....................................PdvEmp
                flg = "01,10....  PdvEmp"

                ' PdvEmp is read whole; the extended account, line and payment queries also join
                ' it in SQL for employee names.
                strSQLQuery = "SELECT * FROM PdvEmp"
                Using cnn1SierraSvr As New SqlConnection(mStrBDRepConn)
                    Using cmdSierraSvr As New SqlCommand(strSQLQuery, cnn1SierraSvr)
                        cmdSierraSvr.CommandType = CommandType.Text
                        Using sdaSierraSvr As New SqlDataAdapter(cmdSierraSvr)
                            sdaSierraSvr.FillSchema(dtPdvEmp, SchemaType.Source)

                            Await Task.Run(Function() sdaSierraSvr.Fill(dtPdvEmp))
                        End Using
                    End Using
                End Using

                '01 ....................................PdvCta
                flg = "01,10....  PdvCta"

                ' Without pAttachBD accounts are read as stored, filtered by location.
                strSQLQuery = "SELECT * FROM PdvCta WHERE PdvCta_Loc Like @Loc"

                If pAttachBD Then

                    strSQLQuery =
"
DECLARE @sqlcmd VARCHAR(MAX)
if (select count(*) from INFORMATION_SCHEMA.COLUMNS  where TABLE_SCHEMA = 'dbo' AND TABLE_NAME = 'PdvCta' and (COLUMN_NAME = 'PdvCta_SubCalc' or COLUMN_NAME = 'PdvCta_IvaCalc' or COLUMN_NAME = 'PdvCta_StaWeb' or COLUMN_NAME = 'PdvCta_FecImp' or COLUMN_NAME = 'PdvCta_TarCer' or COLUMN_NAME = 'PdvCta_SalCer' or COLUMN_NAME = 'PdvCta_PagCer' or COLUMN_NAME = 'PdvCta_TarPun' or COLUMN_NAME = 'PdvCta_SalPun' or COLUMN_NAME = 'PdvCta_StaMan')) < 10
 begin
  SET @sqlcmd = '
SELECT
	PdvCta.PdvCta_Con,
	PdvCta.PdvCta_Hor,
	PdvCta.PdvCta_Fec,
	PdvCta.PdvCta_Pos,
	PdvCta.PdvCta_Cta,
	PdvCta.PdvCta_Per,
	PdvCta.PdvCta_Not,
	PdvCta.PdvCta_Abr,
	PdvCta.PdvCta_Cla,
	PdvCta.PdvCta_Cli,
	PdvCta.PdvCta_Sub,
	PdvCta.PdvCta_Iva,
	PdvCta.PdvCta_Cre,
	PdvCta.PdvCta_Cam,
	PdvCta.PdvCta_Caj,
	PdvCta.PdvCta_Fol,
	PdvCta.PdvCta_Loc,
	PdvCta.PdvCta_Hrc,
	PdvCta.PdvCta_Sta,
	PdvCta.PdvCta_Env,
	PdvCta.PdvCta_NomCta,
	PdvCta.PdvCta_NumImp,
	PdvCta.PdvCta_TipVxt,
	PdvCta.PdvCta_StaAbi,
	PdvCta.PdvCta_Pro,
	PdvCta.PdvCta_91,
	PdvCta.PdvCta_92,
	PdvCta.PdvCta_93,
	PdvCta.PdvCta_94,
	PdvCta.PdvCta_95,
	PdvCta.PdvCta_96,
	PdvCta.PdvCta_97,
	PdvCta.PdvCta_98,
	PdvCta.PdvCta_99,
	PdvCta.PdvCta_FolTxt,
	PdvCta.PdvCta_Dia,
	PdvCta.PdvCta_Tip,
	PdvCta.PdvCta_Hom,
	PdvCta.PdvCta_Fwd,
	PdvCta.PdvCta_Nota,
	PdvCta.PdvCta_StaEsEfe,
	PdvCta.PdvCta_NumPro,
	CAST(0 AS DECIMAL) AS PdvCta_SubCalc,
	CAST(0 AS DECIMAL) AS PdvCta_IvaCalc,
	CAST(0 AS INTEGER) AS PdvCta_StaWeb,
	NULL AS PdvCta_FecImp,
	NULL AS PdvCta_TarCer,
	CAST(0 AS DECIMAL) AS PdvCta_SalCer,
	CAST(0 AS DECIMAL) AS PdvCta_PagCer,
	NULL AS PdvCta_TarPun,
	CAST(0 AS DECIMAL) AS PdvCta_SalPun,
	CAST(0 AS INTEGER) AS PdvCta_StaMan,
	Abr.PdvEmp_NomL AS PdvCta_AbrNomL,
	Abr.PdvEmp_NomC AS PdvCta_AbrNomC,
	CAST(Abr.PdvEmp_Aut AS INTEGER) AS PdvCta_AbrAut,
	Caj.PdvEmp_NomL AS PdvCta_CajNomL,
	Caj.PdvEmp_NomC AS PdvCta_CajNomC,
	CAST(Caj.PdvEmp_Aut AS INTEGER) AS PdvCta_CajAut,
	Cli.PdvCli_Nom AS PdvCta_CliNom
FROM
	dbo.PdvCta
	LEFT JOIN dbo.PdvEmp AS Abr ON PdvCta.PdvCta_Abr = Abr.PdvEmp_Cve
	LEFT JOIN dbo.PdvEmp AS Caj ON PdvCta.PdvCta_Caj = Caj.PdvEmp_Cve
	LEFT JOIN dbo.PdvCli AS Cli ON PdvCta.PdvCta_Cli = Cli.PdvCli_Cve
WHERE
	PdvCta_Loc LIKE '" & pSucursal & "'
ORDER BY
	PdvCta_Con ASC;'
 end
 else
 begin
 SET @sqlcmd = '
SELECT
	PdvCta.PdvCta_Con,
	PdvCta.PdvCta_Hor,
	PdvCta.PdvCta_Fec,
	PdvCta.PdvCta_Pos,
	PdvCta.PdvCta_Cta,
	PdvCta.PdvCta_Per,
	PdvCta.PdvCta_Not,
	PdvCta.PdvCta_Abr,
	PdvCta.PdvCta_Cla,
	PdvCta.PdvCta_Cli,
	PdvCta.PdvCta_Sub,
	PdvCta.PdvCta_Iva,
	PdvCta.PdvCta_Cre,
	PdvCta.PdvCta_Cam,
	PdvCta.PdvCta_Caj,
	PdvCta.PdvCta_Fol,
	PdvCta.PdvCta_Loc,
	PdvCta.PdvCta_Hrc,
	PdvCta.PdvCta_Sta,
	PdvCta.PdvCta_Env,
	PdvCta.PdvCta_NomCta,
	PdvCta.PdvCta_NumImp,
	PdvCta.PdvCta_TipVxt,
	PdvCta.PdvCta_StaAbi,
	PdvCta.PdvCta_Pro,
	PdvCta.PdvCta_91,
	PdvCta.PdvCta_92,
	PdvCta.PdvCta_93,
	PdvCta.PdvCta_94,
	PdvCta.PdvCta_95,
	PdvCta.PdvCta_96,
	PdvCta.PdvCta_97,
	PdvCta.PdvCta_98,
	PdvCta.PdvCta_99,
	PdvCta.PdvCta_FolTxt,
	PdvCta.PdvCta_Dia,
	PdvCta.PdvCta_Tip,
	PdvCta.PdvCta_Hom,
	PdvCta.PdvCta_Fwd,
	PdvCta.PdvCta_Nota,
	PdvCta.PdvCta_StaEsEfe,
	PdvCta.PdvCta_NumPro,
	PdvCta.PdvCta_SubCalc,
	PdvCta.PdvCta_IvaCalc,
	PdvCta.PdvCta_StaWeb,
	PdvCta.PdvCta_FecImp,
	PdvCta.PdvCta_TarCer,
	PdvCta.PdvCta_SalCer,
	PdvCta.PdvCta_PagCer,
	PdvCta.PdvCta_TarPun,
	PdvCta.PdvCta_SalPun,
	PdvCta.PdvCta_StaMan,
	Abr.PdvEmp_NomL AS PdvCta_AbrNomL,
	Abr.PdvEmp_NomC AS PdvCta_AbrNomC,
	CAST(Abr.PdvEmp_Aut AS INTEGER) AS PdvCta_AbrAut,
	Caj.PdvEmp_NomL AS PdvCta_CajNomL,
	Caj.PdvEmp_NomC AS PdvCta_CajNomC,
	CAST(Caj.PdvEmp_Aut AS INTEGER) AS PdvCta_CajAut,
	Cli.PdvCli_Nom AS PdvCta_CliNom
FROM
	dbo.PdvCta
	LEFT JOIN dbo.PdvEmp AS Abr ON PdvCta.PdvCta_Abr = Abr.PdvEmp_Cve
	LEFT JOIN dbo.PdvEmp AS Caj ON PdvCta.PdvCta_Caj = Caj.PdvEmp_Cve
	LEFT JOIN dbo.PdvCli AS Cli ON PdvCta.PdvCta_Cli = Cli.PdvCli_Cve
WHERE
	PdvCta_Loc LIKE '" & pSucursal & "'
ORDER BY
	PdvCta_Con ASC;'
 end

 EXEC(@sqlcmd); "

                    ' Counts which of the twelve optional PdvCta columns exist in the database
                    ' being read; the number of returned rows selects the column list below.
                    strSQLQuery =
"
select * from INFORMATION_SCHEMA.COLUMNS where
 TABLE_SCHEMA = 'dbo' AND TABLE_NAME = 'PdvCta' and
 (COLUMN_NAME = 'PdvCta_SubCalc'
 or COLUMN_NAME = 'PdvCta_IvaCalc'
 or COLUMN_NAME = 'PdvCta_StaWeb'
 or COLUMN_NAME = 'PdvCta_FecImp'
 or COLUMN_NAME = 'PdvCta_TarCer'
 or COLUMN_NAME = 'PdvCta_SalCer'
 or COLUMN_NAME = 'PdvCta_PagCer'
 or COLUMN_NAME = 'PdvCta_TarPun'
 or COLUMN_NAME = 'PdvCta_SalPun'
 or COLUMN_NAME = 'PdvCta_StaMan'
 or COLUMN_NAME = 'PdvCta_IepsCalc'
 or COLUMN_NAME = 'PdvCta_DscCalc'
)
"

                    Dim dtColsCta As New DataTable

                    Using cnn1SierraSvr As New SqlConnection(mStrBDRepConn)
                        Using cmdSierraSvr As New SqlCommand(strSQLQuery, cnn1SierraSvr)
                            cmdSierraSvr.CommandType = CommandType.Text
                            Using sdaSierraSvr As New SqlDataAdapter(cmdSierraSvr)
                                sdaSierraSvr.FillSchema(dtColsCta, SchemaType.Source)

                                Await Task.Run(Function() sdaSierraSvr.Fill(dtColsCta))
                            End Using
                        End Using
                    End Using
                    ' flg changes only after the column probe, so a failure in the probe is logged
                    ' under the earlier PdvCta stage.
                    flg = "01,10,11....  PdvCta"

                    Dim strColsCta As String = ""
                    ' Fewer than 10 found: all twelve are synthesized as constants or nulls. 10 or
                    ' 11 found: the first ten are read and IepsCalc and DscCalc synthesized. 12
                    ' found: all are read. Only the count is checked, not which names came back.
                    If dtColsCta.Rows.Count < 10 Then
                        strColsCta = "
	CAST(0 AS DECIMAL) AS PdvCta_SubCalc,
	CAST(0 AS DECIMAL) AS PdvCta_IvaCalc,
	CAST(0 AS INTEGER) AS PdvCta_StaWeb,
	NULL AS PdvCta_FecImp,
	CAST(NULL AS VARCHAR) AS PdvCta_TarCer,
	CAST(0 AS DECIMAL) AS PdvCta_SalCer,
	CAST(0 AS DECIMAL) AS PdvCta_PagCer,
	CAST(NULL AS VARCHAR) AS PdvCta_TarPun,
	CAST(0 AS DECIMAL) AS PdvCta_SalPun,
	CAST(0 AS VARCHAR) AS PdvCta_StaMan,
	CAST(0 AS DECIMAL) AS PdvCta_IepsCalc,
	CAST(0 AS DECIMAL) AS PdvCta_DscCalc,
	Abr.PdvEmp_NomL AS PdvCta_AbrNomL,
	Abr.PdvEmp_NomC AS PdvCta_AbrNomC,
	CAST(Abr.PdvEmp_Aut AS INTEGER) AS PdvCta_AbrAut,
	Caj.PdvEmp_NomL AS PdvCta_CajNomL,
	Caj.PdvEmp_NomC AS PdvCta_CajNomC,
	CAST(Caj.PdvEmp_Aut AS INTEGER) AS PdvCta_CajAut,
	Cli.PdvCli_Nom AS PdvCta_CliNom,
	Tpo.PdvTpo_Des AS PdvCta_Tpo,
	Abr.PdvEmp_Sta AS PdvCta_AbrSta"
                    ElseIf dtColsCta.Rows.Count < 12 Then
                        strColsCta = "
	PdvCta.PdvCta_SubCalc,
	PdvCta.PdvCta_IvaCalc,
	PdvCta.PdvCta_StaWeb,
	PdvCta.PdvCta_FecImp,
	PdvCta.PdvCta_TarCer,
	PdvCta.PdvCta_SalCer,
	PdvCta.PdvCta_PagCer,
	PdvCta.PdvCta_TarPun,
	PdvCta.PdvCta_SalPun,
	PdvCta.PdvCta_StaMan,
	CAST(0 AS DECIMAL) AS PdvCta_IepsCalc,
	CAST(0 AS DECIMAL) AS PdvCta_DscCalc,
	Abr.PdvEmp_NomL AS PdvCta_AbrNomL,
	Abr.PdvEmp_NomC AS PdvCta_AbrNomC,
	CAST(Abr.PdvEmp_Aut AS INTEGER) AS PdvCta_AbrAut,
	Caj.PdvEmp_NomL AS PdvCta_CajNomL,
	Caj.PdvEmp_NomC AS PdvCta_CajNomC,
	CAST(Caj.PdvEmp_Aut AS INTEGER) AS PdvCta_CajAut,
	Cli.PdvCli_Nom AS PdvCta_CliNom,
	Tpo.PdvTpo_Des AS PdvCta_Tpo,
	Abr.PdvEmp_Sta AS PdvCta_AbrSta"
                    Else
                        strColsCta = "
	PdvCta.PdvCta_SubCalc,
	PdvCta.PdvCta_IvaCalc,
	PdvCta.PdvCta_StaWeb,
	PdvCta.PdvCta_FecImp,
	PdvCta.PdvCta_TarCer,
	PdvCta.PdvCta_SalCer,
	PdvCta.PdvCta_PagCer,
	PdvCta.PdvCta_TarPun,
	PdvCta.PdvCta_SalPun,
	PdvCta.PdvCta_StaMan,
	PdvCta.PdvCta_IepsCalc,
	PdvCta.PdvCta_DscCalc,
	Abr.PdvEmp_NomL AS PdvCta_AbrNomL,
	Abr.PdvEmp_NomC AS PdvCta_AbrNomC,
	CAST(Abr.PdvEmp_Aut AS INTEGER) AS PdvCta_AbrAut,
	Caj.PdvEmp_NomL AS PdvCta_CajNomL,
	Caj.PdvEmp_NomC AS PdvCta_CajNomC,
	CAST(Caj.PdvEmp_Aut AS INTEGER) AS PdvCta_CajAut,
	Cli.PdvCli_Nom AS PdvCta_CliNom,
	Tpo.PdvTpo_Des AS PdvCta_Tpo,
	Abr.PdvEmp_Sta AS PdvCta_AbrSta"
                    End If

                    ' String.Format places the chosen column list at {0}, so the query text must
                    ' contain no other braces or Format throws. This query also joins PdvTpo for
                    ' the account type description and filters by @Loc.
                    strSQLQuery = String.Format("
SELECT
	PdvCta.PdvCta_Con,
	PdvCta.PdvCta_Hor,
	PdvCta.PdvCta_Fec,
	PdvCta.PdvCta_Pos,
	PdvCta.PdvCta_Cta,
	PdvCta.PdvCta_Per,
	PdvCta.PdvCta_Not,
	PdvCta.PdvCta_Abr,
	PdvCta.PdvCta_Cla,
	PdvCta.PdvCta_Cli,
	PdvCta.PdvCta_Sub,
	PdvCta.PdvCta_Iva,
	PdvCta.PdvCta_Cre,
	PdvCta.PdvCta_Cam,
	PdvCta.PdvCta_Caj,
	PdvCta.PdvCta_Fol,
	PdvCta.PdvCta_Loc,
	PdvCta.PdvCta_Hrc,
	PdvCta.PdvCta_Sta,
	PdvCta.PdvCta_Env,
	PdvCta.PdvCta_NomCta,
	PdvCta.PdvCta_NumImp,
	PdvCta.PdvCta_TipVxt,
	PdvCta.PdvCta_StaAbi,
	PdvCta.PdvCta_Pro,
	PdvCta.PdvCta_91,
	PdvCta.PdvCta_92,
	PdvCta.PdvCta_93,
	PdvCta.PdvCta_94,
	PdvCta.PdvCta_95,
	PdvCta.PdvCta_96,
	PdvCta.PdvCta_97,
	PdvCta.PdvCta_98,
	PdvCta.PdvCta_99,
	PdvCta.PdvCta_FolTxt,
	PdvCta.PdvCta_Dia,
	PdvCta.PdvCta_Tip,
	PdvCta.PdvCta_Hom,
	PdvCta.PdvCta_Fwd,
	PdvCta.PdvCta_Nota,
	PdvCta.PdvCta_StaEsEfe,
	PdvCta.PdvCta_NumPro,
	{0}
FROM
	dbo.PdvCta
	LEFT JOIN dbo.PdvEmp AS Abr ON PdvCta.PdvCta_Abr = Abr.PdvEmp_Cve
	LEFT JOIN dbo.PdvEmp AS Caj ON PdvCta.PdvCta_Caj = Caj.PdvEmp_Cve
	LEFT JOIN dbo.PdvCli AS Cli ON PdvCta.PdvCta_Cli = Cli.PdvCli_Cve
	LEFT JOIN dbo.PdvTpo AS Tpo ON PdvCta.PdvCta_Tip = Tpo.PdvTpo_Cve
WHERE
	PdvCta_Loc LIKE @Loc
ORDER BY
	PdvCta.PdvCta_Con ASC;", strColsCta)
                End If

                Using cnn1SierraSvr As New SqlConnection(mStrBDRepConn)
                    Using cmdSierraSvr As New SqlCommand(strSQLQuery, cnn1SierraSvr)
                        cmdSierraSvr.CommandType = CommandType.Text
                        ' The location binding is added for either query text; both filter
                        ' PdvCta_Loc with LIKE @Loc, so a pattern such as '%' reads every
                        ' location.
                        cmdSierraSvr.Parameters.AddWithValue("@Loc", If(pSucursal, String.Empty))
                        Using sdaSierraSvr As New SqlDataAdapter(cmdSierraSvr)
                            ' FillSchema also copies key, length, null and read-only settings from
                            ' the source; joined and computed columns may come back read-only,
                            ' which is why ReadOnly is cleared later before values are written.
                            sdaSierraSvr.FillSchema(dtPdvCta, SchemaType.Source)

                            Await Task.Run(Function() sdaSierraSvr.Fill(dtPdvCta))
                        End Using
                    End Using
                End Using

                flg = "01,10....  PdvCdx"

                ' Without pAttachBD sale lines are read as stored, filtered by location.
                strSQLQuery = "SELECT * FROM PdvCdx WHERE PdvCdx_Loc LIKE @Loc"

                If pAttachBD Then

                    ' Counts which of the seven optional PdvCdx columns exist; the count picks one
                    ' of four column lists.
                    strSQLQuery =
"
select * from INFORMATION_SCHEMA.COLUMNS where
 TABLE_SCHEMA = 'dbo' AND
 TABLE_NAME = 'PdvCdx' and
 (COLUMN_NAME = 'PdvCdx_SubCalc'
 or COLUMN_NAME = 'PdvCdx_IvaCalc'
 or COLUMN_NAME = 'PdvCdx_DscCalc'
 or COLUMN_NAME = 'PdvCdx_TabIva'
 or COLUMN_NAME = 'PdvCdx_DscPlu'
 or COLUMN_NAME = 'PdvCdx_AutDsc'
 or COLUMN_NAME = 'PdvCdx_IepsCalc')"

                    Dim dtExistsColsCdx As New DataTable

                    Using cnn1SierraSvr As New SqlConnection(mStrBDRepConn)
                        Using cmdSierraSvr As New SqlCommand(strSQLQuery, cnn1SierraSvr)
                            cmdSierraSvr.CommandType = CommandType.Text

                            Using sdaSierraSvr As New SqlDataAdapter(cmdSierraSvr)
                                sdaSierraSvr.FillSchema(dtExistsColsCdx, SchemaType.Source)
                                Await Task.Run(Function() sdaSierraSvr.Fill(dtExistsColsCdx))
                            End Using
                        End Using
                    End Using

                    'Join PdvSku y PdvPlu
                    Dim strColsCdx As String = String.Empty
                    Dim strColsCdxJoined As String = String.Empty
                    Dim strJoinsCdx As String = String.Empty

                    ' Default joined columns used for every count below 7: the IEPS code is an
                    ' empty string and its percentage 0.
                    strColsCdxJoined = "
	Abr.PdvEmp_Sta AS PdvCdx_AbrSta,
	Plu.PdvPlu_Pre1 AS PdvCdx_PluPre1,
	Plu.PdvPlu_Tab AS PdvCdx_PluTab,
	Plu.PdvPlu_Mod AS PdvCdx_PluModC,
	Plu.PdvPlu_Pre2 AS PdvCdx_PluPre2,
	Plu.PdvPlu_Pre3 AS PdvCdx_PluPre3,
	Plu.PdvPlu_Pre4 AS PdvCdx_PluPre4,
	Plu.PdvPlu_Pre5 AS PdvCdx_PluPre5,
	Plu.PdvPlu_Pre6 AS PdvCdx_PluPre6,
	Plu.PdvPlu_Pre7 AS PdvCdx_PluPre7,
	Plu.PdvPlu_Pre8 AS PdvCdx_PluPre8,
	Plu.PdvPlu_Pre9 AS PdvCdx_PluPre9,
	Abr.PdvEmp_Vec AS PdvCdx_AbrVec,
	Cta.PdvCta_StaAbi AS PdvCdx_CtaStaAbi,
	Cta.PdvCta_Tip AS PdvCdx_CtaTip,
	Tpo.PdvTpo_Des AS PdvCdx_TpoDesTip,
	Cta.PdvCta_Fwd AS PdvCdx_CtaFwd,
	Plu.PdvPlu_Vec AS PdvCdx_PluVecPlu,
	SUBSTRING ( Plu.PdvPlu_Vec, 19, 1 ) AS PdvCdx_StaCms,
	Cta.PdvCta_FolTxt AS PdvCdx_CtaFolTxt,
	Cta.PdvCta_StaEsEfe AS PdvCdx_CtaStaEsEfe,
	Sku.PdvSku_TabIva AS PdvCdx_SkuTabIva,
	COALESCE ( TabIvaSku.PdvIva_Porc, 0 ) AS PdvCdx_SkuTabIvaPorc,
	'' AS PdvCdx_SkuTabIeps,
	CAST(0 AS DECIMAL) AS PdvCdx_SkuTabIepsPorc,
	Sku.PdvSku_Vec AS PdvCdx_SkuVec"

                    ' Under 4 found: all optional values synthesized. 4 or 5: TabIva, SubCalc,
                    ' IvaCalc and DscCalc are read and the tax percentage joined from PdvIva. 6:
                    ' DscPlu and AutDsc are read too. 7: IepsCalc is read, and the joined list
                    ' takes the IEPS code from positions 99 to 100 of PdvSku_Vec with its
                    ' percentage from PdvIeps. Each strColsCdx ends with a comma because
                    ' strColsCdxJoined follows it in the select list.
                    Select Case dtExistsColsCdx.Rows.Count
                        Case Is < 4
                            strColsCdx = "
	'0' AS PdvCdx_TabIva,
	CAST(0 AS DECIMAL) AS PdvCdx_SubCalc,
	CAST(0 AS DECIMAL) AS PdvCdx_IvaCalc,
	CAST(0 AS DECIMAL) AS PdvCdx_DscCalc,
	Abr.PdvEmp_NomL AS PdvCdx_AbrNomL,
	Abr.PdvEmp_NomC AS PdvCdx_AbrNomC,
	CAST(Abr.PdvEmp_Aut AS INTEGER) AS PdvCdx_AbrAut,
	Ord.PdvEmp_NomL AS PdvCdx_OrdNomL,
	Ord.PdvEmp_NomC AS PdvCdx_OrdNomC,
	CAST(Ord.PdvEmp_Aut AS INTEGER) AS PdvCdx_OrdAut,
	GteCanc.PdvEmp_NomL AS PdvCdx_GteCancNomL,
	GteCanc.PdvEmp_NomC AS PdvCdx_GteCancNomC,
	CAST(GteCanc.PdvEmp_Aut AS INTEGER) AS PdvCdx_GteCancAut,
	Mca.PdvMca_Des AS PdvCdx_McaDes,
	Sku.PdvSku_NomL AS PdvCdx_SkuNomL,
	Sku.PdvSku_NomC AS PdvCdx_SkuNomC,
	CAST(0 AS DECIMAL) AS PdvCdx_TabIvaPorc,
	CAST(Plu.PdvPlu_Mod AS INT) AS PdvCdx_PluMod,
	CAST(0 AS DECIMAL) AS PdvCdx_DscPlu,
	'' AS PdvCdx_AutDsc,
	CAST(0 AS DECIMAL) AS PdvCdx_IepsCalc,"
                        Case Is < 6
                            strColsCdx = "
	PdvCdx.PdvCdx_TabIva,
	PdvCdx.PdvCdx_SubCalc,
	PdvCdx.PdvCdx_IvaCalc,
	PdvCdx.PdvCdx_DscCalc,
	Abr.PdvEmp_NomL AS PdvCdx_AbrNomL,
	Abr.PdvEmp_NomC AS PdvCdx_AbrNomC,
	CAST(Abr.PdvEmp_Aut AS INTEGER) AS PdvCdx_AbrAut,
	Ord.PdvEmp_NomL AS PdvCdx_OrdNomL,
	Ord.PdvEmp_NomC AS PdvCdx_OrdNomC,
	CAST(Ord.PdvEmp_Aut AS INTEGER) AS PdvCdx_OrdAut,
	GteCanc.PdvEmp_NomL AS PdvCdx_GteCancNomL,
	GteCanc.PdvEmp_NomC AS PdvCdx_GteCancNomC,
	CAST(GteCanc.PdvEmp_Aut AS INTEGER) AS PdvCdx_GteCancAut,
	Mca.PdvMca_Des AS PdvCdx_McaDes,
	Sku.PdvSku_NomL AS PdvCdx_SkuNomL,
	Sku.PdvSku_NomC AS PdvCdx_SkuNomC,
	COALESCE(TabIva.PdvIva_Porc, 0) AS PdvCdx_TabIvaPorc,
	CAST(Plu.PdvPlu_Mod AS INT) AS PdvCdx_PluMod,
	CAST(0 AS DECIMAL) AS PdvCdx_DscPlu,
	'' AS PdvCdx_AutDsc,
	CAST(0 AS DECIMAL) AS PdvCdx_IepsCalc,"
                        Case Is < 7
                            strColsCdx = "
	PdvCdx.PdvCdx_TabIva,
	PdvCdx.PdvCdx_SubCalc,
	PdvCdx.PdvCdx_IvaCalc,
	PdvCdx.PdvCdx_DscCalc,
	Abr.PdvEmp_NomL AS PdvCdx_AbrNomL,
	Abr.PdvEmp_NomC AS PdvCdx_AbrNomC,
	CAST(Abr.PdvEmp_Aut AS INTEGER) AS PdvCdx_AbrAut,
	Ord.PdvEmp_NomL AS PdvCdx_OrdNomL,
	Ord.PdvEmp_NomC AS PdvCdx_OrdNomC,
	CAST(Ord.PdvEmp_Aut AS INTEGER) AS PdvCdx_OrdAut,
	GteCanc.PdvEmp_NomL AS PdvCdx_GteCancNomL,
	GteCanc.PdvEmp_NomC AS PdvCdx_GteCancNomC,
	CAST(GteCanc.PdvEmp_Aut AS INTEGER) AS PdvCdx_GteCancAut,
	Mca.PdvMca_Des AS PdvCdx_McaDes,
	Sku.PdvSku_NomL AS PdvCdx_SkuNomL,
	Sku.PdvSku_NomC AS PdvCdx_SkuNomC,
	COALESCE(TabIva.PdvIva_Porc, 0) AS PdvCdx_TabIvaPorc,
	CAST(Plu.PdvPlu_Mod AS INT) AS PdvCdx_PluMod,
	PdvCdx_DscPlu,
	PdvCdx_AutDsc,
	CAST(0 AS DECIMAL) AS PdvCdx_IepsCalc,"
                        Case Else
                            strColsCdx = "
	PdvCdx.PdvCdx_TabIva,
	PdvCdx.PdvCdx_SubCalc,
	PdvCdx.PdvCdx_IvaCalc,
	PdvCdx.PdvCdx_DscCalc,
	Abr.PdvEmp_NomL AS PdvCdx_AbrNomL,
	Abr.PdvEmp_NomC AS PdvCdx_AbrNomC,
	CAST(Abr.PdvEmp_Aut AS INTEGER) AS PdvCdx_AbrAut,
	Ord.PdvEmp_NomL AS PdvCdx_OrdNomL,
	Ord.PdvEmp_NomC AS PdvCdx_OrdNomC,
	CAST(Ord.PdvEmp_Aut AS INTEGER) AS PdvCdx_OrdAut,
	GteCanc.PdvEmp_NomL AS PdvCdx_GteCancNomL,
	GteCanc.PdvEmp_NomC AS PdvCdx_GteCancNomC,
	CAST(GteCanc.PdvEmp_Aut AS INTEGER) AS PdvCdx_GteCancAut,
	Mca.PdvMca_Des AS PdvCdx_McaDes,
	Sku.PdvSku_NomL AS PdvCdx_SkuNomL,
	Sku.PdvSku_NomC AS PdvCdx_SkuNomC,
	COALESCE(TabIva.PdvIva_Porc, 0) AS PdvCdx_TabIvaPorc,
	CAST(Plu.PdvPlu_Mod AS INT) AS PdvCdx_PluMod,
	PdvCdx_DscPlu,
	PdvCdx_AutDsc,
	PdvCdx_IepsCalc,"
                            strColsCdxJoined = "
	Abr.PdvEmp_Sta AS PdvCdx_AbrSta,
	Plu.PdvPlu_Pre1 AS PdvCdx_PluPre1,
	Plu.PdvPlu_Tab AS PdvCdx_PluTab,
	Plu.PdvPlu_Mod AS PdvCdx_PluModC,
	Plu.PdvPlu_Pre2 AS PdvCdx_PluPre2,
	Plu.PdvPlu_Pre3 AS PdvCdx_PluPre3,
	Plu.PdvPlu_Pre4 AS PdvCdx_PluPre4,
	Plu.PdvPlu_Pre5 AS PdvCdx_PluPre5,
	Plu.PdvPlu_Pre6 AS PdvCdx_PluPre6,
	Plu.PdvPlu_Pre7 AS PdvCdx_PluPre7,
	Plu.PdvPlu_Pre8 AS PdvCdx_PluPre8,
	Plu.PdvPlu_Pre9 AS PdvCdx_PluPre9,
	Abr.PdvEmp_Vec AS PdvCdx_AbrVec,
	Cta.PdvCta_StaAbi AS PdvCdx_CtaStaAbi,
	Cta.PdvCta_Tip AS PdvCdx_CtaTip,
	Tpo.PdvTpo_Des AS PdvCdx_TpoDesTip,
	Cta.PdvCta_Fwd AS PdvCdx_CtaFwd,
	Plu.PdvPlu_Vec AS PdvCdx_PluVecPlu,
	SUBSTRING ( Plu.PdvPlu_Vec, 19, 1 ) AS PdvCdx_StaCms,
	Cta.PdvCta_FolTxt AS PdvCdx_CtaFolTxt,
	Cta.PdvCta_StaEsEfe AS PdvCdx_CtaStaEsEfe,
	Sku.PdvSku_TabIva AS PdvCdx_SkuTabIva,
	COALESCE ( TabIvaSku.PdvIva_Porc, 0 ) AS PdvCdx_SkuTabIvaPorc,
	SUBSTRING ( Sku.PdvSku_Vec, 99, 2 ) AS PdvCdx_SkuTabIeps,
	PdvIeps.PdvIeps_Porc AS PdvCdx_SkuTabIepsPorc,
	Sku.PdvSku_Vec AS PdvCdx_SkuVec"
                            ' Only the full-column case adds this join; in every other case {2} is
                            ' empty and no PdvIeps column appears in the select list.
                            strJoinsCdx = "LEFT JOIN dbo.PdvIeps ON SUBSTRING ( Sku.PdvSku_Vec, 99, 2) = PdvIeps.PdvIeps_Cve"
                    End Select

                    ' {0} and {1} fill the select list and {2} the extra join. Every join is LEFT,
                    ' so a line without a matching employee, brand, SKU, tax rate, PLU or account
                    ' keeps its row with nulls. Lines are linked to their account through
                    ' PdvCdx_Ptr = PdvCta_Con.
                    strSQLQuery = String.Format("
SELECT
	PdvCdx.PdvCdx_Cve,
	PdvCdx.PdvCdx_Ptr,
	PdvCdx.PdvCdx_Hor,
	PdvCdx.PdvCdx_Fec,
	PdvCdx.PdvCdx_Pos,
	PdvCdx.PdvCdx_Cta,
	PdvCdx.PdvCdx_Not,
	PdvCdx.PdvCdx_StaEnv,
	PdvCdx.PdvCdx_Can,
	PdvCdx.PdvCdx_Uni,
	PdvCdx.PdvCdx_Sub,
	PdvCdx.PdvCdx_Vod,
	PdvCdx.PdvCdx_GteCanc,
	PdvCdx.PdvCdx_HorCanc,
	PdvCdx.PdvCdx_Plu,
	PdvCdx.PdvCdx_Iva,
	PdvCdx.PdvCdx_Abr,
	PdvCdx.PdvCdx_Ord,
	PdvCdx.PdvCdx_Loc,
	PdvCdx.PdvCdx_Mca,
	PdvCdx.Pdvcdx_Reo,
	PdvCdx.PdvCdx_NomL,
	PdvCdx.PdvCdx_NomC,
	PdvCdx.PdvCdx_VodImp,
	PdvCdx.PdvCdx_StaAbi,
	PdvCdx.PdvCdx_Fwd,
	PdvCdx.PdvCdx_Sku,
	PdvCdx.PdvCdx_NumVen,
	PdvCdx.PdvCdx_Bono,
	PdvCdx.PdvCdx_StaCort,
	{0}
	{1}
FROM
	PdvCdx
	LEFT JOIN dbo.PdvEmp AS Abr ON PdvCdx.PdvCdx_Abr = Abr.PdvEmp_Cve
	LEFT JOIN dbo.PdvEmp AS Ord ON PdvCdx.PdvCdx_Ord = Ord.PdvEmp_Cve
	LEFT JOIN dbo.PdvEmp AS GteCanc ON PdvCdx.PdvCdx_GteCanc = GteCanc.PdvEmp_Cve
	LEFT JOIN dbo.PdvMca AS Mca ON PdvCdx.PdvCdx_Mca = Mca.PdvMca_Cve
	LEFT JOIN dbo.PdvSku AS Sku ON PdvCdx.PdvCdx_Sku = Sku.PdvSku_Cve
	LEFT JOIN dbo.PdvIva AS TabIva ON PdvCdx.PdvCdx_TabIva = TabIva.PdvIva_Cve
	LEFT JOIN dbo.PdvPlu AS Plu ON PdvCdx.PdvCdx_Plu = Plu.PdvPlu_Cve
	LEFT JOIN dbo.PdvCta AS Cta ON PdvCdx.PdvCdx_Ptr = Cta.PdvCta_Con
	LEFT JOIN dbo.PdvTpo AS Tpo ON Cta.PdvCta_Tip = Tpo.PdvTpo_Cve
	LEFT JOIN dbo.PdvIva AS TabIvaSku ON Sku.PdvSku_TabIva = TabIvaSku.PdvIva_Cve
	{2}
WHERE
	PdvCdx_Loc LIKE @Loc
ORDER BY
	PdvCdx_Cve ASC", strColsCdx, strColsCdxJoined, strJoinsCdx)
                End If

                ' As with accounts, flg changes only after the column probe has run.
                flg = "01,10,11....  PdvCdx"

                Using cnn1SierraSvr As New SqlConnection(mStrBDRepConn)
                    Using cmdSierraSvr As New SqlCommand(strSQLQuery, cnn1SierraSvr)
                        cmdSierraSvr.CommandType = CommandType.Text
                        cmdSierraSvr.Parameters.AddWithValue("@Loc", If(pSucursal, String.Empty))

                        Using sdaSierraSvr As New SqlDataAdapter(cmdSierraSvr)
                            sdaSierraSvr.FillSchema(dtPdvCdx, SchemaType.Source)
                            Await Task.Run(Function() sdaSierraSvr.Fill(dtPdvCdx))
                        End Using
                    End Using
                End Using

                flg = "01,10....  PdvPag"

                strSQLQuery = "SELECT * FROM PdvPag WHERE PdvPag_Loc LIKE @Loc"

                If pAttachBD Then

                    ' The extended payment read adds employee names, PdvPag_IsForeignCurrency as
                    ' 0, set to 1 later for currency PLUs, and PdvPag_Conversion as amount over
                    ' exchange rate. NULLIF turns a zero rate into NULL and COALESCE that into 0,
                    ' so 200 at a rate of 20 gives 10.00 and any amount at rate 0 gives 0.
                    strSQLQuery =
"
SELECT
	PdvPag.PdvPag_Con,
	PdvPag.PdvPag_Ptr,
	PdvPag.PdvPag_Hor,
	PdvPag.PdvPag_Fec,
	PdvPag.PdvPag_Pos,
	PdvPag.PdvPag_Cta,
	PdvPag.PdvPag_Not,
	PdvPag.PdvPag_StaEnv,
	PdvPag.PdvPag_Abr,
	PdvPag.PdvPag_Ord,
	PdvPag.PdvPag_Loc,
	PdvPag.PdvPag_Plu,
	PdvPag.PdvPag_NomL,
	PdvPag.PdvPag_NomC,
	PdvPag.PdvPag_Imp,
	PdvPag.PdvPag_Pro,
	PdvPag.PdvPag_Tca,
	PdvPag.PdvPag_Nota,
	PdvPag.PdvPag_Ext,
	Abr.PdvEmp_NomL AS PdvPag_AbrNomL,
	Abr.PdvEmp_NomC AS PdvPag_AbrNomC,
	CAST(Abr.PdvEmp_Aut AS INTEGER) AS PdvPag_AbrAut,
	Ord.PdvEmp_NomL AS PdvPag_OrdNomL,
	Ord.PdvEmp_NomC AS PdvPag_OrdNomC,
	CAST(Ord.PdvEmp_Aut AS INTEGER) AS PdvPag_OrdAut,
	CAST(0 AS INTEGER) AS PdvPag_IsForeignCurrency,
	CAST(COALESCE((PdvPag.PdvPag_Imp / NULLIF(PdvPag.PdvPag_Tca, 0)),0) AS DECIMAL(10,2)) AS PdvPag_Conversion
FROM
	dbo.PdvPag
	LEFT JOIN dbo.PdvEmp AS Abr ON PdvPag.PdvPag_Abr = Abr.PdvEmp_Cve
	LEFT JOIN dbo.PdvEmp AS Ord ON PdvPag.PdvPag_Ord = Ord.PdvEmp_Cve
WHERE
	PdvPag_Loc LIKE @Loc
ORDER BY
	PdvPag_Con ASC"
                End If

                Using cnn1SierraSvr As New SqlConnection(mStrBDRepConn)
                    Using cmdSierraSvr As New SqlCommand(strSQLQuery, cnn1SierraSvr)
                        cmdSierraSvr.CommandType = CommandType.Text
                        cmdSierraSvr.Parameters.AddWithValue("@Loc", If(pSucursal, String.Empty))
                        Using sdaSierraSvr As New SqlDataAdapter(cmdSierraSvr)
                            sdaSierraSvr.FillSchema(dtPdvPag, SchemaType.Source)

                            Await Task.Run(Function() sdaSierraSvr.Fill(dtPdvPag))
                        End Using
                    End Using
                End Using

                '01 ....................................PdvPos
                flg = "01,10....  PdvPos"

                ' PdvPos is filtered by location; the catalog tables that follow, PdvMca to
                ' PdvTpo, are read whole and ordered by key.
                strSQLQuery = "SELECT * FROM PdvPos WHERE PdvPos_Loc LIKE @Loc"
                Using cnn1SierraSvr As New SqlConnection(mStrBDRepConn)
                    Using cmdSierraSvr As New SqlCommand(strSQLQuery, cnn1SierraSvr)
                        cmdSierraSvr.CommandType = CommandType.Text
                        cmdSierraSvr.Parameters.AddWithValue("@Loc", If(pSucursal, String.Empty))
                        Using sdaSierraSvr As New SqlDataAdapter(cmdSierraSvr)
                            sdaSierraSvr.FillSchema(dtPdvPos, SchemaType.Source)

                            Await Task.Run(Function() sdaSierraSvr.Fill(dtPdvPos))
                        End Using
                    End Using
                End Using

                '01 ....................................PdvMca
                flg = "01,10....  PdvMca"

                strSQLQuery = "SELECT * FROM PdvMca ORDER BY PdvMca_Cve"
                Using cnn1SierraSvr As New SqlConnection(mStrBDRepConn)
                    Using cmdSierraSvr As New SqlCommand(strSQLQuery, cnn1SierraSvr)
                        cmdSierraSvr.CommandType = CommandType.Text
                        Using sdaSierraSvr As New SqlDataAdapter(cmdSierraSvr)
                            sdaSierraSvr.FillSchema(dtPdvMca, SchemaType.Source)

                            Await Task.Run(Function() sdaSierraSvr.Fill(dtPdvMca))
                        End Using
                    End Using
                End Using

                '01 ....................................PdvTip
                flg = "01,10....  PdvTip"

                strSQLQuery = "SELECT * FROM PdvTip ORDER BY PdvTip_Cve"
                Using cnn1SierraSvr As New SqlConnection(mStrBDRepConn)
                    Using cmdSierraSvr As New SqlCommand(strSQLQuery, cnn1SierraSvr)
                        cmdSierraSvr.CommandType = CommandType.Text
                        Using sdaSierraSvr As New SqlDataAdapter(cmdSierraSvr)
                            sdaSierraSvr.FillSchema(dtPdvTip, SchemaType.Source)

                            Await Task.Run(Function() sdaSierraSvr.Fill(dtPdvTip))
                        End Using
                    End Using
                End Using

                '01 ....................................PdvTpo
                flg = "01,10....  PdvTpo"

                ' Rep026 is PdvTpo reduced to two aliased columns, Clave and Tipo; the full PdvTpo
                ' is read again separately below.
                strSQLQuery = "SELECT PdvTpo_Cve as Clave, PdvTpo_Des as Tipo FROM PdvTpo ORDER BY PdvTpo_Cve"
                Using cnn1SierraSvr As New SqlConnection(mStrBDRepConn)
                    Using cmdSierraSvr As New SqlCommand(strSQLQuery, cnn1SierraSvr)
                        cmdSierraSvr.CommandType = CommandType.Text
                        Using sdaSierraSvr As New SqlDataAdapter(cmdSierraSvr)
                            sdaSierraSvr.FillSchema(dtRep026, SchemaType.Source)

                            Await Task.Run(Function() sdaSierraSvr.Fill(dtRep026))
                        End Using
                    End Using
                End Using

                '01 ....................................PdvIva
                flg = "01,10....  PdvIva"

                strSQLQuery = "SELECT * FROM PdvIva ORDER BY PdvIva_Cve"
                Using cnn1SierraSvr As New SqlConnection(mStrBDRepConn)
                    Using cmdSierraSvr As New SqlCommand(strSQLQuery, cnn1SierraSvr)
                        cmdSierraSvr.CommandType = CommandType.Text
                        Using sdaSierraSvr As New SqlDataAdapter(cmdSierraSvr)
                            sdaSierraSvr.FillSchema(dtPdvIva, SchemaType.Source)

                            Await Task.Run(Function() sdaSierraSvr.Fill(dtPdvIva))
                        End Using
                    End Using
                End Using

                '01 ....................................PdvLoc
                flg = "01,10....  PdvLoc"

                strSQLQuery = "SELECT * FROM PdvLoc ORDER BY PdvLoc_Cve"
                Using cnn1SierraSvr As New SqlConnection(mStrBDRepConn)
                    Using cmdSierraSvr As New SqlCommand(strSQLQuery, cnn1SierraSvr)
                        cmdSierraSvr.CommandType = CommandType.Text
                        Using sdaSierraSvr As New SqlDataAdapter(cmdSierraSvr)
                            sdaSierraSvr.FillSchema(dtPdvLoc, SchemaType.Source)

                            Await Task.Run(Function() sdaSierraSvr.Fill(dtPdvLoc))
                        End Using
                    End Using
                End Using

                '01 ....................................PdvDat
                flg = "01,10....  PdvDat"

                strSQLQuery = "SELECT * FROM PdvDat ORDER BY PdvDat_Cve"
                Using cnn1SierraSvr As New SqlConnection(mStrBDRepConn)
                    Using cmdSierraSvr As New SqlCommand(strSQLQuery, cnn1SierraSvr)
                        cmdSierraSvr.CommandType = CommandType.Text
                        Using sdaSierraSvr As New SqlDataAdapter(cmdSierraSvr)
                            sdaSierraSvr.FillSchema(dtPdvDat, SchemaType.Source)

                            Await Task.Run(Function() sdaSierraSvr.Fill(dtPdvDat))
                        End Using
                    End Using
                End Using

                '01 ....................................PdvSku
                flg = "01,10....  PdvSku"

                strSQLQuery = "SELECT * FROM PdvSku ORDER BY PdvSku_Cve"
                Using cnn1SierraSvr As New SqlConnection(mStrBDRepConn)
                    Using cmdSierraSvr As New SqlCommand(strSQLQuery, cnn1SierraSvr)
                        cmdSierraSvr.CommandType = CommandType.Text
                        Using sdaSierraSvr As New SqlDataAdapter(cmdSierraSvr)
                            sdaSierraSvr.FillSchema(dtPdvSku, SchemaType.Source)

                            Await Task.Run(Function() sdaSierraSvr.Fill(dtPdvSku))
                        End Using
                    End Using
                End Using

                '01 ....................................PdvTbc
                flg = "01,10....  PdvTbc"

                strSQLQuery = "SELECT * FROM PdvTbc ORDER BY PdvTbc_Cve"
                Using cnn1SierraSvr As New SqlConnection(mStrBDRepConn)
                    Using cmdSierraSvr As New SqlCommand(strSQLQuery, cnn1SierraSvr)
                        cmdSierraSvr.CommandType = CommandType.Text
                        Using sdaSierraSvr As New SqlDataAdapter(cmdSierraSvr)
                            sdaSierraSvr.FillSchema(dtPdvTbc, SchemaType.Source)

                            Await Task.Run(Function() sdaSierraSvr.Fill(dtPdvTbc))
                        End Using
                    End Using
                End Using

                '01 ....................................PdvTbt
                flg = "01,10....  PdvTbt"

                strSQLQuery = "SELECT * FROM PdvTbt ORDER BY PdvTbt_Cve"
                Using cnn1SierraSvr As New SqlConnection(mStrBDRepConn)
                    Using cmdSierraSvr As New SqlCommand(strSQLQuery, cnn1SierraSvr)
                        cmdSierraSvr.CommandType = CommandType.Text
                        Using sdaSierraSvr As New SqlDataAdapter(cmdSierraSvr)
                            sdaSierraSvr.FillSchema(dtPdvTbt, SchemaType.Source)

                            Await Task.Run(Function() sdaSierraSvr.Fill(dtPdvTbt))
                        End Using
                    End Using
                End Using

                '01 ....................................PdvTpo
                flg = "01,10....  PdvTpo"

                strSQLQuery = "SELECT * FROM PdvTpo ORDER BY PdvTpo_Cve"
                Using cnn1SierraSvr As New SqlConnection(mStrBDRepConn)
                    Using cmdSierraSvr As New SqlCommand(strSQLQuery, cnn1SierraSvr)
                        cmdSierraSvr.CommandType = CommandType.Text
                        Using sdaSierraSvr As New SqlDataAdapter(cmdSierraSvr)
                            sdaSierraSvr.FillSchema(dtPdvTpo, SchemaType.Source)

                            Await Task.Run(Function() sdaSierraSvr.Fill(dtPdvTpo))
                        End Using
                    End Using
                End Using

                '01 ....................................PdvPag
                flg = "01,10....  PdvPag 2"

                strSQLQuery = "
SELECT
	PdvPag_Plu,
	PdvPag_NomL,
	COUNT ( PdvPag_Plu ) AS Cantidad,
	SUM ( PdvPag_Imp ) AS Importe,
	SUM ( PdvPag_Pro ) AS propina
FROM
	PdvPag
WHERE
	PdvPag_Loc LIKE @Loc
GROUP BY
	PdvPag_Plu,
	PdvPag_NomL
ORDER BY
	PdvPag_Plu ASC"

                ' Without pAttachBD this is the Rep027 text that runs: payments grouped by PLU and
                ' name with count, amount and tip. The WHERE test on the joined PdvCta_StaAbi
                ' keeps only payments whose account has '1', so payments without a matching
                ' account drop out.
                strSQLQuery = "
SELECT
	PdvPag.PdvPag_Plu,
	PdvPag.PdvPag_NomL,
	COUNT ( PdvPag.PdvPag_Plu ) AS Cantidad,
	SUM ( PdvPag.PdvPag_Imp ) AS Importe,
	SUM ( PdvPag.PdvPag_Pro ) AS propina
FROM
	dbo.PdvPag
	LEFT JOIN dbo.PdvCta ON PdvPag.PdvPag_Ptr = PdvCta.PdvCta_Con
WHERE
	PdvPag_Loc LIKE @Loc
	AND PdvCta.PdvCta_StaAbi LIKE '1'
GROUP BY
	PdvPag.PdvPag_Plu,
	PdvPag.PdvPag_NomL
ORDER BY
	PdvPag.PdvPag_Plu ASC"

                If pAttachBD Then

                    ' With pAttachBD Rep027 covers every payment at the location, adds
                    ' PropinaCount as the number of payments with a tip above 0, and returns
                    ' isforeigncurrency and conversion as 0 placeholders.
                    strSQLQuery =
"
SELECT
	PdvPag.PdvPag_Plu,
	PdvPag.PdvPag_NomL,
	COUNT ( PdvPag.PdvPag_Plu ) AS Cantidad,
	SUM ( PdvPag.PdvPag_Imp ) AS Importe,
	SUM ( PdvPag.PdvPag_Pro ) AS Propina,
	SUM ( CASE WHEN PdvPag_Pro > 0 THEN 1 ELSE 0 END) AS PropinaCount,
	0 AS isforeigncurrency,
	CAST(0 AS DECIMAL) AS conversion
FROM
	PdvPag
WHERE
	PdvPag_Loc LIKE @Loc
GROUP BY
	PdvPag.PdvPag_Plu,
	PdvPag.PdvPag_NomL
ORDER BY
	PdvPag.PdvPag_Plu ASC;
"
                End If

                Using cnn1SierraSvr As New SqlConnection(mStrBDRepConn)
                    Using cmdSierraSvr As New SqlCommand(strSQLQuery, cnn1SierraSvr)
                        cmdSierraSvr.CommandType = CommandType.Text
                        cmdSierraSvr.Parameters.AddWithValue("@Loc", If(pSucursal, String.Empty))
                        Using sdaSierraSvr As New SqlDataAdapter(cmdSierraSvr)
                            sdaSierraSvr.FillSchema(dtRep027, SchemaType.Source)

                            Await Task.Run(Function() sdaSierraSvr.Fill(dtRep027))
                        End Using
                    End Using
                End Using

                flg = "01,10....  PdvCdx 2"

                ' Without pAttachBD Rep010 sums quantity, subtotal and tax per PLU, name and
                ' vector, excluding voided lines, Fwd other than '0', zero quantities and PLUs
                ' starting with 888, 889 or 89, ordered by Total descending.
                strSQLQuery = "
SELECT
	PdvCdx.PdvCdx_Plu AS PLU,
	PdvPlu.PdvPlu_NomL AS Nombre,
	PdvPlu.PdvPlu_Vec AS Vector,
	SUM ( PdvCdx.PdvCdx_Can ) AS Cantidad,
	SUM ( PdvCdx.PdvCdx_Sub ) AS Total,
	SUM ( PdvCdx.PdvCdx_Iva ) AS IVA
FROM
	PdvCdx INNER JOIN dbo.PdvPlu ON PdvCdx.PdvCdx_Plu = PdvPlu.PdvPlu_Cve
WHERE
	PdvCdx.PdvCdx_Vod NOT LIKE 'V'
	AND PdvCdx.PdvCdx_Fwd LIKE '0'
	AND PdvCdx.PdvCdx_Ord LIKE '%'
	AND PdvCdx.PdvCdx_Can <> 0
	AND (PdvCdx_Plu NOT LIKE '888%'
	AND PdvCdx_Plu NOT LIKE '889%'
	AND PdvCdx_Plu NOT LIKE '89%')
	AND PdvCdx.PdvCdx_Loc LIKE @Loc
GROUP BY
	PdvCdx.PdvCdx_Plu,
	PdvPlu.PdvPlu_NomL,
	PdvPlu.PdvPlu_Vec
ORDER BY
	Total DESC, Nombre ASC
"

                If pAttachBD Then

                    strSQLQuery =
"
WITH RankedCdx AS (
	SELECT
		PdvCdx_Sku,
		PdvCdx_NomL,
		PdvCdx_NomC,
		ROW_NUMBER() OVER (PARTITION BY PdvCdx_Sku ORDER BY PdvCdx_Cve DESC) AS RowNum
	FROM
		dbo.PdvCdx
	WHERE
		PdvCdx_NomL IS NOT NULL AND PdvCdx_Sku IS NOT NULL
)
SELECT
	PdvCdx.PdvCdx_Plu AS PLU,
	CASE
		WHEN PdvCdx.PdvCdx_Sku IS NULL THEN RTRIM(CAST(PdvPlu.PdvPlu_NomL AS VARCHAR(MAX)))
		ELSE RTRIM(CAST((
			SELECT PdvCdx_NomL AS [data()]
			FROM RankedCdx
			WHERE RankedCdx.PdvCdx_Sku = PdvCdx.PdvCdx_Sku AND RowNum = 1
			FOR XML PATH(''), TYPE ) AS VARCHAR(MAX)))
		END AS Nombre,
	CASE
		WHEN PdvCdx.PdvCdx_Sku IS NULL THEN RTRIM(CAST(PdvPlu.PdvPlu_NomC AS VARCHAR(MAX)))
		ELSE RTRIM(CAST((
			SELECT PdvCdx_NomC AS [data()]
			FROM RankedCdx
			WHERE RankedCdx.PdvCdx_Sku = PdvCdx.PdvCdx_Sku AND RowNum = 1
			FOR XML PATH(''), TYPE ) AS VARCHAR(MAX)))
	END AS NombreCorto,
	SUM(PdvCdx.PdvCdx_Can) AS Cantidad,
	SUM(PdvCdx.PdvCdx_Sub) AS Total,
	SUM(PdvCdx.PdvCdx_Iva) AS IVA,
	MIN(PdvPlu.PdvPlu_Vec) AS Vec
FROM
	dbo.PdvCdx
	INNER JOIN dbo.PdvPlu ON PdvCdx.PdvCdx_Plu = PdvPlu.PdvPlu_Cve
WHERE
	PdvCdx.PdvCdx_Vod NOT LIKE 'V' AND
	PdvCdx.PdvCdx_Fwd LIKE '0' AND
	PdvCdx.PdvCdx_Can <> 0 AND
	(PdvCdx_Plu NOT LIKE '888%' AND PdvCdx_Plu NOT LIKE '889%' AND PdvCdx_Plu NOT LIKE '89%') AND
	PdvCdx.PdvCdx_Loc LIKE @Loc
GROUP BY
	PdvCdx.PdvCdx_Plu,
	PdvPlu.PdvPlu_NomL,
	PdvPlu.PdvPlu_NomC,
	PdvCdx.PdvCdx_Sku
ORDER BY
	PLU ASC;
"

                    ' This is the Rep010 text that runs with pAttachBD. Each SKU's name comes from
                    ' its named PdvCdx row with the highest PdvCdx_Cve, from any location since
                    ' RankedCdx has no @Loc filter; lines without a SKU or without such a row fall
                    ' back to the PLU names. Grouping includes the SKU, so a PLU sold under two
                    ' SKUs yields two rows, ordered by PLU.
                    strSQLQuery = "
WITH RankedCdx AS (
	SELECT
		PdvCdx_Sku,
		PdvCdx_NomL,
		PdvCdx_NomC,
		ROW_NUMBER() OVER (PARTITION BY PdvCdx_Sku ORDER BY PdvCdx_Cve DESC) AS RowNum
	FROM dbo.PdvCdx
	WHERE PdvCdx_NomL IS NOT NULL AND PdvCdx_Sku IS NOT NULL
),
SkuNombre AS (
	SELECT
		PdvCdx_Sku,
		CAST(PdvCdx_NomL AS VARCHAR(MAX)) AS NomL,
		CAST(PdvCdx_NomC AS VARCHAR(MAX)) AS NomC
	FROM RankedCdx
	WHERE RowNum = 1
)
SELECT
	PdvCdx.PdvCdx_Plu AS PLU,
	RTRIM(
		ISNULL(RTRIM(SkuNombre.NomL), RTRIM(CAST(PdvPlu.PdvPlu_NomL AS VARCHAR(MAX))))
	) AS Nombre,
	RTRIM(
		ISNULL(RTRIM(SkuNombre.NomC), RTRIM(CAST(PdvPlu.PdvPlu_NomC AS VARCHAR(MAX))))
	) AS NombreCorto,
	SUM(PdvCdx.PdvCdx_Can) AS Cantidad,
	SUM(PdvCdx.PdvCdx_Sub) AS Total,
	SUM(PdvCdx.PdvCdx_Iva) AS IVA,
	MIN(PdvPlu.PdvPlu_Vec) AS Vec
FROM dbo.PdvCdx
INNER JOIN dbo.PdvPlu
	ON PdvCdx.PdvCdx_Plu = PdvPlu.PdvPlu_Cve
LEFT JOIN SkuNombre
	ON PdvCdx.PdvCdx_Sku = SkuNombre.PdvCdx_Sku
WHERE
	PdvCdx.PdvCdx_Vod NOT LIKE 'V' AND
	PdvCdx.PdvCdx_Fwd = '0' AND
	PdvCdx.PdvCdx_Can <> 0 AND
	PdvCdx.PdvCdx_Plu NOT LIKE '888%' AND
	PdvCdx.PdvCdx_Plu NOT LIKE '889%' AND
	PdvCdx.PdvCdx_Plu NOT LIKE '89%'
	AND PdvCdx_Loc LIKE @Loc
GROUP BY
	PdvCdx.PdvCdx_Plu,
	PdvPlu.PdvPlu_NomL,
	PdvPlu.PdvPlu_NomC,
	PdvCdx.PdvCdx_Sku,
	SkuNombre.NomL,
	SkuNombre.NomC
ORDER BY
	PLU ASC;
"

                End If

                'por categoría de producto (solo para sin venta a empleados)
                Using cnn1SierraSvr As New SqlConnection(mStrBDRepConn)
                    Using cmdSierraSvr As New SqlCommand(strSQLQuery, cnn1SierraSvr)
                        cmdSierraSvr.CommandType = CommandType.Text
                        cmdSierraSvr.Parameters.AddWithValue("@Loc", If(pSucursal, String.Empty))
                        Using sdaSierraSvr As New SqlDataAdapter(cmdSierraSvr)
                            ' FillSchema before Fill gives Rep010 its columns even when no line
                            ' matches, which the placeholder row below depends on.
                            sdaSierraSvr.FillSchema(dtRep010, SchemaType.Source)

                            Await Task.Run(Function() sdaSierraSvr.Fill(dtRep010))
                        End Using
                    End Using
                End Using

                If pAttachBD Then

                    'Consultamos si la informacion del reporte de Monedas #62 existe
                    Dim Plu91102 As DataRow() = dtPdvPlu.Select("PdvPlu_Cve = '91102'")
                    ' PLU 91102 is left out of the currency query and inserted here as the first
                    ' row of dtPluMonExt. Nombre and Maximo come from columns 1 and 6 of its
                    ' PdvPlu row, and TipoCambio from column 1 of the PdvPrm row keyed '0001'.
                    ' These values therefore depend on the column order of SELECT *. dtPdvPrm only
                    ' has columns when mIntSucSis is 1 and its read succeeded; otherwise, or
                    ' without a row '0001', TipoCambio stays empty.
                    Dim ComFac As DataRow() = If(dtPdvPrm.Columns.Contains("PdvPrm_Cve"), dtPdvPrm.Select("PdvPrm_Cve = '0001'"), New DataRow() {})
                    Dim newRow As DataRow = dtPluMonExt.NewRow()

                    ' The query aliases this column as PLU; DataColumnCollection lookups ignore
                    ' case when the name is unique, so 'plu' finds it.
                    newRow("plu") = "91102"
                    If Plu91102.Count > 0 Then
                        newRow("Nombre") = Plu91102(0).Item(1)
                        If ComFac.Length > 0 Then newRow("TipoCambio") = ComFac(0).Item(1)
                        newRow("Maximo") = Plu91102(0).Item(6)
                    End If
                    ' InsertAt 0 puts 91102 ahead of the PLUs returned by the query.
                    dtPluMonExt.Rows.InsertAt(newRow, 0)

                    ' BuildIndex returns a dictionary of dtPluMonExt rows; only its keys are
                    ' tested below, to mark currency payments.
                    Dim diccionario As Dictionary(Of String, DataRow) = BuildIndex(dtPluMonExt, 0)

                    ' Columns created through FillSchema can be read-only; clearing the flag first
                    ' keeps the assignment below from throwing.
                    For Each col As DataColumn In dtPdvPag.Columns
                        col.ReadOnly = False
                    Next

                    For Each row As DataRow In dtPdvPag.Rows
                        ' A payment whose PLU is a key of the currency dictionary gets
                        ' PdvPag_IsForeignCurrency 1; rwPlu, declared outside this method,
                        ' receives the matched row.
                        If diccionario.TryGetValue(row("PdvPag_Plu"), rwPlu) Then
                            row("PdvPag_IsForeignCurrency") = 1
                        End If
                    Next
                End If


                ' Without pAttachBD, an empty PdvCta, PdvCdx, PdvPag, Rep010, Rep026 or Rep027
                ' gets one placeholder row: strings empty, dates the current time, decimals and
                ' Int32 values 0. Columns of any other type stay DBNull, so a non-nullable column
                ' of another type would make the insert throw into the outer Catch.
                If Not pAttachBD Then
                    If dtPdvCta.Rows.Count = 0 Then
                        Dim row As DataRow = dtPdvCta.NewRow()

                        For index As Integer = 0 To dtPdvCta.Columns.Count - 1
                            If dtPdvCta.Columns(index).DataType.ToString().Equals("System.String") Then
                                row(index) = String.Empty
                            ElseIf dtPdvCta.Columns(index).DataType.ToString().Equals("System.DateTime") Then
                                row(index) = Date.Now
                            ElseIf dtPdvCta.Columns(index).DataType.ToString().Equals("System.Decimal") Then
                                row(index) = 0
                            ElseIf dtPdvCta.Columns(index).DataType.ToString().Equals("System.Int32") Then
                                row(index) = 0
                            End If

                        Next

                        ' InsertAt with the current count appends the row at the end.
                        dtPdvCta.Rows.InsertAt(row, dtPdvCta.Rows.Count)
                    End If

                    If dtPdvCdx.Rows.Count = 0 Then
                        Dim row As DataRow = dtPdvCdx.NewRow()

                        For index As Integer = 0 To dtPdvCdx.Columns.Count - 1
                            If dtPdvCdx.Columns(index).DataType.ToString().Equals("System.String") Then
                                row(index) = String.Empty
                            ElseIf dtPdvCdx.Columns(index).DataType.ToString().Equals("System.DateTime") Then
                                row(index) = Date.Now
                            ElseIf dtPdvCdx.Columns(index).DataType.ToString().Equals("System.Decimal") Then
                                row(index) = 0
                            ElseIf dtPdvCdx.Columns(index).DataType.ToString().Equals("System.Int32") Then
                                row(index) = 0
                            End If

                        Next

                        dtPdvCdx.Rows.InsertAt(row, dtPdvCdx.Rows.Count)
                    End If

                    If dtPdvPag.Rows.Count = 0 Then
                        Dim row As DataRow = dtPdvPag.NewRow()

                        For index As Integer = 0 To dtPdvPag.Columns.Count - 1
                            If dtPdvPag.Columns(index).DataType.ToString().Equals("System.String") Then
                                row(index) = String.Empty
                            ElseIf dtPdvPag.Columns(index).DataType.ToString().Equals("System.DateTime") Then
                                row(index) = Date.Now
                            ElseIf dtPdvPag.Columns(index).DataType.ToString().Equals("System.Decimal") Then
                                row(index) = 0
                            ElseIf dtPdvPag.Columns(index).DataType.ToString().Equals("System.Int32") Then
                                row(index) = 0
                            End If

                        Next

                        dtPdvPag.Rows.InsertAt(row, dtPdvPag.Rows.Count)
                    End If

                    ' Rep010 gets a Total column with default 0 if its schema lacks one, before
                    ' the placeholder row is built.
                    If dtRep010.Rows.Count = 0 Then
                        If Not dtRep010.Columns.Contains("Total") Then
                            dtRep010.Columns.Add("Total", GetType(Decimal)).DefaultValue = 0
                        End If

                        Dim row As DataRow = dtRep010.NewRow()

                        For index As Integer = 0 To dtRep010.Columns.Count - 1
                            If dtRep010.Columns(index).DataType.ToString().Equals("System.String") Then
                                row(index) = String.Empty
                            ElseIf dtRep010.Columns(index).DataType.ToString().Equals("System.DateTime") Then
                                row(index) = Date.Now
                            ElseIf dtRep010.Columns(index).DataType.ToString().Equals("System.Decimal") Then
                                row(index) = 0
                            ElseIf dtRep010.Columns(index).DataType.ToString().Equals("System.Int32") Then
                                row(index) = 0
                            End If

                        Next

                        dtRep010.Rows.InsertAt(row, dtRep010.Rows.Count)
                    End If

                    If dtRep026.Rows.Count = 0 Then
                        Dim row As DataRow = dtRep026.NewRow()

                        For index As Integer = 0 To dtRep026.Columns.Count - 1
                            If dtRep026.Columns(index).DataType.ToString().Equals("System.String") Then
                                row(index) = String.Empty
                            ElseIf dtRep026.Columns(index).DataType.ToString().Equals("System.DateTime") Then
                                row(index) = Date.Now
                            ElseIf dtRep026.Columns(index).DataType.ToString().Equals("System.Decimal") Then
                                row(index) = 0
                            ElseIf dtRep026.Columns(index).DataType.ToString().Equals("System.Int32") Then
                                row(index) = 0
                            End If

                        Next

                        dtRep026.Rows.InsertAt(row, dtRep026.Rows.Count)
                    End If

                    If dtRep027.Rows.Count = 0 Then
                        Dim row As DataRow = dtRep027.NewRow()

                        For index As Integer = 0 To dtRep027.Columns.Count - 1
                            If dtRep027.Columns(index).DataType.ToString().Equals("System.String") Then
                                row(index) = String.Empty
                            ElseIf dtRep027.Columns(index).DataType.ToString().Equals("System.DateTime") Then
                                row(index) = Date.Now
                            ElseIf dtRep027.Columns(index).DataType.ToString().Equals("System.Decimal") Then
                                row(index) = 0
                            ElseIf dtRep027.Columns(index).DataType.ToString().Equals("System.Int32") Then
                                row(index) = 0
                            End If

                        Next

                        dtRep027.Rows.InsertAt(row, dtRep027.Rows.Count)
                    End If

                    If dtPdvEmp.Rows.Count = 0 Then
                        ' PdvEmp, PdvPos and PdvPlu take the table NewDataTableBlankRow returns,
                        ' so the field must be reassigned, as here, for the naming and Tables.Add
                        ' below to use it.
                        dtPdvEmp = NewDataTableBlankRow(dtPdvEmp)
                    End If

                    If dtPdvPos.Rows.Count = 0 Then
                        dtPdvPos = NewDataTableBlankRow(dtPdvPos)
                    End If

                    If dtPdvPlu.Rows.Count = 0 Then
                        dtPdvPlu = NewDataTableBlankRow(dtPdvPlu)
                    End If

                End If

                ' Runs in every mode: a sale line quantity at or above Integer.MaxValue is
                ' replaced by 1, so a stored 2147483647 becomes 1. The comparison is late-bound on
                ' the row object.
                For Each r As Object In dtPdvCdx.Rows
                    If r("PdvCdx_Can") >= Integer.MaxValue Then
                        r("PdvCdx_Can") = 1
                    End If
                Next
                ' The same rule on Rep010's Cantidad, bounded by Decimal.MaxValue.
                For Each r As Object In dtRep010.Rows
                    If r("Cantidad") >= Decimal.MaxValue Then
                        r("Cantidad") = 1
                    End If
                Next

                '15/06/2016
                If pAttachBD Then
                    ' With pAttachBD the account table is replaced by what ValidateCalcsCta
                    ' returns from the account and line tables. It runs after both are complete
                    ' and before naming, so the returned table is the one added to dsPdvDta.
                    dtPdvCta = Me.ValidateCalcsCta(dtPdvCta, dtPdvCdx)
                End If

                ' These names are the keys consumers use in dsPdvDta and its copy; PdvPrm and
                ' PdvSuc were otherwise named only in the statistics branch, so they are set here
                ' too.
                dtPdvCdx.TableName = "PdvCdx"
                dtPdvCta.TableName = "PdvCta"
                dtPdvPag.TableName = "PdvPag"
                dtPdvPlu.TableName = "PdvPlu"
                dtPdvPos.TableName = "PdvPos"
                dtPdvEmp.TableName = "PdvEmp"
                dtPdvPrm.TableName = "PdvPrm"
                dtPdvSuc.TableName = "PdvSuc"
                dtPdvMca.TableName = "PdvMca"
                dtRep026.TableName = "Rep026"
                dtRep027.TableName = "Rep027"
                dtRep010.TableName = "Rep010"
                dtPdvTip.TableName = "PdvTip"
                dtPdvIva.TableName = "PdvIva"
                dtPdvLoc.TableName = "PdvLoc"
                dtPdvDat.TableName = "PdvDat"
                dtPdvSku.TableName = "PdvSku"
                dtPdvTbc.TableName = "PdvTbc"
                dtPdvTbt.TableName = "PdvTbt"
                dtPdvTpo.TableName = "PdvTpo"
                dtPluMonExt.TableName = "PluMonExt"
                dtSuperCat.TableName = "salesbysupercategory"
                dtCat.TableName = "salesbycategory"
                dtSubCat.TableName = "salesbysubcategory"
                dtVtaPos.TableName = "salesbypos"
                dtOpeRec.TableName = "operec"
                dtOpeBas.TableName = "opebas"
                dtOpeCdx.TableName = "opecdx"
                dtOpeStk.TableName = "opestk"
                dtOpeGpo.TableName = "opegpo"
                dtOpeIns.TableName = "opeins"

                ' Row counts of the six operations tables are logged to OpeStkGpoDebug.log before
                ' they join the DataSet.
                WriteOpeFile(mPathDocsPdv & "Logs\OpeStkGpoDebug.log", "Antes de Add - operec:" & dtOpeRec.Rows.Count & " opebas:" & dtOpeBas.Rows.Count & " opecdx:" & dtOpeCdx.Rows.Count & " opestk:" & dtOpeStk.Rows.Count & " opegpo:" & dtOpeGpo.Rows.Count & " opeins:" & dtOpeIns.Rows.Count)

                ' Every table is added, including those that stayed empty in this mode, so
                ' consumers always find all names. Adding throws if a table already belongs to
                ' another DataSet or a name repeats.
                dsPdvDta.Tables.Add(dtPdvCdx)
                dsPdvDta.Tables.Add(dtPdvCta)
                dsPdvDta.Tables.Add(dtPdvPag)
                dsPdvDta.Tables.Add(dtPdvPlu)
                dsPdvDta.Tables.Add(dtPdvPos)
                dsPdvDta.Tables.Add(dtPdvEmp)
                dsPdvDta.Tables.Add(dtPdvSuc)
                dsPdvDta.Tables.Add(dtPdvPrm)
                dsPdvDta.Tables.Add(dtPdvMca)
                dsPdvDta.Tables.Add(dtRep026)
                dsPdvDta.Tables.Add(dtRep027)
                dsPdvDta.Tables.Add(dtRep010)
                dsPdvDta.Tables.Add(dtPdvTip)
                dsPdvDta.Tables.Add(dtPdvIva)
                dsPdvDta.Tables.Add(dtPdvLoc)
                dsPdvDta.Tables.Add(dtPdvDat)
                dsPdvDta.Tables.Add(dtPdvSku)
                dsPdvDta.Tables.Add(dtPdvTbc)
                dsPdvDta.Tables.Add(dtPdvTbt)
                dsPdvDta.Tables.Add(dtPdvTpo)
                dsPdvDta.Tables.Add(dtPluMonExt)
                dsPdvDta.Tables.Add(dtSuperCat)
                dsPdvDta.Tables.Add(dtCat)
                dsPdvDta.Tables.Add(dtSubCat)
                dsPdvDta.Tables.Add(dtVtaPos)
                dsPdvDta.Tables.Add(dtOpeRec)
                dsPdvDta.Tables.Add(dtOpeBas)
                dsPdvDta.Tables.Add(dtOpeCdx)
                dsPdvDta.Tables.Add(dtOpeStk)
                dsPdvDta.Tables.Add(dtOpeGpo)
                dsPdvDta.Tables.Add(dtOpeIns)

                ' ReadOnly set by FillSchema is cleared on every column, so values in the returned
                ' copy can be changed.
                For Each dtabla As DataTable In dsPdvDta.Tables
                    For Each col As DataColumn In dtabla.Columns
                        col.ReadOnly = False
                    Next
                Next

                WriteOpeFile(mPathDocsPdv & "Logs\PerfDebug.log", "Loop columnas terminado - PdvCta:" & dtPdvCta.Rows.Count & " PdvCdx:" & dtPdvCdx.Rows.Count & " Rep010:" & dtRep010.Rows.Count)

            End If

            ' DataSet.Copy duplicates schema and rows, so mDsBdPdvData shares no tables with
            ' dsPdvDta; it is replaced only here, after a complete load in either branch.
            mDsBdPdvData = dsPdvDta.Copy

            WriteOpeFile(mPathDocsPdv & "Logs\PerfDebug.log", "mDsBdPdvData copiado - tablas:" & mDsBdPdvData.Tables.Count)

            ' Cleanup applies only to restores. For report 99 with a date the database name is
            ' BDPdv and no folder was created, so nothing is dropped or deleted.
            If Not pBackupDate = "now" Then
                If Not String.IsNullOrEmpty(strBKDatabase) Then
                    ' The comparison with bdpdv keeps the live database from ever being dropped.
                    If strBKDatabase.ToLower <> "bdpdv" Then
                        ' The restored database is dropped by its unique name; the return value is
                        ' not checked.
                        SQLCmdDrop(strBKDatabase)
                    End If

                    ' A failure deleting the extraction folder is ignored, so it cannot turn a
                    ' finished load into False.
                    Try
                        If Directory.Exists(mPathDocsPdv & strRndDir) Then
                            Directory.Delete(mPathDocsPdv & strRndDir, True)
                        End If
                    Catch ex As Exception

                    End Try
                End If
            End If

            WriteOpeFile(mPathDocsPdv & "Logs\PerfDebug.log", "GetDSPdv termina, regresa True")
            Return True
            Exit Function
        Catch ex As Exception
            ' mDllStatus '500' and the flg stage are logged for any exception not caught by an
            ' inner Try.
            mDllStatus = "500"
            WriteErrorLog(mDllStatus & " - flg: " & flg & " - " & ex.Message)

            ' The same cleanup as on success. strBKDatabase is set in both branches before any
            ' read, so a restored database is dropped even when the failure came after the attach.
            If Not String.IsNullOrEmpty(strBKDatabase) Then
                If strBKDatabase.ToLower <> "bdpdv" Then
                    SQLCmdDrop(strBKDatabase)
                End If

                Try
                    If Directory.Exists(mPathDocsPdv & strRndDir) Then
                        Directory.Delete(mPathDocsPdv & strRndDir, True)
                    End If
                Catch ex1 As Exception

                End Try

            End If

            ' CleanDT is called with the report code on every exception path before False is
            ' returned.
            CleanDT(pRepCve)
            Return False
            Exit Function
        End Try

    End Function

End Class
