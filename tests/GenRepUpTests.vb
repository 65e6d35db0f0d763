' The updater, started under Mono as its users start it.
Public Class GenRepUpTests

    ' Runs GenRepUp with the installer and a program that writes its arguments, and waits for them.
    Private Shared Function Update(ByVal installerRuns As Boolean, ByRef dir As String) As String
        ' Each call gets a fresh copy of the program, so the args and installed files of one test
        ' never meet those of another; the folder ends with a separator, so paths are built by
        ' plain concatenation.
        dir = CopyProgram("GenRepUp")
        ' The installer waits a second before writing its marker. With installerRuns False the
        ' script is written without execute permission, so starting it fails.
        WriteScript(dir & "inst.sh", "sleep 1; echo done > " & dir & "installed", installerRuns)
        ' The program writes "installed" only if the marker already exists, then its own
        ' arguments. It writes into args.tmp and renames that to args, so the wait below never
        ' reads a half-written file.
        WriteScript(dir & "prog.sh", "if [ -f " & dir & "installed ]; then echo installed; fi > " & dir & "args.tmp; echo ""$@"" >> " & dir & "args.tmp; mv " & dir & "args.tmp " & dir & "args", True)
        ' GenRepUp gets the installer, then the program, then the arguments to hand on to the
        ' program.
        RunProgram(dir & "GenRepUp.exe", dir & "inst.sh " & dir & "prog.sh a b", dir)
        ' If args has not appeared after 20 seconds, ReadAllText throws and the test fails there.
        Dim until As Date = Now.AddSeconds(20)
        While Not File.Exists(dir & "args") AndAlso Now < until
            Threading.Thread.Sleep(100)
        End While
        Return File.ReadAllText(dir & "args")
    End Function

    <Fact>
    Public Sub RunsTheInstaller_ThenTheProgram()
        Dim dir As String = Nothing
        ' The leading "installed" line shows the program started only after the installer had
        ' finished its one-second wait.
        Assert.Equal("installed" & vbLf & "a b" & vbLf, Update(True, dir))
        Assert.Contains("exeArgs a b", File.ReadAllText(dir & "GenRepUp.log"))
        Assert.Contains("Executing Program " & dir & "prog.sh a b", File.ReadAllText(dir & "Logs/GenerateReports/GenRepUp.log"))
    End Sub

    <Fact>
    Public Sub InstallerThatCannotRun_ProgramGetsN()
        Dim dir As String = Nothing
        ' When the installer cannot start, the program still runs, with /n after the arguments and
        ' no marker.
        Assert.Equal("a b /n" & vbLf, Update(False, dir))
        Assert.Contains("Error on process 1 " & dir & "inst.sh", File.ReadAllText(dir & "Logs/GenerateReports/GenRepUp.log"))
    End Sub

    <Fact>
    Public Sub StatsResponse_DeepCopy_HasItsOwnDataSet()
        Dim ds As New DataSet
        ds.Tables.Add("t").Columns.Add("v", GetType(Integer))
        ds.Tables("t").Rows.Add(1)
        Dim original As New StatsResponse With {.msg = "ok", .site = 7, .totalHashTime = 1.5, .totalDataByteSize = 5000, .data = ds}
        Dim copy As StatsResponse = original.DeepCopy()
        ' Only the copy's row is changed, so the original still reading 1 shows that the two do
        ' not share one DataSet.
        copy.data.Tables("t").Rows(0)("v") = 2
        Assert.Equal({"ok", "7", "1", "2"}, {copy.msg, CStr(copy.site), CStr(original.data.Tables("t").Rows(0)("v")), CStr(copy.data.Tables("t").Rows(0)("v"))})
        Assert.Equal(1.5, copy.totalHashTime)
        Assert.Equal(5000L, copy.totalDataByteSize)
    End Sub

End Class
