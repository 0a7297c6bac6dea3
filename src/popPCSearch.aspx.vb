Imports System.Web.UI.WebControls

Partial Public Class WebForm1
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Rebuilt on every request, either by Page_Load on postback or by LoadData, so the paging
    ''' click handlers always find it set before they run, since Load fires before control events.
    ''' </summary>
    Dim DGP As DGPaging2
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' UpdateUI runs first so the date controls get their format and the dropdowns are filled
    ''' before any data is loaded.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        UpdateUI()
        ' A first visit or a non-empty hRefresh loads every pledge with no filter. Other postbacks
        ' rebuild the pager from the WHERE text saved in ViewState, so paging keeps to the last
        ' search.
        If Len(hRefresh.Value) > 0 Or Not IsPostBack Then
            LoadData()
        Else
            DGP = New DGPaging2(dgPledges, pnlPaging, lblNoRecords) With {.strFields = "*", .strFrom = " vwCtcPledges ", .strWhere = ViewState("Where"), .strKeyField = " PHID", .strOrderBy = "PHID DESC"}
        End If
    End Sub

    ''' <summary>
    ''' FilterSQL is a run of clauses each starting with " AND ". The grid is bound once from a
    ''' plain SELECT, and then the same filter is handed to DGPaging2, which generates the paged
    ''' grid and its page list.
    ''' </summary>
    Private Sub LoadData(Optional ByVal FilterSQL As String = Nothing, _
                            Optional ByVal PagingOpt As DGPaging2.Paging = DGPaging2.Paging.RegenPagingOnly)

        'FilterSQL e.g: AND ID=5
        Dim StrSQL1 As String = ""
        Dim strFilter As String = ""
        Dim strFilter1 As String = ""
        Dim strOptSelects As String = ""
        Dim SearchString As String = ""

        'Base SQL is same
        StrSQL1 = "SELECT * FROM vwCtcPledges "

        ' strOptSelects stays empty here, so strFilter is simply FilterSQL, or an empty string
        ' when no filter was passed.
        strFilter = strFilter & FilterSQL & strOptSelects

        'Replace the first Satisfied Condition
        SearchString = IIf(InStr(strFilter, "AND") <> 0, "AND", "OR")
        strFilter1 = Replace(strFilter, SearchString, " WHERE", 1, 1)
        strFilter = Replace(strFilter, SearchString, " ", 1, 1) 'Used for ProspectCount SQL

        StrSQL1 = StrSQL1 & strFilter1 & " ORDER BY ID DESC"

        'Declaration and Instance Creation
        Dim dt As New DataTable
        Dim Rowcount As Integer

        ' Binding an empty string in the other branch clears the rows from a previous search.
        If ExecSQLDR(StrSQL1, dt, 240, False, "") > 0 Then
            Rowcount = dt.Rows.Count
            dgPledges.DataSource = dt
            dgPledges.DataBind()
            lbtnSearchResult.Text = "Search Result: " & Rowcount & " Record(s) Found"
        Else
            lbtnSearchResult.Text = "Search Result: 0 Record(s) Found"
            dgPledges.DataSource = ""
            dgPledges.DataBind()
        End If

        'Create Instances of DG Paging
        DGP = New DGPaging2(dgPledges, pnlPaging, lblNoRecords)
        DGP.strFields = "*"
        DGP.strFrom = " vwCtcPledges "
        DGP.strWhere = strFilter
        ViewState("Where") = strFilter
        DGP.strKeyField = " PHID"
        DGP.strOrderBy = "PHID DESC"
        DGP.GenGrid(PagingOpt, False, -1)

        'Enable or disable paging panel based on number of pages
        pnlPaging.Visible = cmbPage.Items.Count > 1

        lblError.Text = ""
        lblError.Text = lbtnSearchResult.Text
    End Sub

    ''' <summary>
    ''' The date format is set on every request. Dropdowns are filled only on the first load, and
    ''' postbacks rely on view state to keep their items and selection.
    ''' </summary>
    Private Sub UpdateUI()
        dteFrom.xDateTimeFormatInfo = DTFI
        dteTo.xDateTimeFormatInfo = DTFI
        If Not Me.Page.IsPostBack Then
            Dim strSQL As String
            Dim dt As DataTable

            'Dropdown Lists
            strSQL = "SELECT LookupKey,Description FROM tblCtcLookup WHERE LookupCat='pledgeFund' ORDER BY DispOrder"

            dt = New DataTable
            If ExecSQLDR(strSQL, dt, 240, False, "") > 0 Then
                ddlFund.DataSource = dt
                ddlFund.DataBind()
            End If

            strSQL = "SELECT LookupKey,Description FROM tblCtcLookup WHERE LookupCat='pledgeStatus' ORDER BY DispOrder"

            dt = New DataTable
            If ExecSQLDR(strSQL, dt, 240, False, "") > 0 Then
                ddlPledgeStatus.DataSource = dt
                ddlPledgeStatus.DataBind()
            End If

        End If
    End Sub

    ''' <summary>
    ''' Each paging handler only changes the page on the pager built in Page_Load, which keeps the
    ''' saved filter.
    ''' </summary>
    Private Sub FirstPage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FirstPage.Click
        DGP.GenGrid(DGPaging2.Paging.GotoFirstPage, False, -1)
    End Sub

    Private Sub PrevPage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PrevPage.Click
        DGP.GenGrid(DGPaging2.Paging.GotoPrevPage, False, -1)
    End Sub

    Private Sub NextPage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles NextPage.Click
        DGP.GenGrid(DGPaging2.Paging.GotoNextPage, False, -1)
    End Sub

    Private Sub LastPage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LastPage.Click
        DGP.GenGrid(DGPaging2.Paging.GotoLastPage, False, -1)
    End Sub

    ''' <summary>
    ''' RegenGridOnly redraws the grid at the chosen page without rebuilding the page list.
    ''' </summary>
    Private Sub cmbPage_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbPage.SelectedIndexChanged
        DGP.GenGrid(DGPaging2.Paging.RegenGridOnly, False, -1)
    End Sub

    ''' <summary>
    ''' The page size must be set before GenGrid, because both the page list and the grid are
    ''' recalculated from it.
    ''' </summary>
    Private Sub ddlPageSize_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ddlPageSize.SelectedIndexChanged
        dgPledges.PageSize = ddlPageSize.SelectedValue
        DGP.GenGrid(DGPaging2.Paging.RegenPagingAndGrid, False, -1)
    End Sub

    ''' <summary>
    ''' Each filled search field adds one " AND ..." clause, and empty fields add nothing. Text
    ''' inputs pass through SQLQuotes before being joined into the SQL.
    ''' </summary>
    Private Sub btnSearch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSearch.Click
        Dim strSrch As String = String.Empty

        ' With relatives checked, the search matches every RoleID_A linked to the chosen role in
        ' tblCtcRelationships rather than the role itself, and grid column 4 is shown.
        If chkRelatives.Checked = True Then
            dgPledges.Columns(4).Visible = True
            strSrch = strSrch & IIf(NZInt(actbpPledgerName.RoleID, 0) > 0, " AND RoleID IN (SELECT RoleID_A FROM tblCtcRelationships WHERE RoleID_B = " & NZInt(actbpPledgerName.RoleID, 0) & ") ", "")
        Else
            strSrch = strSrch & IIf(NZInt(actbpPledgerName.RoleID, 0) > 0, " AND RoleID=" & NZInt(actbpPledgerName.RoleID, 0), "")
            dgPledges.Columns(4).Visible = False
        End If

        strSrch = strSrch & IIf(Len(dteFrom.Text) > 0, " AND FromDate >=" & SQLQuotes(dteFrom.xDate, DBType.DBDate), "")

        ' The upper bound is the day after the To date, so the whole To day is included. A To date
        ' of 5 Jan gives FromDate before 6 Jan 00:00.
        strSrch = strSrch & IIf(Len(dteTo.Text) > 0, " AND FromDate < DATEADD(dd, 1, CONVERT(DATETIME, " & SQLQuotes(dteTo.xDate, DBType.DBDate) & ", 102))", "")

        strSrch = strSrch & IIf(Len(Trim(ddlFund.SelectedValue)) > 0, " AND Fund=" & SQLQuotes(ddlFund.SelectedValue, DBType.DBStringN), "")

        strSrch = strSrch & IIf(Len(txtPledgeID.Text) > 0, " AND PledgeID LIKE " & SQLQuotes("%" & txtPledgeID.Text & "%", DBType.DBStringN), "")

        ' One number is matched as a substring against Tel1, Tel2 and Mobile, joined by OR inside
        ' brackets so it stays one AND condition.
        strSrch = strSrch & IIf(Len(txtContactNumber.Text) > 0, " AND (Tel1 LIKE " & SQLQuotes("%" & txtContactNumber.Text & "%", DBType.DBStringN) & " OR Tel2 LIKE " & SQLQuotes("%" & txtContactNumber.Text & "%", DBType.DBStringN) & " OR Mobile LIKE " & SQLQuotes("%" & txtContactNumber.Text & "%", DBType.DBStringN) & ")", "")

        strSrch = strSrch & IIf(Len(ddlPledgeStatus.SelectedValue) > 0, " AND Status LIKE " & SQLQuotes("%" & ddlPledgeStatus.SelectedValue & "%", DBType.DBStringN), "")

        strSrch = strSrch & IIf(Len(txtNRIC.Text) > 0, " AND NRIC LIKE " & SQLQuotes("%" & txtNRIC.Text & "%", DBType.DBStringN), "")

        strSrch = strSrch & IIf(Len(txtEmail.Text) > 0, " AND (Email1 LIKE " & SQLQuotes("%" & txtEmail.Text & "%", DBType.DBStringN) & " OR Email2 LIKE " & SQLQuotes("%" & txtEmail.Text & "%", DBType.DBStringN) & ")", "")

        LoadData(strSrch, DGPaging2.Paging.RegenPagingOnly)
    End Sub

    ''' <summary>
    ''' Only data rows are handled. Header, footer and pager items have no such controls.
    ''' </summary>
    Private Sub dgPledges_ItemDataBound(ByVal sender As System.Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgPledges.ItemDataBound
        Dim lbtnPledgeID As LinkButton
        Dim lblDetails As Label
        Select Case e.Item.ItemType
            Case ListItemType.Item, ListItemType.AlternatingItem
                lblDetails = e.Item.FindControl("lblContactDetails")
                lbtnPledgeID = e.Item.FindControl("lnkPledgeID")

                ' Each non-empty phone field adds an encoded line after any text the label already
                ' has, so a row with no phones shows nothing extra.
                With lblDetails
                    .Text = .Text & IIf(Len(NZStr(e.Item.DataItem("Tel1"), "")) > 0, "<strong>Tel1:</strong> " & Server.HtmlEncode(NZStr(e.Item.DataItem("Tel1"), "")) & "<BR>", "")
                    .Text = .Text & IIf(Len(NZStr(e.Item.DataItem("Tel2"), "")) > 0, "<strong>Tel2:</strong> " & Server.HtmlEncode(NZStr(e.Item.DataItem("Tel2"), "")) & "<BR>", "")
                    .Text = .Text & IIf(Len(NZStr(e.Item.DataItem("Mobile"), "")) > 0, "<strong>Mobile:</strong> " & Server.HtmlEncode(NZStr(e.Item.DataItem("Mobile"), "")) & "<BR>", "")
                End With

                ' The link shows the encoded pledge ID, while CommandArgument keeps the raw value
                ' for ItemCommand.
                With lbtnPledgeID
                    .Text = Server.HtmlEncode(NZStr(e.Item.DataItem("PledgeID"), ""))
                    .CommandArgument = NZStr(e.Item.DataItem("PledgeID"), "")
                End With


        End Select
    End Sub

    ''' <summary>
    ''' getPledgeID sends the clicked pledge ID to searchPledgeID in the opener window and then
    ''' closes this popup. JavaScriptStringEncode keeps the ID inside its quoted script literal.
    ''' </summary>
    Private Sub dgPledges_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles dgPledges.ItemCommand
        Select Case e.CommandName
            Case "getPledgeID"
                ClientScript.RegisterClientScriptBlock(Me.GetType, "getMyPledge", "<script> alert('" & HttpUtility.JavaScriptStringEncode(NZStr(e.CommandArgument, "")) & "'); opener.searchPledgeID('" & HttpUtility.JavaScriptStringEncode(NZStr(e.CommandArgument, "")) & "');self.close();</script>")
        End Select
    End Sub
End Class
