' Stand-in for System.Data.SqlClient, as no SQL Server can be had on these machines: only the
' members that the program calls, handing the work on to PostgreSQL through Npgsql. A statement is
' rewritten only where PostgreSQL can't read it: [name] becomes "name", CONVERT(date, x) becomes
' CAST(x AS date). stubs/tsql.sql gives the rest (schema dbo, getdate, year, month, datetime).
Imports System.Data.Common
Imports System.Text.RegularExpressions
Imports Npgsql

''' <summary>
''' Hands SqlClient's names on to Npgsql. Each statement's text is rewritten once, in the
''' two-argument SqlCommand constructor. Unlike SqlClient, the parameterless constructor leaves text
''' and connection unset, and no property can set them.
''' </summary>
Public Class SqlConnection
    Implements IDisposable

    Friend ReadOnly Connection As NpgsqlConnection

    ''' <summary>Takes Server (without its \INSTANCE part), Initial Catalog, User Id and Password.</summary>
    Public Sub New(connectionString As String)
        Dim given As New DbConnectionStringBuilder() With {.ConnectionString = connectionString}
        Dim builder As New NpgsqlConnectionStringBuilder() With {
            .Host = given("Server").ToString().Split("\"c)(0).Trim(),
            .Database = given("Initial Catalog").ToString(),
            .Username = given("User Id").ToString(),
            .Password = given("Password").ToString(),
            .SearchPath = "dbo,public"}
        Connection = New NpgsqlConnection(builder.ConnectionString)
    End Sub

    Public ReadOnly Property State As ConnectionState
        Get
            Return Connection.State
        End Get
    End Property

    Public Sub Open()
        Connection.Open()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Connection.Dispose()
    End Sub
End Class

Public Class SqlCommand
    Private Shared ReadOnly ConvertToDate As New Regex("CONVERT\s*\(\s*date\s*,", RegexOptions.IgnoreCase)
    Private ReadOnly Command As New NpgsqlCommand()

    Public Sub New()
    End Sub

    Public Sub New(commandText As String, connection As SqlConnection)
        Command.CommandText = ToPostgreSql(commandText)
        Command.Connection = connection.Connection
    End Sub

    Public Property CommandTimeout As Integer
        Get
            Return Command.CommandTimeout
        End Get
        Set(value As Integer)
            Command.CommandTimeout = value
        End Set
    End Property

    ''' <summary>
    ''' Gives Npgsql's parameter collection rather than SqlClient's SqlParameterCollection.
    ''' </summary>
    Public ReadOnly Property Parameters As NpgsqlParameterCollection
        Get
            Return Command.Parameters
        End Get
    End Property

    Public Function ExecuteReader() As SqlDataReader
        Return New SqlDataReader(Command.ExecuteReader())
    End Function

    Public Function ExecuteNonQuery() As Integer
        Return Command.ExecuteNonQuery()
    End Function

    Private Shared Function ToPostgreSql(text As String) As String
        text = Regex.Replace(text, "\[([^\]]*)\]", """$1""")
        Dim convert As Match = ConvertToDate.Match(text)
        While convert.Success
            Dim start As Integer = convert.Index + convert.Length
            Dim finish As Integer = start
            Dim depth As Integer = 1
            Do
                If text(finish) = "("c Then depth += 1
                If text(finish) = ")"c Then depth -= 1
                finish += 1
            Loop Until depth = 0
            text = text.Substring(0, convert.Index) & "CAST(" & text.Substring(start, finish - 1 - start).Trim() & " AS date)" & text.Substring(finish)
            convert = ConvertToDate.Match(text)
        End While
        Return text
    End Function
End Class

Public Class SqlDataReader
    Private ReadOnly Reader As NpgsqlDataReader

    Friend Sub New(reader As NpgsqlDataReader)
        Me.Reader = reader
    End Sub

    Public Function Read() As Boolean
        Return Reader.Read()
    End Function

    Default Public ReadOnly Property Item(name As String) As Object
        Get
            Return Reader(name)
        End Get
    End Property

    Default Public ReadOnly Property Item(ordinal As Integer) As Object
        Get
            Return Reader(ordinal)
        End Get
    End Property

    Public Sub Close()
        Reader.Close()
    End Sub
End Class
