''' <summary>
''' Launches an update and then a program: the first command-line argument is an installer path, the
''' second is the program to start, and the rest are that program's arguments. The parsed values and
''' an error flag sit in module fields that each later step reads. The steps run in a fixed order:
''' log the arguments beside the executable, read the configuration, run the installer and wait for
''' it, then start the program. If the installer fails, " /n" is added to the program's arguments.
''' </summary>
Module GenRepUpMain

    Private exeName As String
    Private exeArgs As String
    Private exeUpdate As String
    Private CurrentDir As String
    Private bolErr As Boolean = False

    Public Sub Main()

        Dim appname As String

        ' CodeBase is a file URI: Uri.LocalPath turns it into a local path, whose folder is taken.
        CurrentDir = IO.Path.GetDirectoryName(New Uri(Reflection.Assembly.GetExecutingAssembly.CodeBase).LocalPath)
        CurrentDir = New Uri(CurrentDir).LocalPath


        ' Index 0 is the executable itself, so parsing starts at 1. Extra arguments are joined
        ' with a trailing space each, e.g. "setup.exe app.exe x y" gives exeArgs "x y ".
        For count As Integer = 1 To Environment.GetCommandLineArgs.Count - 1
            Select Case count
                Case 1
                    exeUpdate = Environment.GetCommandLineArgs(count)
                Case 2
                    exeName = Environment.GetCommandLineArgs(count)
                Case Else
                    exeArgs = exeArgs & Environment.GetCommandLineArgs(count) & " "
            End Select
        Next


        ' This early log goes beside the executable because WriteUpLog's folder comes from Vars,
        ' which is only used after the configuration read. Errors are swallowed so logging never
        ' stops the run.
        Try
            appname = Reflection.Assembly.GetExecutingAssembly.GetName.Name
            Dim ts As String = DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss:ffff")
            Dim sw As New System.IO.StreamWriter(CurrentDir & "\" & appname & ".log", True)
            sw.WriteLine("<<- " & ts & " ->> Start " & Reflection.Assembly.GetExecutingAssembly.Location)
            sw.WriteLine("<<- " & ts & " ->> exeUpdate " & exeUpdate)
            sw.WriteLine("<<- " & ts & " ->> exeName " & exeName)
            sw.WriteLine("<<- " & ts & " ->> exeArgs " & exeArgs)
            sw.Close()
        Catch ex As Exception
        End Try

        Try
            ' Blocks on the async read; a failure is logged locally and the run continues.
            SubsFunc_Generic.ReadCFGJSONFile(True, "", False).GetAwaiter().GetResult()
        Catch ex As Exception
            appname = Reflection.Assembly.GetExecutingAssembly.GetName.Name
            Dim ts As String = DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss:ffff")
            Dim sw As New System.IO.StreamWriter(CurrentDir & "\" & appname & ".log", True)
            sw.WriteLine("<<- " & ts & " ->> Start " & ex.Message)
            sw.Close()
        End Try


        WriteUpLog("<==========================>")
        WriteUpLog("Updating GenerateReports")

        Try
            ' A missing installer is skipped without setting bolErr.
            If IO.File.Exists(exeUpdate) Then
                Threading.Thread.Sleep(2500)
                WriteUpLog("Executing Installer " & exeUpdate)
                Try
                    Dim _p As New Process
                    _p.StartInfo.FileName = exeUpdate
                    _p.StartInfo.WindowStyle = ProcessWindowStyle.Normal
                    _p.StartInfo.Arguments = ""

                    _p.Start()
                    ' Waiting means the program is started only after the installer has exited.
                    _p.WaitForExit()
                    _p.Close()
                Catch ex As Exception
                    WriteUpLog("Error on process 1 " & exeUpdate & " - " & ex.Message)
                    bolErr = True
                End Try

            End If
        Catch ex As Exception
            WriteUpLog("Error on running " & exeUpdate & " - " & ex.Message)
            bolErr = True
        End Try


        Try
            If bolErr = True Then
                ' With exeArgs "x y " this gives "x y  /n".
                exeArgs = exeArgs & " /n"
            End If

            WriteUpLog("Executing Program " & exeName & " " & exeArgs)
            ' The program is not waited for; the updater ends after the closing log line.
            Process.Start(exeName, exeArgs)
        Catch ex As Exception
            WriteUpLog("Error on process 2 " & exeUpdate & " - " & ex.Message)
        End Try

        WriteUpLog("<==========================>")

    End Sub

    Public Sub WriteUpLog(ByVal str As String)
        Try
            Dim appname As String = Reflection.Assembly.GetExecutingAssembly.GetName.Name
            ' The path is concatenated directly, so Vars.mPathDocsPdv must end with a separator;
            ' any failure is swallowed.
            System.IO.Directory.CreateDirectory(Vars.mPathDocsPdv & "Logs\GenerateReports")

            Dim ts As String = DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss:ffff")
            Dim sw As New System.IO.StreamWriter(Vars.mPathDocsPdv & "Logs\GenerateReports\" & appname & ".log", True)
            sw.WriteLine("<<- " & ts & " ->> " & str)
            sw.Close()
        Catch ex As Exception
        End Try
    End Sub

End Module
