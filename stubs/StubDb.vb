' Database access shared by the stand-ins below: the "CydeVio" connection through the provider that
' web.config names for it, every value passed as a parameter (@p0, @p1, ...).
Imports System.Configuration
Imports System.Data.Common

''' <summary>
''' Scalar returns Table's first cell or Nothing; NullIfEmpty makes empty text Nothing, which Table
''' binds as DBNull.
''' </summary>
Friend Module StubDb
    Function Table(Sql As String, ParamArray Args() As Object) As DataTable
        Dim cs = ConfigurationManager.ConnectionStrings("CydeVio")
        Using cn = DbProviderFactories.GetFactory(cs.ProviderName).CreateConnection()
            cn.ConnectionString = cs.ConnectionString
            cn.Open()
            Using cmd = cn.CreateCommand()
                cmd.CommandText = Sql
                For i = 0 To Args.Length - 1
                    Dim p = cmd.CreateParameter()
                    p.ParameterName = "p" & i
                    p.Value = If(Args(i), DBNull.Value)
                    cmd.Parameters.Add(p)
                Next
                Dim DT As New DataTable
                Using r = cmd.ExecuteReader()
                    DT.Load(r)
                End Using
                Return DT
            End Using
        End Using
    End Function

    Function Scalar(Sql As String, ParamArray Args() As Object) As Object
        Dim DT = Table(Sql, Args)
        Return If(DT.Rows.Count > 0 AndAlso DT.Columns.Count > 0, DT.Rows(0)(0), Nothing)
    End Function

    Function NullIfEmpty(s As String) As Object
        Return If(String.IsNullOrEmpty(s), Nothing, s)
    End Function
End Module
