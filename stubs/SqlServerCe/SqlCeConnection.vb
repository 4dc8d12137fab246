Imports System.Data.Common
Imports System.IO
Imports Mono.Data.Sqlite

''' <summary>
''' A connection to a database file on the device. The Data Source is a device path: "\" and "/"
''' separate folders. information_schema is an attached memory database
''' whose TABLES, COLUMNS and INDEXES are filled from SQLite before each query that names them.
''' </summary>
Public Class SqlCeConnection
    Private mConnectionString As String = ""
    Private mInner As SqliteConnection

    Public Property ConnectionString() As String
        Get
            Return mConnectionString
        End Get
        Set(ByVal value As String)
            mConnectionString = value
        End Set
    End Property

    Public ReadOnly Property Database() As String
        Get
            If mConnectionString = "" Then Return ""
            Return Data_Source(mConnectionString)
        End Get
    End Property

    Public ReadOnly Property State() As ConnectionState
        Get
            If mInner Is Nothing Then Return ConnectionState.Closed
            Return mInner.State
        End Get
    End Property

    Friend ReadOnly Property Inner() As SqliteConnection
        Get
            Return mInner
        End Get
    End Property

    Public Sub Open()
        Dim sFile As String = Device_Path(Data_Source(mConnectionString))
        If Not File.Exists(sFile) Then
            Throw New SqlCeException("The database file cannot be found. Check the path to the database. [ File name = " & Data_Source(mConnectionString) & " ]")
        End If
        Try
            mInner = New SqliteConnection("Data Source=" & sFile & ";FailIfMissing=True")
            mInner.Open()
            Using attach As New SqliteCommand(Information_Schema_Ddl, mInner)
                attach.ExecuteNonQuery()
            End Using
        Catch ex As Exception
            Close()
            Throw SqlCeException.From(ex)
        End Try
    End Sub

    Public Sub Close()
        If mInner IsNot Nothing Then mInner.Dispose()
        mInner = Nothing
    End Sub

    Public Function BeginTransaction() As SqlCeTransaction
        Try
            Return New SqlCeTransaction(mInner.BeginTransaction())
        Catch ex As Exception
            Throw SqlCeException.From(ex)
        End Try
    End Function

    Friend Shared Function Data_Source(ByVal sConnection As String) As String
        Dim builder As New DbConnectionStringBuilder
        builder.ConnectionString = sConnection
        If Not builder.ContainsKey("Data Source") Then Throw New SqlCeException("The connection string holds no Data Source.")
        Return CStr(builder("Data Source"))
    End Function

    ''' <summary>The file for a device path, for SQLite, which takes "/" alone; the device matches its names in any case.</summary>
    Friend Shared Function Device_Path(ByVal sPath As String) As String
        ' Only the separators change. The path goes to the host's file system with its case as
        ' given, so on a case-sensitive host a name in another case finds no file, whereas the
        ' device's file system ignores case.
        Return sPath.Replace("\"c, "/"c)
    End Function

#Region "information_schema"

#If SQLCE20 Then
    Private Const DataTypeColumn As String = "DATA_TYPE smallint"
#Else
    Private Const DataTypeColumn As String = "DATA_TYPE nvarchar"
#End If

    ''' <summary>
    ''' Here information_schema is a plain attached memory database that holds only what
    ''' Refresh_Information_Schema last wrote, and only TABLE_NAME compares without case. In SQL
    ''' Server CE these are the engine's own catalogue views, whose text compares without case under
    ''' the default collation.
    ''' </summary>
    Private Const Information_Schema_Ddl As String =
        "ATTACH ':memory:' AS information_schema;" &
        "CREATE TABLE information_schema.TABLES (TABLE_CATALOG nvarchar, TABLE_SCHEMA nvarchar, " &
        "TABLE_NAME nvarchar COLLATE NOCASE, TABLE_TYPE nvarchar);" &
        "CREATE TABLE information_schema.COLUMNS (TABLE_CATALOG nvarchar, TABLE_SCHEMA nvarchar, " &
        "TABLE_NAME nvarchar COLLATE NOCASE, COLUMN_NAME nvarchar, COLUMN_GUID uniqueidentifier, COLUMN_PROPID int, " &
        "ORDINAL_POSITION int, COLUMN_HASDEFAULT bit, COLUMN_DEFAULT nvarchar, COLUMN_FLAGS int, IS_NULLABLE nvarchar, " &
        DataTypeColumn & ", TYPE_GUID uniqueidentifier, CHARACTER_MAXIMUM_LENGTH int, CHARACTER_OCTET_LENGTH int, " &
        "NUMERIC_PRECISION smallint, NUMERIC_SCALE smallint, DATETIME_PRECISION int, CHARACTER_SET_CATALOG nvarchar, " &
        "CHARACTER_SET_SCHEMA nvarchar, CHARACTER_SET_NAME nvarchar, COLLATION_CATALOG nvarchar, COLLATION_SCHEMA nvarchar, " &
        "COLLATION_NAME nvarchar, DOMAIN_CATALOG nvarchar, DOMAIN_SCHEMA nvarchar, DOMAIN_NAME nvarchar, DESCRIPTION nvarchar, " &
        "AUTOINC_SEED bigint, AUTOINC_INCREMENT bigint);" &
        "CREATE TABLE information_schema.INDEXES (TABLE_CATALOG nvarchar, TABLE_SCHEMA nvarchar, " &
        "TABLE_NAME nvarchar COLLATE NOCASE, INDEX_CATALOG nvarchar, INDEX_SCHEMA nvarchar, INDEX_NAME nvarchar, " &
        "PRIMARY_KEY bit, [UNIQUE] bit, CLUSTERED bit, TYPE smallint, FILL_FACTOR int, INITIAL_SIZE int, NULLS int, " &
        "SORT_BOOKMARKS bit, AUTO_UPDATE bit, NULL_COLLATION int, ORDINAL_POSITION int, COLUMN_NAME nvarchar, " &
        "COLUMN_GUID uniqueidentifier, COLUMN_PROPID int, COLLATION smallint, CARDINALITY bigint, PAGES int, " &
        "FILTER_CONDITION nvarchar, INTEGRATED bit)"

    ''' <summary>Fills information_schema afresh from the database's own catalogue.</summary>
    Friend Sub Refresh_Information_Schema()
        Execute("DELETE FROM information_schema.TABLES; DELETE FROM information_schema.COLUMNS; DELETE FROM information_schema.INDEXES")
        For Each table As Object() In Query("SELECT name, type, sql FROM main.sqlite_master WHERE type IN ('table', 'view') AND name NOT LIKE 'sqlite\_%' ESCAPE '\' ORDER BY name")
            Dim sTable As String = CStr(table(0))
            Execute("INSERT INTO information_schema.TABLES (TABLE_NAME, TABLE_TYPE) VALUES (@p0, @p1)", sTable, UCase(CStr(table(1))))
            ' SQLite's AUTOINCREMENT key counts from 1 by 1.
            Dim bAutoIncrement As Boolean = System.Text.RegularExpressions.Regex.IsMatch(CStr(table(2)), "\bAUTOINCREMENT\b", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            For Each col As Object() In Query("SELECT cid, name, type, ""notnull"", dflt_value, pk FROM pragma_table_info(@p0)", sTable)
                Dim sType As String = Base_Type(CStr(col(2)))
                Dim sizes As String() = Type_Sizes(CStr(col(2)))
                Dim length As Object = DBNull.Value
                If sizes.Length = 1 AndAlso Array.IndexOf(New String() {"nchar", "nvarchar", "binary", "varbinary"}, sType) >= 0 Then length = CInt(sizes(0))
                ' Only the listed columns get values, so COLUMN_FLAGS, CHARACTER_OCTET_LENGTH and
                ' NUMERIC_PRECISION for every type but numeric stay null, where SQL Server CE
                ' fills them in.
                Execute("INSERT INTO information_schema.COLUMNS (TABLE_NAME, COLUMN_NAME, ORDINAL_POSITION, COLUMN_HASDEFAULT, " &
                        "COLUMN_DEFAULT, IS_NULLABLE, DATA_TYPE, CHARACTER_MAXIMUM_LENGTH, NUMERIC_PRECISION, NUMERIC_SCALE, AUTOINC_SEED, AUTOINC_INCREMENT) " &
                        "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, @p10)",
                        sTable, col(1), CInt(col(0)) + 1, Not IsDBNull(col(4)), col(4),
                        If(CLng(col(3)) <> 0 OrElse CLng(col(5)) <> 0, "NO", "YES"), Data_Type(sType), length,
                        If(sizes.Length > 0 AndAlso sType = "numeric", sizes(0), DBNull.Value),
                        If(sizes.Length > 1 AndAlso sType = "numeric", sizes(1), DBNull.Value),
                        If(bAutoIncrement AndAlso CLng(col(5)) = 1, 1, DBNull.Value))
            Next
            For Each index As Object() In Query("SELECT name, [unique], origin FROM pragma_index_list(@p0)", sTable)
                For Each col As Object() In Query("SELECT seqno, name, [desc] FROM pragma_index_xinfo(@p0) WHERE key", index(0))
                    Execute("INSERT INTO information_schema.INDEXES (TABLE_NAME, INDEX_NAME, PRIMARY_KEY, [UNIQUE], ORDINAL_POSITION, COLUMN_NAME, COLLATION) " &
                            "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6)",
                            sTable, index(0), CStr(index(2)) = "pk", CLng(index(1)) <> 0, CInt(col(0)) + 1, col(1), If(CLng(col(2)) <> 0, 2, 1))
                Next
            Next
        Next
    End Sub

    ''' <summary>A declared type's name without its sizes, in lower case: "nvarchar(50)" gives "nvarchar", "integer" gives "int".</summary>
    Friend Shared Function Base_Type(ByVal sDeclared As String) As String
        Dim sType As String = LCase(Trim(Split(sDeclared, "(")(0)))
        If sType = "integer" Then sType = "int"
        Return sType
    End Function

    Private Shared Function Type_Sizes(ByVal sDeclared As String) As String()
        Dim iOpen As Integer = InStr(sDeclared, "(")
        If iOpen = 0 Then Return New String() {}
        Return Split(Replace(Mid(sDeclared, iOpen + 1), ")", "").Replace(" ", ""), ",")
    End Function

#If SQLCE20 Then
    ''' <summary>SQL Server CE 2.0 reports DATA_TYPE as the OLE DB type number.</summary>
    Private Shared Function Data_Type(ByVal sType As String) As Object
        Select Case sType
            Case "smallint" : Return 2
            Case "int" : Return 3
            Case "real" : Return 4
            Case "float" : Return 5
            Case "money" : Return 6
            Case "bit" : Return 11
            Case "tinyint" : Return 17
            Case "bigint" : Return 20
            Case "uniqueidentifier" : Return 72
            Case "binary", "varbinary", "image" : Return 128
            Case "numeric" : Return 131
            Case "datetime" : Return 135
            Case Else : Return 130
        End Select
    End Function
#Else
    ''' <summary>SQL Mobile reports DATA_TYPE as the type's name.</summary>
    Private Shared Function Data_Type(ByVal sType As String) As Object
        Return sType
    End Function
#End If

    Private Sub Execute(ByVal sSql As String, ByVal ParamArray values As Object())
        Using command As New SqliteCommand(sSql, mInner)
            For i As Integer = 0 To values.Length - 1
                command.Parameters.AddWithValue("@p" & i, values(i))
            Next
            command.ExecuteNonQuery()
        End Using
    End Sub

    Private Function Query(ByVal sSql As String, ByVal ParamArray values As Object()) As List(Of Object())
        Dim rows As New List(Of Object())
        Using command As New SqliteCommand(sSql, mInner)
            For i As Integer = 0 To values.Length - 1
                command.Parameters.AddWithValue("@p" & i, values(i))
            Next
            Using reader As SqliteDataReader = command.ExecuteReader()
                While reader.Read()
                    Dim row(reader.FieldCount - 1) As Object
                    reader.GetValues(row)
                    rows.Add(row)
                End While
            End Using
        End Using
        Return rows
    End Function

#End Region

End Class

Public Class SqlCeTransaction
    Private ReadOnly mInner As SqliteTransaction

    Friend Sub New(ByVal inner As SqliteTransaction)
        mInner = inner
    End Sub

    Friend ReadOnly Property Inner() As SqliteTransaction
        Get
            Return mInner
        End Get
    End Property

    Public Sub Commit()
        Try
            mInner.Commit()
        Catch ex As Exception
            Throw SqlCeException.From(ex)
        End Try
    End Sub

    Public Sub Rollback()
        Try
            mInner.Rollback()
        Catch ex As Exception
            Throw SqlCeException.From(ex)
        End Try
    End Sub
End Class
