' Stand-in for System.Data.SqlServerCe (SQL Server Compact), which is Windows-only native code.
' It hands every call on to SQLite through Mono.Data.Sqlite, whose classes cannot be inherited, so
' these classes wrap them. As with SQL Server Compact, a connection to a database file that does
' not exist fails; SqlCeEngine.CreateDatabase creates the empty file.
Imports System.Data.Common
Imports Mono.Data.Sqlite

Namespace System.Data.SqlServerCe

    Public Class SqlCeEngine
        Private ConnectionString As String

        Public Sub New(ConnectionString As String)
            Me.ConnectionString = ConnectionString
        End Sub

        Public Sub CreateDatabase()
            Dim Builder As New DbConnectionStringBuilder With {.ConnectionString = ConnectionString}
            Dim DatabasePath As String = CStr(Builder("Data Source"))
            ' An existing file throws IOException in this stub, where SQL Server Compact throws
            ' SqlCeException.
            If IO.File.Exists(DatabasePath) Then Throw New IO.IOException(String.Format("The database file already exists: {0}", DatabasePath))
            SqliteConnection.CreateFile(DatabasePath)
        End Sub
    End Class

    ''' <summary>
    ''' Unlike SQL Server Compact's SqlCeConnection, which is a DbConnection, this class implements
    ''' only IDisposable and offers just Open and Dispose.
    ''' </summary>
    Public Class SqlCeConnection
        Implements IDisposable
        Friend ReadOnly Connection As SqliteConnection

        Public Sub New(ConnectionString As String)
            Connection = New SqliteConnection(ConnectionString.TrimEnd(";"c) & ";FailIfMissing=True")
        End Sub

        Public Sub Open()
            Connection.Open()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Connection.Dispose()
        End Sub
    End Class

    Public Class SqlCeCommand
        Implements IDisposable
        Private ReadOnly Command As SqliteCommand

        Public Sub New(CommandText As String, Connection As SqlCeConnection)
            Command = New SqliteCommand(CommandText, Connection.Connection)
            Parameters = New SqlCeParameterCollection(Command.Parameters)
        End Sub

        Public ReadOnly Property Parameters As SqlCeParameterCollection

        Public Function ExecuteNonQuery() As Integer
            Return Command.ExecuteNonQuery()
        End Function

        Public Function ExecuteReader() As SqlCeDataReader
            Return New SqlCeDataReader(Command.ExecuteReader())
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Command.Dispose()
        End Sub
    End Class

    Public Class SqlCeParameterCollection
        Private ReadOnly Parameters As SqliteParameterCollection

        Friend Sub New(Parameters As SqliteParameterCollection)
            Me.Parameters = Parameters
        End Sub

        Public Sub AddWithValue(ParameterName As String, Value As Object)
            Parameters.AddWithValue(ParameterName, Value)
        End Sub
    End Class

    Public Class SqlCeDataReader
        Implements IDisposable
        Private ReadOnly Reader As SqliteDataReader

        Friend Sub New(Reader As SqliteDataReader)
            Me.Reader = Reader
        End Sub

        Public Function Read() As Boolean
            Return Reader.Read()
        End Function

        Public Function GetOrdinal(Name As String) As Integer
            Return Reader.GetOrdinal(Name)
        End Function

        Public Function GetDateTime(Ordinal As Integer) As DateTime
            Return Reader.GetDateTime(Ordinal)
        End Function

        Public Function GetString(Ordinal As Integer) As String
            Return Reader.GetString(Ordinal)
        End Function

        Public Function GetInt32(Ordinal As Integer) As Integer
            Return Reader.GetInt32(Ordinal)
        End Function

        Default Public ReadOnly Property Item(Name As String) As Object
            Get
                Return Reader(Name)
            End Get
        End Property

        Public Sub Dispose() Implements IDisposable.Dispose
            Reader.Dispose()
        End Sub
    End Class

End Namespace
