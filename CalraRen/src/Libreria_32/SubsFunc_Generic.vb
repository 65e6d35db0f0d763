Imports System.IO
Imports System.IO.Compression
Imports System.Text
Imports System.Data.SqlClient
Imports Newtonsoft.Json.Linq

Namespace Libreria_32

    Public Module SubsFunc_Generic

        ''' <summary>
        ''' Reads the JSON configuration into Vars. pLogError: a failure is also written to the
        ''' error log. pCfgFile: the file to read; "" reads PdvCfg.json beside the running assembly.
        ''' pLogDebug: the name of the file read is written to the debug log. Returns False, with the
        ''' reason in mDllMsg, when the file is missing or can't be read.
        ''' </summary>
        Public Function ReadCFGJSONFile(ByVal pLogError As Boolean, ByVal pCfgFile As String, ByVal pLogDebug As Boolean) As Task(Of Boolean)
            Dim strFile As String = pCfgFile
            If String.IsNullOrEmpty(strFile) Then
                strFile = AssemblyDir & "PdvCfg.json"
            End If
            Try
                Dim cfg As JObject = JObject.Parse(File.ReadAllText(strFile))
                ' Folders are taken from the program's folder unless they are absolute.
                Dim folder = Function(key As String) Path.Combine(AssemblyDir, If(CStr(cfg(key)), ""))
                mPathDocsPdv = folder("PathDocsPdv")
                mPathDocs = folder("PathDocs")
                mStrImpresorReportes = If(CStr(cfg("ImpresorReportes")), "")
                uid = If(CStr(cfg("Uid")), "")
                pwd = If(CStr(cfg("Pwd")), "")
                mIntSQLTimeOut = If(CType(cfg("SQLTimeOut"), Integer?), 30)
                mStrBDDatConn = ServerConn(CStr(cfg("DatSvrSQL")), If(CStr(cfg("BDDat")), ""))
                mStrPdvSvrSQL = If(CStr(cfg("PdvSvrSQL")), "")
                mIntSucSis = If(CType(cfg("SucSis"), Integer?), 1)
                mIntReportsSucBdPdv = If(CType(cfg("ReportsSucBdPdv"), Integer?), 0)
                mStrAnvSvrSQL = If(CStr(cfg("AnvSvrSQL")), "")
                mStrAnvLic = If(CStr(cfg("AnvLic")), "")
                mStrBDAnv = If(CStr(cfg("BDAnv")), "")
                mStrBDAnvConn = ServerConn(mStrAnvSvrSQL, mStrBDAnv)
                mStrOpeSvrSQL = If(CStr(cfg("OpeSvrSQL")), "")
                mStrBDOpe = If(CStr(cfg("BDOpe")), "")
                mStrBDOpeConn = ServerConn(mStrOpeSvrSQL, mStrBDOpe)
                mStrSierraBDBakPath = folder("SierraBDBakPath")
                mStrSierraBDBakCsPath = folder("SierraBDBakCsPath")
                mStrAesKey = If(CStr(cfg("AesKey")), "")
                mStrAesIV = If(CStr(cfg("AesIV")), "")
                If pLogDebug Then WriteDebugLog("Configuracion leida de " & strFile)
                Return Task.FromResult(True)
            Catch ex As Exception
                mDllMsg = "Error en configuracion " & strFile & " - " & ex.Message
                If pLogError Then WriteErrorLog(mDllMsg)
                Return Task.FromResult(False)
            End Try
        End Function

        ''' <summary>
        ''' Appends the line to Logs\&lt;program&gt;_Error.log. pDebugLog: the line goes to the debug
        ''' log too. The exception, when given, follows the text.
        ''' </summary>
        Public Sub WriteErrorLog(ByVal str As String, Optional ByVal pDebugLog As Boolean = False, Optional ByVal ex As Exception = Nothing)
            If ex IsNot Nothing Then str = str & " - " & ex.ToString
            WriteOpeFile(mPathDocsPdv & "Logs\" & Reflection.Assembly.GetExecutingAssembly.GetName.Name & "_Error.log", str)
            If pDebugLog Then WriteDebugLog(str)
        End Sub

        Public Sub WriteDebugLog(ByVal str As String)
            WriteOpeFile(mPathDocsPdv & "Logs\" & Reflection.Assembly.GetExecutingAssembly.GetName.Name & "_Debug.log", str)
        End Sub

        ''' <summary>
        ''' Appends "&lt;&lt;- timestamp -&gt;&gt; text" to the file, creating its folder. Never throws.
        ''' </summary>
        Public Sub WriteOpeFile(ByVal strFile As String, ByVal str As String)
            Try
                Directory.CreateDirectory(Path.GetDirectoryName(strFile))
                Dim ts As String = DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss:ffff")
                Using sw As New StreamWriter(strFile, True)
                    sw.WriteLine("<<- " & ts & " ->> " & str)
                End Using
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' GZip of the UTF-8 text.
        ''' </summary>
        Public Function CompressString(ByVal str As String) As Byte()
            Using ms As New MemoryStream
                Using gz As New GZipStream(ms, CompressionMode.Compress)
                    Dim b As Byte() = Encoding.UTF8.GetBytes(str)
                    gz.Write(b, 0, b.Length)
                End Using
                Return ms.ToArray
            End Using
        End Function

        Public Function DecompressString(ByVal bytes As Byte()) As String
            Using gz As New GZipStream(New MemoryStream(bytes), CompressionMode.Decompress)
                Using sr As New StreamReader(gz, Encoding.UTF8)
                    Return sr.ReadToEnd
                End Using
            End Using
        End Function

        ''' <summary>
        ''' Adds the placeholder row to an empty table: strings empty, dates now, Decimal and Int32
        ''' zero.
        ''' </summary>
        Public Function NewDataTableBlankRow(ByVal dt As DataTable) As DataTable
            Dim row As DataRow = dt.NewRow()
            For index As Integer = 0 To dt.Columns.Count - 1
                Select Case dt.Columns(index).DataType.ToString()
                    Case "System.String" : row(index) = String.Empty
                    Case "System.DateTime" : row(index) = Date.Now
                    Case "System.Decimal", "System.Int32" : row(index) = 0
                End Select
            Next
            dt.Rows.InsertAt(row, dt.Rows.Count)
            Return dt
        End Function

        ''' <summary>
        ''' The rows keyed by the text of the column; the first row of a key wins.
        ''' </summary>
        Public Function BuildIndex(ByVal dt As DataTable, ByVal col As Integer) As Dictionary(Of String, DataRow)
            Dim idx As New Dictionary(Of String, DataRow)
            For Each r As DataRow In dt.Rows
                Dim key As String = r(col).ToString
                If Not idx.ContainsKey(key) Then idx(key) = r
            Next
            Return idx
        End Function

        ' The connection string in the form the code builds its own; without a database, the server.
        Private Function ServerConn(ByVal strServer As String, ByVal strDatabase As String) As String
            Return "Server=" & strServer & ";uid=" & uid & ";pwd=" & pwd & If(strDatabase = "", "", ";database=" & strDatabase) & ";Connection Timeout=" & mIntSQLTimeOut
        End Function

        ''' <summary>
        ''' True when a connection to the database opens.
        ''' </summary>
        Public Function CheckDatabaseExists(ByVal strServer As String, ByVal strDatabase As String) As Boolean
            Try
                Using cnn As New SqlConnection(ServerConn(strServer, strDatabase))
                    cnn.Open()
                    cnn.Close()
                End Using
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Attaches the database file (*.mdf) restored into strFolder under the name strDatabase.
        ''' </summary>
        Public Function SqlCmdAttach(ByVal strDatabase As String, ByVal strFolder As String) As Boolean
            Try
                Dim strFile As String = Directory.GetFiles(strFolder, "*.mdf", SearchOption.AllDirectories)(0)
                Using cnn As New SqlConnection(ServerConn(mStrPdvSvrSQL, ""))
                    Using cmd As New SqlCommand("EXEC sp_attach_db @dbname = @dbname, @filename1 = @filename1", cnn)
                        cmd.Parameters.AddWithValue("@dbname", strDatabase)
                        cmd.Parameters.AddWithValue("@filename1", strFile)
                        cnn.Open()
                        cmd.ExecuteNonQuery()
                    End Using
                End Using
                Return True
            Catch ex As Exception
                WriteErrorLog("SqlCmdAttach " & strDatabase, False, ex)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Drops the database. True when it is gone afterwards, also when it never existed.
        ''' </summary>
        Public Function SQLCmdDrop(ByVal strDatabase As String) As Boolean
            If Not CheckDatabaseExists(mStrPdvSvrSQL, strDatabase) Then Return True
            Try
                Using cnn As New SqlConnection(ServerConn(mStrPdvSvrSQL, ""))
                    Using cmd As New SqlCommand("DROP DATABASE [" & strDatabase.Replace("]", "]]") & "]", cnn)
                        cnn.Open()
                        cmd.ExecuteNonQuery()
                    End Using
                End Using
            Catch ex As Exception
                WriteErrorLog("SQLCmdDrop " & strDatabase, False, ex)
            End Try
            Return Not CheckDatabaseExists(mStrPdvSvrSQL, strDatabase)
        End Function

        ''' <summary>
        ''' Extracts strZipname into strTargetDir with the z7za.exe beside the assembly; strFiles, when
        ''' given, starts with a space. The folder goes without its last separator, which would escape
        ''' the closing quote. False when z7za.exe is missing or can't run; the exit code
        ''' is kept in mExitCode.
        ''' </summary>
        Public Function Extract7zLocal(ByVal strZipname As String, ByVal strTargetDir As String, Optional ByVal strFiles As String = "") As Boolean
            Try
                If Not File.Exists(AssemblyDir & "z7za.exe") Then Return False
                Dim pr As New Process
                pr.StartInfo.FileName = AssemblyDir & "z7za.exe"
                pr.StartInfo.Arguments = "-y -bb3 x -r " & ControlChars.Quote & strZipname & ControlChars.Quote &
                    " -o" & ControlChars.Quote & strTargetDir.TrimEnd("\"c, "/"c) & ControlChars.Quote & strFiles
                pr.StartInfo.UseShellExecute = False
                pr.StartInfo.RedirectStandardOutput = True
                pr.StartInfo.RedirectStandardError = True
                pr.StartInfo.CreateNoWindow = True
                pr.Start()
                Dim errTask = pr.StandardError.ReadToEndAsync()
                mStr7zMsg = pr.StandardOutput.ReadToEnd
                mStr7zMsgError = errTask.Result
                pr.WaitForExit()
                mExitCode = pr.ExitCode
                pr.Close()
                Return True
            Catch ex As Exception
                WriteErrorLog("Extract7zLocal " & strZipname, False, ex)
                Return False
            End Try
        End Function

    End Module

End Namespace
