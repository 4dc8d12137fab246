Option Explicit On

Imports System.IO
Imports System.Data
Imports System.Data.SqlServerCe
Imports Microsoft.Win32
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Threading
Imports System.Net.Sockets

Module modGeneral

    <DllImport("CoreDll", EntryPoint:="FindWindow")> _
    Public Function FindWindow(ByVal className As String, ByVal WindowsName As String) As IntPtr
    End Function
    <DllImport("CoreDll", EntryPoint:="DestroyWindow")> _
    Public Function DestroyWindow(ByVal hwnd As IntPtr) As Integer
    End Function

    Public Declare Function SendMessage Lib "Coredll" Alias "SendMessageW" (ByVal hWnd As IntPtr, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer
    Private RegistryKey As Microsoft.Win32.RegistryKey

    Public ASCII As New System.Text.ASCIIEncoding
    Public sqlCeConn As SqlCeConnection = New SqlCeConnection
    Public strDateFormat As String
    Public sFoundSoFar As String
    Public bDone As Boolean
    Public bExit As Boolean
    Public wkRole As String
    Public xIcon As IntPtr    'Getting Old Window Icon
    Public bClient As Boolean

    'Connection parameters
    Public Remote_Port As Int32
    Public Remote_Server As String
    Public Client As Socket
    Public thdTCP As Thread
    Public thdOpen As Thread
    Public bOpened As Boolean
    Public bWarn As Boolean
    Public iTries As Integer

    'Data transfer values
    Public Rbuff, Sbuff As String
    Public strSentBack As String

    'List of databases to ignore
    Public sBases() As String, iBaseCt As Integer

    Public drSqlResult, drSqlResult1 As SqlCeDataReader
    Public strFunc, strData, Sql As String
    Public bFullyConnected As Boolean
    Public sIgnore() As String, iIgnore As Integer
    Public Listener As Socket
    Public iMaxRecs As Integer
    Public arrBases As ArrayList

    Public strSepchar As String
    Public Sub Count_Records()
        Current_Position("Read Records")
        Sbuff = ""
        Dim sqlCeCmdQuery As SqlCeCommand = New SqlCeCommand(Rbuff, sqlCeConn)
        sqlCeCmdQuery.CommandType = CommandType.Text
        Try
            drSqlResult = sqlCeCmdQuery.ExecuteReader(CommandBehavior.Default)
            Do While drSqlResult.Read
                Sbuff = drSqlResult.Item("RecCount").ToString
            Loop
            SendData("CNTR" & Sbuff)
            drSqlResult.Close()
            drSqlResult = Nothing
        Catch ex As SqlCeException
            Sbuff = "ERRS" & Get_Sql_Errors(ex)
            SendData(Sbuff)
        End Try
        sqlCeCmdQuery.Dispose()
    End Sub
    Public Function SendData(ByVal Command As String) As Long
        Current_Position("Send Data")
        Try
            Client.Send(Encoding.Default.GetBytes(Command & "~"))
        Catch
        End Try
    End Function
    Public Function Get_Data() As String
        Current_Position("Get Data")
        WaitForResponse()
        Return strSentBack
    End Function
    Public Function IsValidResponse(ByVal Input As String) As Boolean
        If Len(Input) = 0 Then Return True
        If Input.Substring(Len(Input) - 1, 1) = "~" Then
            Return True
        Else
            Return False
        End If
    End Function
    Public Function WaitForResponse() As Integer

        Dim result As String, byteRead As Integer, Buffer() As Byte
        Buffer = New Byte(4096) {}
        result = ""

        'Run a loop until we get back the end of message character (~) - it ensures that all the
        'data has been collected before we action it - some strings can be very long
        Do
            Try
                'look for the incoming data
                byteRead = Client.Receive(Buffer, Buffer.Length, SocketFlags.None)

            Catch
                'something has gone wrong if the socket object reference is nothing
                If Not bFullyConnected Then
                    result = "****~"
                    byteRead = 5
                    Exit Do
                End If
                byteRead = 0
            End Try
            'nothing read: the connection is closed or lost, so the command is dropped
            If byteRead = 0 Then result = ""
            'convert the data into a readable string
            result = result & System.Text.Encoding.Default.GetString(Buffer, 0, byteRead)
        Loop Until IsValidResponse(result)
        'return  the number of bytes transferred
        strSentBack = result
        Return byteRead
    End Function

    Public Function Get_Sql_Errors(ByVal ex As SqlCeException) As String

        Dim err As SqlCeError
        Dim errorCollection As SqlCeErrorCollection = ex.Errors
        'loop through the collection, printing out key properties
        'for each error
        Dim s As String = ""
        Dim Par As String
        Dim Num As Integer
        For Each err In errorCollection
            s = s & vbCr & " Error Code: " & err.HResult.ToString("X")
            s = s & vbCr & " Message   : " & err.Message
            s = s & vbCr & " Minor Err.: " & err.NativeError
            s = s & vbCr & " Source    : " & err.Source

            For Each Num In err.NumericErrorParameters
                If (0 <> Num) Then s = s & vbCr & " Num. Par. : " & Num
            Next Num

            For Each Par In err.ErrorParameters
                If (String.Empty <> Par) Then s = s & vbCr & " Err. Par. : " & Par
            Next Par
        Next
        Return s
    End Function
    Public Sub Create_Dbase()
        Current_Position("Create_Dbase")
        Dim mySqlCeEng As SqlCeEngine = New SqlCeEngine(Rbuff)
        Try
            mySqlCeEng.CreateDatabase()
            SendData("CROK")
        Catch ex As SqlCeException
            Sbuff = "ERRS" & Get_Sql_Errors(ex)
            SendData(Sbuff)
        End Try
        mySqlCeEng.Dispose()
    End Sub
    Public Sub Create_New_Folder()
        Current_Position("Create_New_Folder")

        Try
            IO.Directory.CreateDirectory(Rbuff)
            Rbuff = "\"
            displayChildNodes()
        Catch ex As Exception
            SendData("NFER" & ex.Message)
        End Try

    End Sub
    Public Sub Compress_Base()
        Current_Position("Compress Base")

        'Close any open connection.
        sqlCeConn.Close()

        Dim compressDbName, sBase As String
        sBase = Rbuff
        compressDbName = Replace(sBase, ".sdf", ".sdf.tmp", Compare:=CompareMethod.Text)

        Dim FileSize1, FileSize2 As Long, sTempFile As String, iPos As Integer
        Dim sDataFile As String
        iPos = InStr(Rbuff, ";")
        If iPos <> 0 Then
            sDataFile = Mid(Rbuff, 1, iPos - 1)
            sTempFile = sDataFile & ".tmp"
        Else
            sDataFile = sBase
            sTempFile = compressDbName
        End If
        Dim FI As FileInfo = New FileInfo(sDataFile)
        FileSize1 = FI.Length

        'Copy the database
        If File.Exists(sTempFile) Then File.Delete(sTempFile)    'Just in case it's already there
        Try
            File.Copy(sDataFile, sTempFile)
        Catch ex As Exception
            SendData("COERUnable to copy the database - Error was " & Err.Number & ":" & Err.Description)
            Return
        End Try
        File.Delete(sTempFile)

        'Do the compact
        Dim mySqlCeEng As SqlCeEngine = New SqlCeEngine("Data Source = " & sBase)
        Try
            mySqlCeEng.Compact("Data Source = " & compressDbName)
            mySqlCeEng.Dispose()
            File.Delete(sDataFile)
            File.Move(sTempFile, sDataFile)
            mySqlCeEng.Dispose()    'Make sure old one doesn't get reused

            FI = New FileInfo(sDataFile)
            FileSize2 = FI.Length
            SendData("COOK" & Format(FileSize1 - FileSize2, "###,###,##0") & " bytes saved by compact operation")
        Catch ex As SqlCeException
            mySqlCeEng.Dispose()
            Sbuff = "ERRS" & Get_Sql_Errors(ex)
            SendData(Sbuff)
        Catch ex As IOException
            SendData("COERUnable to put the compacted database in place, it is kept as " & sTempFile & " - Error was " & ex.Message)
        End Try
    End Sub
    Public Sub Kill_Dbase()
        Current_Position("Kill Base")
        sqlCeConn.Close()
        Try
            File.Delete(Rbuff)
            SendData("KIOK")
        Catch ex As Exception

            SendData("ERRS" & ex.Message)
        End Try
    End Sub
    Public Sub Get_DB_Info()
        Current_Position("Get_DB_Info")
        Dim FI As FileInfo = New FileInfo(Rbuff)
        Sbuff = FI.FullName & strSepchar
        Sbuff = Sbuff & Format(FI.LastAccessTime, "dd/MMM/yyyy HH:mm:ss") & strSepchar
        Sbuff = Sbuff & Format(FI.CreationTime, "dd/MMM/yyyy HH:mm:ss") & strSepchar
        Sbuff = Sbuff & Format(FI.LastWriteTime, "dd/MMM/yyyy HH:mm:ss") & strSepchar
        Sbuff = Sbuff & Format(FI.Length, "####,###,##0") & strSepchar

        SendData("INFO" & Sbuff)
    End Sub
    Public Sub Execute_Sql()
        Current_Position("Execute SQL")
        Dim i As Integer
        Dim sqlCeCmdNonQuery As SqlCeCommand

        sqlCeCmdNonQuery = New SqlCeCommand(Rbuff, sqlCeConn)
        sqlCeCmdNonQuery.CommandType = CommandType.Text

        ' Start a local transaction.
        Dim sqlTran As SqlCeTransaction
        sqlTran = sqlCeConn.BeginTransaction()

        ' Must assign both transaction object and connection
        ' to Command object for a pending local transaction.
        sqlCeCmdNonQuery.Transaction = sqlTran

        If Rbuff = "" Then
            sqlTran.Rollback()
            sqlCeCmdNonQuery.Dispose()
            SendData("0")
            Return
        End If

        Try
            i = sqlCeCmdNonQuery.ExecuteNonQuery
            Sbuff = "SQLR" & i.ToString
            sqlTran.Commit()
            SendData(Sbuff)
        Catch ex As SqlCeException
            sqlTran.Rollback()
            Sbuff = "ERRS" & Get_Sql_Errors(ex)
            SendData(Sbuff)
        End Try

        sqlCeCmdNonQuery.Dispose()
    End Sub
    Public Sub Read_Records()
        Dim i, iRecord As Integer
        Sbuff = ""
        Dim sqlCeCmdQuery As SqlCeCommand = New SqlCeCommand(Rbuff, sqlCeConn)
        sqlCeCmdQuery.CommandType = CommandType.Text
        i = 0
        Try
            drSqlResult = sqlCeCmdQuery.ExecuteReader(CommandBehavior.Default)
            Do While drSqlResult.Read()
                iRecord = iRecord + 1
                If iRecord = 1 Then
                    'send headers
                    For i = 0 To drSqlResult.FieldCount - 1
                        Sbuff = Sbuff & drSqlResult.GetName(i) & "," & drSqlResult.GetDataTypeName(i) & strSepchar
                    Next
                    SendData("HEDR" & Sbuff)
                End If

                'now send the data
                Sbuff = ""
                For i = 0 To drSqlResult.FieldCount - 1
                    Select Case drSqlResult.GetDataTypeName(i)
                        Case "Real"
                            Try
                                If (Not (IsDBNull(drSqlResult.GetValue(i)))) Then
                                    Sbuff = Sbuff & CType(drSqlResult.GetFloat(i), Double).ToString & strSepchar
                                Else
                                    Sbuff = Sbuff & strSepchar
                                End If
                            Catch
                                Sbuff = Sbuff & strSepchar
                            End Try
                        Case "DateTime"
                            If Not IsNothing(strDateFormat) Then
                                Try
                                    Sbuff = Sbuff & Format(drSqlResult.GetDateTime(i), strDateFormat) & strSepchar
                                Catch ex As Exception
                                    Sbuff = Sbuff & drSqlResult.GetValue(i).ToString & strSepchar
                                End Try
                            Else
                                Sbuff = Sbuff & drSqlResult.GetValue(i).ToString & strSepchar
                            End If
                        Case Else
                            Try
                                Sbuff = Sbuff & drSqlResult.GetValue(i).ToString & strSepchar
                            Catch
                                Sbuff = Sbuff & strSepchar
                            End Try
                    End Select
                Next
                SendData("NEXT" & Sbuff)

                'Send back the next command
                Rbuff = ""
                Rbuff = Get_Data()
                If iMaxRecs > 0 Then
                    If iRecord >= iMaxRecs Then
                        drSqlResult.Close()
                        drSqlResult = Nothing
                        sqlCeCmdQuery.Dispose()
                        SendData("EOFI")
                        iMaxRecs = 0
                        Return
                    End If
                End If
                If Rbuff = "ENDS~" Then
                    drSqlResult.Close()
                    drSqlResult = Nothing
                    sqlCeCmdQuery.Dispose()
                    SendData("EOFI")
                    Return
                End If
            Loop
            drSqlResult.Close()
            drSqlResult = Nothing
            SendData("EOFI")
        Catch ex As SqlCeException
            If Not IsNothing(drSqlResult) Then drSqlResult.Close()
            Sbuff = "ERRS" & Get_Sql_Errors(ex)
            SendData(Sbuff)
        End Try
        sqlCeCmdQuery.Dispose()

    End Sub
    Public Function Open_Data_Base() As String
        Dim sTableNames As String
        If sqlCeConn.Database.Length <> 0 Then sqlCeConn.Close()
        Try
            sqlCeConn.ConnectionString = Rbuff
            sqlCeConn.Open()
            sTableNames = Get_Table_Names()
            Open_Data_Base = "OPOK" & sTableNames
        Catch ex As Exception
            If TypeOf ex Is SqlCeException Then
                Open_Data_Base = "OPER" & DisplaySQLCEErrors(CType(ex, SqlCeException))
            Else
                Open_Data_Base = "OPER" & ex.Message
            End If
        End Try
    End Function
    Public Function Get_Table_Names() As String
        Current_Position("Get Table Names")
        Dim strTableNames = ""
        Sql = "select * from information_Schema.tables"
        Dim sqlCeCmdQuery As SqlCeCommand = New SqlCeCommand(Sql, sqlCeConn)
        sqlCeCmdQuery.CommandType = CommandType.Text
        Try
            drSqlResult = sqlCeCmdQuery.ExecuteReader(CommandBehavior.Default)
            Do While drSqlResult.Read()
                strTableNames = strTableNames & drSqlResult(2).ToString & "," & drSqlResult(3).ToString & strSepchar
            Loop
            drSqlResult.Close()
            drSqlResult = Nothing
            Get_Table_Names = strTableNames
            strTableNames = ""
        Catch ex As SqlCeException
            Get_Table_Names = Get_Sql_Errors(ex)
        End Try
        sqlCeCmdQuery.Dispose()
    End Function
    Public Sub Get_Field_Names(ByVal sTable As String)
        Current_Position("Get Field Names")
        Dim i As Integer
        Sql = "select * from information_Schema.columns where table_name = @TableName"
        Dim sqlCeCmdQuery As SqlCeCommand = New SqlCeCommand(Sql, sqlCeConn)
        sqlCeCmdQuery.CommandType = CommandType.Text
        sqlCeCmdQuery.Parameters.Add(New SqlCeParameter("@TableName", sTable))
        Dim sID, str As String
        Try
            drSqlResult = sqlCeCmdQuery.ExecuteReader(CommandBehavior.Default)
            Do While drSqlResult.Read()
                str = ""
                i = 0
                Do
                    str = str & drSqlResult(i).ToString & strSepchar
                    i = i + 1
                Loop Until i > 25
                If drSqlResult(11).ToString = "int" Then
                    sID = Is_ID_Column(sTable, drSqlResult(3).ToString)
                Else
                    sID = "0|0|0||"
                    sID = "0" & strSepchar & "0" & strSepchar & "0" & strSepchar & strSepchar
                End If
                str = str & sID
                SendData("FLDS" & str)

                'Send back the next command
                Rbuff = ""
                Rbuff = Get_Data()
                If Rbuff = "ENDS~" Then
                    drSqlResult.Close()
                    drSqlResult = Nothing
                    sqlCeCmdQuery.Dispose()
                    Return
                End If
            Loop
            drSqlResult.Close()
            drSqlResult = Nothing
            str = ""
            SendData("ENDF")
        Catch ex As SqlCeException
            SendData("ERRS" & Get_Sql_Errors(ex))
        End Try
        sqlCeCmdQuery.Dispose()
    End Sub
    Public Sub Get_List_Of_Fields(ByVal sTable As String)
        Current_Position("Get List Of Field Names")
        Dim X, iDataType As Integer, sDataType As String
        Dim sqlCeCmdQuery As SqlCeCommand

        Dim strFields As String = ""

        Dim strTables() As String

        strTables = Split(sTable, " ")
        For X = 0 To strTables.GetUpperBound(0)
            If strTables(X).Length > 0 Then
                Sql = "select * from information_Schema.columns where table_name = @TableName"
                sqlCeCmdQuery = New SqlCeCommand(Sql, sqlCeConn)
                sqlCeCmdQuery.CommandType = CommandType.Text
                sqlCeCmdQuery.Parameters.Add(New SqlCeParameter("@TableName", strTables(X)))
                Try
                    drSqlResult = sqlCeCmdQuery.ExecuteReader(CommandBehavior.Default)
                    Do While drSqlResult.Read()
                        strFields = strFields & drSqlResult(3).ToString & ","
                        sDataType = drSqlResult(11).ToString
                        Select Case sDataType
                            Case "smallint" : iDataType = 2
                            Case "int" : iDataType = 3
                            Case "real" : iDataType = 4
                            Case "float" : iDataType = 5
                            Case "money" : iDataType = 6
                            Case "bit" : iDataType = 11
                            Case "tinyint" : iDataType = 17
                            Case "bigint" : iDataType = 20
                            Case "uniqueidentifier" : iDataType = 72
                            Case "binary" : iDataType = 128
                            Case "varbinary" : iDataType = 128
                            Case "image" : iDataType = 128
                            Case "ntext" : iDataType = 130
                            Case "nchar" : iDataType = 130
                            Case "nvarchar" : iDataType = 130
                            Case "numeric" : iDataType = 131
                            Case "datetime" : iDataType = 135
                            Case Else : iDataType = 130
                        End Select
                        strFields = strFields & iDataType & ","

                        If IsDBNull(drSqlResult(13)) Then
                            strFields = strFields & "0" & strSepchar
                        Else
                            strFields = strFields & drSqlResult(13).ToString & strSepchar
                        End If
                    Loop
                    drSqlResult.Close()
                    drSqlResult = Nothing
                Catch ex As SqlCeException
                    SendData("ERRS" & Get_Sql_Errors(ex))
                    sqlCeCmdQuery.Dispose()
                    Return
                End Try
                sqlCeCmdQuery.Dispose()
            End If
        Next
        SendData("FLST" & strFields)
    End Sub
    Public Function Is_ID_Column(ByVal sTable As String, ByVal sFld As String) As String
        Current_Position("Is ID Col")
        Dim strIDCol As String
        Sql = "select * from " & Quote_Identifier(sTable)
        Dim sqlCeCmdQuery As SqlCeCommand = New SqlCeCommand(Sql, sqlCeConn)
        sqlCeCmdQuery.CommandType = CommandType.Text
        Dim col As DataColumn
        Dim row As DataRow
        Dim tableSchema As DataTable
        Dim s As String
        Try
            drSqlResult1 = sqlCeCmdQuery.ExecuteReader(CommandBehavior.KeyInfo)
            tableSchema = drSqlResult1.GetSchemaTable()
            For Each row In tableSchema.Rows
                s = ""
                For Each col In tableSchema.Columns
                    If col.ColumnName = "ColumnName" And row(col).ToString = sFld Then
                        ' Seed, step and default are the column's own: its information_schema row,
                        ' where Get_Field_Names' drSqlResult stands.
                        If row("IsAutoIncrement").ToString = "True" Then
                            strIDCol = "1" & strSepchar & drSqlResult("AUTOINC_SEED").ToString & strSepchar & drSqlResult("AUTOINC_INCREMENT").ToString & strSepchar
                        Else
                            strIDCol = "0|0|0|"
                            strIDCol = "0" & strSepchar & "0" & strSepchar & "0" & strSepchar
                        End If
                        strIDCol &= drSqlResult("COLUMN_DEFAULT").ToString & strSepchar
                        drSqlResult1.Close()
                        drSqlResult1 = Nothing
                        tableSchema = Nothing
                        col = Nothing
                        sqlCeCmdQuery.Dispose()
                        Return strIDCol
                    End If
                Next
            Next
            drSqlResult1.Close()
            drSqlResult1 = Nothing
            tableSchema = Nothing
            col = Nothing
            strIDCol = "0|0|0||"
            strIDCol = "0" & strSepchar & "0" & strSepchar & "0" & strSepchar & strSepchar
        Catch ex As SqlCeException
            strIDCol = "0|0|0||"
            strIDCol = "0" & strSepchar & "0" & strSepchar & "0" & strSepchar & strSepchar
        End Try
        sqlCeCmdQuery.Dispose()
        Return strIDCol
    End Function
    Private Function Quote_Identifier(ByVal sName As String) As String
        Return "[" & sName.Replace("]", "]]") & "]"
    End Function
    Public Sub Get_Index_Names(ByVal sTable As String)
        Current_Position("Get_Index_Names")
        Dim i As Integer
        Sql = "select * from information_Schema.indexes where table_name = @TableName"
        Dim sqlCeCmdQuery As SqlCeCommand = New SqlCeCommand(Sql, sqlCeConn)
        sqlCeCmdQuery.CommandType = CommandType.Text
        sqlCeCmdQuery.Parameters.Add(New SqlCeParameter("@TableName", sTable))
        Dim strName As String
        Try
            drSqlResult = sqlCeCmdQuery.ExecuteReader(CommandBehavior.Default)
            Do While drSqlResult.Read()
                strName = ""
                For i = 0 To drSqlResult.FieldCount - 1
                    strName = strName & drSqlResult(i).ToString & strSepchar
                Next
                SendData("INDX" & strName)
                'Send back the next command
                Rbuff = ""
                Rbuff = Get_Data()
                If Rbuff = "ENDS~" Then
                    drSqlResult.Close()
                    drSqlResult = Nothing
                    sqlCeCmdQuery.Dispose()
                    Return
                End If
            Loop
            drSqlResult.Close()
            drSqlResult = Nothing
            strName = ""
            SendData("ENDI")

        Catch ex As SqlCeException
            SendData("ERRS" & Get_Sql_Errors(ex))
        End Try
        sqlCeCmdQuery.Dispose()
    End Sub

    Public Sub Search_For_Bases(ByVal sDir As String)
        Current_Position("Search for bases")
        Dim sFolder As String = ""
        Dim sFile As String = ""
        Try
            For Each sFolder In Directory.GetDirectories(sDir)
                If Not Ignore_Folder(sFolder) Then
                    Search_For_Bases(sFolder)

                    For Each sFile In Directory.GetFiles(sFolder, "*.sdf")
                        Check_Files(sFile)
                    Next
                End If
            Next
        Catch ex As Exception
            Sbuff = "ERRSThere is a problem scanning the Pocket PC for databases. This could be due to a corrupt file or folder. The last folder scanned was " & sFolder & " so there is a good chance that is where the problem lies" & Chr(13) & Chr(10) & _
                "Databases found so far are..." & Chr(13) & Chr(10) & sFoundSoFar
        End Try
    End Sub
    Sub Check_Files(ByVal fn As String)
        Current_Position("Check Files")
        arrBases.Add(fn & strSepchar & SqlMobile_Version(fn) & strSepchar)
        sFoundSoFar = sFoundSoFar & fn & Chr(13) & Chr(10)

    End Sub
    Sub Add_Files_From_Root()
        Dim diArr As DirectoryInfo = New DirectoryInfo("\")

        Dim fiArr As FileInfo() = diArr.GetFiles()

        Dim fri As FileInfo
        For Each fri In fiArr
            If LCase(fri.Extension) = ".sdf" Then
                Check_Files(fri.FullName)
            End If
        Next fri
    End Sub
    Sub displayChildNodes()
        Current_Position("Display Child Nodes")
        Dim di As DirectoryInfo = New DirectoryInfo(Rbuff)
        Dim directoryArray As ArrayList = New ArrayList()

        Sbuff = "FLDR"
        Try
            'get directory information for current local path
            Dim di1 As DirectoryInfo
            For Each di1 In di.GetDirectories
                'add the next directory found to the arraylist
                directoryArray.Add(di1.Name)
            Next di1
            'sort the list alphabetically
            directoryArray.Sort()
            'cycle thru each value in the arraylist, adding it to the reply
            Dim item As Object
            For Each item In directoryArray
                Sbuff = Sbuff & item.ToString & strSepchar
            Next item
            directoryArray = Nothing
            SendData(Sbuff)
        Catch ex As Exception
            If TypeOf ex Is DirectoryNotFoundException Then
                SendData("FLDR")
            Else
                SendData("ERRS" & ex.ToString)
            End If
        End Try
    End Sub
    Public Sub Load_Ignored_Bases()

        Dim sAppPath As String, sIgnoreFolder As String
        Dim MyFile As String = System.Reflection.Assembly.GetExecutingAssembly().GetName().CodeBase
        Dim x As Integer = InStrRev(MyFile, "\")
        If x = 0 Then
            sAppPath = ""
        Else
            sAppPath = MyFile.Substring(0, x)
        End If

        If IO.File.Exists(sAppPath & "ignore.txt") = False Then
            iIgnore = 0
            Exit Sub
        End If
        Dim myFileStream As StreamReader = New StreamReader(sAppPath & "ignore.txt")
        Do While myFileStream.Peek >= 0
            sIgnoreFolder = myFileStream.ReadLine()
            iIgnore = iIgnore + 1
            ReDim Preserve sIgnore(iIgnore)
            sIgnore(iIgnore) = sIgnoreFolder
        Loop
        myFileStream.Close()
    End Sub

    Public Function Ignore_Folder(ByVal sFolder As String) As Boolean
        Dim x As Integer
        For x = 1 To iIgnore
            If sFolder = sIgnore(x) Then
                Return True
            End If
        Next x
        Return False
    End Function

    Sub Append_Line_To_File(ByVal strData As String, ByVal strFile As String)

        Dim objWrite As StreamWriter

        objWrite = IO.File.AppendText(strFile)
        objWrite.WriteLine(Format(Now, "dd/MMM/yyyy hh:mm:ss") & "-->" & strData)
        objWrite.Flush()
        objWrite.Close()

    End Sub

    Function DisplaySQLCEErrors(ByVal ex As System.Data.SqlServerCe.SqlCeException) As String
        Dim I As Integer
        Dim DisplayStr As String = ""

        For I = 0 To ex.Errors.Count - 1
            DisplayStr = DisplayStr & "Index #" & I & "" & ControlChars.NewLine & _
            "Error:" & ex.Errors(I).ToString
        Next
        DisplaySQLCEErrors = DisplayStr
    End Function

    Public Sub Get_Values_From_Registry()
        Current_Position("Port from registry")
        Remote_Port = Get_Registry_Value("LM", "Software\BelbeDor\SqlMobileServer", "Port", True)
        If Remote_Port = 0 Then
            Remote_Port = 9891
        End If
        Remote_Server = Get_Registry_Value("LM", "Software\BelbeDor\SqlMobileServer", "Server", False)
        If Remote_Server = "" Then
            Remote_Server = "ppp_peer"
        End If

        wkRole = Get_Registry_Value("LM", "Software\BelbeDor\SqlMobileServer", "Role", False)
        If bListen_And_End Then wkRole = "Server"
        If bConnect_And_End Then wkRole = "Client"
        strDateFormat = Get_Registry_Value("LM", "Software\BelbeDor\SqlMobileServer", "Date", False)
    End Sub
    Public Function SqlMobile_Version(ByVal sBase As String) As Integer
        Const SqlMobileHeaderLength As Int32 = 8
        Const SqlMobileLabelLength As Int32 = 13

        Dim sStream As New FileStream(sBase, FileMode.Open, FileAccess.Read)
        Dim sReader As New BinaryReader(sStream)
        sReader.ReadChars(SqlMobileHeaderLength)
        Dim sqlMobileDbStr As New String(sReader.ReadChars(SqlMobileLabelLength))
        sReader.Close()
        sStream.Close()

        Dim sqlMobileDb As Int32
        If sqlMobileDbStr = "SSCE Database" Then
            sqlMobileDb = 2
        Else
            sqlMobileDb = 3
        End If
        Return sqlMobileDb
    End Function

    Public Function Get_Registry_Value(ByVal xSection As String, ByVal xKeyName As String, ByVal xValueName As String, ByVal bNumeric As Boolean) As String

        If bNumeric Then
            Get_Registry_Value = CStr(0)
        Else
            Get_Registry_Value = ""
        End If

        Select Case xSection
            Case "CU"
                RegistryKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(xKeyName)
            Case "LM"
                RegistryKey = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(xKeyName)
        End Select
        For i As Integer = 0 To RegistryKey.ValueCount - 1
            If RegistryKey.GetValueNames()(i) = xValueName Then
                Get_Registry_Value = RegistryKey.GetValue(xValueName).ToString
                Exit For
            End If
        Next i
        RegistryKey.Close()
    End Function
    Public Sub Set_Registry_Value(ByVal xSection As String, ByVal xKeyName As String, ByVal xValueName As String, ByVal xValue As String)

        Select Case xSection
            Case "CU"
                RegistryKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(xKeyName)
            Case "LM"
                RegistryKey = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(xKeyName)
        End Select


        'Set the value.
        RegistryKey.SetValue(xValueName, xValue)
        ' Close the key.
        RegistryKey.Close()

    End Sub

End Module
