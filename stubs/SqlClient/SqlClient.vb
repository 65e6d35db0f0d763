' Stand-in for SQL Server, which can't run here: the System.Data.SqlClient members that the
' programs call, handing the statements to SQLite (Mono.Data.Sqlite). Server=<folder> with
' database=<name> is the file <folder>/<name>.db; without a database the connection is the server
' itself, for the attach and drop statements. The T-SQL that the programs send is turned into
' SQLite's by TSqlToSqlite.
Imports System.IO
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace Global.System.Data.SqlClient

    Friend Class SqlConnection
        Implements IDisposable

        Friend ReadOnly Folder As String = String.Empty
        Friend ReadOnly Database As String = String.Empty
        Friend Sqlite As SqliteConnection

        Public Sub New(ByVal connectionString As String)
            For Each part As String In connectionString.Split(";"c)
                Dim kv As String() = part.Split("="c)
                If kv.Length < 2 Then Continue For
                Select Case kv(0).Trim.ToLower
                    Case "server", "data source" : Folder = kv(1).Trim.Replace("\"c, Path.DirectorySeparatorChar)
                    Case "database", "initial catalog" : Database = kv(1).Trim
                End Select
            Next
        End Sub

        Friend ReadOnly Property FilePath As String
            Get
                Return Path.Combine(Folder, Database & ".db")
            End Get
        End Property

        Public Sub Open()
            If Sqlite IsNot Nothing Then Return
            If Database <> "" AndAlso Not File.Exists(FilePath) Then
                Throw New InvalidOperationException("Cannot open database """ & Database & """ requested by the login. The login failed.")
            End If
            Sqlite = New SqliteConnection("Data Source=" & If(Database = "", ":memory:", FilePath) & ";Version=3")
            Sqlite.Open()
        End Sub

        Public Function OpenAsync() As Task
            Open()
            Return Task.CompletedTask
        End Function

        Public Sub Close()
            If Sqlite Is Nothing Then Return
            Sqlite.Dispose()
            Sqlite = Nothing
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub
    End Class

    Friend Class SqlParameter
        Public ParameterName As String
        Public Value As Object
    End Class

    Friend Class SqlParameterCollection
        Inherits List(Of SqlParameter)

        Public Overloads Function Add(ByVal name As String, ByVal type As SqlDbType) As SqlParameter
            Dim p As New SqlParameter With {.ParameterName = name}
            Add(p)
            Return p
        End Function

        Public Function AddWithValue(ByVal name As String, ByVal value As Object) As SqlParameter
            Dim p As SqlParameter = Add(name, SqlDbType.Variant)
            p.Value = value
            Return p
        End Function
    End Class

    Friend Class SqlCommand
        Implements IDisposable

        Public Property Connection As SqlConnection
        Public Property CommandText As String
        Public Property CommandType As CommandType = CommandType.Text
        Public ReadOnly Property Parameters As New SqlParameterCollection

        Public Sub New()
        End Sub

        Public Sub New(ByVal sql As String, ByVal conn As SqlConnection)
            CommandText = sql
            Connection = conn
        End Sub

        ' The SQLite command for the statement, with this command's parameters.
        Friend Function ToSqlite(ByVal sql As String) As SqliteCommand
            Dim cmd As New SqliteCommand(TSqlToSqlite(sql), Connection.Sqlite)
            For Each p As SqlParameter In Parameters
                cmd.Parameters.AddWithValue(p.ParameterName, If(p.Value, DBNull.Value))
            Next
            Return cmd
        End Function

        Private Function Value(ByVal name As String) As String
            Return CStr(Parameters.Find(Function(p) p.ParameterName = name).Value)
        End Function

        Public Function ExecuteNonQuery() As Integer
            ' The database DDL: attach a restored file under a name, drop a database.
            If Regex.IsMatch(CommandText, "^\s*EXEC\s+sp_attach_db\b", RegexOptions.IgnoreCase) Then
                File.Copy(Value("@filename1").Replace("\"c, Path.DirectorySeparatorChar),
                          Path.Combine(Connection.Folder, Value("@dbname") & ".db"))
                Return -1
            End If
            Dim drop As Match = Regex.Match(CommandText, "^\s*DROP\s+DATABASE\s+\[(.+)\]\s*$", RegexOptions.IgnoreCase)
            If drop.Success Then
                File.Delete(Path.Combine(Connection.Folder, drop.Groups(1).Value.Replace("]]", "]") & ".db"))
                Return -1
            End If
            Using cmd As SqliteCommand = ToSqlite(CommandText)
                Return cmd.ExecuteNonQuery()
            End Using
        End Function

        Public Function ExecuteScalar() As Object
            ' IF NOT EXISTS (query) BEGIN ... END ELSE BEGIN ... END: the block that the condition
            ' picks runs, and its last SELECT gives the value.
            Dim batch As Match = Regex.Match(CommandText, "^\s*IF\s+NOT\s+EXISTS\s*\((.*?)\)\s*BEGIN(.*?)END\s*ELSE\s*BEGIN(.*?)END\s*$",
                                             RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            If batch.Success Then
                Using cond As SqliteCommand = ToSqlite("SELECT EXISTS (" & batch.Groups(1).Value & ")")
                    Using cmd As SqliteCommand = ToSqlite(batch.Groups(If(CLng(cond.ExecuteScalar()) = 0, 2, 3)).Value)
                        Return cmd.ExecuteScalar()
                    End Using
                End Using
            End If
            Using cmd As SqliteCommand = ToSqlite(CommandText)
                Return cmd.ExecuteScalar()
            End Using
        End Function

        Public Function ExecuteScalarAsync() As Task(Of Object)
            Return Task.FromResult(ExecuteScalar())
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Friend Class SqlDataAdapter
        Implements IDisposable

        Public Property SelectCommand As SqlCommand

        Public Sub New(ByVal cmd As SqlCommand)
            SelectCommand = cmd
        End Sub

        Public Sub New(ByVal sql As String, ByVal conn As SqlConnection)
            SelectCommand = New SqlCommand(sql, conn)
        End Sub

        ' Runs the action on an adapter over the open connection, opening and closing it when it
        ' was closed, as SqlDataAdapter does.
        Private Function Run(Of T)(ByVal action As Func(Of SqliteDataAdapter, T)) As T
            Dim conn As SqlConnection = SelectCommand.Connection
            Dim wasClosed As Boolean = conn.Sqlite Is Nothing
            conn.Open()
            Try
                Using cmd As SqliteCommand = SelectCommand.ToSqlite(SelectCommand.CommandText)
                    Using sda As New SqliteDataAdapter(cmd)
                        Return action(sda)
                    End Using
                End Using
            Finally
                If wasClosed Then conn.Close()
            End Try
        End Function

        Public Function Fill(ByVal dt As DataTable) As Integer
            Dim n As Integer = Run(Function(sda) sda.Fill(dt))
            ' SQLite gives a computed column no type, where SQL Server types the sums and counts of
            ' these queries as numbers: an empty result keeps that type.
            If dt.Rows.Count = 0 Then
                For Each c As DataColumn In dt.Columns
                    If c.DataType Is GetType(Object) Then c.DataType = GetType(Decimal)
                Next
            End If
            Return n
        End Function

        Public Function Fill(ByVal ds As DataSet, ByVal srcTable As String) As Integer
            Return Run(Function(sda) sda.Fill(ds, srcTable))
        End Function

        Public Function FillSchema(ByVal dt As DataTable, ByVal type As SchemaType) As DataTable
            Return Run(Function(sda) sda.FillSchema(dt, type))
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Friend Module TSql

        ''' <summary>
        ''' Turns the T-SQL that the programs send into SQLite's, and nothing else.
        ''' </summary>
        Friend Function TSqlToSqlite(ByVal sql As String) As String
            Dim ic As RegexOptions = RegexOptions.IgnoreCase
            sql = Regex.Replace(sql, "\bdbo\.", "", ic)
            sql = Regex.Replace(sql, "\{\s*fn\s+(\w+\s*\([^()]*\))\s*\}", "$1", ic)
            sql = Regex.Replace(sql, "\bSET\s+DATEFIRST\s+1\s*;", "", ic)
            ' SQL Server keeps the fractions when it divides these DECIMAL values; SQLite divides two
            ' whole ones as integers.
            sql = sql.Replace("/", "* 1.0 /")
            sql = Regex.Replace(sql, "\bDAYOFYEAR\s*\(([^()]*)\)", "CAST(strftime('%j', $1) AS INTEGER)", ic)
            sql = Regex.Replace(sql, "\bDAY\s*\(([^()]*)\)", "CAST(strftime('%d', $1) AS INTEGER)", ic)
            sql = Regex.Replace(sql, "\bMONTH\s*\(([^()]*)\)", "CAST(strftime('%m', $1) AS INTEGER)", ic)
            ' Weeks start on Monday and week 1 holds January 1.
            sql = Regex.Replace(sql, "\bWEEK\s*\(([^()]*)\)",
                                "((CAST(strftime('%j', $1) AS INTEGER) + (CAST(strftime('%w', $1, 'start of year') AS INTEGER) + 6) % 7 - 1) / 7 + 1)", ic)
            sql = Regex.Replace(sql, "('[^']*')\s*\+", "$1 ||")
            sql = Regex.Replace(sql, "\bISNULL\s*\(", "IFNULL(", ic)
            sql = Regex.Replace(sql, "\bVARCHAR\s*\(\s*MAX\s*\)", "TEXT", ic)
            ' CAST to DECIMAL(p,s) rounds to s places.
            sql = Regex.Replace(sql, "\bCAST\s*\(((?>[^()]|\((?<n>)|\)(?<-n>))*(?(n)(?!)))\s+AS\s+DECIMAL\s*\(\s*(\d+)\s*,\s*(\d+)\s*\)\s*\)",
                                "CAST(ROUND($1, $3) AS DECIMAL($2,$3))", ic)
            sql = Regex.Replace(sql, "\bINFORMATION_SCHEMA\.COLUMNS\b",
                                "(SELECT 'dbo' AS TABLE_SCHEMA, m.name || '' AS TABLE_NAME, p.name || '' AS COLUMN_NAME FROM sqlite_master AS m, pragma_table_info(m.name) AS p WHERE m.type = 'table')", ic)
            Return sql
        End Function

    End Module

End Namespace
