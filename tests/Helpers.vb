Imports Mono.Data.Sqlite
Imports Newtonsoft.Json.Linq

' The tests share the settings in Vars and the configuration beside the assembly: one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Module Helpers

    Public ReadOnly BinDir As String = AssemblyDir

    Public ReadOnly Property RepoRoot As String
        Get
            Dim d As New DirectoryInfo(BinDir)
            While Not File.Exists(Path.Combine(d.FullName, "Directory.Build.props"))
                d = d.Parent
            End While
            Return d.FullName
        End Get
    End Property

    ' The build output of a program of the solution, in the configuration of the tests.
    Public Function ProgramDir(ByVal project As String) As String
        Return Path.Combine(RepoRoot, project, "src", "bin", New DirectoryInfo(BinDir).Parent.Name, "net48")
    End Function

    Public Function NewTempDir() As String
        Dim d As String = Path.Combine(Path.GetTempPath(), "pdvtests", Guid.NewGuid.ToString("N")) & Path.DirectorySeparatorChar
        Directory.CreateDirectory(d)
        Return d
    End Function

    ' The configuration: the sample with the given settings over it.
    Public Sub WriteConfig(ByVal file As String, ByVal ParamArray settings As String())
        Dim cfg As JObject = JObject.Parse(IO.File.ReadAllText(Path.Combine(RepoRoot, "CalraRen", "src", "Libreria_32", "PdvCfg.json")))
        For i As Integer = 0 To settings.Length - 1 Step 2
            cfg(settings(i)) = settings(i + 1)
        Next
        IO.File.WriteAllText(file, cfg.ToString)
    End Sub

    ' Runs the SQL files and statements on the SQLite file, creating it.
    Public Sub RunSql(ByVal db As String, ByVal ParamArray sql As String())
        Using c As New SqliteConnection("Data Source=" & db & ";Version=3")
            c.Open()
            For Each s As String In sql
                If s.EndsWith(".sql") Then s = IO.File.ReadAllText(Path.Combine(RepoRoot, s))
                Using cmd As New SqliteCommand(s, c)
                    cmd.ExecuteNonQuery()
                End Using
            Next
        End Using
    End Sub

    Public Function Query(ByVal db As String, ByVal sql As String) As DataTable
        Dim dt As New DataTable
        Using c As New SqliteConnection("Data Source=" & db & ";Version=3")
            Using sda As New SqliteDataAdapter(sql, c)
                sda.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ' A copy of a program's build output in a folder of its own, with its configuration.
    Public Function CopyProgram(ByVal project As String, ByVal ParamArray settings As String()) As String
        Dim dir As String = NewTempDir()
        Dim src As String = ProgramDir(project)
        For Each f As String In Directory.GetFiles(src, "*", SearchOption.AllDirectories)
            Dim dst As String = dir & f.Substring(src.Length + 1)
            Directory.CreateDirectory(Path.GetDirectoryName(dst))
            File.Copy(f, dst)
        Next
        WriteConfig(dir & "PdvCfg.json", settings)
        Return dir
    End Function

    Public Sub WriteScript(ByVal file As String, ByVal text As String, ByVal executable As Boolean)
        IO.File.WriteAllText(file, "#!/bin/sh" & vbLf & text & vbLf)
        If executable Then Process.Start("chmod", "+x " & file).WaitForExit()
    End Sub

    ' Runs a program of the solution under Mono, as its users do, and waits for it.
    Public Sub RunProgram(ByVal exe As String, ByVal args As String, ByVal workDir As String)
        Dim psi As New ProcessStartInfo("mono", """" & exe & """ " & args) With {.UseShellExecute = False, .WorkingDirectory = workDir}
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        Using p As Process = Process.Start(psi)
            Assert.True(p.WaitForExit(120000), exe & " did not end")
        End Using
    End Sub

End Module
