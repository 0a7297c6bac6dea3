Imports System.Web

Module modJSON
    ''' <summary>
    ''' Success must stay negative. SendJSON treats any value of 0 or more as a failure and replies
    ''' with status 403.
    ''' </summary>
    Enum ResultCodes
        Success = -1
        NoAccess = 1
        NoAccess_NoLogin = 2
        InvalidInput = 3
        Failed = 4
        Custom = 10000
    End Enum

    Private Class JSONResult
        Public RetVal As Integer
        Public RetMsg As String
        Public RetData As String
    End Class
    Private Class JSONResult2
        Public RetVal As Integer
        Public RetMsg As String
        Public RetData As Dynamic.ExpandoObject
    End Class

    ''' <summary>
    ''' With ClearContentAndEnd, anything already buffered is dropped and Response.End stops the
    ''' request after the write, so code after the call does not run.
    ''' </summary>
    Sub SendJSON(RetVal As ResultCodes, RetMsg As String, Optional RetData As String = "", Optional ClearContentAndEnd As Boolean = False, Optional LogJSONErr As Boolean = True)
        If ClearContentAndEnd Then HttpContext.Current.Response.ClearContent()

        Dim strJSON As String = GetJSONStr(RetVal, RetMsg, RetData)
        ' Failure codes get status 403. TrySkipIisCustomErrors keeps IIS from replacing the JSON
        ' body with its own error page. Unless LogJSONErr is False, the request parameters are also
        ' written to the JSONError request log.
        If RetVal >= 0 Then ' ajax failure, not successful
            HttpContext.Current.Response.StatusCode = 403
            HttpContext.Current.Response.StatusDescription = RetVal & ":" & "JSON AJAX Error"
            HttpContext.Current.Response.TrySkipIisCustomErrors = True
            If LogJSONErr Then LogRequestParamAllKeys("JSONError", strJSON)
        End If
        HttpContext.Current.Response.ContentType = "application/json"
        HttpContext.Current.Response.AppendHeader("charset", "UTF-8")
        HttpContext.Current.Response.Write(strJSON)
        If ClearContentAndEnd Then HttpContext.Current.Response.End()
    End Sub

    ''' <summary>
    ''' Wraps the result as {"d":{RetVal, RetMsg, RetData}}. RetData stays a string, so the client
    ''' receives it as a JSON string value, not as parsed data.
    ''' </summary>
    Private Function GetJSONStr(RetVal As Integer, RetMsg As String, RetData As String) As String
        Dim objResultWriter As New JsonFx.Json.JsonWriter()
        Dim objJSONResult As New JSONResult()
        objJSONResult.RetVal = RetVal
        objJSONResult.RetMsg = RetMsg
        objJSONResult.RetData = RetData

        ' NOTE: must surround by JSON object tags or will lead to infinite loop in data/proxy on client side ajax call
        Return "{""d"":" & objResultWriter.Write(objJSONResult) & "}"
    End Function

    ''' <summary>
    ''' RetData ends up in an ExpandoObject field, so it must be an ExpandoObject or Nothing. Any
    ''' other type fails on the assignment in GetJSONStr.
    ''' </summary>
    Sub SendJSON_Dynamic(RetVal As ResultCodes, RetMsg As String, ByRef RetData As Object, Optional ClearContentAndEnd As Boolean = False, Optional LogJSONErr As Boolean = True)
        ' for sending data back that needs to be dynamic (e.g. dynamic record detail data)
        If ClearContentAndEnd Then HttpContext.Current.Response.ClearContent()

        ' RetData is typed Object, so this resolves to the ExpandoObject overload below, not the
        ' string one.
        Dim strJSON As String = GetJSONStr(RetVal, RetMsg, RetData)
        If RetVal >= 0 Then ' ajax failure, not successful
            HttpContext.Current.Response.StatusCode = 403
            HttpContext.Current.Response.StatusDescription = RetVal & ":" & "JSON AJAX Error"
            HttpContext.Current.Response.TrySkipIisCustomErrors = True
            ' Unlike SendJSON, a not-logged-in reply is not written to the request log.
            If LogJSONErr And RetVal <> ResultCodes.NoAccess_NoLogin Then LogRequestParamAllKeys("JSONError", strJSON)
        End If
        HttpContext.Current.Response.ContentType = "application/json"
        HttpContext.Current.Response.AppendHeader("charset", "UTF-8")
        HttpContext.Current.Response.Write(strJSON)
        If ClearContentAndEnd Then HttpContext.Current.Response.End()
    End Sub

    Private Function GetJSONStr(RetVal As Integer, RetMsg As String, ByRef RetData As Object) As String
        Dim objResultWriter As New JsonFx.Json.JsonWriter
        Dim objJSONResult As New JSONResult2
        objJSONResult.RetVal = RetVal
        objJSONResult.RetMsg = RetMsg
        objJSONResult.RetData = RetData

        ' NOTE: must surround by JSON object tags or will lead to infinite loop in data/proxy on client side ajax call
        Return "{""d"":" & objResultWriter.Write(objJSONResult) & "}"
    End Function

    ''' <summary>
    ''' Gives the bare JSON with no {"d":...} wrapper, unlike GetJSONStr.
    ''' </summary>
    Function GetJSONStr_Raw(Obj As Object) As String
        ' use me to make Dictionary object or anything else "raw" into JSON string equivalent, for comparison for example via below
        ' used to compare server side to client side object (via JSON stringify for latter)
        ' warning: make sure not doing this for potentially sensitive objects, this will Write it out to a string

        Dim objResultWriter As New JsonFx.Json.JsonWriter
        Return objResultWriter.Write(Obj)
    End Function

    ''' <summary>
    ''' Tests whether Obj can be serialized, not whether it is JSON text. Returns True when JsonFx
    ''' writes Obj without throwing and False on any error. The written string is discarded.
    ''' </summary>
    Function IsValidJSONStr(Obj As Object) As Boolean
        On Error GoTo L0
        Dim objResultWriter As New JsonFx.Json.JsonWriter
        Dim strTemp As String = objResultWriter.Write(Obj)
        Return True
L0:
        Return False
    End Function

    ''' <summary>
    ''' Holds a table as one dictionary per row, keyed by column name. A Nothing table gives an
    ''' empty Rows list.
    ''' </summary>
    Friend Class JSONRetTbl
        ' if you want no paging
        ' - pass objJSONRetTbl.Rows as RetData to SendJSON
        Public Rows As List(Of Dictionary(Of String, Object))
        Sub New(ByRef DT As DataTable, Optional StripInvalidJSONData As Boolean = False)
            If StripInvalidJSONData Then
                Rows = GetDataRows_StripInvalidJSONData(DT)
            Else
                Rows = GetDataRows(DT)
            End If

        End Sub

    End Class
    Friend Class JSONRetTbl_Paging
        ' if you want paging, make instance of this class and pass:
        ' objJSONRetTbl_Paging.Rows as RetData to SendJSON and objJSONRetTbl_Paging.TotRows as RetDataEx to a SendJSON_RetEx variant
        Public PgSize As Integer
        Public CurPage As Integer
        Public TotRows As Integer
        Public Rows As List(Of Dictionary(Of String, Object))
        ''' <summary>
        ''' Rows is not cut to PageSize here; it holds every row of DT. PageSize, CurrentPage and
        ''' TotalRows are stored exactly as given.
        ''' </summary>
        Sub New(ByRef DT As DataTable, PageSize As Integer, CurrentPage As Integer, TotalRows As Integer, Optional StripInvalidJSONData As Boolean = False)
            If StripInvalidJSONData Then
                Rows = GetDataRows_StripInvalidJSONData(DT)
            Else
                Rows = GetDataRows(DT)
            End If
            PgSize = PageSize
            CurPage = CurrentPage
            TotRows = TotalRows
        End Sub
        ''' <summary>
        ''' This overload leaves PgSize, CurPage and TotRows at 0.
        ''' </summary>
        Sub New(ByRef DT As DataTable, Optional StripInvalidJSONData As Boolean = False)
            ' this is special way to handle loading all data in a paging required json object, so page can exist and do client side pager, need to know where to send to if exceeds min/max page range
            If StripInvalidJSONData Then
                Rows = GetDataRows_StripInvalidJSONData(DT)
            Else
                Rows = GetDataRows(DT)
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Nothing gives an empty list. Cell values are copied as they are, so nulls arrive as
    ''' DBNull.Value. A table of 2 rows by 3 columns gives 2 dictionaries of 3 keys each.
    ''' </summary>
    Friend Function GetDataRows(ByRef DT As DataTable) As List(Of Dictionary(Of String, Object))
        Dim retRows As New List(Of Dictionary(Of String, Object))
        Dim row As Dictionary(Of String, Object)
        Dim DR As DataRow
        Dim DC As DataColumn

        If Not DT Is Nothing Then
            For Each DR In DT.Rows
                row = New Dictionary(Of String, Object)()
                For Each DC In DT.Columns
                    row.Add(DC.ColumnName, DR(DC))
                Next
                retRows.Add(row)
            Next

        End If
        Return retRows
    End Function
    ''' <summary>
    ''' Each cell is serialized once as a test before it is added, which costs one extra write per
    ''' cell. A failing cell is replaced by a message naming its column, and the rest of the row is
    ''' kept.
    ''' </summary>
    Friend Function GetDataRows_StripInvalidJSONData(ByRef DT As DataTable) As List(Of Dictionary(Of String, Object))
        ' special function to fill in an Invalid JSON string error message if a given item can not be written out to JSON
        ' mostly for MaintTbl_MaintVW items
        Dim retRows As New List(Of Dictionary(Of String, Object))
        Dim row As Dictionary(Of String, Object)
        Dim DR As DataRow
        Dim DC As DataColumn

        If Not DT Is Nothing Then
            For Each DR In DT.Rows
                row = New Dictionary(Of String, Object)()
                For Each DC In DT.Columns
                    If IsValidJSONStr(DR(DC)) Then
                        row.Add(DC.ColumnName, DR(DC))
                    Else
                        ' Invalid for some reason
                        row.Add(DC.ColumnName, "- Err. retrieving JSON data for field " & DC.ColumnName & ", please check with support -")
                    End If

                Next
                retRows.Add(row)
            Next

        End If
        Return retRows
    End Function

    ''' <summary>
    ''' XO must be castable to IDictionary(Of String, Object), as an ExpandoObject is. Otherwise On
    ''' Error Resume Next skips the removal silently. A missing name does nothing.
    ''' </summary>
    Friend Sub RemoveProperty(ByRef XO As Object, RemovePropertyName As String)
        ' used to remove a given property of an expando object before conversion to JSON to prevent from beng sent back to the client
        On Error Resume Next
        If CType(XO, IDictionary(Of String, Object)).ContainsKey(RemovePropertyName) Then
            CType(XO, IDictionary(Of String, Object)).Remove(RemovePropertyName)
        End If
    End Sub


    ''' <summary>
    ''' Returns False both for a missing name and for an object that is not a string-keyed
    ''' dictionary.
    ''' </summary>
    Friend Function HasProperty(ByRef XO As Object, PropertyName As String) As Boolean
        On Error GoTo L0
        If CType(XO, IDictionary(Of String, Object)).ContainsKey(PropertyName) Then
            Return True
        End If
L0:
        Return False
    End Function
    ''' <summary>
    ''' A missing name throws inside Item and lands in the handler. The result is then False, an
    ''' error is logged, and PropertyVal keeps its previous value.
    ''' </summary>
    Friend Function GetProperty(ByRef XO As Object, PropertyName As String, ByRef PropertyVal As String) As Boolean
        ' NOTE: PropertyVal is passed via ByRef for performance reasons (to avoid a string copy when passing larger strings)
        ' performance improvement may be negligible but Properties may be large html strings for example etc.
        On Error GoTo L0
        PropertyVal = CStr(CType(XO, IDictionary(Of String, Object)).Item(PropertyName))
        Return True
L0:
        ModuleLog("GetProperty (1) Err " & Err.Number & ": " & Err.Description, SeverityLvl.ErrorNotify, True)
        Return False
    End Function
    ''' <summary>
    ''' Returns "" on any failure, so an empty value and a missing name look the same. Use the
    ''' Boolean overload to tell them apart.
    ''' </summary>
    Friend Function GetProperty(ByRef XO As Object, PropertyName As String) As String
        On Error GoTo L0
        Return CStr(CType(XO, IDictionary(Of String, Object)).Item(PropertyName))
L0:
        ModuleLog("GetProperty (2) Err " & Err.Number & ": " & Err.Description, SeverityLvl.ErrorNotify, True)
        Return ""
    End Function

    ''' <summary>
    ''' Reads the raw body when Request.Form has no data field. Any error, including a body over
    ''' Integer.MaxValue bytes, yields an empty collection, so Item("data") then gives Nothing. An
    ''' empty body also gives an empty collection.
    ''' </summary>
    Friend Function GetPOSTParams_IECrossDomain_BugFix(Req As HttpRequest) As Specialized.NameValueCollection
        On Error GoTo L0
        Dim intLen As Integer = CInt(Req.InputStream.Length)
        Dim bytes(intLen - 1) As Byte
        Req.InputStream.Read(bytes, 0, intLen)

        Dim strPost As String = System.Text.Encoding.UTF8.GetString(bytes)

        Return HttpUtility.ParseQueryString(strPost)
L0:
        Return New Specialized.NameValueCollection()
    End Function

    ''' <summary>
    ''' Parses the posted data field once per request and caches it in context.Items("WebPartData").
    ''' Later calls in the same request reuse the cached value.
    ''' </summary>
    Friend Function PreprocessWebPart(ByRef context As HttpContext, ByRef Data As Object, Optional WebPartOnly As Boolean = True) As Boolean
        ' pre-process data / get web part obj if no cached item: for cases when access to web part comes as a json query via ajax get, not page load
        ' NOTE: ByRef data passed by reference for performance reasons only
        ' Warning:  can not use "using" here as compiles all the above into single line rather than multi-line w/ catches
        ' note: can not clone json objects bc they contain weird pascal case member name fields for special types, need to do this
        Data = context.Items("WebPartData")
        If Not Data Is Nothing Then
            Return True ' this web part has already been processed and cached (e.g. if multiple web parts on page)
        End If

        ' Without a WebPartID, a NoAccess reply (403) is written and False is returned. The
        ' response is not ended, so the caller must stop on False.
        If WebPartOnly AndAlso Len(NZStr(context.Items("WebPartID"), "")) <= 0 Then
            SendJSON(ResultCodes.NoAccess, "AJAX Error", "")
            Data = Nothing
            Return False
        End If


        Dim objResultReader As New JsonFx.Json.JsonReader()

        ' No data form field, so fall back to reading the raw body.
        If context.Request.Form("data") Is Nothing Then
            ' case when posted from IE cross domain, when it re-interprets it as an old IE actionless submit query
            Try
                Data = objResultReader.Read(GetPOSTParams_IECrossDomain_BugFix(context.Request).Item("data"))
            Catch ex As Exception
                ModuleLog("modJSON.PreprocessWebPart GetPOSTParams_IECrossDomain_BugFix Err: " & ex.Message, SeverityLvl.ErrorNotify, False)
            End Try
        Else
            Try
                Data = objResultReader.Read(context.Request.Form("data"))
            Catch ex As Exception
                ModuleLog("modJSON.PreprocessWebPart Err: " & ex.Message, SeverityLvl.ErrorNotify, False)
            End Try

        End If

        ' A parse error is only logged. Data stays Nothing and True is still returned, so callers
        ' must test Data. A cached Nothing does not count as a hit, so a later call parses again.
        context.Items("WebPartData") = Data

        Return True
    End Function

    ''' <summary>
    ''' Returns the raw data string without parsing it. Returns "" when there is no WebPartID or
    ''' reading fails, and Nothing when the raw-body fallback has no data field.
    ''' </summary>
    Friend Function GetWebPartReqData(ByRef context As HttpContext) As String
        ' grab webpart req data if it passed via a dynamic get query (that OrgSec validated would have already grabbed the data object from) 
        ' or if happens to be a post - but don't want to reserialize from JSON etc, as only usually cost you like 1 or 2 more params
        Dim strData As String = ""

        If Len(NZStr(context.Items("WebPartID"), "")) <= 0 Then
            Return ""
        End If

        If context.Request.Form("data") Is Nothing Then
            ' case when posted from IE cross domain, when it re-interprets it as an old IE actionless submit query
            Try
                strData = GetPOSTParams_IECrossDomain_BugFix(context.Request).Item("data")
            Catch ex As Exception
                ModuleLog("modJSON.GetWebPartReqData GetPOSTParams_IECrossDomain_BugFix Err: " & ex.Message, SeverityLvl.ErrorNotify, False)
                Return ""
            End Try
        Else
            Try
                strData = context.Request.Form("data")
            Catch ex As Exception
                ModuleLog("modJSON.GetWebPartReqData Err: " & ex.Message, SeverityLvl.ErrorNotify, False)
                Return ""
            End Try

        End If

        Return strData
    End Function

End Module
