' Stand-in for the Jet OLE DB provider (System.Data.OleDb), which Mono does not implement and
' Linux cannot host. It declares only the types and members that clsCashDB calls, opens the SQLite
' file that the connection string's Data Source names, and hands every statement to SQLite through
' Mono.Data.Sqlite after turning the Jet-only phrases of the given SQL into SQLite's.
Imports System.Data.Common
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb

    Public Class OleDbConnection
        Friend ReadOnly Sqlite As SqliteConnection

        ''' <summary>
        ''' Only Data Source is used; like Jet, opening a file that is not there fails.
        ''' </summary>
        Public Sub New(ByVal connectionString As String)
            Dim builder As New DbConnectionStringBuilder()
            builder.ConnectionString = connectionString
            Sqlite = New SqliteConnection("Data Source=" & Replace(CStr(builder("Data Source")), "\", "/") & ";FailIfMissing=True")
        End Sub

        Public Sub Open()
            Sqlite.Open()
        End Sub

        Public Sub Close()
            Sqlite.Close()
        End Sub
    End Class

    Public Class OleDbCommand
        Friend ReadOnly Sqlite As SqliteCommand

        Public Sub New(ByVal commandText As String, ByVal connection As OleDbConnection)
            Sqlite = New SqliteCommand(ToSqlite(commandText), connection.Sqlite)
        End Sub

        Public Property CommandTimeout As Integer
            Get
                Return Sqlite.CommandTimeout
            End Get
            Set(ByVal value As Integer)
                Sqlite.CommandTimeout = value
            End Set
        End Property

        Public ReadOnly Property Parameters As OleDbParameterCollection
            Get
                Return New OleDbParameterCollection(Sqlite)
            End Get
        End Property

        Public Function ExecuteNonQuery() As Integer
            Return Sqlite.ExecuteNonQuery()
        End Function

        Public Function ExecuteReader(Optional ByVal behavior As CommandBehavior = CommandBehavior.Default) As OleDbDataReader
            Return New OleDbDataReader(Sqlite.ExecuteReader(behavior))
        End Function

        ''' <summary>
        ''' The Jet phrases that SQLite does not take. "@Name" placeholders bind by position in OLE
        ''' DB, as "?" does.
        ''' </summary>
        Private Shared Function ToSqlite(ByVal sql As String) As String
            sql = Regex.Replace(sql, "\bDISTINCTROW\b", "DISTINCT", RegexOptions.IgnoreCase)
            sql = Regex.Replace(sql, "\bDELETE\s+[\w\[\] ]+\.\*\s+FROM\b", "DELETE FROM", RegexOptions.IgnoreCase)
            sql = Regex.Replace(sql, "\bLeft\(([^,()]+),\s*(\d+)\)", "substr($1, 1, $2)", RegexOptions.IgnoreCase)
            sql = Regex.Replace(sql, "\bRight\(([^,()]+),\s*(\d+)\)", "substr($1, -$2)", RegexOptions.IgnoreCase)
            sql = Regex.Replace(sql, "\b(SET\s+)(\[[^\]]+\]|\w+)\.", "$1", RegexOptions.IgnoreCase)
            Return Regex.Replace(sql, "@\w+", "?")
        End Function
    End Class

    Public Class OleDbParameterCollection
        Private ReadOnly _Command As SqliteCommand

        Friend Sub New(ByVal command As SqliteCommand)
            _Command = command
        End Sub

        ''' <summary>
        ''' The name is not passed on: parameters bind in the order they are added.
        ''' </summary>
        Public Sub AddWithValue(ByVal parameterName As String, ByVal value As Object)
            Dim parameter As New SqliteParameter()
            parameter.Value = value
            _Command.Parameters.Add(parameter)
        End Sub
    End Class

    ''' <summary>
    ''' Reads the whole result at once and closes SQLite's reader, so no statement is left pending
    ''' on the file. As in OLE DB, HasRows tells whether the result has rows, wherever Read is.
    ''' </summary>
    Public Class OleDbDataReader
        Private ReadOnly _Names As New List(Of String)
        Private ReadOnly _Rows As New List(Of Object())
        Private _Row As Integer = -1

        Friend Sub New(ByVal reader As SqliteDataReader)
            Dim i As Integer
            For i = 0 To reader.FieldCount - 1
                _Names.Add(reader.GetName(i))
            Next
            While reader.Read()
                Dim values(reader.FieldCount - 1) As Object
                reader.GetValues(values)
                _Rows.Add(values)
            End While
            reader.Close()
        End Sub

        Public ReadOnly Property HasRows As Boolean
            Get
                Return _Rows.Count > 0
            End Get
        End Property

        Public Function Read() As Boolean
            _Row = _Row + 1
            Return _Row < _Rows.Count
        End Function

        Default Public ReadOnly Property Item(ByVal name As String) As Object
            Get
                Return _Rows(_Row)(_Names.FindIndex(Function(n) String.Equals(n, name, StringComparison.OrdinalIgnoreCase)))
            End Get
        End Property

        Public Sub Close()
        End Sub
    End Class

    Public Class OleDbDataAdapter
        Public ReadOnly SelectCommand As OleDbCommand
        Public MissingSchemaAction As MissingSchemaAction

        Public Sub New(ByVal selectCommandText As String, ByVal selectConnection As OleDbConnection)
            SelectCommand = New OleDbCommand(selectCommandText, selectConnection)
        End Sub

        Public Function FillSchema(ByVal dataTable As DataTable, ByVal schemaType As SchemaType) As DataTable
            Dim adapter As New SqliteDataAdapter(SelectCommand.Sqlite)
            adapter.MissingSchemaAction = MissingSchemaAction
            Return adapter.FillSchema(dataTable, schemaType)
        End Function
    End Class

End Namespace
