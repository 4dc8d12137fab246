Imports Mono.Data.Sqlite

''' <summary>Rows of a query; type names come in SqlDbType spelling, from the column's declared type.</summary>
Public Class SqlCeDataReader
    Private ReadOnly mInner As SqliteDataReader

    Friend Sub New(ByVal inner As SqliteDataReader)
        mInner = inner
    End Sub

    Public Function Read() As Boolean
        Try
            Return mInner.Read()
        Catch ex As Exception
            Throw SqlCeException.From(ex)
        End Try
    End Function

    Default Public ReadOnly Property Item(ByVal index As Integer) As Object
        Get
            Return GetValue(index)
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal name As String) As Object
        Get
            Try
                Return mInner(name)
            Catch ex As Exception
                Throw SqlCeException.From(ex)
            End Try
        End Get
    End Property

    Public ReadOnly Property FieldCount() As Integer
        Get
            Return mInner.FieldCount
        End Get
    End Property

    Public Function GetName(ByVal index As Integer) As String
        Return mInner.GetName(index)
    End Function

    Public Function GetDataTypeName(ByVal index As Integer) As String
        Dim sType As String = SqlCeConnection.Base_Type(mInner.GetDataTypeName(index))
        Dim dbType As SqlDbType
        If sType = "numeric" Then Return SqlDbType.Decimal.ToString()
        If sType = "" Then sType = Type.GetTypeCode(mInner.GetFieldType(index)).ToString()
        Select Case sType
            Case "Int64" : Return SqlDbType.BigInt.ToString()
            Case "Double" : Return SqlDbType.Float.ToString()
            Case "String" : Return SqlDbType.NVarChar.ToString()
        End Select
        If [Enum].TryParse(sType, True, dbType) Then Return dbType.ToString()
        Return sType
    End Function

    Public Function GetValue(ByVal index As Integer) As Object
        Try
            Return mInner.GetValue(index)
        Catch ex As Exception
            Throw SqlCeException.From(ex)
        End Try
    End Function

    Public Function GetFloat(ByVal index As Integer) As Single
        Try
            Return mInner.GetFloat(index)
        Catch ex As Exception
            Throw SqlCeException.From(ex)
        End Try
    End Function

    Public Function GetDateTime(ByVal index As Integer) As DateTime
        Try
            Return mInner.GetDateTime(index)
        Catch ex As Exception
            Throw SqlCeException.From(ex)
        End Try
    End Function

    Public Function GetSchemaTable() As DataTable
        Try
            Return mInner.GetSchemaTable()
        Catch ex As Exception
            Throw SqlCeException.From(ex)
        End Try
    End Function

    ''' <summary>
    ''' This only closes the reader, and the class has no Dispose. SQL Server CE's reader derives
    ''' from DbDataReader, so it is IDisposable and can sit in a Using block.
    ''' </summary>
    Public Sub Close()
        mInner.Close()
    End Sub
End Class
