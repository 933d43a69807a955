' SAS, MATLAB, shell and text-format requests (jobs J9 callExportTxtFile, J13 to J16) through callVCPPDs.
Public Class ToolTests
    ''' <summary>
    ''' This sheet has its own file, so these tests never rewrite d.vdt in the shared folder.
    ''' </summary>
    Private Shared ReadOnly Vdt As String = ServerTests.F("tool.vdt")

    Shared Sub New()
        File.WriteAllText(Vdt, "vdt 1.0" & vbLf & "name,age" & vbLf & "3,1" & vbLf & "ann,30" & vbLf & "bob,40" & vbLf)
    End Sub

    Private Shared Function F(ByVal name As String) As String
        Return ServerTests.F(name)
    End Function

    Private Shared Function Ask(ByVal request As String, ByVal ParamArray args() As String) As String()
        Return DataSheetTests.Ask(request, args)
    End Function

    <Fact>
    Public Sub TextFileToDataSheet()
        File.WriteAllText(F("exp.txt"), "a,b" & vbLf & "x,1.5" & vbLf)
        ' The plain text gains a version line and a third line, here "3,2".
        Assert.Equal({"Ok"}, Ask("callExportTxtFile", F("exp.txt"), F("exp.vdt")))
        Assert.Equal({"vdt 1.0", "a,b", "3,2", "x,1.5"}, File.ReadAllLines(F("exp.vdt")))
    End Sub

    <Fact>
    Public Sub MatLabFiles()
        Assert.Equal({"Ok"}, Ask("callMatLabImportCmd", Vdt, F("imp.m"), "people"))
        ' The rows become one MATLAB cell-array assignment named after the third field.
        Assert.Equal({"people = {'ann', 30; 'bob', 40};"}, File.ReadAllLines(F("imp.m")))
        Assert.Equal({"Ok"}, Ask("callMatLabExportCmd", "2", F("seed")))
        ' A count of 2 gives one csvwrite line per output, numbered 1 and 2 after the given
        ' prefix, written to that prefix plus ".m".
        Assert.Equal({"csvwrite('" & F("seed") & "_1.csv', output1);", "csvwrite('" & F("seed") & "_2.csv', output2);"}, File.ReadAllLines(F("seed.m")))
    End Sub

    <Fact>
    Public Sub SasFiles()
        Assert.Equal({"Ok"}, Ask("callSasImportCmd", Vdt, F("sas.csv"), "work.people", F("imp.sas")))
        ' The CSV for SAS keeps the names and data rows but drops the version line and the third
        ' line.
        Assert.Equal({"name,age", "ann,30", "bob,40"}, File.ReadAllLines(F("sas.csv")))
        Assert.Contains("PROC IMPORT DATAFILE=""" & F("sas.csv") & """ OUT=work.people DBMS=CSV", File.ReadAllText(F("imp.sas")))
        Assert.Equal({"Ok"}, Ask("callSasExportCmd", F("sasout.vdt"), F("sas.csv"), "work.people"))
        ' Exporting from that CSV gives back the original sheet exactly.
        Assert.Equal(File.ReadAllText(Vdt), File.ReadAllText(F("sasout.vdt")))
    End Sub

    <Fact>
    Public Sub ShellRuns()
        File.Delete(F("log.txt"))
        ' The shell's exit code, 3, becomes the reply, and its standard output goes to the log.
        ' The stop path "nostop" is never created.
        Assert.Equal({"3"}, Ask("callShellRun", "echo ran; exit 3", F("log.txt"), "1", F("nostop")))
        Assert.Equal({"ran"}, File.ReadAllLines(F("log.txt")))
        File.WriteAllText(F("in.txt"), "hello" & vbLf)
        ' in.txt is fed to the command's standard input, and its output is written to out.txt.
        Assert.Equal({"0"}, Ask("callShellRunStdio", "tr a-z A-Z", F("log.txt"), F("nostop"), "1", F("in.txt"), F("out.txt")))
        Assert.Equal({"HELLO"}, File.ReadAllLines(F("out.txt")))
    End Sub

    <Fact>
    Public Sub StopFileEndsAShellRun()
        File.WriteAllText(F("stop"), "")
        Dim started As Date = Now
        ' An existing stop file ends the run with -1 long before "sleep 30" would finish, and the
        ' 10-second bound checks that it did.
        Assert.Equal({"-1"}, Ask("callShellRun", "sleep 30", F("log.txt"), "1", F("stop")))
        Assert.True((Now - started).TotalSeconds < 10)
    End Sub

    <Fact>
    Public Sub TextFormatting()
        File.WriteAllText(F("raw.txt"), "a; b ;c,d" & vbLf & "1;2;3" & vbLf)
        Assert.Equal({"0"}, Ask("get_informationX", F("raw.txt"), F("info.txt"), ";"))
        ' The reply gives 2 lines and 3 fields, then the first line's fields split at ";" with
        ' their spaces kept.
        Assert.Equal({"2", "3", "a", " b ", "c,d"}, File.ReadAllLines(F("info.txt")))
        Assert.Equal({"0"}, Ask("call_format_processX", F("raw.txt"), ";", "_", "1", "", "1", F("fmt.txt")))
        ' In the formatted output the spaces around b are gone, the comma inside "c,d" becomes
        ' "_", and fields are joined with commas.
        Assert.Equal({"a,b,c_d", "1,2,3"}, File.ReadAllLines(F("fmt.txt")))
        File.WriteAllText(F("head.txt"), "X,Y,Z" & vbLf)
        Assert.Equal({"0"}, Ask("call_format_processX", F("raw.txt"), ";", "_", "0", F("head.txt"), "1", F("fmt2.txt")))
        ' With a header file and "0", the header file's line replaces the first input line.
        Assert.Equal({"X,Y,Z", "1,2,3"}, File.ReadAllLines(F("fmt2.txt")))
        File.WriteAllText(F("fix.txt"), "1,2,99" & vbLf & "5,0,x" & vbLf)
        Assert.Equal({"0"}, Ask("call_teisei", F("fmt.txt"), F("fixed.txt"), F("fix.txt")))
        Assert.Equal({"a,b,c_d", "1,2,99"}, File.ReadAllLines(F("fixed.txt")))
        ' A missing input file gives -1.
        Assert.Equal({"-1"}, Ask("call_teisei", F("missing.txt"), F("fixed.txt"), F("fix.txt")))
    End Sub
End Class
