' Stand-in for the SQL Server OLE DB provider (SQLNCLI11), which Mono's System.Data.OleDb cannot
' reach: the OleDb classes the code calls, handing the work on to MySqlConnector and MariaDB.
' VB binds OleDb.OleDbConnection to this global namespace before it looks in System.Data.
Imports MySqlConnector

Namespace OleDb

    Public Class OleDbConnection
        Implements IDisposable

        Friend ReadOnly Connection As MySqlConnection

        Public Sub New(ByVal connectionString As String)
            ' The Provider keyword names the OLE DB provider; the rest is MariaDB's own.
            Connection = New MySqlConnection(Text.RegularExpressions.Regex.Replace(connectionString, "Provider=[^;]*;", ""))
        End Sub

        Public Sub Open()
            Connection.Open()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Connection.Dispose()
        End Sub
    End Class

    Public Class OleDbCommand
        Implements IDisposable

        Private ReadOnly Command As MySqlCommand

        Public Sub New(ByVal commandText As String, ByVal connection As OleDbConnection)
            Command = New MySqlCommand(commandText, connection.Connection)
        End Sub

        ''' <summary>Positional, as in OLE DB: the values fill the "?" marks in the order added.</summary>
        Public ReadOnly Property Parameters As MySqlParameterCollection
            Get
                Return Command.Parameters
            End Get
        End Property

        Public Function ExecuteReader() As OleDbDataReader
            Return New OleDbDataReader(Command.ExecuteReader())
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Command.Dispose()
        End Sub
    End Class

    Public Class OleDbDataReader
        Implements IDisposable

        Private ReadOnly Reader As MySqlDataReader

        Friend Sub New(ByVal reader As MySqlDataReader)
            Me.Reader = reader
        End Sub

        Public ReadOnly Property HasRows As Boolean
            Get
                Return Reader.HasRows
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal name As String) As Object
            Get
                Return Reader(name)
            End Get
        End Property

        Public Function Read() As Boolean
            Return Reader.Read()
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Reader.Dispose()
        End Sub
    End Class

End Namespace
