' Stand-in for SQL Server's ADO.NET provider (System.Data.SqlClient). PostgreSQL serves the data here:
' this provider hands every command on to Npgsql after rewriting the T-SQL forms the application
' sends (N'...' literals, SELECT TOP n, [dbo].[name], DATEADD, CONVERT(DATETIME, x, 102) and
' DECLARE/EXEC ... OUTPUT/SELECT @v batches). Registered in web.config as "TSqlOnNpgsql".
Imports System.Data.Common
Imports System.Text.RegularExpressions
Imports Npgsql
Imports NpgsqlTypes

Namespace TSqlOnNpgsql
    Public NotInheritable Class TSqlFactory
        Inherits DbProviderFactory
        Public Shared ReadOnly Instance As New TSqlFactory
        Public Overrides Function CreateConnection() As DbConnection
            Return New TSqlConnection
        End Function
        Public Overrides Function CreateCommand() As DbCommand
            Return New TSqlCommand
        End Function
        Public Overrides Function CreateDataAdapter() As DbDataAdapter
            Return New TSqlDataAdapter
        End Function
        Public Overrides Function CreateParameter() As DbParameter
            Return New NpgsqlParameter
        End Function
    End Class

    Public Class TSqlDataAdapter
        Inherits DbDataAdapter
    End Class

    Public Class TSqlConnection
        Inherits DbConnection
        Friend ReadOnly Inner As New NpgsqlConnection
        Public Overrides Property ConnectionString As String
            Get
                Return Inner.ConnectionString
            End Get
            Set(value As String)
                ' Npgsql parses this string, so it needs Npgsql's keywords rather than
                ' SqlClient's.
                Inner.ConnectionString = value
            End Set
        End Property
        Public Overrides ReadOnly Property Database As String
            Get
                Return Inner.Database
            End Get
        End Property
        Public Overrides ReadOnly Property DataSource As String
            Get
                Return Inner.DataSource
            End Get
        End Property
        Public Overrides ReadOnly Property ServerVersion As String
            Get
                Return Inner.ServerVersion
            End Get
        End Property
        Public Overrides ReadOnly Property State As ConnectionState
            Get
                Return Inner.State
            End Get
        End Property
        Public Overrides Sub ChangeDatabase(databaseName As String)
            Inner.ChangeDatabase(databaseName)
        End Sub
        Public Overrides Sub Close()
            Inner.Close()
        End Sub
        Public Overrides Sub Open()
            Inner.Open()
        End Sub
        Protected Overrides Function BeginDbTransaction(isolationLevel As IsolationLevel) As DbTransaction
            Return Inner.BeginTransaction(isolationLevel)
        End Function
        Protected Overrides Function CreateDbCommand() As DbCommand
            Return New TSqlCommand With {.Connection = Me}
        End Function
        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then Inner.Dispose()
            MyBase.Dispose(disposing)
        End Sub
    End Class

    Public Class TSqlCommand
        Inherits DbCommand
        Private Cn As TSqlConnection
        Private ReadOnly Params As DbParameterCollection = New NpgsqlCommand().Parameters
        Public Overrides Property CommandText As String
        Public Overrides Property CommandTimeout As Integer = 30
        Public Overrides Property CommandType As CommandType = CommandType.Text
        Public Overrides Property DesignTimeVisible As Boolean
        Public Overrides Property UpdatedRowSource As UpdateRowSource
        Protected Overrides Property DbTransaction As DbTransaction
        Protected Overrides Property DbConnection As DbConnection
            Get
                Return Cn
            End Get
            Set(value As DbConnection)
                Cn = value
            End Set
        End Property
        Protected Overrides ReadOnly Property DbParameterCollection As DbParameterCollection
            Get
                Return Params
            End Get
        End Property
        ''' <summary>
        ''' Does nothing, while SqlCommand.Cancel asks the server to stop the running command.
        ''' </summary>
        Public Overrides Sub Cancel()
        End Sub
        ''' <summary>
        ''' Does nothing; SqlCommand.Prepare readies the command on the server.
        ''' </summary>
        Public Overrides Sub Prepare()
        End Sub
        Protected Overrides Function CreateDbParameter() As DbParameter
            Return New NpgsqlParameter
        End Function
        Public Overrides Function ExecuteNonQuery() As Integer
            Using c = Build()
                Return c.ExecuteNonQuery()
            End Using
        End Function
        Public Overrides Function ExecuteScalar() As Object
            Using c = Build()
                Return c.ExecuteScalar()
            End Using
        End Function
        Protected Overrides Function ExecuteDbDataReader(behavior As CommandBehavior) As DbDataReader
            Return Build().ExecuteReader(behavior)
        End Function

        ' Runs a leading DECLARE/EXEC pair itself, then returns the Npgsql command for the rest of
        ' the batch, with each declared variable passed as a parameter of the same name.
        Private Function Build() As NpgsqlCommand
            Dim Lits As New List(Of String)
            Dim Sql As String = Translate(HideLiterals(CommandText, Lits))
            Dim c As New NpgsqlCommand With {.Connection = Cn.Inner, .CommandTimeout = CommandTimeout}
            For Each p As NpgsqlParameter In Params
                c.Parameters.Add(p.Clone())
            Next
            ' SqlClient sends a batch whole; here DECLARE @id int; EXEC dbo.AddX 'a', @id OUTPUT;
            ' SELECT @id first runs SELECT * FROM dbo.AddX('a'), then SELECT @id with parameter
            ' id.
            Dim m = Regex.Match(Sql, "^\s*DECLARE\s+([^;]*);\s*EXEC(?:UTE)?\s+([\w.]+)\s+([^;]*);", RegexOptions.IgnoreCase)
            If m.Success Then
                Dim Vars As New Dictionary(Of String, NpgsqlParameter)(StringComparer.OrdinalIgnoreCase)
                For Each d In SplitTop(m.Groups(1).Value)
                    Dim dm = Regex.Match(d, "^\s*(@\w+)\s+(\w+)")
                    Dim t As NpgsqlDbType = NpgsqlDbType.Text
                    Select Case LCase(dm.Groups(2).Value)
                        Case "bit" : t = NpgsqlDbType.Boolean
                        Case "int" : t = NpgsqlDbType.Integer
                    End Select
                    Vars(dm.Groups(1).Value) = New NpgsqlParameter(dm.Groups(1).Value.Substring(1), t) With {.Value = DBNull.Value}
                Next
                Dim Ins As New List(Of String), Outs As New List(Of String)
                For Each a In SplitTop(m.Groups(3).Value)
                    Dim om = Regex.Match(a, "^\s*(@\w+)\s+OUT(?:PUT)?\s*$", RegexOptions.IgnoreCase)
                    If om.Success Then Outs.Add(om.Groups(1).Value) Else Ins.Add(a.Trim())
                Next
                Using e As New NpgsqlCommand("SELECT * FROM " & m.Groups(2).Value & "(" & ShowLiterals(String.Join(",", Ins), Lits) & ")", Cn.Inner)
                    e.CommandTimeout = CommandTimeout
                    Using r = e.ExecuteReader()
                        If r.Read() Then
                            ' OUTPUT arguments take the first row's columns by position, not named
                            ' output parameters as on SQL Server; with no row they stay NULL.
                            For i = 0 To Math.Min(Outs.Count, r.FieldCount) - 1
                                Vars(Outs(i)).Value = r.GetValue(i)
                            Next
                        End If
                    End Using
                End Using
                Sql = Sql.Substring(m.Length)
                For Each v In Vars.Values
                    If Regex.IsMatch(Sql, "@" & v.ParameterName & "\b", RegexOptions.IgnoreCase) Then c.Parameters.Add(v)
                Next
            End If
            c.CommandText = ShowLiterals(Sql, Lits)
            Return c
        End Function

        ' String literals are set aside while the code around them is rewritten. N'..' loses its N.
        Friend Shared Function HideLiterals(Sql As String, Lits As List(Of String)) As String
            Return Regex.Replace(Sql, "(?<![\w])N?('(?:[^']|'')*')", Function(x)
                                                                        Lits.Add(x.Groups(1).Value)
                                                                        Return ChrW(1) & (Lits.Count - 1) & ChrW(2)
                                                                    End Function, RegexOptions.IgnoreCase)
        End Function
        Friend Shared Function ShowLiterals(Sql As String, Lits As List(Of String)) As String
            Return Regex.Replace(Sql, ChrW(1) & "(\d+)" & ChrW(2), Function(x) Lits(CInt(x.Groups(1).Value)))
        End Function

        Friend Shared Function Translate(Sql As String) As String
            Sql = Regex.Replace(Sql, "\[(\w+)\]", "$1")
            ' The style number is dropped, so PostgreSQL's own timestamp parsing reads the text
            ' rather than that CONVERT style.
            Sql = Regex.Replace(Sql, "CONVERT\(\s*DATETIME\s*,\s*([^,()]+?)\s*,\s*\d+\s*\)", "CAST($1 AS timestamp)", RegexOptions.IgnoreCase)
            Sql = Regex.Replace(Sql, "DATEADD\(\s*(\w+)\s*,", "dateadd('$1',", RegexOptions.IgnoreCase)
            Dim Stmts = Sql.Split(";"c)
            For i = 0 To Stmts.Length - 1
                ' SqlClient leaves TOP to the server; here SELECT TOP 5 a FROM t ORDER BY a
                ' becomes SELECT a FROM t ORDER BY a LIMIT 5.
                Dim m = Regex.Match(Stmts(i), "\bSELECT\s+TOP\s*\(?\s*(\d+)\s*\)?", RegexOptions.IgnoreCase)
                If m.Success Then Stmts(i) = Stmts(i).Remove(m.Index, m.Length).Insert(m.Index, "SELECT ").TrimEnd() & " LIMIT " & m.Groups(1).Value
            Next
            Return String.Join(";", Stmts)
        End Function

        Private Shared Function SplitTop(s As String) As List(Of String)
            Dim r As New List(Of String), Depth As Integer, Start As Integer
            For i = 0 To s.Length - 1
                If s(i) = "("c Then Depth += 1
                If s(i) = ")"c Then Depth -= 1
                If s(i) = ","c And Depth = 0 Then r.Add(s.Substring(Start, i - Start)) : Start = i + 1
            Next
            r.Add(s.Substring(Start))
            Return r
        End Function
    End Class
End Namespace
