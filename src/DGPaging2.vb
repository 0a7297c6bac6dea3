''' <summary>
''' Pages a DataGrid over SELECT strFields FROM strFrom WHERE strWhere ORDER BY strOrderBy (strWhere
''' comes without WHERE, and may be empty). The paging panel holds FirstPage, PrevPage, NextPage,
''' LastPage, the page list cmbPage, lblTotalPages and the page-size list ddlPageSize; the
''' no-records label shows when the query finds nothing.
''' </summary>
Public Class DGPaging2
    Public Enum Paging
        RegenPagingOnly
        RegenGridOnly
        RegenPagingAndGrid
        GotoFirstPage
        GotoPrevPage
        GotoNextPage
        GotoLastPage
    End Enum

    Public strFields As String = "*"
    Public strFrom As String
    Public strWhere As String = ""
    Public strKeyField As String = "*"
    Public strOrderBy As String

    Private ReadOnly DG As DataGrid
    Private ReadOnly Pnl As Panel
    Private ReadOnly lblNoRecords As Label

    Public Sub New(Grid As DataGrid, PagingPanel As Panel, NoRecordsLabel As Label)
        DG = Grid
        Pnl = PagingPanel
        lblNoRecords = NoRecordsLabel
    End Sub

    ''' <summary>
    ''' Regenerates the page list and/or binds the grid to the page that PagingOpt leads to.
    ''' RegenPagingOnly starts again at page 1 and leaves the grid as the caller bound it. ShowAll puts
    ''' every row on one page; EditItemIndex is the grid's edit row (-1 for none).
    ''' </summary>
    Public Sub GenGrid(PagingOpt As Paging, ShowAll As Boolean, EditItemIndex As Integer)
        Dim cmbPage As DropDownList = Pnl.FindControl("cmbPage")
        Dim ddlPageSize As DropDownList = Pnl.FindControl("ddlPageSize")
        Dim lblTotalPages As Label = Pnl.FindControl("lblTotalPages")
        Dim Where As String = IIf(Len(Trim(strWhere)) > 0, " WHERE " & strWhere, "")

        Dim Total As Integer = NZInt(ExecSQLScalar("SELECT COUNT(" & strKeyField & ") FROM " & strFrom & Where, 240, False, ""), 0)
        If ddlPageSize IsNot Nothing AndAlso NZInt(ddlPageSize.SelectedValue, 0) > 0 Then DG.PageSize = ddlPageSize.SelectedValue
        Dim Size As Integer = IIf(ShowAll, Math.Max(Total, 1), DG.PageSize)
        Dim Pages As Integer = Math.Max(1, Math.Ceiling(Total / Size))
        Dim Cur As Integer = Math.Min(Math.Max(NZInt(cmbPage.SelectedValue, 1), 1), Pages)
        Select Case PagingOpt
            Case Paging.RegenPagingOnly, Paging.GotoFirstPage : Cur = 1
            Case Paging.GotoPrevPage : Cur = Math.Max(1, Cur - 1)
            Case Paging.GotoNextPage : Cur = Math.Min(Pages, Cur + 1)
            Case Paging.GotoLastPage : Cur = Pages
        End Select

        If PagingOpt <> Paging.RegenGridOnly OrElse cmbPage.Items.Count <> Pages Then
            cmbPage.Items.Clear()
            For i As Integer = 1 To Pages
                cmbPage.Items.Add(CStr(i))
            Next
        End If
        cmbPage.SelectedValue = CStr(Cur)
        If lblTotalPages IsNot Nothing Then lblTotalPages.Text = "of " & Pages
        lblNoRecords.Visible = (Total = 0)

        If PagingOpt <> Paging.RegenPagingOnly Then
            Dim DT As New DataTable
            ExecSQLDR("SELECT TOP " & Cur * Size & " " & strFields & " FROM " & strFrom & Where & " ORDER BY " & strOrderBy, DT, 240, False, "")
            For i As Integer = 1 To Math.Min((Cur - 1) * Size, DT.Rows.Count)
                DT.Rows.RemoveAt(0)
            Next
            DG.EditItemIndex = EditItemIndex
            DG.DataSource = DT
            DG.DataBind()
        End If
    End Sub
End Class
