Option Strict Off
Option Explicit On

Module modForDLL

    Public systemCmd As String
    Public systemTemp As String
    Public systemIcon As String
    Public systemRoot As String
    Public max_work_memory_size As Long

    ''' <summary>
    ''' Describes which exported function to run in which DLL, and how many entries the integer,
    ''' double and long arrays passed with it hold.
    ''' </summary>
    Private Structure dllArgument
        Dim funName As String
        Dim dllPath As String
        Dim nInt As Short 'must Short, not Integer
        Dim nDbl As Short 'Integer 注意！
        Dim nlng As Short
    End Structure
    ''' <summary>
    ''' Runs the named function through vmsDynLoad.dll, passing the three numeric arrays, two free
    ''' strings, the status, result, stop and option file paths, the caller's window handle, a zero
    ''' control handle and the memory size, and returns its integer result.
    ''' </summary>
    Private Declare Function vmsDynLoadDll Lib "vmsDynLoad.dll" _
(ByRef lps As dllArgument, ByVal intArgs() As Short, _
ByVal dblArgs() As Double, ByVal lngArgs() As Integer, _
ByVal strArg1 As String, ByVal strArg2 As String, _
ByVal statusFileName As String, ByVal resultFileName As String, _
ByVal stopFileName As String, ByVal sysOptionFilePath As String, _
ByVal hwndMsg As Integer, ByVal hwndCtl As Integer, _
ByVal memorySize As Integer) As Integer

    Public sysOptionFilePath As String
    ''' <summary>
    ''' aStr holds, in order, a command word (or "SendMessageDirected" plus an output file),
    ''' function name, DLL path, comma lists of shorts, doubles and longs, two strings, status,
    ''' result and stop file names, and memory size.
    ''' </summary>
    Public Function callVCPP(ByVal hwnd As Long, ByRef aStr() As String) As Integer
        Dim i As Integer, StrArg1 As String, StrArg2 As String, statusFileName As String
        Dim resultFileName As String, stopFileName As String, directedFileName As String
        Dim l_current_dir As String, return_value As Integer
        Dim dllCall As dllArgument
        Dim strDblArgs() As String, strIntArgs() As String, strLngArgs() As String
        Dim memorySize As Long, sResult As String, clientCtlHwnd As Integer, clientMsgHwnd As Integer
        Dim ff As Short
        Dim status As Integer 'if status=0,sendMessage successful

        ' The working drive and directory are switched to systemCmd for the DLL call, and the
        ' earlier ones are restored before returning.
        l_current_dir = CurDir()
        ChDrive(systemCmd)
        ChDir(systemCmd)

        i = 0
        ' With the directed form every later field shifts by one: the function name is read from
        ' aStr(2) and the memory size from aStr(12), instead of aStr(1) and aStr(11).
        If aStr(0) = "SendMessageDirected" Then
            i = i + 1
            directedFileName = aStr(i)
        Else
            directedFileName = ""
        End If
        i = i + 1
        dllCall.funName = aStr(i)
        i = i + 1
        dllCall.dllPath = aStr(i)
        i = i + 1
        strIntArgs = Split(aStr(i), ",")
        i = i + 1
        strDblArgs = Split(aStr(i), ",")
        i = i + 1
        strLngArgs = Split(aStr(i), ",")

        i = i + 1
        StrArg1 = aStr(i)
        i = i + 1
        StrArg2 = aStr(i)
        i = i + 1
        statusFileName = aStr(i)
        i = i + 1
        resultFileName = aStr(i)
        i = i + 1
        stopFileName = aStr(i)
        i = i + 1
        ' Relies on Option Strict Off to convert the text to a number implicitly.
        memorySize = aStr(i)

        ' Counts come from the split lists, so "3,4" gives UBound 1 and a count of 2; each list
        ' needs at least one number, because every split piece is converted.
        dllCall.nDbl = UBound(strDblArgs) + 1
        dllCall.nInt = UBound(strIntArgs) + 1
        dllCall.nlng = UBound(strLngArgs) + 1
        Dim lngArgs() As Integer, intArgs() As Short, dblArgs() As Double
        ReDim intArgs(dllCall.nInt - 1), lngArgs(dllCall.nlng - 1), dblArgs(dllCall.nDbl - 1)
        For i = 0 To (dllCall.nInt - 1)
            intArgs(i) = CInt(strIntArgs(i))
        Next i
        For i = 0 To (dllCall.nlng - 1)
            lngArgs(i) = CLng(strLngArgs(i))
        Next i
        For i = 0 To (dllCall.nDbl - 1)
            dblArgs(i) = CDbl(strDblArgs(i))
        Next i
        ' The option file path comes from the module-level field, so it must be set before this
        ' call.
        return_value = vmsDynLoadDll(dllCall, intArgs, dblArgs, lngArgs, StrArg1, StrArg2, statusFileName, resultFileName, stopFileName, sysOptionFilePath, hwnd, 0, memorySize)
        ' Builds the reply as lines of "Return", the return value, and the comma-joined short,
        ' double and long arrays as they stand after the call.
        sResult = "Return" & vbCrLf & CStr(return_value) & vbCrLf
        For i = LBound(intArgs) To UBound(intArgs)
            If i = LBound(intArgs) Then
                sResult = sResult & CStr(intArgs(i))
            Else
                sResult = sResult & "," & intArgs(i)
            End If
        Next i
        sResult = sResult & vbCrLf
        For i = LBound(dblArgs) To UBound(dblArgs)
            If i = LBound(dblArgs) Then
                sResult = sResult & CStr(dblArgs(i))
            Else
                sResult = sResult & "," & dblArgs(i)
            End If
        Next i
        sResult = sResult & vbCrLf
        For i = LBound(lngArgs) To UBound(lngArgs)
            If i = LBound(lngArgs) Then
                sResult = sResult & CStr(lngArgs(i))
            Else
                sResult = sResult & "," & lngArgs(i)
            End If
        Next i
        'sendMessage
        clientMsgHwnd = monitor.getClientMsgHwnd()
        ' The reply goes to the client's control window unless a directed file name was given; in
        ' that case it is written to that file instead.
        clientCtlHwnd = monitor.getClientCtlHwnd()
        status = 0
        If Trim(directedFileName) = "" Then
            Try
                status = monitor.sendMessageToClient(clientCtlHwnd, sResult)
                ' A nonzero status or an exception is only reported through msgboxShow, so the
                ' function still returns the DLL's result.
                If status <> 0 Then msgboxShow("VMSDLLServer sendMessage failed, status=" & status)
            Catch ex As Exception
                msgboxShow("VMSDLLServer sendMessage failed, error=" & ex.Message)
            End Try
        Else
            ' FreeFile picks an unused file number, so the output file does not clash with other
            ' open files.
            ff = FreeFile()
            FileOpen(ff, directedFileName, OpenMode.Output)
            Print(ff, sResult)
            FileClose(ff)
        End If

        ChDrive(l_current_dir)
        ChDir(l_current_dir)
        callVCPP = return_value
    End Function
    ''' <summary>
    ''' Shows the message only when the marker file VmsWithDebugMode exists in systemRoot; otherwise
    ''' the message is dropped without notice.
    ''' </summary>
    Sub msgboxShow(ByVal msg As String)
        If (System.IO.File.Exists(systemRoot & "\VmsWithDebugMode")) Then
            MsgBox(msg, MsgBoxStyle.OkOnly, "VMSDLLServer")
        End If
    End Sub
End Module
