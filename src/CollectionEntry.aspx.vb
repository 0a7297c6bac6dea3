''' <summary>
''' Runs a web form for recording a collection payment against a pledge or an ad hoc payer.
''' Page_Load binds the fund list on the first request and routes custom postbacks to LoadData,
''' which fills lblDetails with pledge and contact details and prefills the form from the person's
''' latest collection of that fund. SaveData validates the form, then calls setCollection with the
''' pledge ID that LoadData kept in ViewState. LoadInvite shows or hides a panel whose iframe is
''' pointed at InviteFriend.aspx for the selected name.
''' </summary>
Public Class CollectionEntry
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' Client script strings that make a postback carrying a custom argument; Page_Load compares
    ''' the posted argument to them. They are public so the page markup can emit them.
    ''' </summary>
    Public PostBackStr As String
    Public PostBackStrRoleID As String
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load

        UpdateUI(True)
        PostBackStr = Page.ClientScript.GetPostBackEventReference(btnSearchPledge, "MyCustomArgument")
        PostBackStrRoleID = Page.ClientScript.GetPostBackEventReference(actbpName, "RoleIDCustomArgument")
        If Page.IsPostBack Then

            ' The event argument is read from the request value named by postEventArgumentID. Only
            ' the two custom arguments are handled here; ordinary button events go to their own
            ' handlers.
            Dim eventArgument As String = Request(postEventArgumentID)
            If eventArgument = "MyCustomArgument" Then
                LoadData(txtPledgeID.Text, Nothing, Nothing)
            ElseIf eventArgument = "RoleIDCustomArgument" Then
                ' The role ID comes from the txtRoleID field rather than the name control's own
                ' state. Nothing loads unless it parses above zero, and LoadInvite() then hides
                ' the invite panel.
                actbpName.RoleID = NZInt(txtRoleID.Value, 0)
                If NZInt(actbpName.RoleID, 0) > 0 Then
                    LoadData(Nothing, actbpName.RoleID, ddlFund.SelectedValue)
                    LoadInvite()
                End If
            End If
        End If
    End Sub
    Private Sub UpdateUI(Optional isPostBack As Boolean = True)
        ' The date format is set on every request. The default date and the fund list below are
        ' set only on the first request, because view state carries them after that.
        dteKeyedIn.xDateTimeFormatInfo = DTFI
        dteCollection.xDateTimeFormatInfo = DTFI

        If Page.IsPostBack = False Then
            dteKeyedIn.xDate = Date.Now
            Dim sqlStr As String
            sqlStr = "SELECT LookupKey,Description FROM tblCtcLookup WHERE LookupCat='collectionFund' ORDER BY DispOrder"
            Dim dt As New DataTable
            ' The list is bound only when the lookup returns rows, in DispOrder order; with no
            ' rows ddlFund keeps whatever items it already has.
            If ExecSQLDR(sqlStr, dt, 240, False, "") > 0 Then
                ddlFund.DataSource = dt
                ddlFund.DataBind()
            End If
        End If
    End Sub
    Private Sub LoadData(Optional PledgeID As String = Nothing, Optional RoleID As Integer = Nothing, Optional Fund As String = Nothing)
        ' Clearing the details and ViewState("PledgeID") first means a failed pledge lookup leaves
        ' no pledge for SaveData to use.
        lblDetails.Text = ""
        ViewState("PledgeID") = Nothing
        Dim RoleIDPerson As Integer = 0
        Dim strHeadcount As String = ""
        Dim sqlStrpled, sqlStrpeople As String
        If Len(PledgeID) > 0 Then
            Dim dtpled As New DataTable
            sqlStrpled = "SELECT * FROM tblCtcPledges WHERE PledgeID=" & SQLQuotes(PledgeID, DBType.DBStringN)
            If ExecSQLDR(sqlStrpled, dtpled, 240, False, "") > 0 Then

                With dtpled.Rows(0)
                    lblDetails.Text &= IIf(Len(NZStr(.Item("PledgeID"), "")) > 0, "<span class='ViewerText SubSubTitle'  >Pledge ID:&nbsp;</span>" & Server.HtmlEncode(NZStr(.Item("PledgeID"), "")) & "<BR>", "")
                    ' A pledge row whose PledgeID is empty is stored as "AdHoc" instead.
                    ViewState("PledgeID") = IIf(Len(NZStr(.Item("PledgeID"), "")) > 0, .Item("PledgeID"), "AdHoc")
                    lblDetails.Text &= (IIf(Len(NZStr(.Item("Fund"), "")) > 0, "<span class='ViewerText SubSubTitle' >For Fund:&nbsp;</span>" & Server.HtmlEncode(NZStr(.Item("Fund"), "")) & "<BR>", ""))
                    ' The pledge's fund replaces the Fund argument and is used for the collection
                    ' lookup below. If no list item has that value, FindByValue gives Nothing and
                    ' IndexOf gives -1, which clears the selection.
                    Fund = NZStr(.Item("Fund"), "")
                    ddlFund.SelectedIndex = ddlFund.Items.IndexOf(ddlFund.Items.FindByValue(Trim(Fund)))
                    txtHeadCount.Text = NZStr(.Item("HeadCount"), "")
                    strHeadcount = NZStr(.Item("HeadCount"), "")
                    lblDetails.Text &= (IIf(Len(NZStr(.Item("Category"), "")) > 0, "<span class='ViewerText SubSubTitle' >Interval:&nbsp;</span>" & Server.HtmlEncode(NZStr(.Item("Category"), "")) & "<BR>", ""))
                    lblDetails.Text &= (IIf(NZInt(.Item("HeadCount"), 0) > 0, "<span class='ViewerText SubSubTitle' >Head Count:&nbsp;</span>" & Server.HtmlEncode(NZStr(.Item("HeadCount"), "")) & "<BR>", ""))
                    lblDetails.Text &= (IIf(NZInt(.Item("Amount"), 0) > 0, "<span class='ViewerText SubSubTitle' >Amount:&nbsp;</span>" & Server.HtmlEncode(NZStr(.Item("Amount"), "")) & "<BR>", ""))
                    lblDetails.Text &= (IIf(Len(NZStr(.Item("Remarks"), "")) > 0, "<span class='ViewerText SubSubTitle' >Remarks:&nbsp;</span>" & Server.HtmlEncode(NZStr(.Item("Remarks"), "")) & "<BR>", ""))
                    lblDetails.Text &= (IIf(Len(NZStr(.Item("FromDate"), "")) > 0, "<span class='ViewerText SubSubTitle'>Date:&nbsp;</span>" & Format(NZDate(.Item("FromDate"), Date.Now), "d MMM yyyy") & " to " & Format(NZDate(.Item("ToDate"), Date.Now), "d MMM yyyy") & "<BR><BR>", ""))
                    sqlStrpled = "SELECT RoleID FROM vwCtcPRoles WHERE Organisation IS NULL AND PersonID=" & NZInt(.Item("PersonID"), 0)
                    ' The role argument is replaced by the pledge holder's role, so when a pledge
                    ' is found the pledge owner wins over the caller's role.
                    RoleID = NZInt(ExecSQLScalar(sqlStrpled, 240, False, ""), 0)
                    actbpName.RoleID = RoleID
                End With
            Else
                lblDetails.Text &= ("<font color='red'>No Pledge ID Found (!)</font><BR> You can still collect w/o corresponding pledge")
            End If
        End If
        If RoleID > 0 Then
            ' The role is mapped to its person and back to that person's role where Organisation
            ' is null. For example, role 57 might map to person 12, and then to person 12's
            ' personal role, so contact details come from that role. If no role is resolved,
            ' RoleIDPerson stays 0.
            RoleIDPerson = NZInt(iContact.iContact.GetPersonID(RoleID, lblError.Text), 0)

            sqlStrpled = "SELECT RoleID FROM vwCtcPRoles WHERE Organisation IS NULL AND PersonID=" & RoleIDPerson
            RoleID = NZInt(ExecSQLScalar(sqlStrpled, 240, False, ""), 0)
            sqlStrpeople = "SELECT * FROM vwCtcPRoles WHERE Organisation IS NULL AND RoleID=" & RoleID
            Dim strNRIC As String
            Dim dt As New DataTable
            Dim sqlStr As String = "SELECT FieldData FROM tblCtcRoleData WHERE FieldName='NRIC' AND RoleID=" & RoleID
            strNRIC = NZStr(ExecSQLScalar(sqlStr, 240, False, ""), "")
            lblDetails.Text &= (IIf(Len(strNRIC) > 0, "<span class='ViewerText SubSubTitle' >NRIC:&nbsp;</span>" & Server.HtmlEncode(strNRIC) & "<BR>", ""))

            ' Each matching role row appends its non-empty phone, mobile and address lines,
            ' HTML-encoded.
            If NZInt(ExecSQLDR(sqlStrpeople, dt, 240, False, ""), 0) > 0 Then
                For ndx As Integer = 0 To dt.Rows.Count - 1
                    With dt.Rows(ndx)
                        lblDetails.Text &= (IIf(Len(NZStr(.Item("Tel1"), "")) > 0, "<span class='ViewerText SubSubTitle' >Telephone 1:&nbsp;</span>" & Server.HtmlEncode(NZStr(.Item("Tel1"), "")) & "<BR>", ""))
                        lblDetails.Text &= (IIf(Len(NZStr(.Item("Tel2"), "")) > 0, "<span class='ViewerText SubSubTitle' >Telephone 2:&nbsp;</span>" & Server.HtmlEncode(NZStr(.Item("Tel2"), "")) & "<BR>", ""))
                        lblDetails.Text &= (IIf(Len(NZStr(.Item("Mobile"), "")) > 0, "<span class='ViewerText SubSubTitle' >Mobile:&nbsp;</span>" & Server.HtmlEncode(NZStr(.Item("Mobile"), "")) & "<BR>", ""))
                        lblDetails.Text &= (IIf(Len(NZStr(.Item("Address"), "")) > 0, "<span class='ViewerText SubSubTitle'>Address</span><br>" & Server.HtmlEncode(NZStr(.Item("Address"), "")) & "<BR>", ""))
                    End With
                Next
            End If
        End If
        ' Picks the person's latest collection (highest ID) for this fund to prefill the form.
        ' When RoleIDPerson is 0, the query filters on PersonID=0.
        Dim SQLpeople As String = "SELECT TOP 1 * FROM tblCtcPledges WHERE Type='Collection' AND Fund =" & SQLQuotes(Fund, DBType.DBStringN) _
        & " AND PersonID=" & RoleIDPerson & " ORDER BY ID DESC"
        Dim dtcoll As New DataTable

        If ExecSQLDR(SQLpeople, dtcoll, 240, False, "") > 0 Then
            With dtcoll.Rows(0)
                txtHeadCount.Text = NZStr(.Item("HeadCount"), "")
                ' Passing the amount through CDbl normalises its text, so "50.00" is shown as
                ' "50".
                txtAmount.Text = CStr(CDbl(NZStr(.Item("Amount"), "")))
                txtChequeNo.Text = NZStr(.Item("ChequeNo"), "")
                ' Index 1 is treated as cheque mode, matching btnClear_Click. A collection with no
                ' cheque number selects index 0 and disables the cheque box.
                ddlPaymentMode.SelectedIndex = IIf(Len(txtChequeNo.Text) > 0, 1, 0)
                txtChequeNo.Enabled = Len(txtChequeNo.Text) > 0
            End With
        Else
            ' With no earlier collection, the head count falls back to the pledge's value, which
            ' is empty when no pledge was loaded.
            txtHeadCount.Text = strHeadcount
            txtAmount.Text = ""
            ddlPaymentMode.SelectedIndex = 0
            txtChequeNo.Enabled = False
            txtChequeNo.Text = ""
        End If
    End Sub


    ''' <summary>
    ''' Checks the fields in a fixed order and stops at the first failure. It appends one message to
    ''' ErrorMessage and shows the matching required marker for the name or cheque number. Each
    ''' marker is hidden again once its own check passes.
    ''' </summary>
    Private Function collectionValidate(ByRef ErrorMessage As String) As Boolean
        If dteCollection.Text = "" Then
            ErrorMessage &= "Collection Date Required <BR>"
            Return False

        End If
        If actbpName.RoleID <= 0 Then
            rfvName.Visible = True
            ErrorMessage &= ("Name Required <BR>")
            Return False
        End If
        rfvName.Visible = False
        If ddlPaymentMode.SelectedValue = "Cheque" And txtChequeNo.Text = "" Then
            rfvChequeNo.Visible = True
            ErrorMessage &= "Cheque No Required <BR>"
            Return False
        End If
        rfvChequeNo.Visible = False
        ' Head count may be empty but must be numeric when given; amount must be present and
        ' numeric.
        If Len(txtHeadCount.Text) > 0 And Not IsNumeric(txtHeadCount.Text) Then
            ErrorMessage &= "Head Count Invalid <BR>"
            Return False
        End If
        If txtAmount.Text = "" Or Not IsNumeric(txtAmount.Text) Then
            ErrorMessage &= "Amount Required <BR>"
            Return False
        End If
        Return True
    End Function
    Private Sub SaveData()
        lblError.Text = ""
        ' lblError.Text is passed by reference, so validation and GetPersonID messages land
        ' directly in the label.
        If Not collectionValidate(lblError.Text) Then Exit Sub
        Dim personID As Integer = NZInt(iContact.iContact.GetPersonID(actbpName.RoleID, lblError.Text), 0)
        Dim ErrMsg As String = ""
        ' On success, ErrMsg returns the new collection ID, which is shown below. On failure,
        ' lblError keeps any message setCollection wrote and the form is left untouched.
        If Not setCollection(ViewState("PledgeID"), dteKeyedIn.xDate, ddlFund.SelectedValue, dteCollection.xDate, personID, NZInt(txtHeadCount.Text, 0), _
          txtChequeNo.Text, txtAmount.Text, txtRemarks.Text, lblError.Text, ErrMsg, Nothing) Then Exit Sub
        lblError.Text = "Collection ID:&nbsp;<strong>" & ErrMsg & "</strong> Successfully Saved"
        lblError.ForeColor = System.Drawing.ColorTranslator.FromHtml("blue")
        ' Only the payer-specific fields are reset after saving. Fund, dates, payment mode and
        ' remarks stay for the next entry.
        actbpName.RoleID = -1
        txtHeadCount.Text = ""
        txtAmount.Text = ""
        txtChequeNo.Text = ""
        lblDetails.Text = ""
        txtPledgeID.Text = ""
    End Sub
    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        SaveData()
    End Sub

    Private Sub ddlPaymentMode_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ddlPaymentMode.SelectedIndexChanged
        If ddlPaymentMode.SelectedValue = "Cheque" Then
            txtChequeNo.Enabled = True
        Else
            txtChequeNo.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Clearing resets payment mode to index 1 with the cheque box enabled, whereas LoadData
    ''' defaults to index 0 when there is no earlier collection.
    ''' </summary>
    Private Sub btnClear_Click(sender As Object, e As EventArgs) Handles btnClear.Click
        dteKeyedIn.Text = ""
        ddlFund.SelectedIndex = 0
        dteCollection.Text = ""
        actbpName.RoleID = -1
        txtHeadCount.Text = ""
        txtChequeNo.Text = ""
        txtAmount.Text = ""
        txtRemarks.Text = ""
        ddlPaymentMode.SelectedIndex = 1
        txtChequeNo.Enabled = True
        lblError.Text = ""
        lblDetails.Text = ""
    End Sub
    Private Sub actbpName_OnChange(Sender As Object, E As EventArgs) Handles actbpName.OnChange

        ' Finds the pledge for the chosen person, selected fund and collection date. If
        ' getPledgeID returns an empty ID, LoadData skips the pledge branch and goes straight to
        ' the role details.
        Dim PersonID As Integer = NZInt(iContact.iContact.GetPersonID(actbpName.RoleID, lblError.Text), 0)
        Dim PledgeID As String = getPledgeID(PersonID, ddlFund.SelectedValue, CStr(dteCollection.xDate))
        LoadData(PledgeID, actbpName.RoleID, ddlFund.SelectedValue)
    End Sub

    Private Sub btnSearchPledge_Click(sender As Object, e As EventArgs) Handles btnSearchPledge.Click
        LoadData(txtPledgeID.Text, Nothing, Nothing)
    End Sub
    ''' <summary>
    ''' With con False the panel is hidden. With con True it is shown and its iframe source is set,
    ''' with the URL-encoded current name passed as Name.
    ''' </summary>
    Friend Sub LoadInvite(Optional con As Boolean = False)
        If con = False Then
            invite.Attributes("style") = "DISPLAY: none; MARGIN: 0px auto; POSITION: absolute; TOP: 130px; BACKGROUND-COLOR: #ffffff;"
        Else
            invite.Attributes("style") = "DISPLAY: block; MARGIN: 0px auto; POSITION: absolute; TOP: 145px; LEFT: 49px; BACKGROUND-COLOR: #ffffff;"
            Inviteframe.Attributes("src") = "InviteFriend.aspx?Name=" & Server.UrlEncode(actbpName.Text) & "&Type=gpc"
        End If
    End Sub

    Private Sub lnkbtnRP_Click(sender As Object, e As EventArgs) Handles lnkbtnRP.Click
        LoadInvite(True)
    End Sub

    Private Sub lnkbtnClose_Click(sender As Object, e As EventArgs) Handles lnkbtnClose.Click
        LoadInvite()
    End Sub
End Class
