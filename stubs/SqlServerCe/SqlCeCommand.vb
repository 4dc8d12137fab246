Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

''' <summary>SQL goes to SQLite as it is; a query that names information_schema first refreshes it.</summary>
Public Class SqlCeCommand
    Implements IDisposable

    Private ReadOnly mParameters As New List(Of SqlCeParameter)
    Private mInner As SqliteCommand
    Private mConnection As SqlCeConnection
    Private mCommandText As String
    ''' <summary>
    ''' Stored but never read, so the command text always runs as SQL; in SQL Server CE,
    ''' CommandType.TableDirect makes the command text a table name instead.
    ''' </summary>
    Private mCommandType As CommandType = CommandType.Text
    Private mTransaction As SqlCeTransaction

    Public Sub New()
    End Sub

    Public Sub New(ByVal sql As String, ByVal connection As SqlCeConnection)
        mCommandText = sql
        mConnection = connection
    End Sub

    Public Property CommandType() As CommandType
        Get
            Return mCommandType
        End Get
        Set(ByVal value As CommandType)
            mCommandType = value
        End Set
    End Property

    Public Property Transaction() As SqlCeTransaction
        Get
            Return mTransaction
        End Get
        Set(ByVal value As SqlCeTransaction)
            mTransaction = value
        End Set
    End Property

    Public ReadOnly Property Parameters() As List(Of SqlCeParameter)
        Get
            Return mParameters
        End Get
    End Property

    Public Function ExecuteReader(ByVal behavior As CommandBehavior) As SqlCeDataReader
        Try
            Return New SqlCeDataReader(Prepare().ExecuteReader(behavior))
        Catch ex As Exception
            Throw SqlCeException.From(ex)
        End Try
    End Function

    ''' <summary>The rows that the statement changed: SQLite's count goes unchanged across other statements.</summary>
    Public Function ExecuteNonQuery() As Integer
        Try
            Dim command As SqliteCommand = Prepare()
            Using changes As New SqliteCommand("SELECT total_changes()", mConnection.Inner)
                Dim before As Long = CLng(changes.ExecuteScalar())
                command.ExecuteNonQuery()
                Return CInt(CLng(changes.ExecuteScalar()) - before)
            End Using
        Catch ex As Exception
            Throw SqlCeException.From(ex)
        End Try
    End Function

    Private Function Prepare() As SqliteCommand
        If mConnection Is Nothing OrElse mConnection.State <> ConnectionState.Open Then
            Throw New SqlCeException("The connection is not open.")
        End If
        If Regex.IsMatch(mCommandText, "information_schema\s*\.", RegexOptions.IgnoreCase) Then mConnection.Refresh_Information_Schema()
        Dispose()
        mInner = New SqliteCommand(mCommandText, mConnection.Inner)
        If mTransaction IsNot Nothing Then mInner.Transaction = mTransaction.Inner
        For Each parameter As SqlCeParameter In mParameters
            mInner.Parameters.AddWithValue(parameter.Name, parameter.Value)
        Next
        Return mInner
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If mInner IsNot Nothing Then mInner.Dispose()
        mInner = Nothing
    End Sub
End Class

''' <summary>
''' Holds only a name and a value. SQL Server CE's parameter also exposes ParameterName and a typed
''' SqlDbType.
''' </summary>
Public Class SqlCeParameter
    Friend ReadOnly Name As String
    Friend ReadOnly Value As Object

    Public Sub New(ByVal name As String, ByVal value As Object)
        Me.Name = name
        Me.Value = value
    End Sub
End Class
