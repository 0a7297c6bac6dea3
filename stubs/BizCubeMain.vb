' Stand-in for BizCubeMain: the column metadata of a module's table (tblMainModuleCols in the
' application's database) and the filling of a spread from it.
Imports FarPoint.Web.Spread

Public Module BizCubeMain
    ''' <summary>Fills ColMap with the metadata rows in display order and ColList with their DB column names.</summary>
    Public Sub GetModuleTableColsAndNames(ByRef ColMap As DataTable, ModuleName As String, TableName As String, ByRef ColList As String,
                                          IncludeHidden As Boolean, ByRef ErrDetails As String)
        Try
            ColMap = Table("SELECT DBColName, DisplayName, UpdateDBType, IsKey FROM tblMainModuleCols WHERE Module=@p0 AND TableName=@p1 ORDER BY DispOrder", ModuleName, TableName)
            ColList = String.Join(",", ColMap.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("DBColName"))))
        Catch ex As Exception
            ErrDetails &= ex.Message
        End Try
    End Sub

    Public Function GetModuleTableDBColNames(ModuleName As String, TableName As String) As String
        Dim ColMap As DataTable = Nothing, ColList As String = "", Err As String = ""
        GetModuleTableColsAndNames(ColMap, ModuleName, TableName, ColList, False, Err)
        Return ColList
    End Function

    Public Function GetModuleFieldUpdateDBType(ModuleName As String, TableName As String, FieldName As String) As String
        Dim v = Scalar("SELECT UpdateDBType FROM tblMainModuleCols WHERE Module=@p0 AND TableName=@p1 AND LOWER(DBColName)=LOWER(@p2)", ModuleName, TableName, FieldName)
        Return If(v Is Nothing OrElse IsDBNull(v), "", CStr(v))
    End Function

    ''' <summary>
    ''' Shows Data in the spread's sheet, one column per ColMap row (a column with no update type, or a
    ''' key, is read-only), and gives the DB column names and key columns as JavaScript array items.
    ''' Mode "Edit" makes the cells editable. With SetColumns False an already set up sheet keeps its columns.
    ''' </summary>
    Public Sub PopulateSpread(Spread As FpSpread, ColMap As DataTable, Data As DataTable, Mode As String, ByRef ColNames As String,
                              ByRef KeyCols As String, FontName As String, FontSize As Integer, ColWidthPerChar As Integer, SetColumns As Boolean)
        Dim S = Spread.ActiveSheetView
        If SetColumns Or S.Headers.Count = 0 Then
            S.Headers.Clear() : S.Locked.Clear() : S.ColWidths.Clear()
            For Each r As DataRow In ColMap.Rows
                S.Headers.Add(CStr(r("DisplayName")))
                S.Locked.Add(CBool(r("IsKey")) OrElse IsDBNull(r("UpdateDBType")))
                S.ColWidths.Add(Math.Max(8, Len(CStr(r("DisplayName")))) * ColWidthPerChar)
            Next
            Spread.Font.Name = FontName
            Spread.Font.Size = FontUnit.Point(FontSize)
        End If
        S.Editable = (Mode = "Edit")
        S.Data = Data
        ColNames = String.Join(",", ColMap.Rows.Cast(Of DataRow).Select(Function(r) "'" & CStr(r("DBColName")) & "'"))
        KeyCols = String.Join(",", ColMap.Rows.Cast(Of DataRow).Where(Function(r) CBool(r("IsKey"))).Select(Function(r) "'" & CStr(r("DBColName")) & "'"))
    End Sub
End Module
