Option Strict Off
Option Explicit On

' Stand-in for Microsoft.VisualBasic's ChDrive, compiled into VMSDLLServer: Mono's throws for
' every path without a drive letter. A path with one goes on to FileSystem.ChDrive.
Module modChDrive
    Sub ChDrive(ByVal Drive As String)
        If Drive Like "[A-Za-z]:*" Then FileSystem.ChDrive(Drive)
    End Sub
End Module
