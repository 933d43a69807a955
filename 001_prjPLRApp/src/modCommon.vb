''' <summary>
''' Shared parameter-form state (cancel flag, input and output counts, names and changeable flags)
''' plus string parsers that return success and pass the parsed value back ByRef.
''' </summary>
Module modCommon

    Public m_paramFormCancelIsPushed As Boolean
    Public m_nInput As Integer
    Public m_nOutput As Integer
    Public m_inputName() As String
    Public m_outputName() As String
    Public m_inputChangeable As Boolean
    Public m_outputChangeable As Boolean

    Public Function asInteger(ByVal a As String, ByRef ans As Integer) As Boolean
        Dim buf() As String
        Try
            ' CLng rounds "2.5" to 2, so ans is already written before the dot check below rejects
            ' the string; values beyond Integer range throw and return False.
            ans = CLng(a)
            buf = Split(a, ".")
            If UBound(buf) >= 1 Then
                asInteger = False
                Exit Function
            End If
        Catch ex As Exception
            Return False
        End Try

        Return True
    End Function

    Public Function asDouble(ByVal a As String, ByRef ans As Double) As Boolean
        Try
            ' If conversion fails, ans keeps its prior value.
            ans = CDbl(a)
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

End Module
