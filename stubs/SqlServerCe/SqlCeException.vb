' Stand-in for System.Data.SqlServerCe (SQL Server CE 2.0 for 001, SQL Mobile for 002), doing the
' work through SQLite with Mono.Data.Sqlite. Every failure reaches the caller as SqlCeException.
Public Class SqlCeException
    Inherits SystemException

    Private ReadOnly mErrors As New SqlCeErrorCollection

    Public Sub New(ByVal message As String, Optional ByVal nativeError As Integer = 0, Optional ByVal inner As Exception = Nothing)
        MyBase.New(message, inner)
        mErrors.Add(New SqlCeError(message, nativeError))
    End Sub

    Public ReadOnly Property Errors() As SqlCeErrorCollection
        Get
            Return mErrors
        End Get
    End Property

    ''' <summary>The engine's failure as the caller sees it, keeping SQLite's message and code.</summary>
    Friend Shared Function From(ByVal ex As Exception) As SqlCeException
        If TypeOf ex Is SqlCeException Then Return DirectCast(ex, SqlCeException)
        If TypeOf ex Is Mono.Data.Sqlite.SqliteException Then
            Return New SqlCeException(ex.Message, CInt(DirectCast(ex, Mono.Data.Sqlite.SqliteException).ErrorCode), ex)
        End If
        Return New SqlCeException(ex.Message, 0, ex)
    End Function
End Class

Public Class SqlCeErrorCollection
    Inherits System.Collections.CollectionBase

    Friend Sub Add(ByVal e As SqlCeError)
        List.Add(e)
    End Sub

    Default Public ReadOnly Property Item(ByVal index As Integer) As SqlCeError
        Get
            Return DirectCast(List(index), SqlCeError)
        End Get
    End Property
End Class

Public Class SqlCeError
    Private Const E_FAIL As Integer = &H80004005

    ''' <summary>
    ''' HResult is always E_FAIL, Source is always SQLite, and NativeError holds SQLite's result
    ''' code, where SQL Server CE gives the real HRESULT, its own source name and its own native
    ''' error numbers.
    ''' </summary>
    Public ReadOnly HResult As Integer = E_FAIL
    Public ReadOnly Message As String
    Public ReadOnly NativeError As Integer
    Public ReadOnly Source As String = "SQLite"
    Public ReadOnly NumericErrorParameters As Integer() = New Integer(2) {}
    Public ReadOnly ErrorParameters As String() = New String() {"", "", ""}

    Friend Sub New(ByVal message As String, ByVal nativeError As Integer)
        Me.Message = message
        Me.NativeError = nativeError
    End Sub

    Public Overrides Function ToString() As String
        Return GetType(SqlCeError).FullName & ": " & Message
    End Function
End Class
