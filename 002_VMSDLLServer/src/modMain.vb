Option Strict Off
Option Explicit On

Module modMain
    ' Reads the settings, then serves the requests on standard input, one a line, fields split at tabs.
    Sub Main()
        Dim settings As System.Collections.Specialized.NameValueCollection = System.Configuration.ConfigurationManager.AppSettings
        systemRoot = settings("systemRoot")
        systemCmd = settings("systemCmd")
        sysOptionFilePath = settings("sysOptionFilePath")
        max_work_memory_size = CLng(settings("max_work_memory_size"))

        Dim hwnd As Long = monitor.Handle.ToInt64()
        Dim line As String = Console.ReadLine()
        Do While line IsNot Nothing
            Dim aStr() As String = Split(line, vbTab)
            If aStr(0) = "DS" Then
                callVCPPDs(hwnd, aStr)
            Else
                callVCPP(hwnd, aStr)
            End If
            line = Console.ReadLine()
        Loop
    End Sub
End Module
