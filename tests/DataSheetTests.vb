' Data-sheet requests (jobs J3 to J12) through callVCPPDs, on a small data sheet written here.
Public Class DataSheetTests
    ''' <summary>
    ''' Reading ServerTests.F runs ServerTests' shared constructor first, so the temp folder exists
    ''' and the server's globals are set before this file is written.
    ''' </summary>
    Private Shared ReadOnly Vdt As String = ServerTests.F("d.vdt")

    Shared Sub New()
        ' The layout every data sheet here follows: a version line, the column names, a third line
        ' with one value per column, then one line per data row, here three rows.
        File.WriteAllText(Vdt, "vdt 1.0" & vbLf & "name,age,score" & vbLf & "3,1,2" & vbLf &
                          "ann,30,1.5" & vbLf & "bob,40,2.5" & vbLf & "ann,50,4" & vbLf)
    End Sub

    ' Runs one DS request and returns the lines of its result file.
    Public Shared Function Ask(ByVal request As String, ByVal ParamArray args() As String) As String()
        ' Every request writes to the same answer.txt, so the tests rely on the assembly setting
        ' that turns off parallel runs.
        Dim answer As String = ServerTests.F("answer.txt")
        ' The array has the same layout Main passes to callVCPPDs after splitting a "DS" line at
        ' tabs: the marker, the result file, the request name, then the request's own fields.
        Dim aStr As New List(Of String) From {"DS", answer, request}
        aStr.AddRange(args)
        ' The old answer is deleted first, so a request that writes nothing makes ReadAllLines
        ' throw and cannot pass on a result left by an earlier request.
        File.Delete(answer)
        callVCPPDs(0, aStr.ToArray())
        ' Each line is trimmed, so the expected values carry no padding the server may add.
        Return Array.ConvertAll(File.ReadAllLines(answer), Function(l) l.Trim())
    End Function

    Private Shared Function Load() As String
        ' The first reply line is a handle. ColumnValues passes it with an empty file name, and
        ' the tests treat "0" as a failed load.
        Return Ask("call_read_from_binary_file", Vdt)(0)
    End Function

    <Fact>
    Public Sub HeaderOfTheDataSheet()
        Assert.Equal({"vdt 1.0"}, Ask("call_getDataSheetVersion", Vdt, "0"))
        Assert.Equal({"3"}, Ask("call_getDataSheetNumCols", Vdt, "0"))
        ' The reply ends with the values of the sheet's third line and the three column names.
        Assert.Equal({"3", "3", "3", "3", "1", "2", "name", "age", "score"}, Ask("call_getDataSheetInfos", Vdt, "0"))
    End Sub

    <Fact>
    Public Sub ColumnValues()
        Dim handle As String = Load()
        ' Column 0 holds ann, bob, ann, so it has 2 distinct strings.
        Assert.Equal({"2"}, Ask("call_getColStringsNum", Vdt, "0", "0"))
        Assert.Equal({"2", "ann", "bob"}, Ask("call_getColStrings", "", handle, "0"))
        ' The two trailing counts follow the strings' order: ann occurs 2 times and bob 1.
        Assert.Equal({"2", "ann", "bob", "2", "1"}, Ask("call_getColStringsAndCount", Vdt, "0", "0"))
        Assert.Equal({"3", "30", "40", "50"}, Ask("call_getColLong", Vdt, "0", "1"))
        Assert.Equal({"3", "1.5", "2.5", "4"}, Ask("call_getColDouble", Vdt, "0", "2"))
    End Sub

    <Fact>
    Public Sub RowsAndCells()
        ' Row index 1 is the second data row, so the reply ends with bob, 40, 2.5.
        Assert.Equal({"3", "3", "0", "40", "2", "3", "0", "40", "2.5", "3", "bob", "40", "2.5"}, Ask("call_getOneRow", Vdt, "0", "1"))
        Assert.Equal({"1", "2", "2.5", "2", "2.5"}, Ask("call_getOneCell", Vdt, "0", "1", "2"))
        ' The format string is applied to the cell: 2.5 with "%.3f" gives "2.500".
        Assert.Equal({"1", "2.500"}, Ask("call_getOneCellDv", Load(), "1", "2", "%.3f"))
    End Sub

    <Fact>
    Public Sub ColumnBounds()
        Dim handle As String = Load()
        ' Column 1 holds 30, 40 and 50, so the reply after -1 is the largest, 50, then the
        ' smallest, 30.
        Assert.Equal({"-1", "50", "30"}, Ask("call_ds_get_bound_of_a_col", handle, "1"))
        ' Column 2 holds 1.5, 2.5 and 4, and its mean is 8/3. CStr is used so the expected text
        ' matches the server's formatting of that value.
        Assert.Equal({"-1", "4", "1.5", CStr(8 / 3)}, Ask("call_ds_get_bound_of_a_col_and_mean", handle, "2"))
        ' The text column yields all zeros instead of bounds.
        Assert.Equal({"0", "0", "0"}, Ask("call_ds_get_bound_of_a_col", handle, "0"))
    End Sub

    <Fact>
    Public Sub GridForAGraph()
        Assert.Equal({"4", "30", "0", "40", "50"}, Ask("call_grp_getCol2Ddata", Load(), "1", "2", "1", "2", "2"))
    End Sub

    <Fact>
    Public Sub DataSheetsInMemoryAndOnFile()
        Dim handle As String = Ask("call_readBinaryDV", Vdt)(0)
        ' Writing a loaded sheet back out reproduces the source text exactly.
        Assert.Equal({"0"}, Ask("call_write_to_binary_file", handle, ServerTests.F("copy.vdt")))
        Assert.Equal(File.ReadAllText(Vdt), File.ReadAllText(ServerTests.F("copy.vdt")))
        Assert.Equal({"0"}, Ask("call_write_to_text_file", handle, ServerTests.F("out.txt"), "%.1f"))
        ' The text file drops the version line and the third line, and "%.1f" turns every number
        ' into one decimal, so 30 becomes 30.0.
        Assert.Equal({"name,age,score", "ann,30.0,1.5", "bob,40.0,2.5", "ann,50.0,4.0"}, File.ReadAllLines(ServerTests.F("out.txt")))
        Assert.Equal({"0"}, Ask("call_delete_ds", handle))
        ' After call_delete_ds the same handle gets the all-zero reply.
        Assert.Equal({"0", "0", "0"}, Ask("call_ds_get_bound_of_a_col", handle, "1"))
        ' A file that doesn't exist gives handle "0" rather than an error.
        Assert.Equal({"0"}, Ask("call_read_from_binary_file", ServerTests.F("missing.vdt")))
        Assert.Equal({"0", "0", "0"}, Ask("call_getDataSheetInfos", ServerTests.F("missing.vdt"), "0"))
    End Sub

    <Fact>
    Public Sub CsvToDataSheet()
        File.WriteAllText(ServerTests.F("t.csv"), "k,n,x" & vbLf & "a,1,2" & vbLf & "b,2,2.5" & vbLf)
        ' With an empty second field the server works out the third line itself, "3,1,2" for these
        ' columns.
        Assert.Equal({"True"}, Ask("call_copy_csv_to_vdt", ServerTests.F("t.csv"), "", ServerTests.F("t.vdt")))
        Assert.Equal({"vdt 1.0", "k,n,x", "3,1,2", "a,1,2", "b,2,2.5"}, File.ReadAllLines(ServerTests.F("t.vdt")))
        ' A given second field is written unchanged as the third line.
        Assert.Equal({"True"}, Ask("call_copy_csv_to_vdt", ServerTests.F("t.csv"), "3,2,2", ServerTests.F("t.vdt")))
        Assert.Equal("3,2,2", File.ReadAllLines(ServerTests.F("t.vdt"))(2))
        Assert.Equal({"False"}, Ask("call_copy_csv_to_vdt", ServerTests.F("missing.csv"), "", ServerTests.F("t.vdt")))
    End Sub

    <Fact>
    Public Sub RowSelection()
        ' The list "1,0,1" has one flag per data row, so rows 0 and 2 (both ann) are kept and bob
        ' is dropped.
        Assert.Equal({"True"}, Ask("call_rowSelection", Vdt, "0", "3", "1,0,1", ServerTests.F("sel.vdt")))
        Assert.Equal({"vdt 1.0", "name,age,score", "3,1,2", "ann,30,1.5", "ann,50,4"}, File.ReadAllLines(ServerTests.F("sel.vdt")))
    End Sub

    <Fact>
    Public Sub OneRowAtATime()
        Dim handle As String = Ask("callLoadDsSelOneRow", Vdt, "64", ServerTests.Dir)(0)
        Assert.Equal({"3"}, Ask("callGetDsNRowSelOneRow", handle))
        Assert.Equal({"0"}, Ask("callSelectOneRow", handle, Vdt, ServerTests.F("one.vdt"), ServerTests.Dir, "1", "64"))
        Assert.Equal({"0"}, Ask("callAddRowNumber", ServerTests.F("one.vdt"), ServerTests.F("iter.vdt"), "7", "64", ServerTests.Dir))
        ' callAddRowNumber prepends an "iter" column: its name goes before the names, 1 goes
        ' before the third line, and the given 7 goes before the data row.
        Assert.Equal({"vdt 1.0", "iter,name,age,score", "1,3,1,2", "7,bob,40,2.5"}, File.ReadAllLines(ServerTests.F("iter.vdt")))
        File.WriteAllLines(ServerTests.F("def.txt"), {ServerTests.F("one.vdt"), Vdt})
        ' def.txt lists the two sheets and "2" is their count.
        Assert.Equal({"0"}, Ask("callCollectResultSelOneRow", ServerTests.F("def.txt"), "2", ServerTests.F("all.vdt"), "64", ServerTests.Dir))
        ' The merged file keeps one set of three header lines plus 1 row from one.vdt and 3 from
        ' d.vdt, 7 lines in all.
        Assert.Equal(7, File.ReadAllLines(ServerTests.F("all.vdt")).Length)
        Assert.Equal({"0"}, Ask("callDeleteDsSelOneRow", handle))
        ' After deletion the handle answers -1 instead of a row count.
        Assert.Equal({"-1"}, Ask("callGetDsNRowSelOneRow", handle))
    End Sub

    <Fact>
    Public Sub EmptyColumnHasNoValues()
        File.WriteAllText(ServerTests.F("empty.vdt"), "vdt 1.0" & vbLf & "a" & vbLf & "1" & vbLf)
        ' A sheet with header lines but no data rows gives a count of 0 and no values.
        Assert.Equal({"0"}, Ask("call_getColStrings", ServerTests.F("empty.vdt"), "0", "0"))
        Assert.Equal({"0"}, Ask("call_getColLong", ServerTests.F("empty.vdt"), "0", "0"))
    End Sub

    <Fact>
    Public Sub SettingsForTheDlls()
        Assert.Equal({"1"}, Ask("call_setEnvVariable", "VMS_TEST_VARIABLE", "set"))
        ' callVCPPDs runs in this process, so the variable it sets is visible here.
        Assert.Equal("set", Environment.GetEnvironmentVariable("VMS_TEST_VARIABLE"))
        File.WriteAllText(ServerTests.F("big.vdt"), "vdt 1.0" & vbLf & "a" & vbLf & "3" & vbLf & New String("x"c, 2000000) & vbLf)
        ' With a limit of 1 the 2,000,000-character row can't be read, and the read fails with
        ' handle "0".
        Assert.Equal({"1"}, Ask("call_set_max_work_memory_size", "1"))
        Assert.Equal({"0"}, Ask("call_read_from_binary_file", ServerTests.F("big.vdt")))
        ' Setting 0 lets the same file load. max_work_memory_size is shared, so this value stays
        ' for every later request in this process.
        Ask("call_set_max_work_memory_size", "0")
        Dim handle As String = Ask("call_read_from_binary_file", ServerTests.F("big.vdt"))(0)
        Assert.NotEqual("0", handle)
        Ask("call_delete_ds", handle)
    End Sub
End Class
