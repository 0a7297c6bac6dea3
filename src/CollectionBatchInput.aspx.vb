Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Reflection
Imports FarPoint.Web.Spread
Imports iControls
Imports System.Data.SqlClient
Imports BizCubeMain
Imports IGWebAppSecure.Main
Imports System.Web
Imports System.Web.SessionState
Imports System.Data
Imports System.Dynamic

Partial Public Class CollectionBatchInput
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Target number of grid rows kept for each login; LoadData tops the stored rows up to this
    ''' count before showing them.
    ''' </summary>
    Private InputNoOfRows As Integer = 50
    ''' <summary>
    ''' Set on every request in Page_Load and then used in the WHERE clause, in the inserted
    ''' placeholder rows and as the login passed to the processing procedure.
    ''' </summary>
    Private MyLoginID As Integer
    ''' <summary>
    ''' The message label is cleared on each request, but the grid is loaded only on the first
    ''' request; later reloads come from the refresh path or from submit.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        MyLoginID = GetCurrentLoginID()
        lblMsg.Text = ""
        If Not IsPostBack Then LoadData()
    End Sub
    ''' <summary>
    ''' Refresh is passed negated as the last argument of PopulateSpread, so a reload calls it with
    ''' False where the first load calls it with True.
    ''' </summary>
    Private Sub LoadData(Optional Refresh As Boolean = False)
        Dim tblData As New Data.DataTable
        Dim tblColMap As New Data.DataTable
        Dim ErrDetails As String = ""

        Dim ColList As String = ""
        Dim ColNames As String = ""
        Dim KeyCols As String = ""
        ' Fills tblColMap and ColList for the Coll/Input module; ColList becomes the SELECT list
        ' used below.
        GetModuleTableColsAndNames(tblColMap, "Coll", "Input", ColList, False, ErrDetails)
        'If no columns are found, no further processing is required as
        'nothing will be displayed and an error will be shown. If columns
        'are found, display the existing data
        If Len(ColList) > 0 Then
            Dim WhereClause = "InputByLoginID=" & MyLoginID

            ' NZInt turns a null or failed count into 0, which then inserts the full InputNoOfRows
            ' rows.
            Dim RowCt As Integer = NZInt(ExecSQLScalar("SELECT COUNT(*) FROM vwPNCCollBatchInput WHERE " & WhereClause, 240, False, ErrDetails), 0)
            ' Example: with 12 existing rows, the number list runs from 1 to 38, so 38 rows
            ' carrying only this login ID are inserted and the total reaches 50.
            If RowCt < InputNoOfRows Then
                'There is not enough rows, add some missing rows
                ExecSQLNonQuery("INSERT INTO tblPNCCollectionBatchInput (InputByLoginID) SELECT " & MyLoginID &
                                      " FROM [dbo].[tfMain_GenNumberList](1," & InputNoOfRows - RowCt & ")",
                                 240, False, ErrDetails)
            End If
            ' Ordering by RowID keeps the rows in the same grid order across reloads.
            ExecSQLDR("SELECT " & ColList & " FROM vwPNCCollBatchInput WHERE " & WhereClause & " ORDER BY RowID", tblData, 240, False, ErrDetails)
            ' The grid is filled only when both data rows and a column map exist; otherwise it is
            ' hidden.
            If tblData.Rows.Count > 0 And tblColMap.Rows.Count > 0 Then
                PopulateSpread(fpsItemDetails, tblColMap, tblData, "Edit", ColNames, KeyCols, "Arial", 9,
                                      8, Not Refresh)
                fpsItemDetails.ActiveSheetView.DefaultRowHeight = 25
                fpsItemDetails.ActiveSheetView.RowHeader.Visible = False
                ' Emits ColNames and KeyCols as JavaScript arrays so client script can map grid
                ' columns to database fields and keys.
                ScriptManager.RegisterStartupScript(Me.Page, Me.Page.GetType(), "dbVars", vbCrLf &
                          "var dbCols = [" & ColNames & "];" & vbCrLf &
                          "var dbKeys = [" & KeyCols & "];" & vbCrLf, True)
            Else
                fpsItemDetails.Visible = False
            End If
        End If
        'Display error message if any
        If Len(ErrDetails) > 0 Then
            ' Backslashes are escaped before single quotes; in the reverse order the backslash
            ' added before each quote would itself be doubled, breaking the string literal passed
            ' to ajaxError.
            ClientScript.RegisterClientScriptBlock(Me.Page.GetType(), "Err", "ajaxError('" & Replace(Replace(ErrDetails, "\", "\\"), "'", "\'") & "');", True)
        End If
    End Sub
    ''' <summary>
    ''' Used as a refresh trigger: when the hidden field holds 1 it is cleared, so the next update
    ''' is not treated as a refresh, and e.Handled marks the command as handled.
    ''' </summary>
    Private Sub fpsItemDetails_UpdateCommand(sender As Object, e As SpreadCommandEventArgs) Handles fpsItemDetails.UpdateCommand
        If NZInt(hRefresh.Value) = 1 Then   'Is it refresh request?
            hRefresh.Value = ""
            LoadData(True)
            e.Handled = True
        End If
    End Sub
    ''' <summary>
    ''' Runs the batch processing procedure for this login and reads its two OUTPUT values back
    ''' through a final SELECT.
    ''' </summary>
    Protected Sub btnSubmit_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSubmit.Click
        'Process batch input into tblPNCCollection
        Dim tblData As Data.DataTable = Nothing
        Dim SQLStmt As String = "DECLARE @RowsProcessed int, @ReturnMsg nvarchar(800);" & vbCrLf &
                "EXEC dbo.spPNC_ProcessCollInput " & MyLoginID & ",@RowsProcessed OUTPUT, @ReturnMsg OUTPUT;" & vbCrLf &
                "SELECT @RowsProcessed AS RowsProcessed, @ReturnMsg AS ReturnMsg;"
        If ExecSQLDR(SQLStmt, tblData) > 0 Then
            lblMsg.Text = NZStr(tblData.Rows(0)("ReturnMsg"), "")
            If Len(lblMsg.Text) > 0 Then
                ' Both branches prefix the processed row count, which defaults to 0 when null; the
                ' procedure's message is appended only when it is non-empty.
                lblMsg.Text = NZInt(tblData.Rows(0)("RowsProcessed"), 0) & " processed successfully, return msg: " & lblMsg.Text
            Else
                lblMsg.Text = NZInt(tblData.Rows(0)("RowsProcessed"), 0) & " processed successfully"
            End If
        End If
        ' Reloads after processing so the grid shows the rows as they stand after the procedure
        ' ran.
        LoadData(True)
    End Sub
End Class
''' <summary>
''' Serves per-cell edits from the grid: it saves one field of one row and returns that row as JSON.
''' </summary>
Public Class CollectionBatchInputHandler
    Implements IHttpHandler, IReadOnlySessionState

    Public Sub ProcessRequest(context As HttpContext) Implements IHttpHandler.ProcessRequest
        Dim fd, FieldName, FieldType, ItemDBColList As String
        Dim SQLStr As String = String.Empty
        Dim tblData As DataSet = Nothing
        Dim ddJSONRet As Object
        Dim LoginID As Integer = GetCurrentLoginID()
        ' Requests with no current login get a NoAccess result and nothing is written.
        If LoginID <= 0 Then
            SendJSON(ResultCodes.NoAccess_NoLogin, "Not logged in")
            Exit Sub
        End If
        ' FN is the field name, FD the new value and RowID the row being edited; a missing RowID
        ' becomes 0 through NZInt.
        FieldName = context.Request("FN")
        fd = context.Request("FD")
        Dim RowID As Integer = NZInt(context.Request("RowID"))

        ItemDBColList = GetModuleTableDBColNames("Coll", "Input")
        FieldType = GetModuleFieldUpdateDBType("Coll", "Input", FieldName)
        ' The configured update type of the field chooses how the value is quoted; date types are
        ' first normalised by PreProcessDateStr, and any unlisted type is quoted as DBStringN.
        Select Case LCase(FieldType)
            Case "string"
                fd = SQLQuotes(fd, DBType.DBString)
            Case "date"
                fd = SQLQuotes(PreProcessDateStr(fd), DBType.DBDate)
            Case "datetime"
                fd = SQLQuotes(PreProcessDateStr(fd), DBType.DBDateTime)
            Case "shortdatetime"
                fd = SQLQuotes(PreProcessDateStr(fd), DBType.DBShortDateTime)
            Case "numeric"
                fd = SQLQuotes(fd, DBType.DBNumeric)
            Case "function"
                fd = SQLQuotes(fd, DBType.DBFunction)
            Case Else
                fd = SQLQuotes(fd, DBType.DBStringN)
        End Select
        ' A single batch runs the update, then selects the success flag and message, then selects
        ' the row named by @RefreshRowID.
        SQLStr = "DECLARE @Success bit, @RefreshRowID int, @ReturnMsg nvarchar(800);" & vbCrLf &
            "EXEC dbo.spPNC_UpdateCollInput " & RowID & "," & SQLQuotes(FieldName, DBType.DBStringN) & "," & fd & "," & LoginID &
            ", @Success OUTPUT, @RefreshRowID OUTPUT, @ReturnMsg OUTPUT;" & vbCrLf &
            "SELECT @Success AS Success, @ReturnMsg AS ReturnMsg; SELECT " & ItemDBColList & " FROM vwPNCCollBatchInput WHERE RowID=@RefreshRowID;"

        ' Two result tables are expected, the status and the refreshed row; any other count is
        ' reported as a failure.
        If ExecSQLDR(SQLStr, tblData) = 2 Then
            Dim RetTbl As Data.DataTable = tblData.Tables(0)
            Dim DetailsTbl As Data.DataTable = tblData.Tables(1)
            ddJSONRet = New ExpandoObject
            ddJSONRet.RetInfo = ""
            ddJSONRet.Tbl = New JSONRetTbl(DetailsTbl)
            ' The refreshed row table is sent back both on success and as InvalidInput when the
            ' procedure reports failure.
            If NZBool(RetTbl.Rows(0)("Success")) Then
                SendJSON_Dynamic(ResultCodes.Success, NZStr(RetTbl.Rows(0)("ReturnMsg"), ""), ddJSONRet)
            Else
                SendJSON_Dynamic(ResultCodes.InvalidInput, NZStr(RetTbl.Rows(0)("ReturnMsg"), ""), ddJSONRet)
            End If
        Else
            SendJSON(ResultCodes.Failed, "Update failed")
        End If
    End Sub
    ''' <summary>
    ''' Example: "15" becomes "15" plus the abbreviated current month and the current year; a 5- or
    ''' 6-character value gets the current year appended; either result is used only if IsDate
    ''' accepts it.
    ''' </summary>
    Private Function PreProcessDateStr(StrDate As String) As String
        ' CleanDateStr works ByRef, so StrDate is cleaned in place.
        CleanDateStr(StrDate)
        If Not IsDate(StrDate) Then
            If Len(StrDate) = 5 Or Len(StrDate) = 6 Then
                'May be this is a dd-MMM date, check if passing current year helps
                Dim TryStr As String = StrDate & " " & Now.Year
                If IsDate(TryStr) Then Return TryStr
            ElseIf Len(StrDate) < 5 And IsNumeric(StrDate) Then
                Dim TryStr As String = StrDate & " " & MonthName(Now.Month, True) & " " & Now.Year
                If IsDate(TryStr) Then Return TryStr
            End If
        End If
        ' Returns the cleaned text even when no completion made it a valid date.
        Return StrDate
    End Function
    Private Sub CleanDateStr(ByRef InputStr As String)
        'Get rid of extra stuff before storing date strings
        If Len(InputStr) > 0 Then
            ' Longer tokens come first, such as Monday before Mon and CrLf before Cr and Lf, so a
            ' full match is removed instead of leaving a fragment such as "day".
            Dim Separators() As String = Split("Monday|Mon|Tuesday|Tue|Wednesday|Wed|" &
                                               "Thursday|Thu|Friday|Fri|Saturday|Sat|Sunday|Sun|<br>|<br />|" & vbCrLf & "|" &
                                               vbCr & "|" & vbLf & "|,|  ", "|")
            For j As Integer = LBound(Separators) To UBound(Separators)
                ' vbTextCompare makes the removal case-insensitive.
                InputStr = Replace(InputStr, Separators(j), "", 1, -1, vbTextCompare)
                If Len(InputStr) <= 0 Then Exit For
            Next j
            InputStr = Trim(InputStr)
        End If
    End Sub
    ''' <summary>
    ''' False means a new handler instance is used for each request.
    ''' </summary>
    Public ReadOnly Property IsReusable() As Boolean Implements IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property
End Class
