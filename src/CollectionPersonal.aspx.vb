Imports System.Web.UI.WebControls
''' <summary>
''' Code-behind page that lists and edits the "Collection" rows of tblCtcPledges for the person
''' named by the PID query value, with the grid's table cached in ViewState between postbacks.
''' </summary>
Public Class CollectionPersonal
    Inherits System.Web.UI.Page

    'Placeholder declaration required by the Web Form Designer.
    Private designerPlaceholderDeclaration As System.Object

    ''' <summary>
    ''' Set from the "PID" query value on every request; the Integer conversion turns a missing
    ''' value into 0.
    ''' </summary>
    Dim PersonID As Integer

    'Required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
    End Sub

    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        PersonID = Request.QueryString("PID")
        If Not Page.IsPostBack Then
            ' On the first visit ViewState holds no table yet, so popDataGrid reads from the
            ' database.
            popDataGrid(False, -1, False)
        End If

    End Sub


    Private Sub dgPledge_EditCommand(ByVal source As Object, ByVal e As DataGridCommandEventArgs) Handles dgPledge.EditCommand
        ' Edit reuses the table cached in ViewState and only moves the grid's edit row to the
        ' clicked item.
        popDataGrid(False, e.Item.ItemIndex, False)
    End Sub


    Private Sub dgPledge_CancelCommand(ByVal source As Object, ByVal e As DataGridCommandEventArgs) Handles dgPledge.CancelCommand
        ' Passing True reloads from the database; with EditIndex left at -1, popDataGrid leaves
        ' edit mode when rows exist.
        popDataGrid(True)
        btnNew.Enabled = True
    End Sub

    Private Sub btnNew_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnNew.Click
        popDataGrid(False, -1, True)
        ' Must follow popDataGrid, because binding runs dgPledge_ItemDataBound, which sets
        ' btnNew.Enabled back to True.
        btnNew.Enabled = False
    End Sub

    ''' <summary>
    ''' Loads or reuses the table, chooses the edit row, then binds. EditIndex wins over
    ''' AddNewCollection. An empty result leaves the grid editing a blank row.
    ''' </summary>
    Private Sub popDataGrid(Optional ByVal RefreshFrDB As Boolean = False, _
                            Optional ByVal EditIndex As Integer = -1, _
                            Optional ByVal AddNewCollection As Boolean = False)


        Dim strSQL As String = "SELECT * FROM tblCtcPledges WHERE PersonID=" & PersonID _
                             & " AND Type='Collection' ORDER BY FromDate DESC"
        Dim dtbl As New DataTable
        ' Adding always reloads, so the placeholder row is never added to a stale cached table.
        If RefreshFrDB Or AddNewCollection Or ViewState("Tbl") Is Nothing Then
            If modData.ExecSQLDR(strSQL, dtbl, 240, False, "") > 0 Then
                ViewState("Tbl") = dtbl
            Else
                ' Clearing the cache marks the table as empty for later branches, and the blank
                ' row lets the grid open an input row when there is no data.
                ViewState("Tbl") = Nothing
                dtbl.Rows.InsertAt(dtbl.NewRow(), 0)
                dgPledge.EditItemIndex = 0
            End If
        Else
            ' Cached copy from an earlier postback; any unsaved placeholder row in it is whatever
            ' was stored last.
            dtbl = ViewState("Tbl")
        End If

        Dim r As DataRow
        If EditIndex >= 0 Then
            dgPledge.EditItemIndex = EditIndex
        ElseIf AddNewCollection Then
            If ViewState("Tbl") Is Nothing Then
                r = dtbl.NewRow()
                r("CollectionID") = "New Collection"
                dtbl.Rows.InsertAt(r, 0)
                dgPledge.EditItemIndex = 0
                dtbl.Rows.RemoveAt(1)
            Else
                r = dtbl.NewRow()
                r("CollectionID") = "New Collection"
                dtbl.Rows.InsertAt(r, 0)
                dgPledge.EditItemIndex = 0
            End If

        ElseIf ViewState("Tbl") IsNot Nothing Then
            dgPledge.EditItemIndex = -1
        End If

        dgPledge.DataSource = dtbl
        dgPledge.DataBind()

    End Sub

    Private Sub dgPledge_UpdateCommand(ByVal source As Object, ByVal e As DataGridCommandEventArgs) Handles dgPledge.UpdateCommand
        Dim ddlF As DropDownList = CType(e.Item.FindControl("ddlFund"), DropDownList)
        Dim txtFromDate As PeterBlum.PetersDatePackage.DateTextBox = CType(e.Item.FindControl("txtFromDate"), PeterBlum.PetersDatePackage.DateTextBox)
        Dim txtH As TextBox = e.Item.FindControl("txtHeadCount")
        Dim txtHeadCount As Integer = NZInt(txtH.Text, 0)
        Dim txtA As TextBox = e.Item.FindControl("txtAmount")
        ' The amount is stored as positive, so "-50" saves as 50, and non-numeric text saves as 0.
        Dim txtAmount As Double = Math.Abs(NZDbl(txtA.Text, 0))
        Dim txtR As TextBox = e.Item.FindControl("txtRemarks")
        Dim txtRemarks As String = NZStr(txtR.Text, "")
        Dim ddlCollectionStatus As DropDownList = CType(e.Item.FindControl("ddlCollectionStatus"), DropDownList)
        Dim lblCollectionID2 As Label = e.Item.FindControl("lblCollectionID2")
        Dim txtChequeNo As TextBox = e.Item.FindControl("txtChequeNo")
        Dim strCollectionID As String = ""
        Dim strPledgeID As String = PledgeAndCollection.getPledgeID(PersonID, ddlF.SelectedValue, txtFromDate.xDate)
        ' When getPledgeID returns an empty ID for this person, fund and date, the collection is
        ' saved as "AdHoc".
        strPledgeID = IIf(Len(strPledgeID) > 0, strPledgeID, "AdHoc")

        Dim strCID As String = Trim(lblCollectionID2.Text)
        ' The label holds "New Collection" only for the placeholder row or a row with a blank
        ' CollectionID, so this text decides between insert and update.
        If strCID = "New Collection" Then
            lblError.Text = ""
            ' lblError is cleared first so only this call's message shows. The success text uses
            ' strCollectionID as it stands after the call.
            If PledgeAndCollection.setCollection(strPledgeID, Now, ddlF.SelectedValue, txtFromDate.xDate, PersonID, txtHeadCount, txtChequeNo.Text, txtAmount, txtRemarks, lblError.Text, strCollectionID, ddlCollectionStatus.SelectedValue) Then
                lblError.Text = "Collection ID:&nbsp;<strong>" & strCollectionID & "</strong> Successfully Saved"
                lblError.ForeColor = Drawing.ColorTranslator.FromHtml("blue")
            End If
        Else
            If PledgeAndCollection.updateCollection(lblCollectionID2.Text, ddlF.SelectedValue, txtFromDate.xDate, PersonID, txtHeadCount, txtChequeNo.Text, txtAmount, txtRemarks, ddlCollectionStatus.SelectedValue, lblError.Text) Then
                lblError.Text = "Collection ID:&nbsp;<strong>" & lblCollectionID2.Text & "</strong> Successfully Updated"
                lblError.ForeColor = Drawing.ColorTranslator.FromHtml("blue")
            End If
        End If

        ' Leave edit mode and reload from the database so the grid shows the saved row.
        dgPledge.EditItemIndex = -1
        popDataGrid(True)
        btnNew.Enabled = True
    End Sub

    Private Sub dgPledge_ItemDataBound(sender As Object, e As DataGridItemEventArgs) Handles dgPledge.ItemDataBound

        On Error GoTo L0

        With e.Item
            Select Case .ItemType

                Case ListItemType.AlternatingItem, ListItemType.Item
                    Dim lblAnnualStatement As Label = .FindControl("lblAnnualStatement")
                    ' A null or false anStatement shows "No".
                    lblAnnualStatement.Text = IIf(NZBool(.DataItem("anStatement"), False), "Yes", "No")
                    Dim lblCollectionID As Label = .FindControl("lblCollectionID")
                    If modData.NZStr(.DataItem("CollectionID"), "") = "" Then
                        lblCollectionID.Text = "New Collection"
                    End If

                Case ListItemType.EditItem
                    Dim ddlCat As DropDownList = .FindControl("ddlCat")
                    Dim ddlFund As DropDownList = .FindControl("ddlFund")
                    Dim ddlCollectionStatus As DropDownList = .FindControl("ddlCollectionStatus")
                    Dim lblCollectionID2 As Label = .FindControl("lblCollectionID2")
                    If modData.NZStr(.DataItem("CollectionID"), "") = "" Then
                        lblCollectionID2.Text = "New Collection"
                    End If
                    ' The fund and status lists are re-queried for each edit row. If a query
                    ' returns no rows, the list is left unbound.
                    Dim strSQL1 As String = "SELECT LookupKey,Description FROM tblCtcLookup WHERE LookupCat='collectionFund' ORDER BY DispOrder"
                    Dim dt1 As New DataTable
                    If modData.ExecSQLDR(strSQL1, dt1, 240, False, "") > 0 Then
                        ddlFund.DataSource = dt1
                        ddlFund.DataBind()
                    End If
                    Dim strSQL2 As String = "SELECT LookupKey,Description FROM tblCtcLookup WHERE LookupCat='collectionStatus' ORDER BY DispOrder"
                    Dim dt2 As New DataTable
                    If modData.ExecSQLDR(strSQL2, dt2, 240, False, "") > 0 Then
                        ddlCollectionStatus.DataSource = dt2
                        ddlCollectionStatus.DataBind()
                    End If

                    Dim txtFromDate As PeterBlum.PetersDatePackage.DateTextBox = CType(e.Item.FindControl("txtFromDate"), PeterBlum.PetersDatePackage.DateTextBox)
                    txtFromDate.xDateTimeFormatInfo = modSupport.DTFI

                    ' Only existing rows preselect their stored values. When a value is not in a
                    ' list, FindByValue returns Nothing, IndexOf gives -1, and the list has no
                    ' selection.
                    If lblCollectionID2.Text <> "New Collection" Then
                        ddlFund.SelectedIndex = ddlFund.Items.IndexOf(ddlFund.Items.FindByValue(NZStr(.DataItem("Fund"), "")))
                        ddlCollectionStatus.SelectedIndex = ddlCollectionStatus.Items.IndexOf(ddlCollectionStatus.Items.FindByValue(NZStr(.DataItem("Status"), "")))
                        ddlCat.SelectedIndex = ddlCat.Items.IndexOf(ddlCat.Items.FindByValue(NZStr(.DataItem("Category"), "")))
                        ' A null FromDate fails here and jumps to the logging at L0.
                        txtFromDate.xDate = .DataItem("FromDate")
                    End If


            End Select
        End With

        ' Runs after every item that binds without error.
        btnNew.Enabled = True
        Exit Sub

L0:
        modSupport.ModuleLog("Error PledgePersonal_dgPledge_ItemDataBound :" & Err.Number & " " & Err.Description, modLogging.SeverityLvl.ErrorNotify, False)

    End Sub

    Private Sub dgPledge_DeleteCommand(ByVal source As Object, ByVal e As DataGridCommandEventArgs) Handles dgPledge.DeleteCommand
        ' The row ID is read from the text of the first cell. Text that is not a number gives 0,
        ' so the delete then targets ID 0.
        Dim delID As Integer = modData.NZInt(e.Item.Cells(0).Text, 0)
        Dim strSQL As String = "DELETE FROM tblCtcPledges WHERE ID=" & delID
        modData.ExecSQLNonQuery(strSQL, 240, False, "")
        dgPledge.EditItemIndex = -1
        ' Reload from the database so the deleted row disappears and the cache is replaced.
        popDataGrid(True)
    End Sub


    Private Sub dgPledge_SelectedIndexChanged(sender As Object, e As EventArgs) Handles dgPledge.SelectedIndexChanged
    End Sub

End Class
