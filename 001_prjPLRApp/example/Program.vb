' Example: prints what asInteger and asDouble answer for each text given on the command line.
Module Program
    Sub Main(ByVal args() As String)
        For Each a As String In args
            Dim i As Integer = 0, d As Double = 0
            Dim isInteger As Boolean = asInteger(a, i)
            Dim isDouble As Boolean = asDouble(a, d)
            Console.WriteLine(a & ": asInteger " & isInteger & " " & i & ", asDouble " & isDouble & " " & d)
        Next
    End Sub
End Module
