' Serves a remote client over a TCP socket by running requests against a SQL Server Compact
' database and the device file system. Each request handler takes its argument from the shared
' Rbuff and works through the shared sqlCeConn. It replies through SendData with a four-letter
' code, then a payload whose fields end in strSepchar, and the whole message ends in a tilde.
' Row-by-row handlers send one message per row and then block in Get_Data until the client
' answers, stopping early on ENDS~. Handlers share module-level buffers, readers and the one
' connection, so one request must finish before the next starts.
Imports System.Net.Sockets
Imports System.Text
Imports System.Data.SqlServerCe
Imports System.IO

Module modGeneral

    Public strDateFormat As String
    Public sFoundSoFar As String

    Public sqlCeConn As New SqlCeConnection
    Public bDone As Boolean
    Public bExit As Boolean
    Public wkRole As String
    ''' <summary>
    ''' Field separator used in every reply payload; each field is followed by it, so a payload
    ''' normally ends with a trailing separator.
    ''' </summary>
    Public strSepchar As String = "|"

    Public xIcon As IntPtr
    Public bClient As Boolean
    Public Remote_Port As Integer
    Public Remote_Server As String
    ''' <summary>
    ''' Used to decode the fixed-length signature read in SqlMobile_Version.
    ''' </summary>
    Public ASCII As New ASCIIEncoding
    Public Client As Socket
    Public thdTCP As Threading.Thread
    Public thdOpen As Threading.Thread

    Public bOpened As Boolean
    Public bWarn As Boolean

    Public iTries As Integer
    ''' <summary>
    ''' Holds the argument of the request being handled (SQL text, a path or a connection string).
    ''' Handlers that wait for the client overwrite it with the client's reply.
    ''' </summary>
    Public Rbuff As String
    ''' <summary>
    ''' Scratch buffer for building the reply before SendData; the message codes are prefixed onto
    ''' it.
    ''' </summary>
    Public Sbuff As String

    ''' <summary>
    ''' Last complete message read by WaitForResponse, including its closing tilde.
    ''' </summary>
    Public strSentBack As String
    Public sBases() As String
    Public iBaseCt As Integer


    ''' <summary>
    ''' Shared reader for the current query; Is_ID_Column reads from it while it is still positioned
    ''' on a column row.
    ''' </summary>
    Public drSqlResult As SqlCeDataReader
    ''' <summary>
    ''' Second reader, so Is_ID_Column can query a table without closing drSqlResult.
    ''' </summary>
    Public drSqlResult1 As SqlCeDataReader
    Public strFunc As String
    Public strData As String
    Public Sql As String
    ''' <summary>
    ''' While this is False, a receive failure in WaitForResponse ends the wait with a synthetic
    ''' "****~" message instead of retrying.
    ''' </summary>
    Public bFullyConnected As Boolean
    ''' <summary>
    ''' Ignored folder paths from ignore.txt, stored at indexes 1 to iIgnore; index 0 is unused.
    ''' </summary>
    Public sIgnore() As String
    Public iIgnore As Integer

    Public Listener As Socket

    <System.Runtime.InteropServices.DllImport("CoreDll", EntryPoint:="FindWindow")> _
    Public Function FindWindow(ByVal className As String, ByVal WindowsName As String) As IntPtr
    End Function
    <System.Runtime.InteropServices.DllImport("CoreDll", EntryPoint:="DestroyWindow")> _
    Public Function DestroyWindow(ByVal hwnd As IntPtr) As Integer
    End Function
    Declare Function SendMessage Lib "Coredll" Alias "SendMessageW" (ByVal hWnd As IntPtr, ByVal wMsg As Int32, ByVal wParam As Int32, ByVal lParam As Int32) As Int32

    ''' <summary>
    ''' Row limit for the next Read_Records call; 0 means no limit, and Read_Records resets it to 0
    ''' once the limit is hit.
    ''' </summary>
    Public iMaxRecs As Integer
    ''' <summary>
    ''' Collects "path|version|" entries from Check_Files and must be created before a scan starts.
    ''' </summary>
    Public arrBases As ArrayList


    ''' <summary>
    ''' Runs the query in Rbuff and replies CNTR plus the value of its RecCount column; with several
    ''' rows the last one wins, and with no rows the reply is a bare CNTR.
    ''' </summary>
    Sub Count_Records()
        Current_Position("Read Records")
        Sbuff = ""
        Dim scCom As New SqlCeCommand(Rbuff, sqlCeConn)
        scCom.CommandType = CommandType.Text
        Try
            drSqlResult = scCom.ExecuteReader(CommandBehavior.Default)
            Do While drSqlResult.Read()
                Sbuff = CStr(drSqlResult("RecCount"))

            Loop
            SendData("CNTR" & Sbuff)
            drSqlResult.Close()
            drSqlResult = Nothing
        Catch exp As SqlCeException
            Sbuff = "ERRS" & Get_Sql_Errors(exp)
            SendData(Sbuff)
        End Try
        scCom.Dispose()
    End Sub
    ''' <summary>
    ''' Appends the tilde terminator that IsValidResponse looks for on the other side and encodes
    ''' with the platform default code page. Send failures are swallowed and the result is always 0,
    ''' so callers cannot tell whether a reply was delivered.
    ''' </summary>
    Public Function SendData(ByVal Command As String) As Long
        ' ----------------------------------------------
        ' SUB:   SENDDATA
        '
        ' This procedure sends the command to the
        ' connected socket.
        ' -----------------------------------------------
        Current_Position("Send Data")
        Try
            Client.Send(System.Text.Encoding.Default.GetBytes(Command & "~"))
        Catch
            ' Ignore all errors
        End Try
        SendData = 0

    End Function
    ''' <summary>
    ''' Blocks until one complete tilde-terminated message arrives and returns it with the tilde
    ''' kept, which is why callers compare against "ENDS~".
    ''' </summary>
    Public Function Get_Data() As String
        Current_Position("Get Data")
        WaitForResponse()
        Return strSentBack
    End Function
    Public Function IsValidResponse(ByVal Input As String) As Boolean

        'this function checks to see if the string coming in
        'from the client is complete.
        'you do this by adding a tilde to the end of each 
        'string sent to and from the server and the client. 
        'So basically this functions checks to see if the last
        'character sent from the client is a tilde.
        If Len(Input) = 0 Then
            'if we got a 0 length string just return true so we can 
            'exit this loop. (this will happen when the connection 
            'is closed and 0 length strings are leftover in the 
            'buffer)
            Return True
        End If

        'check if the last character is a tilde
        'if it's not then we don't have a complete command to process
        If Input.Substring(Len(Input) - 1, 1) = "~" Then
            Return True
        Else
            Return False
        End If


    End Function
    ''' <summary>
    ''' Accumulates received chunks until the text ends in a tilde. For example, reading "ENDS" and
    ''' then "~" takes two passes and yields "ENDS~". The buffer has 4097 bytes, because a VB array
    ''' bound is its upper index.
    ''' </summary>
    Public Function WaitForResponse() As Integer
        ' ----------------------------------------------
        ' FUNC:   WAITFORRESPONSE
        '
        ' This procedure reads the data from the socket.
        ' ----------------------------------------------

        'loop until we get a full command (or until we get told to quit).
        'if the command is not full then we block the thread 
        'and wait for more of the command.
        Const BufferSize As Integer = 4096
        Dim data(BufferSize) As Byte
        Dim byteRead As Integer
        Dim result As String = ""
        Do
            Try
                ' A zero-byte receive means the peer closed the connection.
                byteRead = Client.Receive(data, data.Length, SocketFlags.None)
            Catch
                ' Before the connection is fully set up, a receive error ends the wait with a
                ' five-character placeholder message, and 5 is returned as the byte count.
                If Not bFullyConnected Then
                    result = "****~"
                    byteRead = 5
                    Exit Do
                End If
                ' After setup, a receive error is treated like a closed connection, so the
                ' accumulated text is discarded below.
                byteRead = 0
            End Try
            'nothing read: the connection is closed or lost, so the command is dropped
            If byteRead = 0 Then result = ""
            result &= System.Text.Encoding.Default.GetString(data, 0, byteRead)
        Loop While Not IsValidResponse(result)

        ' On a closed connection this is an empty string, which IsValidResponse accepts so that
        ' the loop ends.
        strSentBack = result
        Return byteRead
    End Function


    ''' <summary>
    ''' Builds a multi-line report for every error in the exception, starting each line with a
    ''' carriage return. Zero numeric parameters and empty string parameters are skipped. If the
    ''' collection is empty, the result is Nothing, so "ERRS" &amp; result is just "ERRS".
    ''' </summary>
    Public Function Get_Sql_Errors(ByVal ex As SqlCeException) As String
        Dim sqlErr As SqlCeError
        Dim sqlErrs As SqlCeErrorCollection = ex.Errors
        Dim str As String
        For Each sqlErr In sqlErrs
            str &= vbCr & " Error Code: " & sqlErr.HResult.ToString("X")
            str &= vbCr & " Message   : " & sqlErr.Message
            str &= vbCr & " Minor Err.: " & sqlErr.NativeError
            str &= vbCr & " Source    : " & sqlErr.Source
            For Each numPar As Integer In sqlErr.NumericErrorParameters
                If 0 <> numPar Then str &= vbCr & " Num. Par. : " & numPar
            Next
            For Each errPar As String In sqlErr.ErrorParameters
                If String.Empty <> errPar Then str &= vbCr & " Err. Par. : " & errPar
            Next
        Next
        Get_Sql_Errors = str
    End Function
    ''' <summary>
    ''' Rbuff is passed to SqlCeEngine as the connection string of the new database file; success
    ''' replies CROK.
    ''' </summary>
    Sub Create_Dbase()
        Current_Position("Create_Dbase")
        Dim lDBEngine As SqlCeEngine
        lDBEngine = New SqlCeEngine(Rbuff)

        Try
            lDBEngine.CreateDatabase()
            SendData("CROK")
        Catch exp As SqlCeException
            Sbuff = "ERRS" & Get_Sql_Errors(exp)
            SendData(Sbuff)
        End Try
        lDBEngine.Dispose()

    End Sub
    ''' <summary>
    ''' On success no separate acknowledgement is sent; the client gets the FLDR listing of the root
    ''' folder from displayChildNodes instead.
    ''' </summary>
    Sub Create_New_Folder()
        Current_Position("Create_New_Folder")

        Try
            Directory.CreateDirectory(Rbuff)
            Rbuff = "\"
            displayChildNodes()

        Catch er As Exception
            SendData("NFER" & er.Message)

        End Try
    End Sub
    ''' <summary>
    ''' Closes the shared connection first, because the file must not be open while it is copied,
    ''' compacted and replaced.
    ''' </summary>
    Sub Compress_Base()
        Current_Position("Compress Base")
        sqlCeConn.Close()

        Dim compressDbName As String

        Dim sDataFile As String
        Dim sTempFile As String

        Dim sBase As String
        Dim FI As FileInfo
        Dim iPos As Integer

        Dim FileSize1 As Integer
        Dim FileSize2 As Integer

        sBase = Rbuff

        ' Example: "\Data\a.SDF" gives a compact target of "\Data\a.sdf.tmp"; the match ignores
        ' case, and the replacement uses lower case.
        compressDbName = Replace(sBase, ".sdf", ".sdf.tmp", Compare:=CompareMethod.Text)

        ' When Rbuff is a connection string with options after a semicolon, only the part before
        ' the first semicolon is used as the data file path.
        iPos = InStr(Rbuff, ";")
        If iPos Then
            sDataFile = Mid(Rbuff, 1, iPos - 1)
            sTempFile = sDataFile & ".tmp"
        Else
            sDataFile = sBase
            sTempFile = compressDbName
        End If

        FI = New FileInfo(sDataFile)
        ' Size before compaction, kept for the bytes-saved figure in the reply.
        FileSize1 = FI.Length

        If File.Exists(sTempFile) Then
            File.Delete(sTempFile)
        End If

        Try
            ' A trial copy checks that the file can be read before it is compacted. The copy is
            ' removed right after, so the temp name is free for the compacted output.
            File.Copy(sDataFile, sTempFile)
        Catch ex As Exception

            SendData("COERUnable to copy the database - Error was " & _
                Err.Number & ":" & Err.Description)
            Exit Sub
        End Try


        File.Delete(sTempFile)

        Dim engine As New SqlCeEngine("Data Source = " & sBase)

        Try

            ' Writes a compacted copy under the temp name, leaving the original untouched until it
            ' is replaced below.
            engine.Compact("Data Source = " & compressDbName)
            engine.Dispose()

            File.Delete(sDataFile)
            File.Move(sTempFile, sDataFile)

            engine.Dispose()
            FI = New FileInfo(sDataFile)
            FileSize2 = FI.Length
            ' Example: 1,048,576 bytes before and 786,432 after gives "COOK262,144 bytes saved by
            ' compact operation".
            SendData("COOK" & Format((FileSize1 - FileSize2), "###,###,##0") & " bytes saved by compact operation")

        Catch exp As SqlCeException
            engine.Dispose()
            Sbuff = "ERRS" & Get_Sql_Errors(exp)
            SendData(Sbuff)
        Catch exp As IOException
            ' If the swap fails after a good compaction, the client is told where the compacted
            ' file remains.
            SendData("COERUnable to put the compacted database in place, it is kept as " & sTempFile & _
                " - Error was " & exp.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Closes the connection so the file is not locked, then deletes the path in Rbuff; any failure
    ''' replies ERRS with the exception message.
    ''' </summary>
    Sub Kill_Dbase()
        Current_Position("Kill Base")
        sqlCeConn.Close()
        Try
            System.IO.File.Delete(Rbuff)
            SendData("KIOK")
        Catch ex As Exception
            SendData("ERRS" & ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Replies INFO followed by five separator-terminated fields: full path, last access, creation,
    ''' last write and size with thousands separators.
    ''' </summary>
    Sub Get_DB_Info()
        Current_Position("Get_DB_Info")
        Dim FI As FileInfo
        FI = New FileInfo(Rbuff)


        Sbuff = FI.FullName & strSepchar
        Sbuff &= Format(FI.LastAccessTime, "dd/MMM/yyyy HH:mm:ss") & strSepchar
        Sbuff &= Format(FI.CreationTime, "dd/MMM/yyyy HH:mm:ss") & strSepchar
        Sbuff &= Format(FI.LastWriteTime, "dd/MMM/yyyy HH:mm:ss") & strSepchar
        Sbuff &= Format(FI.Length, "####,###,##0") & strSepchar
        SendData("INFO" & Sbuff)

    End Sub
    ''' <summary>
    ''' Every statement runs inside its own transaction, committed only after ExecuteNonQuery
    ''' succeeds, so a failing statement leaves no partial changes.
    ''' </summary>
    Sub Execute_Sql()
        Current_Position("Execute SQL")
        Dim scCom As SqlCeCommand
        Dim retCount As Integer
        scCom = New SqlCeCommand(Rbuff, sqlCeConn)
        scCom.CommandType = CommandType.Text

        Dim scTX As SqlCeTransaction
        scTX = sqlCeConn.BeginTransaction()
        scCom.Transaction = scTX
        ' An empty request rolls the transaction back and replies a bare "0", with no message
        ' code.
        If Rbuff = "" Then
            scTX.Rollback()
            SendData("0")
        Else
            Try

                retCount = scCom.ExecuteNonQuery()

                ' The affected-row count from ExecuteNonQuery goes after SQLR; the commit happens
                ' before the reply is sent.
                Sbuff = "SQLR" & retCount.ToString
                scTX.Commit()
                SendData(Sbuff)
            Catch exp As SqlCeException
                scTX.Rollback()
                Sbuff = "ERRS" & Get_Sql_Errors(exp)
                SendData(Sbuff)
            End Try

            scCom.Dispose()
        End If
    End Sub
    ''' <summary>
    ''' Streams a query result: one HEDR message with "name,type|" per column before the first row,
    ''' one NEXT per row, and EOFI at the end. The client must answer every NEXT before the next row
    ''' is read.
    ''' </summary>
    Sub Read_Records()
        Current_Position("Read Records")
        Sbuff = ""
        Dim scCom As New SqlCeCommand(Rbuff, sqlCeConn)
        scCom.CommandType = CommandType.Text
        Dim curFieldIndex As Integer
        Dim RecCount As Integer = 0
        Dim curType As String
        Try
            drSqlResult = scCom.ExecuteReader(CommandBehavior.Default)
            Do While drSqlResult.Read()
                RecCount += 1
                ' The header is built from the open reader once it is positioned on the first row,
                ' so an empty result sends no HEDR, only EOFI.
                If RecCount = 1 Then
                    For curFieldIndex = 0 To drSqlResult.FieldCount - 1
                        Sbuff &= drSqlResult.GetName(curFieldIndex) & "," & _
                        drSqlResult.GetDataTypeName(curFieldIndex) & strSepchar
                    Next
                    SendData("HEDR" & Sbuff)
                End If
                Sbuff = ""
                For curFieldIndex = 0 To drSqlResult.FieldCount - 1
                    curType = drSqlResult.GetDataTypeName(curFieldIndex)

                    Select Case curType
                        Case "Real"
                            Try

                                ' Real columns are read with GetFloat and widened to Double for
                                ' text. Nulls, or values that fail to read as Real, become an
                                ' empty field so the field count stays the same.
                                If Not IsDBNull(drSqlResult.GetValue(curFieldIndex)) Then
                                    Sbuff = Sbuff & CDbl(drSqlResult.GetFloat(curFieldIndex)).ToString & strSepchar
                                Else
                                    Sbuff = Sbuff & strSepchar
                                End If
                            Catch
                                Sbuff = Sbuff & strSepchar
                            End Try
                        Case "DateTime"
                            ' DateTime values use the format from the registry when one was
                            ' loaded; if formatting fails, or no format is set, the value's
                            ' default text is sent.
                            If Not IsNothing(strDateFormat) Then
                                Try
                                    Sbuff = Sbuff & Format(drSqlResult.GetDateTime(curFieldIndex), strDateFormat) & strSepchar
                                Catch ex As Exception
                                    Sbuff = Sbuff & drSqlResult.GetValue(curFieldIndex).ToString & strSepchar
                                End Try

                            Else
                                Sbuff = Sbuff & drSqlResult.GetValue(curFieldIndex).ToString & strSepchar
                            End If
                        Case Else
                            Try
                                Sbuff = Sbuff & drSqlResult.GetValue(curFieldIndex).ToString & strSepchar
                            Catch
                                Sbuff = Sbuff & strSepchar
                            End Try
                    End Select
                Next
                SendData("NEXT" & Sbuff)
                Rbuff = ""
                ' Waits for the client's answer to this row before reading the next one, which
                ' gives the client flow control.
                Rbuff = Get_Data()
                ' Example: with iMaxRecs = 2, the second row is sent, its answer is read, and then
                ' EOFI ends the stream. The limit is checked before the ENDS~ test.
                If iMaxRecs > 0 Then
                    If RecCount >= iMaxRecs Then
                        drSqlResult.Close()
                        drSqlResult = Nothing
                        scCom.Dispose()

                        SendData("EOFI")
                        iMaxRecs = 0
                        Exit Sub
                    End If
                End If
                ' The client can stop the stream after any row; the reader is closed and EOFI
                ' still marks the end.
                If Rbuff = "ENDS~" Then
                    drSqlResult.Close()
                    drSqlResult = Nothing
                    scCom.Dispose()
                    SendData("EOFI")

                    Exit Sub
                End If
            Loop
            drSqlResult.Close()
            drSqlResult = Nothing
            SendData("EOFI")
        Catch exp As SqlCeException
            If Not IsNothing(drSqlResult) Then drSqlResult.Close()
            Sbuff = "ERRS" & Get_Sql_Errors(exp)
            SendData(Sbuff)
        End Try
        scCom.Dispose()

    End Sub
    ''' <summary>
    ''' Returns its reply instead of sending it: OPOK or OPWA followed by the table list, or OPER
    ''' followed by error text.
    ''' </summary>
    Function Open_Data_Base() As String
        Current_Position("Open Base")
        ' A non-empty Database name means a database is already open, so it is closed before the
        ' connection string changes.
        If sqlCeConn.Database.Length Then
            sqlCeConn.Close()
        End If

        Try
            bOpened = False
            bWarn = False
            sqlCeConn.ConnectionString = Rbuff


            ' The watcher thread must start before Open, because Open can block while a warning
            ' window waits for input; the thread closes that window so Open can return.
            thdOpen = New Threading.Thread(AddressOf Check_For_Warning)
            thdOpen.Start()

            sqlCeConn.Open()
            ' Setting bOpened ends the watcher loop; the catch branch sets it too so the thread
            ' cannot poll forever after a failed open.
            bOpened = True

            Dim sTables As String
            sTables = Get_Table_Names()
            ' bWarn is set by the watcher if it dismissed a warning during Open, and this switches
            ' the reply code to OPWA.
            If bWarn Then
                Open_Data_Base = "OPWA" & sTables
            Else
                Open_Data_Base = "OPOK" & sTables

            End If
        Catch ex As Exception
            bOpened = True
            If TypeOf ex Is SqlCeException Then
                Open_Data_Base = "OPER" & DisplaySQLCEErrors(DirectCast(ex, SqlCeException))
            Else
                Open_Data_Base = "OPER" & ex.Message
            End If


        End Try

    End Function
    ''' <summary>
    ''' Polls about once a second for a top-level window titled "Warning" until bOpened is set. When
    ''' it finds one, it sends the window message 16, records bWarn, and sets bOpened itself so the
    ''' loop ends.
    ''' </summary>
    Sub Check_For_Warning()

        Dim hwnd As IntPtr
        Dim i As Integer = 0

        While Not bOpened
            hwnd = modGeneral.FindWindow(Nothing, "Warning")
            If hwnd.ToInt32 Then
                ' We found the Warning window so close it!
                Application.DoEvents()
                Dim lngRet As Int32 = SendMessage(hwnd, _
                    16, i, i)
                bWarn = True
                Application.DoEvents()
                System.Threading.Thread.Sleep(1000)
                bOpened = True

            End If
            System.Threading.Thread.Sleep(1000)

        End While
    End Sub
    ''' <summary>
    ''' Lists the catalog's tables as the values at ordinals 2 and 3 joined by a comma, each
    ''' followed by the separator. On a SqlCeException the error text is returned in place of the
    ''' list.
    ''' </summary>
    Public Function Get_Table_Names() As String
        Current_Position("Get Table Names")
        Sql = "select * from information_Schema.tables"
        Dim scCom As New SqlCeCommand(Sql, sqlCeConn)
        scCom.CommandType = CommandType.Text
        Dim Tables As String

        Try
            drSqlResult = scCom.ExecuteReader(CommandBehavior.Default)
            Do While drSqlResult.Read()
                ' With no rows, Tables stays Nothing and the result is Nothing.
                Tables &= drSqlResult(2) & "," & drSqlResult(3) & strSepchar
            Loop
            drSqlResult.Close()
            drSqlResult = Nothing
            Get_Table_Names = Tables
            Tables = ""

        Catch exp As SqlCeException
            Get_Table_Names = Get_Sql_Errors(exp)

        End Try
        scCom.Dispose()


    End Function
    ''' <summary>
    ''' Sends one FLDS message per column of the table: every catalog field followed by the
    ''' separator, then four identity/default fields. The client answers each message, ENDS~ stops
    ''' early, and ENDF marks the end.
    ''' </summary>
    Public Sub Get_Field_Names(ByVal sTable As String)
        Current_Position("Get Field Names")
        ' Apostrophes are doubled so a table name such as O'Hara stays inside the string literal.
        Sql = "select * from information_Schema.columns where table_name = '" & Replace(sTable, "'", "''") & "'"
        Dim scCom As New SqlCeCommand(Sql, sqlCeConn)
        scCom.CommandType = CommandType.Text
        Dim oID As Object
        Dim str As String

        Dim curFieldIndex As Integer
        Try
            drSqlResult = scCom.ExecuteReader(CommandBehavior.Default)

            Do While drSqlResult.Read()
                str = ""
                For curFieldIndex = 0 To drSqlResult.FieldCount - 1
                    str &= drSqlResult(curFieldIndex)
                    str &= strSepchar
                Next

                ' Only when catalog ordinal 11 equals 3 is the table itself queried for
                ' autoincrement details, using the column name at ordinal 3.
                If drSqlResult(11) = 3 Then
                    oID = Is_ID_Column(sTable, drSqlResult(3))
                Else
                    oID = "0|0|0||"
                    ' Placeholder with the same four-field shape that Is_ID_Column returns, built
                    ' from strSepchar so it follows the current separator.
                    oID = "0" & strSepchar & "0" & strSepchar & "0" & _
                    strSepchar & strSepchar

                End If

                str &= oID

                SendData("FLDS" & str)
                Rbuff = ""
                Rbuff = Get_Data()
                If Rbuff = "ENDS~" Then
                    drSqlResult.Close()
                    drSqlResult = Nothing
                    scCom.Dispose()

                    Exit Sub
                End If
            Loop
            drSqlResult.Close()
            drSqlResult = Nothing

            str = ""
            SendData("ENDF")

        Catch exp As SqlCeException
            SendData("ERRS" & Get_Sql_Errors(exp))
        End Try
        scCom.Dispose()

    End Sub
    ''' <summary>
    ''' sTable holds space-separated table names. Extra spaces give empty entries, which are
    ''' skipped.
    ''' </summary>
    Public Sub Get_List_Of_Fields(ByVal sTable As String)
        Current_Position("Get List Of Field Names")

        Dim x() As String
        Dim str As String
        x = Split(sTable, " ")
        For q As Integer = 0 To x.GetUpperBound(0)
            If x(q).Length > 0 Then
                ' For each column, catalog ordinals 3, 11 and 13 are appended as "a,b,c|", with a
                ' null at ordinal 13 sent as 0. All tables go into one FLST reply.
                Sql = "select * from information_Schema.columns where table_name = '" & Replace(x(q), "'", "''") & "'"
                Dim scCom As New SqlCeCommand(Sql, sqlCeConn)
                scCom.CommandType = CommandType.Text

                Try
                    drSqlResult = scCom.ExecuteReader(CommandBehavior.Default)

                    Do While drSqlResult.Read()
                        str &= drSqlResult(3) & ","
                        str &= drSqlResult(11) & ","
                        If IsDBNull(drSqlResult(13)) Then
                            str &= "0" & strSepchar
                        Else
                            str &= drSqlResult(13) & strSepchar
                        End If
                    Loop
                    drSqlResult.Close()
                    drSqlResult = Nothing

                Catch exp As SqlCeException
                    SendData("ERRS" & Get_Sql_Errors(exp))
                    scCom.Dispose()
                    ' A failure on any table abandons the whole request, so the client gets ERRS
                    ' and no partial FLST.
                    Exit Sub
                End Try
                scCom.Dispose()
            End If
        Next
        SendData("FLST" & str)

    End Sub
    ''' <summary>
    ''' Returns four separator-terminated fields for sFld: "1", seed and increment when the column
    ''' autoincrements, otherwise three zeros, then the column default. A missing column or any
    ''' SqlCeException gives "0|0|0||" with the current separator.
    ''' </summary>
    Public Function Is_ID_Column(ByVal sTable As String, ByVal sFld As String) As String
        Current_Position("Is ID Col")

        ' The table name is bracketed with closing brackets doubled, so names with spaces or
        ' brackets still parse.
        Sql = "select * from [" & Replace(sTable, "]", "]]") & "]"
        Dim scCom As New SqlCeCommand(Sql, sqlCeConn)
        scCom.CommandType = CommandType.Text
        Dim strResult As String
        Dim dr As DataRow
        Dim dc As DataColumn
        Dim dt As DataTable

        Try
            ' KeyInfo asks the provider to fill the schema table with key and autoincrement
            ' details, which IsAutoIncrement is read from.
            drSqlResult1 = scCom.ExecuteReader(CommandBehavior.Default Or CommandBehavior.KeyInfo)
            dt = drSqlResult1.GetSchemaTable()
            For Each dr In dt.Rows
                strResult = ""
                For Each dc In dt.Columns
                    ' Scans every schema row and every column, but only the ColumnName cell of the
                    ' matching row leads to a result.
                    If dc.ColumnName = "ColumnName" And (dr(dc).ToString = sFld) Then
                        ' Seed, step and default are the column's own: its information_schema row,
                        ' where Get_Field_Names' drSqlResult stands.
                        If dr("IsAutoIncrement").ToString = "True" Then
                            strResult = "1" & strSepchar & drSqlResult("AUTOINC_SEED") & strSepchar & _
                               drSqlResult("AUTOINC_INCREMENT") & strSepchar
                        Else
                            strResult = "0|0|0|"
                            strResult = "0" & strSepchar & "0" & strSepchar & "0" & strSepchar
                        End If
                        strResult &= drSqlResult("COLUMN_DEFAULT") & strSepchar
                        ' The inner reader is closed before returning so the table query does not
                        ' stay open during the FLDS exchange.
                        drSqlResult1.Close()
                        drSqlResult1 = Nothing
                        dt = Nothing
                        dc = Nothing
                        scCom.Dispose()
                        Return strResult
                    End If

                Next
            Next

            drSqlResult1.Close()
            drSqlResult1 = Nothing
            dt = Nothing
            dc = Nothing

            strResult = "0|0|0||"
            strResult = "0" & strSepchar & "0" & strSepchar & "0" & strSepchar & strSepchar
        Catch exp As SqlCeException
            strResult = "0|0|0||"
            strResult = "0" & strSepchar & "0" & strSepchar & "0" & strSepchar & strSepchar

        End Try
        scCom.Dispose()
        Return strResult


    End Function
    ''' <summary>
    ''' Same exchange as Get_Field_Names but over the index catalog: one INDX message per row, each
    ''' answered by the client, with ENDI at the end.
    ''' </summary>
    Sub Get_Index_Names(ByVal sTable As String)
        Current_Position("Get_Index_Names")
        Sql = "select * from information_Schema.indexes where table_name = '" & Replace(sTable, "'", "''") & "'"
        Dim scCom As New SqlCeCommand(Sql, sqlCeConn)
        scCom.CommandType = CommandType.Text
        Dim str As String

        Dim curFieldIndex As Integer
        Try
            drSqlResult = scCom.ExecuteReader(CommandBehavior.Default)

            Do While drSqlResult.Read()
                str = ""
                For curFieldIndex = 0 To drSqlResult.FieldCount - 1
                    str &= drSqlResult(curFieldIndex)
                    str &= strSepchar
                Next
                SendData("INDX" & str)
                Rbuff = ""
                Rbuff = Get_Data()
                If Rbuff = "ENDS~" Then
                    drSqlResult.Close()
                    drSqlResult = Nothing
                    scCom.Dispose()
                    Exit Sub
                End If
            Loop
            drSqlResult.Close()
            drSqlResult = Nothing

            str = ""
            SendData("ENDI")

        Catch exp As SqlCeException
            SendData("ERRS" & Get_Sql_Errors(exp))
        End Try
        scCom.Dispose()
    End Sub
    ''' <summary>
    ''' Walks the tree depth-first, reaching a folder's subfolders before its own .sdf files. An
    ''' ignored folder skips its whole subtree, and the start folder's own files are not checked
    ''' here.
    ''' </summary>
    Sub Search_For_Bases(ByVal sDir As String)
        Current_Position("Search for bases")

        Dim d As String
        Try

            For Each d In Directory.GetDirectories(sDir)
                If Not Ignore_Folder(d) Then
                    Call Search_For_Bases(d)
                    For Each f As String In Directory.GetFiles(d, "*.sdf")
                        Call Check_Files(f)
                    Next
                End If
            Next

        Catch ex As System.IO.IOException
            ' Errors are not sent: Sbuff gets an ERRS report naming the last folder reached and
            ' the databases found so far. Each recursive level catches its own errors, so a
            ' failing subfolder does not stop its siblings.
            Sbuff = "ERRS" & "There is a problem scanning the Pocket PC for " & _
                "databases. This could be due to a corrupt file or folder. " & _
                "The last folder scanned was " & d & " so there is a good chance " & _
                "that is where the problem lies" & vbCrLf & "Error is " & ex.Message & _
               vbCrLf & "Databases found so far are..." & vbCrLf & sFoundSoFar

        Catch ex As DirectoryNotFoundException
            Sbuff = "ERRS" & "There is a problem scanning the Pocket PC for " & _
                "databases. This could be due to a corrupt file or folder. " & _
                "The last folder scanned was " & d & " so there is a good chance " & _
                "that is where the problem lies" & vbCrLf & "Error is " & ex.Message & _
               vbCrLf & "Databases found so far are..." & vbCrLf & sFoundSoFar

        Catch ex As Exception
            Sbuff = "ERRS" & "There is a problem scanning the Pocket PC for " & _
                "databases. This could be due to a corrupt file or folder. " & _
                "The last folder scanned was " & d & " so there is a good chance " & _
                "that is where the problem lies" & _
               vbCrLf & "Databases found so far are..." & vbCrLf & sFoundSoFar


        End Try


    End Sub

    Sub Check_Files(ByVal fn As String)
        Current_Position("Check Files")
        ' Adds "path|version|" and also records the path in sFoundSoFar for the scan error report.
        ' SqlMobile_Version opens the file, so an unreadable file raises an error to the scan's
        ' handler.
        arrBases.Add(fn & strSepchar & SqlMobile_Version(fn) & strSepchar)
        sFoundSoFar = sFoundSoFar & fn & vbCrLf
    End Sub
    ''' <summary>
    ''' Covers the .sdf files in the root folder, which Search_For_Bases never checks. The extension
    ''' test is lower-cased, so ".SDF" also matches.
    ''' </summary>
    Sub Add_Files_From_Root()
        Dim dia As New System.IO.DirectoryInfo("\")
        Dim fia() As FileInfo
        Dim fi As FileInfo

        fia = dia.GetFiles

        For Each fi In fia
            If LCase(fi.Extension) = ".sdf" Then
                Check_Files(fi.FullName)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Replies FLDR followed by the sorted subfolder names of Rbuff, each followed by the
    ''' separator. A missing folder gives a bare FLDR, and any other error gives ERRS with the full
    ''' exception text.
    ''' </summary>
    Sub displayChildNodes()
        Current_Position("Display Child Nodes")
        Dim dirInfo As New DirectoryInfo(Rbuff)
        Dim subDir As DirectoryInfo
        Dim strFileList As ArrayList


        strFileList = New ArrayList
        Sbuff = "FLDR"

        Try
            For Each subDir In dirInfo.GetDirectories
                strFileList.Add(subDir.Name)
            Next

            strFileList.Sort()
            For Each item As Object In strFileList

                Sbuff &= item & strSepchar
            Next
            strFileList = Nothing
            SendData(Sbuff)
        Catch ex As Exception
            If TypeOf ex Is DirectoryNotFoundException Then
                SendData("FLDR")
            Else
                SendData("ERRS" & ex.ToString)
            End If
        End Try

    End Sub
    ''' <summary>
    ''' Looks for ignore.txt beside the running assembly, using everything in CodeBase up to and
    ''' including the last backslash.
    ''' </summary>
    Public Sub Load_Ignored_Bases()
        Dim strFile As String
        Dim iPos As Integer
        Dim sReader As StreamReader
        Dim strData As String
        Dim strPath As String
        strPath = System.Reflection.Assembly.GetExecutingAssembly().GetName().CodeBase
        iPos = InStrRev(strPath, "\")
        If iPos = 0 Then
            strFile = ""
        Else
            strFile = strPath.Substring(0, iPos)
        End If

        If Not File.Exists(strFile & "ignore.txt") Then
            iIgnore = 0
        Else
            sReader = New StreamReader( _
                strFile & "ignore.txt")
            While sReader.Peek >= 0
                strData = sReader.ReadLine()
                ' Lines are appended after the current iIgnore, so a second call adds to the list
                ' rather than replacing it.
                iIgnore = iIgnore + 1
                ReDim Preserve sIgnore(iIgnore)
                sIgnore(iIgnore) = strData

            End While
            sReader.Close()
        End If

    End Sub
    ''' <summary>
    ''' Ignored only on an exact, case-sensitive match with a full folder path as produced by
    ''' Directory.GetDirectories.
    ''' </summary>
    Public Function Ignore_Folder(ByVal sFolder As String) As Boolean
        Dim i As Integer
        Ignore_Folder = False
        For i = 1 To iIgnore
            If sFolder = sIgnore(i) Then Ignore_Folder = True
        Next
    End Function

    Sub Append_Line_To_File(ByVal strData As String, ByVal strFile As String)
        Dim logFile As StreamWriter

        logFile = File.AppendText(strFile)
        ' Each line is prefixed by a 12-hour timestamp and "-->"; the file is opened and closed on
        ' every call.
        logFile.WriteLine(Format(Now, "dd/MMM/yyyy hh:mm:ss") & "-->" & strData)
        logFile.Flush()
        logFile.Close()

    End Sub
    ''' <summary>
    ''' Gives each error an "Index #n" line followed by "Error:" and the error's text; with no
    ''' errors, Nothing is returned.
    ''' </summary>
    Function DisplaySQLCEErrors(ByVal ex As SqlCeException) As String
        Dim i As Integer
        Dim strError As String
        'step through the sql ce exception error collection 
        'and add all errors to the string
        For i = 0 To ex.Errors.Count - 1
            strError &= "Index #" & i & vbCrLf & _
                "Error:" & ex.Errors(i).ToString()
        Next
        Return strError

    End Function
    Public Sub Get_Values_From_Registry()
        Current_Position("Port from registry")
        ' A port of 0 from the registry falls back to 9891, and an empty server name falls back to
        ' "ppp_peer".
        Remote_Port = CInt(Registry.Get_Registry_Value("Software\BelbeDor\SqlCEServer", "Port"))
        If Remote_Port = 0 Then Remote_Port = 9891

        Remote_Server = Registry.Get_Registry_Value("Software\BelbeDor\SqlCEServer", "Server")
        If Remote_Server = "" Then Remote_Server = "ppp_peer"

        wkRole = Registry.Get_Registry_Value("Software\BelbeDor\SqlCEServer", "Role")
        ' The listen and connect flags override the stored role; when both are set, Client wins
        ' because it is applied last.
        If bListen_And_End Then wkRole = "Server"
        If bConnect_And_End Then wkRole = "Client"

        ' Loaded as given; Read_Records only applies it to DateTime columns when it is not
        ' Nothing.
        strDateFormat = Registry.Get_Registry_Value("Software\BelbeDor\SqlCEServer", "Date")

    End Sub


    ''' <summary>
    ''' Skips the first 8 characters of the file and compares the next 13 with "SSCE Database",
    ''' returning 2 on a match and 3 for anything else.
    ''' </summary>
    Function SqlMobile_Version(ByVal sBase As String) As Integer

        Dim fs As FileStream = New FileStream(sBase, _
        FileMode.Open, FileAccess.Read)
        Dim r As New BinaryReader(fs)
        r.ReadChars(8)
        Dim x As String = New String(r.ReadChars(13))
        r.Close()
        fs.Close()
        If x = "SSCE Database" Then
            Return 2
        Else
            Return 3
        End If

    End Function



End Module
