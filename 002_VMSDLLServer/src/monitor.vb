Option Strict Off
Option Explicit On

' The server's window. It holds the client's two window handles from the command line
' (VMSDLLServer.exe <clientMsgHwnd> <clientCtlHwnd>) and sends results to the client.
Public Class monitor
    Inherits Form

    Private Declare Function SendMessage Lib "user32" Alias "SendMessageA" (ByVal hWnd As IntPtr, ByVal wMsg As Integer, ByVal wParam As IntPtr, ByVal lParam As String) As IntPtr
    Private Const WM_SETTEXT As Integer = &HC

    Private clientMsgHwnd As Integer
    Private clientCtlHwnd As Integer

    Public Sub New()
        Dim args() As String = Environment.GetCommandLineArgs()
        If UBound(args) >= 2 Then
            clientMsgHwnd = CInt(Val(args(1)))
            clientCtlHwnd = CInt(Val(args(2)))
        End If
        Text = "VMSDLLServer"
    End Sub

    Public Function getClientMsgHwnd() As Integer
        Return clientMsgHwnd
    End Function

    Public Function getClientCtlHwnd() As Integer
        Return clientCtlHwnd
    End Function

    ' Sets the text of the client's control; 0 when it was delivered.
    Public Function sendMessageToClient(ByVal hwnd As Integer, ByVal text As String) As Integer
        If SendMessage(New IntPtr(hwnd), WM_SETTEXT, IntPtr.Zero, text) <> IntPtr.Zero Then Return 0
        Return 1
    End Function
End Class
