Imports System.Diagnostics

' Requests to VMSDLLServer, run through its own code: callVCPP in the server process started as a
' client starts it, callVCPPDs in this process. The stubs' libraries must be on LD_LIBRARY_PATH.
Public Class ServerTests
    ''' <summary>
    ''' Every test class keeps its files in this folder, which is also the server's working folder
    ''' in RunMono.
    ''' </summary>
    Public Shared ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), "VMSDLLServerTests")

    ''' <summary>
    ''' Main would read these four values from the app settings. Tests call callVCPP and callVCPPDs
    ''' directly, so the values are set here instead.
    ''' </summary>
    Shared Sub New()
        Directory.CreateDirectory(Dir)
        systemRoot = Dir
        systemCmd = Dir
        sysOptionFilePath = "sysOption.txt"
        max_work_memory_size = 512
    End Sub

    Public Shared Function F(ByVal name As String) As String
        Return Path.Combine(Dir, name)
    End Function

    ' Runs a program of this build with Mono, input on its standard input, and returns what it printed.
    Public Shared Function RunMono(ByVal program As String, ByVal args As String, ByVal input As String) As String
        ' The program path is quoted so a build folder with spaces stays one argument to mono.
        Dim info As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, program) & """ " & args)
        info.UseShellExecute = False
        info.RedirectStandardInput = True
        info.RedirectStandardOutput = True
        info.WorkingDirectory = Dir
        Using p As Process = Process.Start(info)
            p.StandardInput.Write(input)
            ' Closing standard input makes the server's ReadLine return Nothing and ends its loop.
            ' Without it, ReadToEnd would wait forever.
            p.StandardInput.Close()
            ' Output is read before WaitForExit, so a full output pipe can't stall the child while
            ' the test waits.
            Dim output As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return output
        End Using
    End Function

    Public Shared Function Request(ByVal ParamArray fields() As String) As String
        ' Fields are joined with tabs because Main splits each line at tabs.
        Return Join(fields, vbTab)
    End Function

    <Fact>
    Public Sub SendMessageReachesTheClientControl()
        ' "11 22" become the client's two handles. The expected output names 22, the control
        ' handle.
        Dim output As String = RunMono("VMSDLLServer.exe", "11 22", Request("SendMessage", "sampleCalc", "libsampleCalc.so", "1,2,3", "0.5,1.5", "10,20", "x", "y", "status.txt", "res1.txt", "stop.txt", "64") & vbLf)
        Assert.Equal("WM_SETTEXT 22" & vbLf & "Return" & vbCrLf & "7" & vbCrLf & "1,3,6" & vbCrLf & "0.5,2" & vbCrLf & "10,30" & vbLf, output)
        ' The inputs 1,2,3, 0.5,1.5 and 10,20 give running sums 1,3,6, 0.5,2 and 10,30. The result
        ' file gets the two names and each list's last sum.
        Assert.Equal({"x", "y", "6", "2", "30"}, File.ReadAllLines(F("res1.txt")))
    End Sub

    <Fact>
    Public Sub SendMessageDirectedWritesTheFile()
        Dim aStr() As String = {"SendMessageDirected", F("directed.txt"), "sampleCalc", "libsampleCalc.so", "4,5", "2.5", "7", "a", "b", "s.txt", F("res2.txt"), "stop.txt", "64"}
        Assert.Equal(4, callVCPP(0, aStr))
        ' The directed file holds the same text the client would get, with CRLF between lines and
        ' no line break at the end.
        Assert.Equal("Return" & vbCrLf & "4" & vbCrLf & "4,9" & vbCrLf & "2.5" & vbCrLf & "7", File.ReadAllText(F("directed.txt")))
    End Sub

    <Fact>
    Public Sub MissingLibraryOrFunctionReturnsNegative()
        Dim aStr() As String = {"SendMessageDirected", F("directed3.txt"), "noSuchFunction", "libsampleCalc.so", "1", "1", "1", "a", "b", "s.txt", F("res3.txt"), "stop.txt", "64"}
        ' An unknown function gives -2 and an unknown library gives -1, so a caller can tell the
        ' two apart.
        Assert.Equal(-2, callVCPP(0, aStr))
        aStr(3) = "libNoSuchModule.so"
        Assert.Equal(-1, callVCPP(0, aStr))
    End Sub
End Class
