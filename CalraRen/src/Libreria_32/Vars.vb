Imports Newtonsoft.Json

Namespace Libreria_32

    ''' <summary>
    ''' Settings and shared state. ReadCFGJSONFile fills the settings from the configuration file;
    ''' the rest is set by the code that uses it.
    ''' </summary>
    Public Module Vars

        ' Folder of the running program, set by Main.
        Public CurrentDir As String = String.Empty

        ' Folder of this assembly, with a separator at its end.
        Public ReadOnly AssemblyDir As String = IO.Path.GetDirectoryName(New Uri(Reflection.Assembly.GetExecutingAssembly().CodeBase).LocalPath) & IO.Path.DirectorySeparatorChar

        ' Root of data, logs and reports; it ends with a separator. Until the configuration is read
        ' it is the folder of this assembly.
        Public mPathDocsPdv As String = AssemblyDir
        Public mPathDocs As String = AssemblyDir

        ' Numbers with decimals are read as Decimal.
        Public JSONDecimalSettings As New JsonSerializerSettings With {.FloatParseHandling = FloatParseHandling.Decimal}

        Public mStrImpresorReportes As String = String.Empty
        Public mStrBDDatConn As String = String.Empty

        Public mStr7zMsg As String = String.Empty
        Public mStr7zMsgError As String = String.Empty
        Public mExitCode As Integer = 0

        Public mDllStatus As String = String.Empty
        Public mDllMsg As String = String.Empty
        ' Address of the caller, set by the host.
        Public mIp As String = String.Empty
        Public mDsBdPdvData As New DataSet

        Public mStrBDRepConn As String = String.Empty
        Public mStrPdvSvrSQL As String = String.Empty
        Public uid As String = String.Empty
        Public pwd As String = String.Empty
        Public mIntSQLTimeOut As Integer = 30
        Public mIntSucSis As Integer = 1
        Public mIntReportsSucBdPdv As Integer = 0

        Public mStrAnvSvrSQL As String = String.Empty
        Public mStrAnvLic As String = String.Empty
        Public mStrBDAnv As String = String.Empty
        Public mStrBDAnvConn As String = String.Empty

        Public mStrOpeSvrSQL As String = String.Empty
        Public mStrBDOpe As String = String.Empty
        Public mStrBDOpeConn As String = String.Empty

        Public mStrSierraBDBakPath As String = String.Empty
        Public mStrSierraBDBakCsPath As String = String.Empty

        ' Key and IV of AesEncryption, Base64.
        Public mStrAesKey As String = String.Empty
        Public mStrAesIV As String = String.Empty

        ' Orders of the point of sale when mIntSucSis is 0. Nothing fills them.
        Public dtOrderTransactions As New DataTable
        Public dtOrderRecs As New DataTable

    End Module

End Namespace
