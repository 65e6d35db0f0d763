' Recomputes per-account totals from detail rows, resets the class-level tables that make up the
' outgoing dataset, and returns that dataset as a JSON response. GetData calls GetPdvData, which
' loads configuration and then calls GetDsPdvData to fill dsPdvDta. GetPdvData serializes dsPdvDta
' to JSON, compresses and Base64-encodes it, and places it in a dataGetResponse that GetData
' serializes again. CleanDT rebuilds dsPdvDta by reference from fresh table fields, so only tables
' filled through those same fields after the call reach the serialized output. Under Option
' Compare Text, `=` between strings ignores case, so "v" and "V" compare equal.
Option Compare Text

Imports System.Data.SQLite
Imports System.ServiceModel
Imports System.Web
Imports Newtonsoft.Json
Imports System.Xml
Imports OtpNet

Partial Public Class Pdv_Data

    ''' <summary>
    ''' Holds the tables that GetPdvData serializes. CleanDT adds the tables to it by reference, so
    ''' filling a field later changes what gets sent.
    ''' </summary>
    Dim dsPdvDta As New DataSet
    Dim dtPdvCta As New DataTable
    Dim dtPdvCdx As New DataTable
    Dim dtPdvPag As New DataTable
    Dim dtPdvPlu As New DataTable
    Dim dtPdvEmp As New DataTable
    Dim dtPdvPrm As New DataTable
    Dim dtPdvSuc As New DataTable
    Dim dtPdvPos As New DataTable
    Dim dtPdvMca As New DataTable
    Dim dtRep026 As New DataTable
    Dim dtRep027 As New DataTable
    Dim dtRep010 As New DataTable
    Dim dtPdvTip As New DataTable
    Dim dtPdvIva As New DataTable
    Dim dtPdvSku As New DataTable
    Dim dtPdvDat As New DataTable
    Dim dtPdvLoc As New DataTable
    Dim dtPdvTbc As New DataTable
    Dim dtPdvTbt As New DataTable
    Dim dtPdvTpo As New DataTable
    Dim davVta As New DataView
    Dim dasVta As New DataSet
    Dim datVta As New DataTable
    Dim dtDiario As New DataTable
    Dim dtSemanal As New DataTable
    Dim dtUltimas4Semanas As New DataTable
    Dim dtMensual As New DataTable
    Dim dtComensales As New DataTable
    Dim dtResumen As New DataTable
    Dim dtAnual As New DataTable
    Dim dtPluMonExt As New DataTable
    Dim dtSuperCat As New DataTable
    Dim dtCat As New DataTable
    Dim dtSubCat As New DataTable
    Dim dtVtaPos As New DataTable
    Dim dtOpeRec As New DataTable
    Dim dtOpeBas As New DataTable
    Dim dtOpeCdx As New DataTable
    Dim dtOpeStk As New DataTable
    Dim dtOpeGpo As New DataTable
    Dim dtOpeIns As New DataTable

    ''' <summary>
    ''' For each open account, sums its non-void, non-88 detail rows with four DataTable.Compute
    ''' filters. Each call scans cdx, so the work grows with accounts times detail rows.
    ''' </summary>
    Public Function ValidateCalcsCta_V1(cta As DataTable, cdx As DataTable) As DataTable
        Try

            ' The writes to the calc columns below would throw ReadOnlyException on columns marked
            ' read-only.
            For Each cols As DataColumn In cta.Columns
                cols.ReadOnly = False
            Next
            For Each y As DataRow In cta.Rows
                Try
                    ' Closed accounts (StaAbi "0") are skipped, and their existing calc values
                    ' stay as they were.
                    If y("PdvCta_StaAbi") = "0" Then Continue For
                    Dim calc As Object = cdx.Compute("Sum(PdvCdx_SubCalc)", "(PdvCdx_Ptr = '" & y("PdvCta_Con") & "' AND PdvCdx_Vod <> 'V' AND PdvCdx_Plu NOT LIKE '88%' )")
                    ' Sum over no matching rows returns DBNull, which becomes 0 here.
                    Dim subcalc As Decimal = If(IsDBNull(calc), 0, calc)
                    calc = cdx.Compute("Sum(PdvCdx_IvaCalc)", "(PdvCdx_Ptr = '" & y("PdvCta_Con") & "' AND PdvCdx_Vod <> 'V' AND PdvCdx_Plu NOT LIKE '88%' )")
                    Dim ivacalc As Decimal = If(IsDBNull(calc), 0, calc)
                    calc = cdx.Compute("Sum(PdvCdx_IepsCalc)", "(PdvCdx_Ptr = '" & y("PdvCta_Con") & "' AND PdvCdx_Vod <> 'V' AND PdvCdx_Plu NOT LIKE '88%' )")
                    Dim iepscalc As Decimal = If(IsDBNull(calc), 0, calc)
                    calc = cdx.Compute("Sum(PdvCdx_DscCalc)", "(PdvCdx_Ptr = '" & y("PdvCta_Con") & "' AND PdvCdx_Vod <> 'V' AND PdvCdx_Plu NOT LIKE '88%' )")
                    Dim dsccalc As Decimal = If(IsDBNull(calc), 0, calc)
                    y("PdvCta_SubCalc") = subcalc
                    y("PdvCta_IvaCalc") = ivacalc
                    y("PdvCta_IepsCalc") = iepscalc
                    y("PdvCta_DscCalc") = dsccalc
                Catch ex As Exception
                    ' A failure on one account is logged with its pointer and account, and the
                    ' loop moves on to the next row.
                    WriteErrorLog("501 - ValidateCalcsCta ptr: " & y("PdvCta_Con") & " cta: " & y("PdvCta_Cta") & " - " & ex.Message, False, Nothing)
                End Try
            Next
        Catch ex As Exception
            ' An outer failure marks the status as 500 but still returns cta, which may be partly
            ' updated.
            mDllStatus = "500"
            WriteErrorLog(mDllStatus & " - ValidateCalcsCta - " & ex.Message, False, Nothing)
        End Try
        Return cta
    End Function
    ''' <summary>
    ''' Gives the same totals as ValidateCalcsCta_V1 in a single pass over cdx: details are grouped
    ''' by pointer first, then the group totals are copied onto each open account. Example: pointer
    ''' "A" has SubCalc rows 100 and 50, a voided row of 30 and a PLU 880 row of 20, so
    ''' PdvCta_SubCalc becomes 150.
    ''' </summary>
    Public Function ValidateCalcsCta(cta As DataTable, cdx As DataTable) As DataTable
        Try

            For Each cols As DataColumn In cta.Columns
                cols.ReadOnly = False
            Next

            ' Dictionary uses ordinal, case-sensitive keys, so "a1" and "A1" form separate groups
            ' even under Option Compare Text.
            Dim agrupaciones As New Dictionary(Of String, Totales)

            For Each filaCdx As DataRow In cdx.Rows
                Try
                    ' Uses `=` on strings, so it is case-insensitive here and skips both "V" and
                    ' "v".
                    If filaCdx("PdvCdx_Vod").ToString() = "V" Then Continue For
                    If filaCdx("PdvCdx_Plu").ToString().StartsWith("88") Then Continue For

                    Dim ptr As String = filaCdx("PdvCdx_Ptr").ToString()
                    If Not agrupaciones.ContainsKey(ptr) Then agrupaciones(ptr) = New Totales

                    With agrupaciones(ptr)
                        ' DBNull amounts count as 0. If a later conversion in this block throws,
                        ' the amounts added before it stay in the group.
                        .SubCalc += Convert.ToDecimal(If(IsDBNull(filaCdx("PdvCdx_SubCalc")), 0, filaCdx("PdvCdx_SubCalc")))
                        .IvaCalc += Convert.ToDecimal(If(IsDBNull(filaCdx("PdvCdx_IvaCalc")), 0, filaCdx("PdvCdx_IvaCalc")))
                        .IepsCalc += Convert.ToDecimal(If(IsDBNull(filaCdx("PdvCdx_IepsCalc")), 0, filaCdx("PdvCdx_IepsCalc")))
                        .DscCalc += Convert.ToDecimal(If(IsDBNull(filaCdx("PdvCdx_DscCalc")), 0, filaCdx("PdvCdx_DscCalc")))
                    End With
                Catch ex As Exception
                    ' A detail row that fails is logged and skipped, and grouping goes on with the
                    ' next row.
                    SubsFunc_Generic.WriteErrorLog("502 - Error en agrupación cdx - " & ex.Message, False, Nothing)
                End Try
            Next

            For Each y As DataRow In cta.Rows
                Try
                    If y("PdvCta_StaAbi").ToString() = "0" Then Continue For

                    Dim ptr As String = y("PdvCta_Con").ToString()

                    ' An open account with no detail rows in any group gets all four totals set to
                    ' 0, the same result V1 gives from a DBNull sum.
                    If agrupaciones.ContainsKey(ptr) Then
                        Dim t = agrupaciones(ptr)
                        y("PdvCta_SubCalc") = t.SubCalc
                        y("PdvCta_IvaCalc") = t.IvaCalc
                        y("PdvCta_IepsCalc") = t.IepsCalc
                        y("PdvCta_DscCalc") = t.DscCalc
                    Else
                        y("PdvCta_SubCalc") = 0
                        y("PdvCta_IvaCalc") = 0
                        y("PdvCta_IepsCalc") = 0
                        y("PdvCta_DscCalc") = 0
                    End If
                Catch ex As Exception
                    WriteErrorLog("501 - ValidateCalcsCta ptr: " & y("PdvCta_Con") & " cta: " & y("PdvCta_Cta") & " - " & ex.Message, False, Nothing)
                End Try
            Next
        Catch ex As Exception
            mDllStatus = "500"
            WriteErrorLog(mDllStatus & " - ValidateCalcsCta - " & ex.Message, False, Nothing)
        End Try
        Return cta
    End Function

    ''' <summary>
    ''' Replaces every listed table with a new empty one and registers the set for the given report
    ''' in a new dsPdvDta. A DataTable can belong to only one DataSet, so both the tables and the
    ''' dataset are recreated.
    ''' </summary>
    Public Sub CleanDT(ByVal repNum As String)
        'clean datasets first
        dsPdvDta = New DataSet
        ' Copies are taken before the reset because the fields are replaced just below.
        Dim dtPdvPrmTmp As DataTable = dtPdvPrm.Copy
        Dim dtPdvSucTmp As DataTable = dtPdvSuc.Copy
        'clean datatables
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
        ' PdvPrm and PdvSuc are emptied here. For report 99 their rows survive only in the copies
        ' made above.
        dtPdvPrm = New DataTable
        dtPdvSuc = New DataTable
        dtPdvIva = New DataTable
        dtPdvLoc = New DataTable
        dtPdvDat = New DataTable
        dtPdvSku = New DataTable
        dtSubCat = New DataTable
        dtCat = New DataTable
        dtSuperCat = New DataTable
        'dataset to send
        If repNum = "99" Then 'diario
            ' TableName becomes the property name for each table when Newtonsoft serializes the
            ' DataSet. The order of Add sets the order of the tables in the JSON.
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
            ' In this branch the copies are registered, not the fields, so anything later written
            ' to dtPdvPrm or dtPdvSuc does not reach the dataset.
            dtPdvPrmTmp.TableName = "PdvPrm"
            dsPdvDta.Tables.Add(dtPdvPrmTmp)
            dtPdvSucTmp.TableName = "PdvSuc"
            dsPdvDta.Tables.Add(dtPdvSucTmp)
        Else
            ' Every report other than "99" gets the nineteen detail, catalog and category tables.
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
            dtPdvIva.TableName = "PdvIva"
            dtPdvLoc.TableName = "PdvLoc"
            dtPdvDat.TableName = "PdvDat"
            dtPdvSku.TableName = "PdvSku"
            dtSubCat.TableName = "salesbysubcategory"
            dtCat.TableName = "salesbycategory"
            dtSuperCat.TableName = "salesbysupercategory"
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
            dsPdvDta.Tables.Add(dtPdvIva)
            dsPdvDta.Tables.Add(dtPdvLoc)
            dsPdvDta.Tables.Add(dtPdvDat)
            dsPdvDta.Tables.Add(dtPdvSku)
            dsPdvDta.Tables.Add(dtSuperCat)
            dsPdvDta.Tables.Add(dtCat)
            dsPdvDta.Tables.Add(dtSubCat)
        End If
    End Sub

    ''' <summary>
    ''' The result is JSON of a dataGetResponse whose datasetPdv field itself holds compressed,
    ''' Base64-encoded JSON of the dataset.
    ''' </summary>
    Public Async Function GetData(ByVal repNum As String) As Task(Of String)
        Dim dataString As String
        Dim pdvData = Await GetPdvData(repNum)

        dataString = JsonConvert.SerializeObject(pdvData, Newtonsoft.Json.Formatting.Indented)
        Return dataString
    End Function

    Private Async Function GetPdvData(ByVal repNum As String) As Task(Of dataGetResponse)
        Dim sw As New Stopwatch
        sw.Start()
        Dim response As New dataGetResponse
        Dim dataString As String
        Dim jsonString As String

        ' If configuration cannot be read, the response carries status 500 and no dataset.
        If Not Await ReadCFGJSONFile(True, "", False) Then
            mDllStatus = "500"
            WriteErrorLog(mDllStatus & " - " & mDllMsg, False, Nothing)
            response.status = mDllStatus
            Return response
        End If

        ' On failure the status is 500, nothing else is logged here, and datasetPdv stays unset.
        If Await GetDsPdvData(repNum, False, "%", "now", "", False) Then
            jsonString = JsonConvert.SerializeObject(dsPdvDta, Newtonsoft.Json.Formatting.Indented)
        Else
            mDllStatus = "500"
            response.status = mDllStatus
            Return response
        End If

        ' CompressString yields bytes, and Base64 turns them into text that fits in the JSON
        ' field.
        dataString = Convert.ToBase64String(CompressString(jsonString))
        response.datasetPdv = dataString
        response.status = "200"
        sw.Stop()
        ' Elapsed milliseconds are zero-padded to eight digits, for example 153 becomes
        ' "00000153". Only successful calls reach this log line.
        WriteDebugLog("IP ADDR: " & mIp & " -- Function GET PdvData: " & repNum & " Time Elapsed: " & sw.ElapsedMilliseconds.ToString.PadLeft(8, "0"c) & " ms")
        Return response
    End Function
End Class
