' Stand-in for System.Data.OleDb with the Jet provider, which is Windows-only: it hands the same calls
' on to SQLite through Mono.Data.Sqlite. The database file is made from src/dbSearch.sql. It gives SQL
' Jet's StrComp and rewrites only the Jet syntax that SQLite lacks ("Delete * FROM"). A reader is read
' whole when it is made, so it holds no lock on the file.
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace System.Data.OleDb

    Public Class OleDbException
        Inherits Exception

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class OleDbConnectionStringBuilder
        Private ReadOnly _builder As New Common.DbConnectionStringBuilder()

        Default Public Property Item(ByVal keyword As String) As Object
            Get
                Return _builder(keyword)
            End Get
            Set(ByVal value As Object)
                _builder(keyword) = value
            End Set
        End Property

        Public Property ConnectionString As String
            Get
                Return _builder.ConnectionString
            End Get
            Set(ByVal value As String)
                _builder.ConnectionString = value
            End Set
        End Property
    End Class

    Public Class OleDbConnection
        Implements IDisposable

        Private ReadOnly _dataSource As String
        Friend Sqlite As SqliteConnection

        Shared Sub New()
            SqliteFunction.RegisterFunction(GetType(StrCompFunction))
        End Sub

        Public Sub New(ByVal connectionString As String)
            _dataSource = CStr(New OleDbConnectionStringBuilder With {.ConnectionString = connectionString}("Data Source"))
        End Sub

        ''' <summary>Fails as Jet does when the database file is missing, rather than making a new one.</summary>
        Public Sub Open()
            If Not IO.File.Exists(_dataSource) Then Throw New OleDbException("Could not find file '" & _dataSource & "'.")
            Sqlite = New SqliteConnection(New SqliteConnectionStringBuilder With {.DataSource = _dataSource}.ConnectionString)
            Sqlite.Open()
        End Sub

        Public Sub Close()
            If Sqlite IsNot Nothing Then Sqlite.Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If Sqlite IsNot Nothing Then Sqlite.Dispose()
        End Sub
    End Class

    Public Class OleDbParameterCollection
        Inherits List(Of KeyValuePair(Of String, Object))

        Public Sub AddWithValue(ByVal parameterName As String, ByVal value As Object)
            ' OleDb matches parameters to the SQL's markers by order alone and ignores their
            ' names, whereas this stub hands each one on to SQLite together with its name.
            Add(New KeyValuePair(Of String, Object)(parameterName, value))
        End Sub
    End Class

    Public Class OleDbCommand
        Private ReadOnly _commandText As String

        Public Property Connection As OleDbConnection
        Public ReadOnly Property Parameters As New OleDbParameterCollection

        Public Sub New(ByVal cmdText As String, Optional ByVal connection As OleDbConnection = Nothing)
            _commandText = cmdText
            Me.Connection = connection
        End Sub

        Public Function ExecuteNonQuery() As Integer
            Using command As SqliteCommand = ToSqlite()
                Return command.ExecuteNonQuery()
            End Using
        End Function

        Public Function ExecuteScalar() As Object
            Using command As SqliteCommand = ToSqlite()
                Return command.ExecuteScalar()
            End Using
        End Function

        Public Function ExecuteReader() As OleDbDataReader
            Using command As SqliteCommand = ToSqlite(), reader As SqliteDataReader = command.ExecuteReader()
                Return New OleDbDataReader(reader)
            End Using
        End Function

        Private Function ToSqlite() As SqliteCommand
            If Connection Is Nothing OrElse Connection.Sqlite Is Nothing Then Throw New InvalidOperationException("The command has no open connection.")
            Dim sql As String = Regex.Replace(_commandText, "^\s*Delete\s+\*\s+FROM\b", "DELETE FROM", RegexOptions.IgnoreCase)
            Dim command As New SqliteCommand(sql, Connection.Sqlite)
            For Each parameter As KeyValuePair(Of String, Object) In Parameters
                command.Parameters.AddWithValue(parameter.Key, parameter.Value)
            Next
            Return command
        End Function
    End Class

    Public Class OleDbDataReader
        Private ReadOnly _rows As New List(Of Dictionary(Of String, Object))
        Private _row As Integer = -1

        Friend Sub New(ByVal reader As SqliteDataReader)
            While reader.Read()
                Dim row As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                For i As Integer = 0 To reader.FieldCount - 1
                    row(reader.GetName(i)) = reader.GetValue(i)
                Next
                _rows.Add(row)
            End While
        End Sub

        ''' <summary>
        ''' OleDbDataReader.Read throws InvalidOperationException once the reader is closed. Here
        ''' Close only empties the rows, so a later Read returns False instead.
        ''' </summary>
        Public Function Read() As Boolean
            _row += 1
            Return _row < _rows.Count
        End Function

        ''' <summary>The rows were read whole when the reader was made; closing lets them go.</summary>
        Public Sub Close()
            _rows.Clear()
        End Sub

        Default Public ReadOnly Property Item(ByVal name As String) As Object
            Get
                ' A name that is not a column throws KeyNotFoundException here, and a call before
                ' the first Read (row -1) throws ArgumentOutOfRangeException. OleDbDataReader
                ' throws IndexOutOfRangeException and InvalidOperationException for these cases.
                Return _rows(_row)(name)
            End Get
        End Property
    End Class

    ''' <summary>Jet's StrComp(a, b, compare): -1, 0 or 1; compare 0 is binary, 1 ignores case; Null with a Null.</summary>
    <SqliteFunction(Name:="StrComp", Arguments:=3, FuncType:=FunctionType.Scalar)>
    Friend Class StrCompFunction
        Inherits SqliteFunction

        Public Overrides Function Invoke(ByVal args() As Object) As Object
            If IsDBNull(args(0)) OrElse IsDBNull(args(1)) Then Return DBNull.Value
            Return StrComp(CStr(args(0)), CStr(args(1)), If(CInt(args(2)) = 0, CompareMethod.Binary, CompareMethod.Text))
        End Function
    End Class

End Namespace
