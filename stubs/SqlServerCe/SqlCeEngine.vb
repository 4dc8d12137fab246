Imports System.IO
Imports Mono.Data.Sqlite

''' <summary>Makes a new database file, and writes a compacted copy of one (SQLite's VACUUM INTO).</summary>
Public Class SqlCeEngine
    Implements IDisposable

    Private ReadOnly mConnectionString As String

    Public Sub New(ByVal connectionString As String)
        mConnectionString = connectionString
    End Sub

    Public Sub CreateDatabase()
        Dim sSource As String = SqlCeConnection.Data_Source(mConnectionString)
        Dim sFile As String = SqlCeConnection.Device_Path(sSource)
        If File.Exists(sFile) Then Throw New SqlCeException("The database file already exists. [ File name = " & sSource & " ]")
        Try
            Using connection As New SqliteConnection("Data Source=" & sFile)
                connection.Open()
                Using command As New SqliteCommand("PRAGMA user_version = 0", connection)
                    command.ExecuteNonQuery()
                End Using
            End Using
        Catch ex As Exception
            Throw SqlCeException.From(ex)
        End Try
    End Sub

    ''' <summary>
    ''' An empty or null destination throws here, whereas SQL Server CE's Compact then compacts the
    ''' source file in place.
    ''' </summary>
    Public Sub Compact(ByVal destinationConnectionString As String)
        Dim sDestination As String = SqlCeConnection.Device_Path(SqlCeConnection.Data_Source(destinationConnectionString))
        Dim source As New SqlCeConnection
        source.ConnectionString = mConnectionString
        source.Open()
        Try
            Using command As New SqliteCommand("VACUUM INTO @destination", source.Inner)
                command.Parameters.AddWithValue("@destination", sDestination)
                command.ExecuteNonQuery()
            End Using
        Catch ex As Exception
            Throw SqlCeException.From(ex)
        Finally
            source.Close()
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class
