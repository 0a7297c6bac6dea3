Imports System.Data.Common
Imports System.Globalization

''' <summary>
''' Database access for the application. Connections go through the ADO.NET provider that the
''' "CydeVio" connection string names (System.Data.SqlClient in production). On an error the
''' functions log it, put its text in ErrDetails and return -1, Nothing or False; with RaiseErr True
''' they throw it instead.
''' </summary>
Public Module modData
    Public Enum DBType
        DBString
        DBStringN
        DBDate
        DBDateTime
        DBShortDateTime
        DBNumeric
        DBFunction
    End Enum
    ' InviteFriend names this member bare. (A project import of DBType would hide Strings.Format behind Enum.Format.)
    Friend Const DBStringN As DBType = DBType.DBStringN

    Private Function Factory() As DbProviderFactory
        Return DbProviderFactories.GetFactory(ConfigurationManager.ConnectionStrings("CydeVio").ProviderName)
    End Function

    Private Function NewCommand(SQL As String, TimeOut As Integer) As DbCommand
        Dim Cnn As DbConnection = Factory().CreateConnection()
        Cnn.ConnectionString = GetCnnStr()
        Dim Cmd As DbCommand = Cnn.CreateCommand()
        Cmd.CommandText = SQL
        Cmd.CommandTimeout = TimeOut
        Return Cmd
    End Function

    Private Sub LogSQLErr(ex As Exception, SQL As String, RaiseErr As Boolean, ByRef ErrDetails As String)
        ErrDetails = ex.Message
        ' Not to the DB: logging there goes through this module again.
        Log("modData", "SQL Err: " & ex.Message & vbNewLine & SQL, SeverityLvl.ErrorLogOnly, True, True)
        If RaiseErr Then Throw ex
    End Sub

    ''' <summary>Fills Target (a DataTable or a DataSet) through the provider's data adapter; returns the rows added, -1 on error.</summary>
    Private Function Fill(SQL As String, Target As Object, TimeOut As Integer, RaiseErr As Boolean, ByRef ErrDetails As String) As Integer
        Using Cmd As DbCommand = NewCommand(SQL, TimeOut), Cnn As DbConnection = Cmd.Connection
            Try
                Dim DA As DbDataAdapter = Factory().CreateDataAdapter()
                DA.SelectCommand = Cmd
                Return DA.Fill(Target)
            Catch ex As Exception
                LogSQLErr(ex, SQL, RaiseErr, ErrDetails)
                Return -1
            End Try
        End Using
    End Function

    ''' <summary>Fills DT with the first result set; returns its row count.</summary>
    Friend Function ExecSQLDR(SQL As String, ByRef DT As DataTable, Optional TimeOut As Integer = 240, Optional RaiseErr As Boolean = False, Optional ByRef ErrDetails As String = "") As Integer
        DT = New DataTable
        Return Fill(SQL, DT, TimeOut, RaiseErr, ErrDetails)
    End Function

    ''' <summary>Fills DS with one table per result set; returns the number of tables.</summary>
    Friend Function ExecSQLDR(SQL As String, ByRef DS As DataSet, Optional TimeOut As Integer = 240, Optional RaiseErr As Boolean = False, Optional ByRef ErrDetails As String = "") As Integer
        DS = New DataSet
        Return If(Fill(SQL, DS, TimeOut, RaiseErr, ErrDetails) < 0, -1, DS.Tables.Count)
    End Function

    Friend Function ExecSQLScalar(SQL As String, Optional TimeOut As Integer = 240, Optional RaiseErr As Boolean = False, Optional ByRef ErrDetails As String = "") As Object
        Using Cmd As DbCommand = NewCommand(SQL, TimeOut), Cnn As DbConnection = Cmd.Connection
            Try
                Cnn.Open()
                Return Cmd.ExecuteScalar()
            Catch ex As Exception
                LogSQLErr(ex, SQL, RaiseErr, ErrDetails)
                Return Nothing
            End Try
        End Using
    End Function

    Friend Function ExecSQLNonQuery(SQL As String, Optional TimeOut As Integer = 240, Optional RaiseErr As Boolean = False, Optional ByRef ErrDetails As String = "") As Boolean
        Using Cmd As DbCommand = NewCommand(SQL, TimeOut), Cnn As DbConnection = Cmd.Connection
            Try
                Cnn.Open()
                Cmd.ExecuteNonQuery()
                Return True
            Catch ex As Exception
                LogSQLErr(ex, SQL, RaiseErr, ErrDetails)
                Return False
            End Try
        End Using
    End Function

    Private Function IsNull(Value As Object) As Boolean
        Return Value Is Nothing OrElse IsDBNull(Value)
    End Function

    Friend Function NZStr(Value As Object, Optional DefValue As String = "") As String
        Return If(IsNull(Value), DefValue, CStr(Value))
    End Function

    Friend Function NZInt(Value As Object, Optional DefValue As Integer = 0) As Integer
        Return If(IsNull(Value) OrElse Not IsNumeric(Value), DefValue, CInt(Value))
    End Function

    Friend Function NZDbl(Value As Object, Optional DefValue As Double = 0) As Double
        Return If(IsNull(Value) OrElse Not IsNumeric(Value), DefValue, CDbl(Value))
    End Function

    Friend Function NZDate(Value As Object, Optional DefValue As Date = Nothing) As Date
        Return If(IsNull(Value) OrElse Not IsDate(Value), DefValue, CDate(Value))
    End Function

    Friend Function NZBool(Value As Object, Optional DefValue As Boolean = False) As Boolean
        If IsNull(Value) Then Return DefValue
        Dim b As Boolean
        If TypeOf Value Is Boolean OrElse IsNumeric(Value) Then Return CBool(Value)
        Return If(Boolean.TryParse(CStr(Value), b), b, DefValue)
    End Function

    ''' <summary>
    ''' Gives Value as a SQL literal of the type: 'text', N'text', dates in ISO form, numbers in the
    ''' invariant culture, a function expression as it is. Nothing, and an empty date or number, give
    ''' NULL; text that is not a date or number is quoted as it is for the database to judge.
    ''' </summary>
    Friend Function SQLQuotes(Value As Object, Type As DBType) As String
        If IsNull(Value) Then Return "NULL"
        Dim s As String = CStr(Value)
        Select Case Type
            Case DBType.DBFunction
                Return s
            Case DBType.DBNumeric
                If Trim(s) = "" Then Return "NULL"
                If IsNumeric(Value) Then Return CDbl(Value).ToString(CultureInfo.InvariantCulture)
            Case DBType.DBDate, DBType.DBDateTime, DBType.DBShortDateTime
                If Trim(s) = "" Then Return "NULL"
                If IsDate(Value) Then
                    s = CDate(Value).ToString(If(Type = DBType.DBDate, "yyyy-MM-dd", If(Type = DBType.DBDateTime, "yyyy-MM-ddTHH:mm:ss", "yyyy-MM-ddTHH:mm:00")), CultureInfo.InvariantCulture)
                End If
        End Select
        Return IIf(Type = DBType.DBStringN, "N'", "'") & Replace(s, "'", "''") & "'"
    End Function
End Module
