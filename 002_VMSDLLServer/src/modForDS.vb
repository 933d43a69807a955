''' <summary>
''' Bridges text-encoded requests to native data-sheet, text-format, shell, SAS and MATLAB helper
''' libraries that are bound through Declare statements. callVCPPDs is the entry point: aStr(1)
''' names an answer file, aStr(2) picks an operation, and aStr(3) onward supply its arguments, which
''' are converted and handed to one of the wrapper routines. Each wrapper saves the current drive
''' and directory, switches to systemCmd, calls the native function, and copies any NUL-padded
''' string or array buffer back into VB values before restoring the directory. callVCPPDs gathers
''' the results as text in a Collection and writes them one per line to the answer file, which is
''' how the requester receives the reply. Any exception, in a wrapper or in the dispatcher, shows a
''' message through msgboxShow and then ends the whole process with End.
''' </summary>
Module modForDs


    'int getDataSheetNumCols(char *, unsigned long);
    Declare Function getDataSheetNumCols Lib "vmsDynLoad.dll" (ByVal binFileName As String, ByVal ds As Integer) As Integer
    'int getDataSheetInfos(char *,unsigned long,short *, int * nRows,char *,unsigned long *,unsigned long *);
    Declare Function getDataSheetInfos Lib "vmsDynLoad.dll" (ByVal binFileName As String, ByVal ds As Integer, ByVal types() As Short, ByRef nRows As Integer, ByVal titles As String) As Integer
    'int getColStringsNum(char *,unsigned long,int);
    Declare Function getColStringsNum Lib "vmsDynLoad.dll" (ByVal binFileName As String, ByVal ds As Integer, ByVal col As Integer) As Integer
    'int getColStrings(char *,unsigned long,int,char *);
    Declare Function getColStrings Lib "vmsDynLoad.dll" (ByVal binFileName As String, ByVal ds As Integer, ByVal col As Integer, ByVal colStrs As String) As Integer
    'int getColStringsAndCount(char *,unsigned long,int,char *,int *);
    Declare Function getColStringsAndCount Lib "vmsDynLoad.dll" (ByVal binFileName As String, ByVal ds As Integer, ByVal col As Integer, ByVal colStrs As String, ByVal colStrsCount() As Integer) As Integer
    'int getOneRow(char *,unsigned long,int,int *,double *,char *);
    Declare Function getOneRow Lib "vmsDynLoad.dll" (ByVal binFileName As String, ByVal ds As Integer, ByVal row As Integer, ByVal lData() As Integer, ByVal dData() As Double, ByVal sData As String) As Integer
    'int getOneCell(char *,unsigned long,int,int,short *,int *,double *,char *);
    Declare Function getOneCell Lib "vmsDynLoad.dll" (ByVal binFileName As String, ByVal ds As Integer, ByVal row As Integer, ByVal col As Integer, ByVal cellType() As Short, ByVal lData() As Integer, ByVal dData() As Double, ByVal sData As String) As Integer
    'int getBoundOfCol(unsigned long,int,double *);
    Declare Function getBoundOfCol Lib "vmsDynLoad.dll" (ByVal ds As Integer, ByVal col As Integer, ByVal dData() As Double) As Integer
    'int getColDouble(char *,unsigned long, int col, double *);
    Declare Function getColDouble Lib "vmsDynLoad.dll" (ByVal binFileName As String, ByVal ds As Integer, ByVal col As Integer, ByVal colDouble() As Double) As Integer
    'int getColLong(char *,unsigned long,int col,long *);
    Declare Function getColLong Lib "vmsDynLoad.dll" (ByVal binFileName As String, ByVal ds As Integer, ByVal col As Integer, ByVal colLong() As Integer) As Integer
    'int getBoundOfColAndMean(unsigned long,int,double *);
    Declare Function getBoundOfColAndMean Lib "vmsDynLoad.dll" (ByVal ds As Integer, ByVal col As Integer, ByVal dData() As Double) As Integer
    'int getOneCellDV(unsigned long,int,int,char *,char *);
    Declare Function getOneCellDV Lib "vmsDynLoad.dll" (ByVal ds As Integer, ByVal row As Integer, ByVal col As Integer, ByVal sData As String, ByVal sFormat As String) As Integer
    'int copyCsvToVdt(char *,char *,char *);
    Declare Function copyCsvToVdt Lib "vmsDynLoad.dll" (ByVal csvFile As String, ByVal atr As String, ByVal vdtFile As String) As Integer
    'int rowSelection(char *,unsigned long,int,char *,char *);
    Declare Function rowSelection Lib "vmsDynLoad.dll" (ByVal binFileName As String, ByVal ds As Integer, ByVal nRow As Integer, ByVal sel As String, ByVal resultFile As String) As Integer
    'int write_to_binary_file(unsigned long, char *);
    Declare Function write_to_binary_file Lib "vmsDynLoad.dll" (ByVal ds As Integer, ByVal binFileName As String) As Integer
    'int read_from_binary_file(char *);
    Declare Function read_from_binary_file Lib "vmsDynLoad.dll" (ByVal binFileName As String) As Integer
    'int readBinaryDV(char *binFileName);	
    Declare Function readBinaryDV Lib "vmsDynLoad.dll" (ByVal binFileName As String) As Integer
    'int write_to_text_file(unsigned long, char *);
    Declare Function write_to_text_file Lib "vmsDynLoad.dll" (ByVal ds As Integer, ByVal txtFileName As String, ByVal dformat As String) As Integer
    'int delete_ds(unsigned long);
    Declare Function delete_ds Lib "vmsDynLoad.dll" (ByVal ds As Integer) As Integer
    'void getDataSheetVersion(char *, unsigned long, char *);
    Declare Sub getDataSheetVersion Lib "vmsDynLoad.dll" (ByVal binFileName As String, ByVal ds As Integer, ByVal DsVersion As String)
    'void set_max_work_memory_size(int);
    Declare Sub set_max_work_memory_size Lib "vmsDynLoad.dll" (ByVal mSize As Integer)
    'int setEnvVariable(char *,char *);
    Declare Function setEnvVariable Lib "vmsDynLoad.dll" (ByVal strArg1 As String, ByVal strArg2 As String) As Integer
    'int get_col_2ddata(int ds,int xcol,int ycol,int zcol,int n1,int n2,double *data);
    Declare Function get_col_2ddata Lib "vmsDynLoad.dll" (ByVal ds As Integer, ByVal xcol As Integer, ByVal ycol As Integer, ByVal zcol As Integer, ByVal n1 As Integer, ByVal n2 As Integer, ByVal data() As Double) As Integer

    ''' <summary>
    ''' sasImportCmd and sasExportCmd take rootDir and memory_size as their last two arguments, and
    ''' the wrappers below fill these from systemRoot and max_work_memory_size rather than from the
    ''' request; memory_size is a VB.NET Long here, which is 64 bits wide.
    ''' </summary>
    Declare Sub sasImportCmd Lib "sasWrap.dll" (ByVal vdtFile As String, ByVal csvFile As String, ByVal sasObjName As String, ByVal sasImportCmdFile As String, ByVal rootDir As String, ByVal memory_size As Long)
    Declare Sub sasExportCmd Lib "sasWrap.dll" (ByVal vdtFile As String, ByVal csvFile As String, ByVal sasObjName As String, ByVal rootDir As String, ByVal memory_size As Long)
    ''' <summary>
    ''' dllShellRun and dllShellRunStdio return a Long that callShellRun and callShellRunStdio hand
    ''' straight back to the dispatcher as the answer line.
    ''' </summary>
    Declare Function dllShellRun Lib "ShellWrap.dll" (ByVal cmd As String, ByVal pubArea As String, ByVal stopFileForChildProc As String) As Long
    Declare Function dllShellRunStdio Lib "ShellWrap.dll" (ByVal cmd As String, ByVal pubArea As String, ByVal stopFileForChildProc As String, ByVal stdIn As String, ByVal stdOut As String) As Long
    ''' <summary>
    ''' doExportFile receives both systemRoot and systemCmd from callExportTxtFile, whereas the SAS
    ''' helpers above receive only the root directory.
    ''' </summary>
    Declare Sub doExportFile Lib "ShellWrap.dll" (ByVal inputTxtFile As String, ByVal outputVdtFile As String, ByVal rootDir As String, ByVal rootCmdDir As String, ByVal memory_size As Long)
    ''' <summary>
    ''' The object name comes before the M-file path in this declaration, while callMatLabImportCmd
    ''' takes them the other way round and swaps them when it calls.
    ''' </summary>
    Declare Sub matLabMakeImportMFile Lib "matlabWrap.dll" (ByVal vdtFile As String, ByVal matLabObjName As String, ByVal matLabMFile As String, ByVal rootDir As String, ByVal memory_size As Long)
    Declare Sub matLabMakeExportMFile Lib "matlabWrap.dll" (ByVal nOutput As Long, ByVal seedFileName As String, ByVal rootDir As String, ByVal rootCmdDir As String, ByVal memory_size As Long)
    ''' <summary>
    ''' From here on the row-selection helpers take memory_size as a 32-bit Integer with the root
    ''' directory last, so the Long values the wrappers hold are narrowed on the way in.
    ''' </summary>
    Declare Function addRowNumber Lib "vmsDynLoad.dll" (ByVal srcVdt As String, ByVal targetVdt As String, ByVal iter As Integer, ByVal memory_size As Integer, ByVal rootDir As String) As Integer
    Declare Function collectResultSelOneRow Lib "vmsDynLoad.dll" (ByVal defFile As String, ByVal nRow As Integer, ByVal targetVdt As String, ByVal memory_size As Integer, ByVal rootDir As String) As Integer
    Declare Function loadDsSelOneRow Lib "vmsDynLoad.dll" (ByVal srcVdt As String, ByVal memory_size As Integer, ByVal rootDir As String) As Integer
    Declare Function deleteDsSelOneRow Lib "vmsDynLoad.dll" (ByVal srcDs As Integer) As Integer
    Declare Function getDsNRowSelOneRow Lib "vmsDynLoad.dll" (ByVal srcDs As Integer) As Integer
    Declare Function selectOneRow Lib "vmsDynLoad.dll" (ByVal srcDs As Integer, ByVal srcVdt As String, ByVal targetVdt As String, ByVal row As Integer, ByVal memory_size As Integer, ByVal rootDir As String) As Integer
    ''' <summary>
    ''' The three textFormatProc entry points take only file paths and option strings; even
    ''' delete_space and includingHeader travel as strings rather than Booleans.
    ''' </summary>
    Declare Function get_informationX Lib "textFormatProc.dll" (ByVal org_text_file As String, ByVal result_file As String, ByVal seperator_char As String) As Integer
    Declare Function teisei Lib "textFormatProc.dll" (ByVal org_text_file As String, ByVal result_file As String, ByVal teisei_file As String) As Integer
    Declare Function format_processX Lib "textFormatProc.dll" (ByVal org_text_file As String, ByVal seperator_char As String, ByVal replace_char As String, ByVal delete_space As String, ByVal header_file As String, ByVal includingHeader As String, ByVal result_file As String) As Integer

    ''' <summary>
    ''' Runs one request and writes its answer to a file. aStr(1) is the answer file, aStr(2) the
    ''' operation name matched against each ElseIf, and aStr(3) onward the operation's arguments as
    ''' text. hwnd appears only in the error message. A name that matches no branch leaves the
    ''' Collection empty, so the answer file is still created but contains no lines.
    ''' </summary>
    Function callVCPPDs(ByVal hwnd As Long, ByVal aStr() As String) As Long
        Dim fileName As String
        Dim succeeded As Boolean
        Dim coll As Collection
        Dim ret As Long, i As Long, ff As Short
        Dim nRow As Long, nCol As Long
        Dim maxValue As Double, minValue As Double, meanValue As Double
        Dim doubleValue As Double
        Dim longValue As Long
        Dim cellType As Integer
        Dim stringValue As String
        ' These small arrays are placeholders: the ByRef wrappers ReDim them or replace them
        ' through Split with arrays sized to the data, so the declared bound of 1 does not limit
        ' the result.
        Dim colTypes(1) As Short
        Dim colNames(1) As String
        Dim strArray(1) As String
        Dim intArray(1) As Integer
        Dim longArray(1) As Integer
        Dim doubleArray(1) As Double
        Dim intArray2(1) As Integer
        Dim doubleArray2(1) As Double
        Dim strArray2(1) As String
        Dim version1 As String

        version1 = ""

        ' Every answer line is gathered here first and written only after the branch has finished,
        ' so an exception inside a branch reaches End before anything is written for this request.
        coll = New Collection

        Try

            ' aStr(1) is read before any branch test, so every request has to carry an answer-file
            ' path even when the operation itself produces only a status.
            fileName = aStr(1)
            If aStr(2) = "call_grp_getCol2Ddata" Then
                ret = call_grp_getCol2Ddata(CLng(aStr(3)), CLng(aStr(4)), CLng(aStr(5)), CLng(aStr(6)), CLng(aStr(7)), CLng(aStr(8)), doubleArray2)
                coll.Add(CStr(ret))
                If ret > 0 Then
                    For i = 0 To ret - 1
                        coll.Add(CStr(doubleArray2(i)))
                    Next
                End If
            ElseIf aStr(2) = "call_set_max_work_memory_size" Then
                ' Operations whose native side returns nothing report a fixed 1, so the requester
                ' always gets exactly one line back.
                call_set_max_work_memory_size(CLng(aStr(3)))
                ret = 1
                coll.Add(CStr(ret))
            ElseIf aStr(2) = "call_setEnvVariable" Then
                call_setEnvVariable(aStr(3), aStr(4))
                ret = 1
                coll.Add(CStr(ret))
            ElseIf aStr(2) = "call_getDataSheetVersion" Then
                ' The version text is written as the only line; this operation has no separate
                ' status line.
                version1 = call_getDataSheetVersion(aStr(3), CLng(aStr(4)))
                coll.Add(version1)
            ElseIf aStr(2) = "call_getDataSheetNumCols" Then
                ret = call_getDataSheetNumCols(aStr(3), CLng(aStr(4)))
                coll.Add(CStr(ret))
            ElseIf aStr(2) = "call_getDataSheetInfos" Then
                ' The answer is status, row count and column count, which are written even on
                ' failure, and then, only when the status is positive, nCol type codes followed by
                ' nCol titles.
                ret = call_getDataSheetInfos(aStr(3), CLng(aStr(4)), colTypes, nRow, nCol, colNames)
                coll.Add(CStr(ret))
                coll.Add(CStr(nRow))
                coll.Add(CStr(nCol))
                If ret > 0 Then
                    ' colTypes was ReDim'd to nCol+1 slots, so indexes 0 to nCol-1 are present;
                    ' colNames comes from Split, and the second loop relies on the title string
                    ' splitting into at least nCol pieces.
                    For i = 0 To nCol - 1
                        coll.Add(CStr(colTypes(i)))
                    Next
                    For i = 0 To nCol - 1
                        coll.Add(colNames(i))
                    Next
                End If
            ElseIf aStr(2) = "call_getColStringsNum" Then
                ret = call_getColStringsNum(aStr(3), CLng(aStr(4)), CLng(aStr(5)))
                coll.Add(CStr(ret))
            ElseIf aStr(2) = "call_getColStringsAndCount" Then
                ' On success the wrapper returns the string count from call_getColStringsNum, and
                ' the answer lists all strings first and then their counts in the same order: with
                ' strings A and B counted 5 and 2, the lines after the status are A, B, 5, 2.
                ret = call_getColStringsAndCount(aStr(3), CLng(aStr(4)), CLng(aStr(5)), strArray, intArray)
                coll.Add(CStr(ret))
                If ret > 0 Then
                    For i = 0 To ret - 1
                        coll.Add(strArray(i))
                    Next
                    For i = 0 To ret - 1
                        coll.Add(CStr(intArray(i)))
                    Next
                End If
            ElseIf aStr(2) = "call_getColStrings" Then
                ' ret is the count from call_getColStringsNum rather than the native return value,
                ' so the loop walks exactly that many split pieces.
                ret = call_getColStrings(aStr(3), CLng(aStr(4)), CLng(aStr(5)), strArray)
                coll.Add(CStr(ret))
                If ret > 0 Then
                    For i = 0 To ret - 1
                        coll.Add(strArray(i))
                    Next
                End If
            ElseIf aStr(2) = "call_getColLong" Then
                ' ret is the row count nRow, so the answer is nRow followed by nRow values; the
                ' array's spare slot at index nRow is never written out.
                ret = call_getColLong(aStr(3), CLng(aStr(4)), CLng(aStr(5)), longArray)
                coll.Add(CStr(ret))
                If ret > 0 Then
                    For i = 0 To ret - 1
                        coll.Add(CStr(longArray(i)))
                    Next
                End If
            ElseIf aStr(2) = "call_getColDouble" Then
                ' Same layout as the integer column: row count first, then one double per row,
                ' each formatted by CStr.
                ret = call_getColDouble(aStr(3), CLng(aStr(4)), CLng(aStr(5)), doubleArray)
                coll.Add(CStr(ret))
                If ret > 0 Then
                    For i = 0 To ret - 1
                        coll.Add(CStr(doubleArray(i)))
                    Next
                End If
            ElseIf aStr(2) = "call_getOneRow" Then
                ret = call_getOneRow(aStr(3), CLng(aStr(4)), CLng(aStr(5)), intArray2, doubleArray2, strArray2)
                coll.Add(CStr(ret))
                If ret > 0 Then
                    coll.Add(CStr(UBound(intArray2)))
                    For i = 0 To UBound(intArray2) - 1
                        coll.Add(CStr(intArray2(i)))
                    Next
                    coll.Add(CStr(UBound(doubleArray2)))
                    For i = 0 To UBound(doubleArray2) - 1
                        coll.Add(CStr(doubleArray2(i)))
                    Next
                    coll.Add(CStr(UBound(strArray2) + 1))
                    For i = 0 To UBound(strArray2)
                        coll.Add(strArray2(i))
                    Next
                End If
            ElseIf aStr(2) = "call_getOneCell" Then
                ' All five lines are written even when the status is not positive, in which case
                ' cellType, doubleValue and longValue keep their initial zero; the double is
                ' written before the long, the reverse of the wrapper's parameter order.
                ret = call_getOneCell(aStr(3), CLng(aStr(4)), CLng(aStr(5)), CLng(aStr(6)), cellType, longValue, doubleValue, stringValue)
                coll.Add(CStr(ret))
                coll.Add(CStr(cellType))
                coll.Add(CStr(doubleValue))
                coll.Add(CStr(longValue))
                coll.Add(stringValue)
            ElseIf aStr(2) = "call_getOneCellDv" Then
                ' aStr(3) to aStr(5) are ds, row and col, and aStr(6) is the format forwarded to
                ' getOneCellDV; the answer is the status followed by the formatted text.
                ret = call_getOneCellDv(CLng(aStr(3)), CLng(aStr(4)), CLng(aStr(5)), stringValue, aStr(6))
                coll.Add(CStr(ret))
                coll.Add(stringValue)
            ElseIf aStr(2) = "call_write_to_binary_file" Then
                ' aStr(3) is the sheet handle ds and aStr(4) the target binary file; the native
                ' status is the only line.
                ret = call_write_to_binary_file(CLng(aStr(3)), aStr(4))
                coll.Add(CStr(ret))
            ElseIf aStr(2) = "call_read_from_binary_file" Then
                ret = call_read_from_binary_file(aStr(3))
                coll.Add(CStr(ret))
            ElseIf aStr(2) = "call_readBinaryDV" Then
                ret = call_readBinaryDV(aStr(3))
                coll.Add(CStr(ret))
            ElseIf aStr(2) = "call_write_to_text_file" Then
                ' aStr(5) is the format; the wrapper sends an explicit empty format when this is
                ' empty.
                ret = call_write_to_text_file(CLng(aStr(3)), aStr(4), aStr(5))
                coll.Add(CStr(ret))
            ElseIf aStr(2) = "call_delete_ds" Then
                ret = call_delete_ds(CLng(aStr(3)))
                coll.Add(CStr(ret))
            ElseIf aStr(2) = "call_ds_get_bound_of_a_col" Then
                ' The wrapper returns a Boolean, and storing it in the Long ret turns True into -1
                ' and False into 0, so a successful bound query writes -1 as its status line,
                ' followed by max and min.
                ret = call_ds_get_bound_of_a_col(CLng(aStr(3)), CLng(aStr(4)), maxValue, minValue)
                coll.Add(CStr(ret))
                coll.Add(CStr(maxValue))
                coll.Add(CStr(minValue))
            ElseIf aStr(2) = "call_ds_get_bound_of_a_col_and_mean" Then
                ' Same -1 or 0 status as the plain bound query, then max, min and mean in that
                ' order.
                ret = call_ds_get_bound_of_a_col_and_mean(CLng(aStr(3)), CLng(aStr(4)), maxValue, minValue, meanValue)
                coll.Add(CStr(ret))
                coll.Add(CStr(maxValue))
                coll.Add(CStr(minValue))
                coll.Add(CStr(meanValue))
            ElseIf aStr(2) = "call_copy_csv_to_vdt" Then
                ' Here the Boolean is written directly, so the line reads True or False; it is
                ' True only when copyCsvToVdt returned 0.
                succeeded = call_copy_csv_to_vdt(aStr(3), aStr(4), aStr(5))
                coll.Add(CStr(succeeded))
            ElseIf aStr(2) = "call_rowSelection" Then
                ' aStr(3) to aStr(7) are binFileName, ds, nRow, the selection text and the result
                ' file; only the True or False status is reported.
                succeeded = call_rowSelection(aStr(3), CLng(aStr(4)), CLng(aStr(5)), aStr(6), aStr(7))
                coll.Add(CStr(succeeded))
            ElseIf aStr(2) = "callMatLabImportCmd" Then
                ' aStr(3) is the VDT file, aStr(4) the M-file path and aStr(5) the object name;
                ' the native helpers return nothing, so Ok only means that no exception was
                ' raised.
                callMatLabImportCmd(aStr(3), aStr(4), aStr(5))
                coll.Add("Ok")
            ElseIf aStr(2) = "callMatLabExportCmd" Then
                callMatLabExportCmd(aStr(3), aStr(4))
                coll.Add("Ok")
            ElseIf aStr(2) = "callSasImportCmd" Then
                ' aStr(3) to aStr(6) are the VDT file, CSV file, object name and command file; the
                ' export variant below takes no command file.
                callSasImportCmd(aStr(3), aStr(4), aStr(5), aStr(6))
                coll.Add("Ok")
            ElseIf aStr(2) = "callSasExportCmd" Then
                callSasExportCmd(aStr(3), aStr(4), aStr(5))
                coll.Add("Ok")
            ElseIf aStr(2) = "callShellRun" Then
                ' aStr(3) to aStr(6) map to cmd, logFile, visibleStr and the stop file; ret is
                ' added as a Long and printed as a number.
                ret = callShellRun(aStr(3), aStr(4), aStr(5), aStr(6))
                coll.Add(ret)
            ElseIf aStr(2) = "callShellRunStdio" Then
                ' The stdio wrapper orders its parameters cmd, log file, stop file, visible flag,
                ' stdin, stdout, so the stop file is aStr(5) here but aStr(6) for callShellRun.
                ret = callShellRunStdio(aStr(3), aStr(4), aStr(5), aStr(6), aStr(7), aStr(8))
                coll.Add(ret)
            ElseIf aStr(2) = "callExportTxtFile" Then
                callExportTxtFile(aStr(3), aStr(4))
                coll.Add("Ok")
            ElseIf aStr(2) = "callSelectOneRow" Then
                ' aStr(3) to aStr(8) are srcDs, source VDT, target VDT, root directory, row and
                ' memory size, converted implicitly to the wrapper's parameter types.
                ret = callSelectOneRow(aStr(3), aStr(4), aStr(5), aStr(6), aStr(7), aStr(8))
                coll.Add(ret)
            ElseIf aStr(2) = "callAddRowNumber" Then
                ' aStr(6) is converted with CLng and then passed to the Integer maxMemory
                ' parameter, so a value outside the 32-bit range raises an overflow and ends the
                ' process through the Catch.
                ret = callAddRowNumber(aStr(3), aStr(4), aStr(5), CLng(aStr(6)), aStr(7))
                coll.Add(ret)
            ElseIf aStr(2) = "callCollectResultSelOneRow" Then
                ret = callCollectResultSelOneRow(aStr(3), aStr(4), aStr(5), CLng(aStr(6)), aStr(7))
                coll.Add(ret)
            ElseIf aStr(2) = "callLoadDsSelOneRow" Then
                ' aStr(3) is the source VDT, aStr(4) the memory size and aStr(5) the root
                ' directory; the native result is written unchanged.
                ret = callLoadDsSelOneRow(aStr(3), CLng(aStr(4)), aStr(5))
                coll.Add(ret)
            ElseIf aStr(2) = "callDeleteDsSelOneRow" Then
                ' aStr(3) is the sheet handle as text and reaches the Long parameter by implicit
                ' conversion.
                ret = callDeleteDsSelOneRow(aStr(3))
                coll.Add(ret)
            ElseIf aStr(2) = "callGetDsNRowSelOneRow" Then
                ret = callGetDsNRowSelOneRow(aStr(3))
                coll.Add(ret)
            ElseIf aStr(2) = "get_informationX" Then
                ' Unlike its neighbours this operation name has no call_ prefix, so a request must
                ' send get_informationX exactly.
                ret = call_get_informationX(aStr(3), aStr(4), aStr(5))
                coll.Add(ret)
            ElseIf aStr(2) = "call_format_processX" Then
                ' aStr(3) to aStr(9) follow format_processX's order: source file, separator,
                ' replacement, space option, header file, header option, result file.
                ret = call_format_processX(aStr(3), aStr(4), aStr(5), aStr(6), aStr(7), aStr(8), aStr(9))
                coll.Add(ret)
            ElseIf aStr(2) = "call_teisei" Then
                ret = call_teisei(aStr(3), aStr(4), aStr(5))
                coll.Add(ret)
            End If


            ' FreeFile gives an unused file number, and OpenMode.Output creates or truncates the
            ' answer file, so any earlier answer at the same path is replaced.
            ff = FreeFile()
            FileOpen(ff, fileName, OpenMode.Output)
            ' Collection indexes start at 1, hence the loop bounds; each item becomes its own
            ' line, giving the one-value-per-line reply format.
            For i = 1 To coll.Count
                PrintLine(ff, coll.Item(i))
            Next i
            FileClose(ff)
        Catch ex As Exception
            ' The message carries hwnd and the operation name; End then terminates the process at
            ' once, so no answer file is written for this request.
            msgboxShow("VMSDLLServer:callVCPPDs((" & CStr(hwnd) & "," & aStr(2) & ")=" & ex.Message)
            End
        End Try
    End Function

    ''' <summary>
    ''' Sets the native working-memory limit with systemCmd as the working directory. The same
    ''' sequence of save, change drive, change directory, call, restore appears in every wrapper
    ''' below. ChDrive is needed as well as ChDir because the saved path may be on a different drive
    ''' from systemCmd.
    ''' </summary>
    Sub call_set_max_work_memory_size(ByVal mSize As Integer)
        Try
            Dim curDirName As String
            ' Saved first so it can be restored; if the native call throws, the restore lines are
            ' skipped, but End then ends the process anyway.
            curDirName = CurDir()
            ChDrive(systemCmd)
            ChDir(systemCmd)
            set_max_work_memory_size(mSize)

            ChDrive(curDirName)
            ChDir(curDirName)
        Catch ex As Exception
            msgboxShow("VMSDLLServer:call_set_max_work_memory_size(" & CStr(mSize) & ")=" & ex.Message)
            End
        End Try
    End Sub

    ''' <summary>
    ''' iter is a Long handed to the Integer parameter of addRowNumber, so values beyond the 32-bit
    ''' range raise an overflow and end the process through the Catch.
    ''' </summary>
    Function callAddRowNumber(ByVal srcVdt As String, ByVal targetVdt As String, ByVal iter As Long, ByVal maxMemory As Integer, ByVal rootDir As String) As Long
        Dim ret As Long
        Dim curDirName As String
        Try
            curDirName = CurDir()
            ChDrive(systemCmd)
            ChDir(systemCmd)
            ret = addRowNumber(srcVdt, targetVdt, iter, maxMemory, rootDir)
            ChDrive(curDirName)
            ChDir(curDirName)
        Catch ex As Exception
            msgboxShow("VMSDLLServer:callAddRowNumber(" & srcVdt & "," & targetVdt & "," & CStr(iter) & ")=" & ex.Message)
            End
        End Try
        ' ret stays 0 only if the Try block never assigned it, but the Catch ends the process
        ' first, so a returned value always comes from addRowNumber.
        Return ret
    End Function

    ''' <summary>
    ''' Reorders the arguments for selectOneRow, which takes row and memory_size before rootDir, and
    ''' narrows each Long with CInt, which throws on values outside the Integer range.
    ''' </summary>
    Function callSelectOneRow(ByVal srcDs As Long, ByVal srcVdt As String, ByVal targetVdt As String, ByVal rootDir As String, ByVal row As Long, ByVal memory_size As Long) As Long
        Dim ret As Long
        Dim curDirName As String
        Try
            curDirName = CurDir()
            ChDrive(systemCmd)
            ChDir(systemCmd)
            ret = selectOneRow(CInt(srcDs), srcVdt, targetVdt, CInt(row), CInt(memory_size), rootDir)
            ChDrive(curDirName)
            ChDir(curDirName)
        Catch ex As Exception
            msgboxShow("VMSDLLServer:callSelectOneRow(" & CStr(srcDs) & "," & srcVdt & "," & targetVdt & "," & rootDir & "," & CStr(row) & "," & CStr(memory_size) & ")=" & ex.Message)
            End
        End Try
        Return ret
    End Function
    ''' <summary>
    ''' nRow is a Long passed to the Integer nRow parameter of collectResultSelOneRow, so it is
    ''' converted and range-checked on the way in.
    ''' </summary>
    Function callCollectResultSelOneRow(ByVal defFile As String, ByVal nRow As Long, ByVal targetVdt As String, ByVal memorySize As Integer, ByVal rootDir As String) As Long
        Dim ret As Long
        Dim curDirName As String
        Try
            curDirName = CurDir()
            ChDrive(systemCmd)
            ChDir(systemCmd)
            ret = collectResultSelOneRow(defFile, nRow, targetVdt, memorySize, rootDir)
            ChDrive(curDirName)
            ChDir(curDirName)
        Catch ex As Exception
            msgboxShow("VMSDLLServer:callCollectResultSelOneRow(" & defFile & "," & CStr(nRow) & "," & targetVdt & ")=" & ex.Message)
            End
        End Try
        Return ret
    End Function
    ''' <summary>
    ''' Returns whatever number loadDsSelOneRow produces; the dispatcher writes it unchanged as the
    ''' only answer line.
    ''' </summary>
    Function callLoadDsSelOneRow(ByVal srcVdt As String, ByVal memorySize As Integer, ByVal rootDir As String) As Long
        Dim ret As Long
        Dim curDirName As String
        Try
            curDirName = CurDir()
            ChDrive(systemCmd)
            ChDir(systemCmd)
            ret = loadDsSelOneRow(srcVdt, memorySize, rootDir)
            ChDrive(curDirName)
            ChDir(curDirName)
        Catch ex As Exception
            msgboxShow("VMSDLLServer:callLoadDsSelOneRow(" & srcVdt & ")=" & ex.Message)
            End
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' srcDs arrives from the request text by implicit conversion to Long and is narrowed again to
    ''' Integer for deleteDsSelOneRow.
    ''' </summary>
    Function callDeleteDsSelOneRow(ByVal srcDs As Long) As Long
        Dim ret As Long
        Dim curDirName As String
        Try
            curDirName = CurDir()
            ChDrive(systemCmd)
            ChDir(systemCmd)
            ret = deleteDsSelOneRow(srcDs)
            ChDrive(curDirName)
            ChDir(curDirName)
        Catch ex As Exception
            msgboxShow("VMSDLLServer:callDeleteDsSelOneRow(" & CStr(srcDs) & ")=" & ex.Message)
            End
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Returns the native row count for srcDs, with the same Long to Integer narrowing as
    ''' callDeleteDsSelOneRow.
    ''' </summary>
    Function callGetDsNRowSelOneRow(ByVal srcDs As Long) As Long
        Dim ret As Long
        Dim curDirName As String
        Try
            curDirName = CurDir()
            ChDrive(systemCmd)
            ChDir(systemCmd)
            ret = getDsNRowSelOneRow(srcDs)
            ChDrive(curDirName)
            ChDir(curDirName)
        Catch ex As Exception
            msgboxShow("VMSDLLServer:callGetDsNRowSelOneRow(" & CStr(srcDs) & ")=" & ex.Message)
            End
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Forwards a name and value pair to setEnvVariable; its integer result is dropped, and the
    ''' dispatcher reports 1 regardless.
    ''' </summary>
    Sub call_setEnvVariable(ByVal sName As String, ByVal sDir As String)
        Try
            Dim curDirName As String
            curDirName = CurDir()
            ChDrive(systemCmd)
            ChDir(systemCmd)
            setEnvVariable(sName, sDir)
            ChDrive(curDirName)
            ChDir(curDirName)
        Catch ex As Exception
            msgboxShow("VMSDLLServer:call_setEnvVariable(" & sName & "," & sDir & ")=" & ex.Message)
            End
        End Try
    End Sub

    ''' <summary>
    ''' Returns a sheet's version text: a 1024-character NUL buffer is handed to getDataSheetVersion
    ''' and then cut at the first NUL.
    ''' </summary>
    Function call_getDataSheetVersion(ByVal binFileName As String, ByVal ds As Integer) As String
        Try
            Dim curDirName As String
            curDirName = CurDir()
            ChDrive(systemCmd)
            ChDir(systemCmd)
            Dim version1 As String
            ' The buffer has to be allocated before the call because the native side writes into
            ' existing characters and cannot grow the string.
            version1 = StrDup(1024, Chr(0))
            getDataSheetVersion(binFileName, ds, version1)
            ' Assigning to the function name sets the return value. Left keeps the characters
            ' before the first NUL; if the native side left no NUL in the 1024 characters, InStr
            ' would return 0 and Left would raise an error.
            call_getDataSheetVersion = Left(version1, InStr(version1, Chr(0)) - 1)
            ChDrive(curDirName)
            ChDir(curDirName)
        Catch ex As Exception
            msgboxShow("VMSDLLServer:call_getDataSheetVersion(" & binFileName & "," & CStr(ds) & ")=" & ex.Message)
            End
        End Try
    End Function

    ''' <summary>
    ''' Returns getDataSheetNumCols unchanged; call_getDataSheetInfos and call_getOneRow treat 0 or
    ''' less as a sheet without columns.
    ''' </summary>
    Function call_getDataSheetNumCols(ByVal binFileName As String, ByVal ds As Integer) As Integer
        ' int getDataSheetNumCols(char *,unsigned long);
        Try
            Dim curDirName As String
            curDirName = CurDir()
            ChDrive(systemCmd)
            ChDir(systemCmd)
            call_getDataSheetNumCols = getDataSheetNumCols(binFileName, ds)
            ChDrive(curDirName)
            ChDir(curDirName)
        Catch ex As Exception
            msgboxShow("VMSDLLServer:call_getDataSheetNumCols(" & binFileName & "," & CStr(ds) & ")=" & ex.Message)
            End
        End Try
    End Function

    ''' <summary>
    ''' Fills colTypes, nRow, nCol and titles for one sheet in two native calls: the column count
    ''' first, to size the buffers, then getDataSheetInfos. Returns the native status; when there
    ''' are no columns it returns 0 and leaves nRow and titles as the caller passed them.
    ''' </summary>
    Function call_getDataSheetInfos(ByVal binFileName As String, ByVal ds As Integer, ByRef colTypes() As Short, ByRef nRow As Integer, ByRef nCol As Integer, ByRef titles() As String) As Integer
        'int getDataSheetInfos(char *,unsigned long,short *,int *,char *,unsigned long *,unsigned long *);
        Try
            Dim curDirName As String
            Dim maxTitleLen As Integer
            Dim tempStrings As String
            Dim tempIntArray() As Integer

            curDirName = CurDir()
            ChDrive(systemCmd)
            ChDir(systemCmd)
            ' nCol is assigned even on the early exit, so the dispatcher reports the real column
            ' count beside a 0 status.
            nCol = call_getDataSheetNumCols(binFileName, ds)
            If nCol <= 0 Then
                call_getDataSheetInfos = 0
                ChDrive(curDirName)
                ChDir(curDirName)
                Exit Function
            End If

            maxTitleLen = 1024
            ' ReDim colTypes(nCol) gives indexes 0 to nCol, one more slot than there are columns;
            ' tempIntArray(0) is then passed ByRef so the native int pointer for the row count
            ' writes into it.
            ReDim colTypes(nCol), tempIntArray(1)
            ' Each title gets 1024 characters plus 6 more; for nCol=3 the buffer is 3090 NULs.
            tempStrings = StrDup(nCol * (maxTitleLen + 6), Chr(0))
            call_getDataSheetInfos = getDataSheetInfos(binFileName, ds, colTypes, tempIntArray(0), tempStrings)
            If call_getDataSheetInfos > 0 Then
                nRow = tempIntArray(0)
                ' The titles come back as one comma-separated string, which is cut at the first
                ' NUL and split on commas into the titles array.
                tempStrings = Left(tempStrings, InStr(tempStrings, Chr(0)) - 1)
                titles = Split(tempStrings, ",")
            End If
            ChDrive(curDirName)
            ChDir(curDirName)
        Catch ex As Exception
            msgboxShow("VMSDLLServer:call_getDataSheetInfos(" & binFileName & "," & CStr(ds) & ")=" & ex.Message)
            End
        End Try
    End Function

    ''' <summary>
    ''' Number of strings in a column; the two string wrappers below call this first to size their
    ''' buffers.
    ''' </summary>
    Function call_getColStringsNum(ByVal binFileName As String, ByVal ds As Integer, ByVal col As Integer) As Integer
        ' int getColStringsNum(char *,unsigned long,int);
        Try
            Dim curDirName As String
            curDirName = CurDir()
            ChDrive(systemCmd)
            ChDir(systemCmd)
            call_getColStringsNum = getColStringsNum(binFileName, ds, col)
            ChDrive(curDirName)
            ChDir(curDirName)
        Catch ex As Exception
            msgboxShow("VMSDLLServer:call_getColStringsNum(" & binFileName & "," & ds & "," & col & ")=" & ex.Message)
            End
        End Try
    End Function

    ''' <summary>
    ''' Gets a column's strings and a count for each in one native call. Returns strNum, the count
    ''' from call_getColStringsNum, when the native call succeeds, otherwise the native status; a
    ''' count of 0 returns 0 straight away.
    ''' </summary>
    Function call_getColStringsAndCount(ByVal binFileName As String, ByVal ds As Integer, ByVal col As Integer, ByRef colStrs() As String, ByRef colStrsCount() As Integer) As Integer
        'int getColStringsAndCount(char *,unsigned long,int,char *,int *);
        Try
            Dim curDirName As String
            Dim strNum As Integer
            Dim maxTitleLen As Integer
            Dim tempStrings As String

            curDirName = CurDir()
            ChDrive(systemCmd)
            ChDir(systemCmd)

            strNum = call_getColStringsNum(binFileName, ds, col)
            If strNum = 0 Then
                call_getColStringsAndCount = 0
                Exit Function
            End If

            ' colStrsCount gets strNum+1 slots and goes straight to the native int pointer, so the
            ' counts land at indexes 0 to strNum-1.
            ReDim colStrsCount(strNum)
            maxTitleLen = 1024
            ' Same 1030-characters-per-entry sizing as the title buffer; for strNum=10 that is
            ' 10300 NULs.
            tempStrings = StrDup(strNum * (maxTitleLen + 6), Chr(0))
            call_getColStringsAndCount = getColStringsAndCount(binFileName, ds, col, tempStrings, colStrsCount)
            If call_getColStringsAndCount > 0 Then
                tempStrings = Left(tempStrings, InStr(tempStrings, Chr(0)) - 1)
                colStrs = Split(tempStrings, ",")
                ' The status is replaced by strNum so the dispatcher loops over exactly that many
                ' strings and counts.
                call_getColStringsAndCount = strNum
            End If
            ChDrive(curDirName)
            ChDir(curDirName)
        Catch ex As Exception
            msgboxShow("VMSDLLServer:call_getColStringsAndCount(" & binFileName & "," & ds & "," & col & ")=" & ex.Message)
            End
        End Try
    End Function

    ''' <summary>
    ''' Like call_getColStringsAndCount without the counts; this buffer gives each string 1024
    ''' characters with no additional room.
    ''' </summary>
    Function call_getColStrings(ByVal binFileName As String, ByVal ds As Integer, ByVal col As Integer, ByRef colStrs() As String) As Integer
        ' int getColStrings(char *,unsigned long,int,char *);
        Dim curDirName As String
        Dim colStringsNum As Integer
        Dim tempString As String
        Dim maxCharNum As Integer

        Try
            curDirName = CurDir()
            ChDrive(systemCmd)
            ChDir(systemCmd)
            colStringsNum = call_getColStringsNum(binFileName, ds, col)
            If colStringsNum = 0 Then
                call_getColStrings = 0
                Exit Function
            End If

            ' This ReDim only matters if the native call fails; on success Split replaces the
            ' whole array.
            ReDim colStrs(colStringsNum)
            maxCharNum = 1024
            tempString = StrDup(colStringsNum * maxCharNum, Chr(0))
            call_getColStrings = getColStrings(binFileName, ds, col, tempString)
            If call_getColStrings > 0 Then
                tempString = Left(tempString, InStr(tempString, Chr(0)) - 1)
                colStrs = Split(tempString, ",")
                call_getColStrings = colStringsNum
            End If
            ChDrive(curDirName)
            ChDir(curDirName)
        Catch ex As Exception
            msgboxShow("VMSDLLServer:call_getColStrings(" & ex.Message & ")")
            End
        End Try
    End Function


    ''' <summary>
    ''' Reads one integer column: the sheet-info call supplies nRow, the array is sized from it and
    ''' filled by getColLong, and nRow is returned. A failure in either native step returns 0.
    ''' </summary>
    Function call_getColLong(ByVal binFileName As String, ByVal ds As Integer, ByVal col As Integer, ByRef colLong() As Integer) As Integer
        ' int getColLong(char *,unsigned long,int col,long *);
        Dim curDirName As String
        Dim ret As Integer
        Dim nCol As Integer
        Dim nRow As Integer
        Dim titles(1) As String
        Dim colTypes(1) As Short

        Try
            curDirName = CurDir()
            ChDrive(systemCmd)
            ChDir(systemCmd)

            ' Only nRow from this call decides what follows; titles and colTypes are filled as a
            ' side effect.
            ret = call_getDataSheetInfos(binFileName, ds, colTypes, nRow, nCol, titles)
            If ret <= 0 Then
                call_getColLong = 0
                ChDrive(curDirName)
                ChDir(curDirName)
                Exit Function
            End If

            ' nRow+1 slots, of which indexes 0 to nRow-1 carry the column values.
            ReDim colLong(nRow)
            ret = getColLong(binFileName, ds, col, colLong)
            If ret <= 0 Then
                call_getColLong = 0
                ChDrive(curDirName)
                ChDir(curDirName)
                Exit Function
            End If

            ChDrive(curDirName)
            ChDir(curDirName)
            ' The row count, not the native status, is the result, and the dispatcher writes that
            ' many values.
            call_getColLong = nRow
        Catch ex As Exception
            msgboxShow("VMSDLLServer:call_getColLong(" & ex.Message & ")")
            End
        End Try
    End Function

    ''' <summary>
    ''' Same steps as call_getColLong but for a double column filled by getColDouble.
    ''' </summary>
    Function call_getColDouble(ByVal binFileName As String, ByVal ds As Integer, ByVal col As Integer, ByRef colDouble() As Double) As Integer
        ' int getColDouble(char *,unsigned long, int col, double *);
        Dim curDirName As String
        Dim ret As Integer
        Dim nCol As Integer
        Dim nRow As Integer
        Dim titles(1) As String
        Dim colTypes(1) As Short

        Try
            curDirName = CurDir()
            ChDrive(systemCmd)
            ChDir(systemCmd)

            ret = call_getDataSheetInfos(binFileName, ds, colTypes, nRow, nCol, titles)
            If ret <= 0 Then
                call_getColDouble = 0
                ChDrive(curDirName)
                ChDir(curDirName)
                Exit Function
            End If

            ReDim colDouble(nRow)
            ret = getColDouble(binFileName, ds, col, colDouble)
            If ret <= 0 Then
                call_getColDouble = 0
                ChDrive(curDirName)
                ChDir(curDirName)
                Exit Function
            End If

            ChDrive(curDirName)
            ChDir(curDirName)
            call_getColDouble = nRow
        Catch ex As Exception
            msgboxShow("VMSDLLServer:call_getColDouble(" & ex.Message & ")")
            End
        End Try
    End Function

    ''' <summary>
    ''' Reads one row into three parallel arrays: integers and doubles by column position, and
    ''' strings as one comma-separated buffer that is split afterwards. Returns the native status,
    ''' or 0 when the sheet has no columns.
    ''' </summary>
    Function call_getOneRow(ByVal binFileName As String, ByVal ds As Integer, ByVal row As Integer, ByRef lData() As Integer, ByRef dData() As Double, ByRef sData() As String) As Integer
        'int getOneRow(char *,unsigned long,int,int *,double *,char *);
        Dim curDirName As String
        Dim nCol As Integer
        Dim tempStrings As String

        Try
            curDirName = CurDir()
            ChDrive(systemCmd)
            ChDir(systemCmd)
            nCol = call_getDataSheetNumCols(binFileName, ds)
            If nCol <= 0 Then
                call_getOneRow = 0
                Exit Function
            End If

            ' Each array gets nCol+1 slots; the dispatcher prints indexes 0 to nCol-1 of the
            ' numeric ones.
            ReDim lData(nCol), dData(nCol), sData(nCol)
            ' 1024 characters per column for the joined string values; for nCol=3 that is 3072
            ' NULs.
            tempStrings = StrDup(nCol * (1024), Chr(0))
            call_getOneRow = getOneRow(binFileName, ds, row, lData, dData, tempStrings)
            If call_getOneRow > 0 Then
                tempStrings = Left(tempStrings, InStr(tempStrings, Chr(0)) - 1)
                sData = Split(tempStrings, ",")
            End If
            ChDrive(curDirName)
            ChDir(curDirName)
        Catch ex As Exception
            msgboxShow("VMSDLLServer:call_getOneRow(" & ex.Message & ")")
            End
        End Try
    End Function


    ''' <summary>
    ''' Reads a single cell. The native function takes pointers, so small arrays stand in for the
    ''' scalar outputs, and their first elements are copied to the ByRef parameters only when the
    ''' status is positive.
    ''' </summary>
    Function call_getOneCell(ByVal binFileName As String, ByVal ds As Integer, ByVal row As Integer, ByVal col As Integer, ByRef cellType As Short, ByRef lData As Integer, ByRef dData As Double, ByRef sData As String) As Integer
        'int getOneCell(char *,unsigned long,int,int,short *,int *,double *,char *);
        Dim curDirName As String
        Dim lDataArray() As Integer
        Dim dDataArray() As Double

        Try
            curDirName = CurDir()
            ChDrive(systemCmd)
            ChDir(systemCmd)
            ReDim lDataArray(1), dDataArray(1)
            Dim cTypeArray(1) As Short
            ' Zeroed so the first slots hold a defined value before the native call.
            lDataArray(0) = 0
            dDataArray(0) = 0
            ' sData doubles as the native buffer: it is padded to 1024 NULs before the call and
            ' trimmed at the first NUL afterwards.
            sData = StrDup(1024, Chr(0))
            call_getOneCell = getOneCell(binFileName, ds, row, col, cTypeArray, lDataArray, dDataArray, sData)
            If call_getOneCell > 0 Then
                dData = dDataArray(0)
                lData = lDataArray(0)
                cellType = cTypeArray(0)
                sData = Left(sData, InStr(sData, Chr(0)) - 1)
            End If
            ChDrive(curDirName)
            ChDir(curDirName)
        Catch ex As Exception
            msgboxShow("VMSDLLServer:call_getOneCell(" & ex.Message & ")")
            End
        End Try
    End Function

    ''' <summary>
    ''' Formats one cell with sFormat through getOneCellDV, returning the text in sData trimmed at
    ''' the first NUL when the status is positive.
    ''' </summary>
    Function call_getOneCellDv(ByVal ds As Integer, ByVal row As Integer, ByVal col As Integer, ByRef sData As String, ByVal sFormat As String) As Integer
        'int getOneCellDV(unsigned long,int,int,char *,char *);
        Dim curDirName As String

        Try
            curDirName = CurDir()
            ChDrive(systemCmd)
            ChDir(systemCmd)

            sData = StrDup(1024, Chr(0))
            call_getOneCellDv = getOneCellDV(ds, row, col, sData, sFormat)
            If call_getOneCellDv > 0 Then
                sData = Left(sData, InStr(sData, Chr(0)) - 1)
            End If
            ChDrive(curDirName)
            ChDir(curDirName)
        Catch ex As Exception
            msgboxShow("VMSDLLServer:call_getOneCellDv(" & ex.Message & ")")
            End
        End Try
    End Function


    ''' <summary>
    ''' Writes sheet ds to binFileName and returns the native status unchanged.
    ''' </summary>
    Function call_write_to_binary_file(ByVal ds As Integer, ByVal binFileName As String) As Integer
        'int write_to_binary_file(unsigned long, char *);
        Dim curDirName As String

        Try
            curDirName = CurDir()
            ChDrive(systemCmd)
            ChDir(systemCmd)
            call_write_to_binary_file = write_to_binary_file(ds, binFileName)
            ChDrive(curDirName)
            ChDir(curDirName)
        Catch ex As Exception
            msgboxShow("VMSDLLServer:call_write_to_binary_file(" & ex.Message & ")")
            End
        End Try
    End Function

    ''' <summary>
    ''' Loads binFileName through read_from_binary_file and returns its integer result, which the
    ''' dispatcher writes as the only line.
    ''' </summary>
    Function call_read_from_binary_file(ByVal binFileName As String) As Integer
        'int read_from_binary_file(char *);
        Dim curDirName As String

        Try
            curDirName = CurDir()
            ChDrive(systemCmd)
            ChDir(systemCmd)
            call_read_from_binary_file = read_from_binary_file(binFileName)
            ChDrive(curDirName)
            ChDir(curDirName)
        Catch ex As Exception
            msgboxShow("VMSDLLServer:call_read_from_binary_file error(" & ex.Message & ")")
            End
        End Try
    End Function


    Function call_readBinaryDV(ByVal binFileName As String) As Integer
        'int readBinaryDV(char *binFileName);
        Dim curDirName As String

        Try
            curDirName = CurDir()
            ChDrive(systemCmd)
            ChDir(systemCmd)
            call_readBinaryDV = readBinaryDV(binFileName)
            ChDrive(curDirName)
            ChDir(curDirName)
        Catch ex As Exception
            msgboxShow("VMSDLLServer:call_readBinaryDV(" & ex.Message & ")")
            End
        End Try
    End Function

    ''' <summary>
    ''' Writes sheet ds to a text file with dformat as the format. Both of the first two branches
    ''' send an empty format, and any other value passes through as given.
    ''' </summary>
    Function call_write_to_text_file(ByVal ds As Integer, ByVal txtFileName As String, ByVal dformat As String) As Integer
        'int write_to_text_file(unsigned long, char *);
        Dim curDirName As String
        Try
            curDirName = CurDir()
            ChDrive(systemCmd)
            ChDir(systemCmd)
            If (dformat Is System.DBNull.Value.ToString) Then
                call_write_to_text_file = write_to_text_file(ds, txtFileName, "")
            ElseIf dformat = "" Then
                call_write_to_text_file = write_to_text_file(ds, txtFileName, "")
            Else
                call_write_to_text_file = write_to_text_file(ds, txtFileName, dformat)
            End If

            ChDrive(curDirName)
            ChDir(curDirName)
        Catch ex As Exception
            msgboxShow("VMSDLLServer:call_write_to_text_file(" & ex.Message & ")")
            End
        End Try
    End Function


    Function call_delete_ds(ByVal ds As Integer) As Integer
        'int delete_ds(unsigned long);
        Dim curDirName As String

        Try
            curDirName = CurDir()
            ChDrive(systemCmd)
            ChDir(systemCmd)
            call_delete_ds = delete_ds(ds)
            ChDrive(curDirName)
            ChDir(curDirName)
        Catch ex As Exception
            msgboxShow("VMSDLLServer:call_delete_ds error(" & ex.Message & ")")
            End
        End Try
    End Function


    ''' <summary>
    ''' Returns True only when getBoundOfCol returns 0; max is then read from slot 0 and min from
    ''' slot 1. On failure both outputs stay 0, because they are reset before the call.
    ''' </summary>
    Function call_ds_get_bound_of_a_col(ByVal ds As Integer, ByVal col As Integer, ByRef maxValue As Double, ByRef minValue As Double) As Boolean
        'int getBoundOfCol(unsigned long,int,double *);
        Dim curDirName As String
        Dim dData(3) As Double

        Try
            curDirName = CurDir()
            ChDrive(systemCmd)
            ChDir(systemCmd)
            maxValue = 0 : minValue = 0
            ' The = 0 here is a comparison, so the function value becomes the Boolean result of
            ' testing the native status against 0.
            call_ds_get_bound_of_a_col = getBoundOfCol(ds, col, dData) = 0
            If call_ds_get_bound_of_a_col = True Then
                maxValue = dData(0)
                minValue = dData(1)
            End If
            ChDrive(curDirName)
            ChDir(curDirName)
        Catch ex As Exception
            msgboxShow("VMSDLLServer:call_ds_get_bound_of_a_col error(" & ex.Message & ")")
            End
        End Try
    End Function


    ''' <summary>
    ''' Same success rule, but this buffer is read as min in slot 0, max in slot 1 and mean in slot
    ''' 2, the opposite order to the max and min reading above.
    ''' </summary>
    Function call_ds_get_bound_of_a_col_and_mean(ByVal ds As Integer, ByVal col As Integer, ByRef maxValue As Double, ByRef minValue As Double, ByRef meanValue As Double) As Boolean
        'int getBoundOfColAndMean(unsigned long,int,double *);
        Dim curDirName As String
        Dim dData(4) As Double

        Try
            curDirName = CurDir()
            ChDrive(systemCmd)
            ChDir(systemCmd)
            maxValue = 0 : minValue = 0 : meanValue = 0
            call_ds_get_bound_of_a_col_and_mean = getBoundOfColAndMean(ds, col, dData) = 0
            If call_ds_get_bound_of_a_col_and_mean = True Then
                minValue = dData(0)
                maxValue = dData(1)
                meanValue = dData(2)
            End If

            ChDrive(curDirName)
            ChDir(curDirName)
        Catch ex As Exception
            msgboxShow("VMSDLLServer:call_ds_get_bound_of_a_col_and_mean error(" & ex.Message & ")")
            End
        End Try
    End Function

    ''' <summary>
    ''' Turns the native status into a Boolean: True exactly when copyCsvToVdt returns 0.
    ''' </summary>
    Function call_copy_csv_to_vdt(ByVal csvFile As String, ByVal atr As String, ByVal vdtFile As String) As Boolean
        'int copyCsvToVdt(char *,char *,char *);
        Dim curDirName As String
        Dim ret As Integer

        Try

            curDirName = CurDir()
            ChDrive(systemCmd)
            ChDir(systemCmd)
            ret = copyCsvToVdt(csvFile, atr, vdtFile)

            call_copy_csv_to_vdt = ret = 0

            ChDrive(curDirName)
            ChDir(curDirName)
        Catch ex As Exception
            msgboxShow("VMSDLLServer:call_copy_csv_to_vdt error(" & ex.Message & ")")
            End
        End Try
    End Function

    ''' <summary>
    ''' Same 0-means-success rule, applied to rowSelection's status.
    ''' </summary>
    Function call_rowSelection(ByVal binFileName As String, ByVal ds As Integer, ByVal nRow As Integer, ByVal sel As String, ByRef resultFile As String) As Boolean
        'int rowSelection(char *,unsigned long,int,char *,char *);	
        Dim curDirName As String
        Dim ret As Integer

        Try

            curDirName = CurDir()
            ChDrive(systemCmd)
            ChDir(systemCmd)
            ret = rowSelection(binFileName, ds, nRow, sel, resultFile)

            call_rowSelection = ret = 0

            ChDrive(curDirName)
            ChDir(curDirName)
        Catch ex As Exception
            msgboxShow("VMSDLLServer:call_rowSelection error(" & ex.Message & ")")
            End
        End Try
    End Function

    ''' <summary>
    ''' Builds a MATLAB import M-file through matLabMakeImportMFile, putting objName before
    ''' matLabMFile to follow the native order and adding systemRoot and max_work_memory_size.
    ''' </summary>
    Sub callMatLabImportCmd(ByVal vdtFile As String, ByVal matLabMFile As String, ByVal objName As String)
        Dim curDirName As String

        Try

            curDirName = CurDir()
            ChDrive(systemCmd)
            ChDir(systemCmd)
            matLabMakeImportMFile(vdtFile, objName, matLabMFile, systemRoot, max_work_memory_size)
            ChDrive(curDirName)
            ChDir(curDirName)

        Catch ex As Exception
            msgboxShow("VMSDLLServer:callMatLabExportCmd(" & vdtFile & "," & matLabMFile & ")=" & ex.Message)
            End
        End Try
    End Sub

    ''' <summary>
    ''' Passes nOutput and seedFileName to matLabMakeExportMFile together with systemRoot, systemCmd
    ''' and max_work_memory_size.
    ''' </summary>
    Sub callMatLabExportCmd(ByVal nOutput As Long, ByVal seedFileName As String)
        Dim curDirName As String

        Try

            curDirName = CurDir()
            ChDrive(systemCmd)
            ChDir(systemCmd)

            matLabMakeExportMFile(nOutput, seedFileName, systemRoot, systemCmd, max_work_memory_size)
            ChDrive(curDirName)
            ChDir(curDirName)

        Catch ex As Exception
            msgboxShow("VMSDLLServer:callMatLabExportCmd(" & CStr(nOutput) & "," & seedFileName & ")=" & ex.Message)
            End
        End Try
    End Sub

    ''' <summary>
    ''' Hands the four request paths and names to sasImportCmd with the root directory and memory
    ''' limit appended.
    ''' </summary>
    Sub callSasImportCmd(ByVal vdtFile As String, ByVal csvFile As String, ByVal objName As String, ByVal cmdFile As String)
        Dim curDirName As String

        Try

            curDirName = CurDir()
            ChDrive(systemCmd)
            ChDir(systemCmd)

            sasImportCmd(vdtFile, csvFile, objName, cmdFile, systemRoot, max_work_memory_size)
            ChDrive(curDirName)
            ChDir(curDirName)

        Catch ex As Exception
            msgboxShow("VMSDLLServer:callSasImportCmd(" & vdtFile & "," & csvFile & "," & objName & ")=" & ex.Message)
            End
        End Try
    End Sub

    ''' <summary>
    ''' Same as the import wrapper but without a command file.
    ''' </summary>
    Sub callSasExportCmd(ByVal vdtFile As String, ByVal csvFile As String, ByVal objName As String)
        Dim curDirName As String

        Try

            curDirName = CurDir()
            ChDrive(systemCmd)
            ChDir(systemCmd)
            sasExportCmd(vdtFile, csvFile, objName, systemRoot, max_work_memory_size)
            ChDrive(curDirName)
            ChDir(curDirName)

        Catch ex As Exception
            msgboxShow("VMSDLLServer:callSasExportCmd(" & vdtFile & "," & csvFile & "," & objName & ")=" & ex.Message)
            End
        End Try
    End Sub

    ''' <summary>
    ''' Runs cmd through dllShellRun with logFile as its public-area argument and run_stopF as the
    ''' stop file, returning the native Long.
    ''' </summary>
    Function callShellRun(ByVal cmd As String, ByVal logFile As String, ByVal visibleStr As String, ByVal run_stopF As String) As Long
        Dim ret As Long, curDirName As String

        Try

            curDirName = CurDir()
            ChDrive(systemCmd)
            ChDir(systemCmd)
            ret = dllShellRun(cmd, logFile, run_stopF)
            ChDrive(curDirName)
            ChDir(curDirName)

        Catch ex As Exception
            msgboxShow("VMSDLLServer:callShellRun(" & cmd & "," & logFile & ")=" & ex.Message)
            End
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Same as callShellRun plus stdin and stdout paths; this signature puts run_stopF third and
    ''' visibleStr fourth.
    ''' </summary>
    Function callShellRunStdio(ByVal cmd As String, ByVal logFile As String, ByVal run_stopF As String, ByVal visibleStr As String, ByVal stdIn As String, ByVal stdOut As String) As Long
        Dim ret As Long, curDirName As String

        Try

            curDirName = CurDir()
            ChDrive(systemCmd)
            ChDir(systemCmd)
            ret = dllShellRunStdio(cmd, logFile, run_stopF, stdIn, stdOut)
            ChDrive(curDirName)
            ChDir(curDirName)

        Catch ex As Exception
            msgboxShow("VMSDLLServer:callShellRunStdio(" & cmd & "," & logFile & ")=" & ex.Message)
            End
        End Try
        Return ret
    End Function
    ''' <summary>
    ''' Hands a text file and a target VDT to doExportFile with the root and command directories and
    ''' the memory limit.
    ''' </summary>
    Sub callExportTxtFile(ByVal inputTxtFile As String, ByVal outputVdtFile As String)
        Dim curDirName As String

        Try

            curDirName = CurDir()
            ChDrive(systemCmd)
            ChDir(systemCmd)
            doExportFile(inputTxtFile, outputVdtFile, systemRoot, systemCmd, max_work_memory_size)
            ChDrive(curDirName)
            ChDir(curDirName)

        Catch ex As Exception
            msgboxShow("VMSDLLServer:callExportTxtFile(" & inputTxtFile & "," & outputVdtFile & ")=" & ex.Message)
            End
        End Try
    End Sub

    ''' <summary>
    ''' Fetches an nx by ny block of values from columns xcol, ycol and zcol. The result count is
    ''' nx*ny, computed here rather than taken from get_col_2ddata.
    ''' </summary>
    Function call_grp_getCol2Ddata(ByVal ds As Integer, ByVal xcol As Integer, ByVal ycol As Integer, ByVal zcol As Integer, ByVal nx As Integer, ByVal ny As Integer, ByRef data() As Double) As Integer
        'int get_col_2ddata(int ds,int xcol,int ycol,int zcol,int n1,int n2,double *data);
        Dim ret As Integer
        Dim curDirName As String
        Try
            curDirName = CurDir()
            ChDrive(systemCmd)
            ChDir(systemCmd)
            ret = nx * ny
            ' nx*ny+1 slots, so the native side can write nx*ny doubles from index 0; for nx=4 and
            ' ny=3 that is 13 slots, of which the dispatcher prints 12.
            ReDim data(ret)
            get_col_2ddata(ds, xcol, ycol, zcol, nx, ny, data)
            ChDrive(curDirName)
            ChDir(curDirName)
            call_grp_getCol2Ddata = ret
        Catch ex As Exception
            msgboxShow("VMSDLLServer:call_grp_getCol2Ddata(" & ex.Message & ")")
            End
        End Try
    End Function

    ''' <summary>
    ''' Passes a source file, an answer file and a separator to get_informationX and returns its
    ''' integer result.
    ''' </summary>
    Function call_get_informationX(ByVal srcFileName As String, ByVal ansFileName As String, ByVal seperator As String) As Integer
        'int get_informationX(char *srcFileName, char *ansFileName, char *seperator);	
        Dim ret As Integer
        Dim curDirName As String
        Try
            curDirName = CurDir()
            ChDrive(systemCmd)
            ChDir(systemCmd)
            ret = get_informationX(srcFileName, ansFileName, seperator)
            ChDrive(curDirName)
            ChDir(curDirName)
            call_get_informationX = ret
        Catch ex As Exception
            msgboxShow("VMSDLLServer:call_get_informationX(" & srcFileName & "," & ansFileName & "," & seperator & ")=" & ex.Message)
            End
        End Try
    End Function

    ''' <summary>
    ''' Forwards the seven format_processX arguments in the same order and returns its integer
    ''' result.
    ''' </summary>
    Function call_format_processX(ByVal org_text_file As String, ByVal seperator_char As String, ByVal replace_char As String, ByVal delete_space As String, ByVal header_file As String, ByVal includingHeader As String, ByVal result_file As String) As Integer
        'int format_processX(char *org_text_file , char *seperator_char , char *replace_char, char *delete_space , char *header_file ,char *includingHeader , char *result_file );	
        Dim ret As Integer
        Dim curDirName As String
        Try
            curDirName = CurDir()
            ChDrive(systemCmd)
            ChDir(systemCmd)
            ret = format_processX(org_text_file, seperator_char, replace_char, delete_space, header_file, includingHeader, result_file)
            ChDrive(curDirName)
            ChDir(curDirName)
            call_format_processX = ret
        Catch ex As Exception
            msgboxShow("VMSDLLServer:call_format_processX(" & org_text_file & "," & seperator_char & "," & replace_char & "," & delete_space & "," & header_file & includingHeader & ")=" & ex.Message)
            End
        End Try
    End Function

    ''' <summary>
    ''' Forwards the three file paths to teisei in the same order and returns its integer result.
    ''' </summary>
    Function call_teisei(ByVal org_text_file As String, ByVal result_file As String, ByVal teisei_file As String) As Integer
        'int teisei(char *org_text_file, char *result_file, char *teisei_file);
        Dim ret As Integer
        Dim curDirName As String
        Try
            curDirName = CurDir()
            ChDrive(systemCmd)
            ChDir(systemCmd)
            ret = teisei(org_text_file, result_file, teisei_file)
            ChDrive(curDirName)
            ChDir(curDirName)
            call_teisei = ret
        Catch ex As Exception
            msgboxShow("VMSDLLServer:teisei(" & org_text_file & "," & result_file & "," & teisei_file & ")=" & ex.Message)
            End
        End Try
    End Function

End Module
