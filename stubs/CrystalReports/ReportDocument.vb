' Stand-in for the report engine, a renderer that can't be had here: the members that
' GetPdvBase64StringPDF and LoadCrystal call. Load needs the .rpt file to exist (the templates are
' blank placeholders); the export is a plain PDF whose text is the parameters and the rows of the
' tables handed in, the main table first and then each subreport's.
Imports System.IO
Imports System.Text
Imports CrystalDecisions.Shared

Namespace Global.CrystalDecisions.Shared

    Friend Enum OpenReportMethod
        OpenReportByDefault
        OpenReportByTempCopy
    End Enum

    Friend Enum ExportFormatType
        PortableDocFormat
    End Enum

End Namespace

Namespace Global.CrystalDecisions.CrystalReports.Engine

    Friend Class PrintOptions
        Public Property PrinterName As String = String.Empty
    End Class

    Friend Class Subreports
        Private ReadOnly items As New List(Of KeyValuePair(Of String, ReportDocument))

        Public ReadOnly Property Item(ByVal name As String) As ReportDocument
            Get
                Dim found = items.Find(Function(kv) kv.Key = name)
                ' An unknown name here creates, stores and returns an empty subreport already
                ' marked loaded, whereas the engine's collection only holds the subreports the
                ' report defines.
                If found.Value IsNot Nothing Then Return found.Value
                Dim sub1 As New ReportDocument With {.loaded = True}
                items.Add(New KeyValuePair(Of String, ReportDocument)(name, sub1))
                Return sub1
            End Get
        End Property

        Friend ReadOnly Property All As List(Of KeyValuePair(Of String, ReportDocument))
            Get
                Return items
            End Get
        End Property
    End Class

    Friend Class ReportDocument
        Implements IDisposable

        Friend loaded As Boolean = False
        Private source As DataTable
        Private ReadOnly params As New List(Of String)

        Public ReadOnly Property Subreports As New Subreports
        Public ReadOnly Property PrintOptions As New PrintOptions

        Public Sub Load(ByVal filename As String, Optional ByVal method As OpenReportMethod = OpenReportMethod.OpenReportByDefault)
            If Not File.Exists(filename) Then Throw New IOException("Load report failed: " & filename)
            loaded = True
        End Sub

        Private Sub CheckLoaded()
            If Not loaded Then Throw New InvalidOperationException("Load report failed.")
        End Sub

        Public Sub SetDataSource(ByVal dt As DataTable)
            CheckLoaded()
            source = dt
        End Sub

        Public Sub SetParameterValue(ByVal name As String, ByVal value As Object)
            CheckLoaded()
            ' Any name is accepted and simply recorded as text here, while the engine matches the
            ' name against the report's defined parameters.
            params.Add(name & ": " & Convert.ToString(value))
        End Sub

        ' The text lines of the export: parameters, then the rows of each table.
        Private Sub AddLines(ByVal lines As List(Of String))
            lines.AddRange(params)
            If source IsNot Nothing Then
                lines.Add(String.Join(" | ", source.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName)))
                For Each r As DataRow In source.Rows
                    If r.RowState = DataRowState.Deleted Then Continue For
                    lines.Add(String.Join(" | ", r.ItemArray.Select(Function(v) Convert.ToString(v))))
                Next
            End If
            For Each kv In Subreports.All
                lines.Add("[" & kv.Key & "]")
                kv.Value.AddLines(lines)
            Next
        End Sub

        ''' <summary>
        ''' The format argument is ignored, and the result is always this text PDF rather than a
        ''' rendering of the report's layout.
        ''' </summary>
        Public Function ExportToStream(ByVal format As ExportFormatType) As Stream
            CheckLoaded()
            Dim lines As New List(Of String)
            AddLines(lines)
            Return New MemoryStream(Pdf(lines))
        End Function

        Public Sub ExportToDisk(ByVal format As ExportFormatType, ByVal filename As String)
            Using s As Stream = ExportToStream(format)
                Using f As FileStream = File.Create(filename)
                    s.CopyTo(f)
                End Using
            End Using
        End Sub

        ' A PDF of Helvetica text, 60 lines a page.
        Private Shared Function Pdf(ByVal lines As List(Of String)) As Byte()
            Dim enc As Encoding = Encoding.GetEncoding("iso-8859-1")
            Dim pages As New List(Of String)
            For i As Integer = 0 To Math.Max(lines.Count - 1, 0) Step 60
                Dim sb As New StringBuilder("BT /F1 9 Tf 11 TL 30 810 Td" & vbLf)
                For Each l As String In lines.Skip(i).Take(60)
                    sb.Append("(" & l.Replace("\", "\\").Replace("(", "\(").Replace(")", "\)") & ") Tj T*" & vbLf)
                Next
                pages.Add(sb.Append("ET").ToString)
            Next
            Dim objs As New List(Of String) From {
                "<< /Type /Catalog /Pages 2 0 R >>",
                "<< /Type /Pages /Count " & pages.Count & " /Kids [" &
                    String.Join(" ", Enumerable.Range(0, pages.Count).Select(Function(n) (4 + 2 * n) & " 0 R")) & "] >>",
                "<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica /Encoding /WinAnsiEncoding >>"}
            For n As Integer = 0 To pages.Count - 1
                objs.Add("<< /Type /Page /Parent 2 0 R /MediaBox [0 0 595 842] /Resources << /Font << /F1 3 0 R >> >> /Contents " & (5 + 2 * n) & " 0 R >>")
                objs.Add("<< /Length " & enc.GetByteCount(pages(n)) & " >>" & vbLf & "stream" & vbLf & pages(n) & vbLf & "endstream")
            Next
            Dim ms As New MemoryStream
            Dim offsets As New List(Of Long)
            Dim write = Sub(t As String)
                            Dim b As Byte() = enc.GetBytes(t)
                            ms.Write(b, 0, b.Length)
                        End Sub
            write("%PDF-1.4" & vbLf)
            For n As Integer = 0 To objs.Count - 1
                offsets.Add(ms.Position)
                write((n + 1) & " 0 obj" & vbLf & objs(n) & vbLf & "endobj" & vbLf)
            Next
            Dim xref As Long = ms.Position
            write("xref" & vbLf & "0 " & (objs.Count + 1) & vbLf & "0000000000 65535 f " & vbLf)
            For Each o As Long In offsets
                write(o.ToString("0000000000") & " 00000 n " & vbLf)
            Next
            write("trailer" & vbLf & "<< /Size " & (objs.Count + 1) & " /Root 1 0 R >>" & vbLf & "startxref" & vbLf & xref & vbLf & "%%EOF")
            Return ms.ToArray
        End Function

        ''' <summary>
        ''' Close and Dispose do nothing in this stub, whereas the engine's versions release the
        ''' loaded report.
        ''' </summary>
        Public Sub Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
