Public Class modCommonTests
    ' Jobs P1 and P2 as a user runs them: the example prints both parsers' answers.
    <Fact>
    Public Sub ExamplePrintsTheParsersAnswers()
        Dim output As String = ServerTests.RunMono("prjPLRAppExample.exe", "42 2.5 abc", "")
        Assert.Equal("42: asInteger True 42, asDouble True 42" & vbLf &
                     "2.5: asInteger False 2, asDouble True 2.5" & vbLf &
                     "abc: asInteger False 0, asDouble False 0" & vbLf, output)
    End Sub

    <Fact>
    Public Sub AsIntegerRefusesDecimalsOverflowAndText()
        Dim ans As Integer
        Assert.False(asInteger("2.0", ans))
        Assert.False(asInteger("3000000000", ans))
        Assert.False(asInteger("abc", ans))
    End Sub
End Class
