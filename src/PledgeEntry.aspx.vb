' Lets a user enter a pledge for a person chosen in the pledger-name picker, shows that person's
' contact details, and toggles a panel that holds an invite page in an iframe. Every request first
' runs UpdateUI. Client script built from PostBackStr can raise a postback carrying
' "MyCustomArgument", and Page_Load answers it by reading the role id from the hidden txtRoleID
' field and loading details. Saving runs pledgeValidate before setPledge. Both write their
' messages into lblError, so that label is the page's shared status output.
Imports System
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports iContact.iContact
Imports iContact.iContactPickerACTB
Imports System.Web.Services.WebService

Public Class PledgeEntry
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Public so the page markup can embed this script reference; it is rebuilt on every request in
    ''' Page_Load.
    ''' </summary>
    Public PostBackStr As String
#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        UpdateUI()

        PostBackStr = Me.Page.ClientScript.GetPostBackEventReference(actbpPledgerName, "MyCustomArgument")


        If Page.IsPostBack Then
            ' Only the argument produced by PostBackStr triggers the reload; other postbacks such
            ' as button clicks carry a different argument and skip this block.
            Dim strEventArg As String = Request(postEventArgumentID)
            If strEventArg = "MyCustomArgument" Then
                ' The role id comes from the hidden field filled on the client. NZInt with default
                ' 0 turns a missing value into 0, so the check below skips loading.
                actbpPledgerName.RoleID = NZInt(txtRoleID.Value, 0)
                If NZInt(actbpPledgerName.RoleID, 0) > 0 Then
                    LoadData(actbpPledgerName.RoleID)
                    ' Called without an argument, so a postback from the picker also hides the
                    ' invite panel.
                    LoadInvite()
                End If

            End If
        End If
    End Sub

    Private Sub UpdateUI()
        'set to DMY date format
        dteFrom.xDateTimeFormatInfo = DTFI
        dteTo.xDateTimeFormatInfo = DTFI
        dteKeyedIn.xDateTimeFormatInfo = DTFI


        ' Only the first request fills the fund list and stamps the keyed-in date, so values
        ' posted back by the user are not overwritten.
        If Not Page.IsPostBack Then
            dteKeyedIn.xDate = Now()

            Dim sSQL As String
            Dim DT1 As DataTable
            sSQL = "SELECT LookupKey,Description FROM tblCtcLookup WHERE LookupCat='pledgeFund' ORDER BY DispOrder"
            DT1 = New DataTable
            ' If the lookup returns no rows, the fund list stays unbound and empty.
            If ExecSQLDR(sSQL, DT1, 240, False, "") > 0 Then
                ddlFund.DataSource = DT1
                ddlFund.DataBind()
            End If

            LoadInvite()
        End If
    End Sub

    ''' <summary>
    ''' Checks run in a fixed order and the first failure appends one message and returns False, so
    ''' the user sees at most one error per save. The name check comes first because the person id
    ''' and the active-pledge check depend on the picked role.
    ''' </summary>
    Private Function pledgeValidate(ByRef ErrorMessage As String) As Boolean
        Dim lPersonID As Integer = NZInt(GetPersonID(Me.actbpPledgerName.RoleID, Me.lblError.Text), 0)

        'validate actbiPledger
        If actbpPledgerName.RoleID <= 0 Then
            rfvName.Visible = True
            ErrorMessage = ErrorMessage & "Name Required <BR>"
            Return False
        Else
            rfvName.Visible = False
        End If

        'validate pledgeID
        If Len(Me.txtPledgeID.Text) > 0 And isPledgeIDExist(Me.txtPledgeID.Text) Then
            ErrorMessage = ErrorMessage & "Pledge ID Exist <BR>"
            Return False
        End If



        'validate pledgeData
        If (isPledgeValid(lPersonID, Me.ddlFund.SelectedValue, CStr(Me.dteFrom.xDate), CStr(Me.dteTo.xDate))) Then
            ' A True result from isPledgeValid blocks the save, with a message about an active
            ' pledge under the same fund.
            ErrorMessage = ErrorMessage & "Unable to save because there is still active pledge under this fund category <BR>"
            Return False
        End If

        'validate rbtninterval
        If Len(Me.rbtnInterval.SelectedValue) < 1 Then
            ErrorMessage = ErrorMessage & "Interval Required <BR>"
            Return False
        End If

        'validate txtHeadCount
        If Len(Me.txtHeadCount.Text) > 0 And Not IsNumeric(Me.txtHeadCount.Text) Then
            ' A blank head count is allowed; SaveData then stores it as 0 through NZInt.
            ErrorMessage = ErrorMessage & "Head Count Invalid <BR>"
            Return False
        End If

        'validate amount
        If Me.txtAmount.Text = "" Or Not IsNumeric(Me.txtAmount.Text) Then
            ' Must be numeric here because SaveData converts it with CDbl.
            ErrorMessage = ErrorMessage & "Amount Required <BR>"
            Return False
        End If
        Return True
    End Function

    Private Sub SaveData()
        ' Cleared first so messages from an earlier save do not pile up. Passing the Text property
        ' ByRef lets pledgeValidate's message land in the label.
        lblError.Text = ""
        If Not pledgeValidate(lblError.Text) Then
            Return
        End If

        Dim lPersonID As Integer = NZInt(GetPersonID(Me.actbpPledgerName.RoleID, Me.lblError.Text), 0)
        Dim PledgeID As String = ""

        ' The status is always "Active". PledgeID starts empty and is shown afterwards, so
        ' setPledge supplies the saved ID. On failure, lblError keeps whatever setPledge wrote.
        If setPledge(Me.dteKeyedIn.xDate, Me.ddlFund.SelectedValue, Me.dteFrom.xDate, Me.dteTo.xDate, lPersonID, Me.txtPledgeID.Text, Me.rbtnInterval.SelectedValue, NZInt(Me.txtHeadCount.Text, 0), CDbl(Me.txtAmount.Text), Me.txtRemarks.Text, Me.chkAnnualStatement.Checked, "Active", Me.lblError.Text, PledgeID) Then
            Me.lblError.Text = "Pledge ID:&nbsp;<strong>" & PledgeID & "</strong> Successfully Saved"
            Me.lblError.ForeColor = System.Drawing.ColorTranslator.FromHtml("blue")
            ' Only pledge-specific fields are reset. Keyed-in date, fund and period stay as they
            ' were for the next entry.
            Me.actbpPledgerName.RoleID = -1
            Me.txtPledgeID.Text = ""
            Me.rbtnInterval.SelectedIndex = -1
            Me.txtHeadCount.Text = ""
            Me.txtAmount.Text = ""
            Me.txtRemarks.Text = ""
            Me.chkAnnualStatement.Checked = False
            Me.lblDetails.Text = ""
        End If
    End Sub

    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        SaveData()
    End Sub

    Private Sub btnClear_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClear.Click
        Me.dteKeyedIn.Text = ""
        ' Goes back to the first fund item rather than clearing the list.
        Me.ddlFund.SelectedIndex = 0
        Me.dteFrom.Text = ""
        Me.dteTo.Text = ""
        Me.actbpPledgerName.RoleID = -1
        Me.txtPledgeID.Text = ""
        Me.rbtnInterval.SelectedIndex = -1
        Me.txtHeadCount.Text = ""
        Me.txtAmount.Text = ""
        Me.txtRemarks.Text = ""
        Me.chkAnnualStatement.Checked = False
        Me.lblError.Text = ""
        Me.lblDetails.Text = ""
    End Sub

    Private Sub actbpPledgerName_PreRender(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles actbpPledgerName.PreRender
    End Sub

    ''' <summary>
    ''' Refreshes the contact details whenever the picker reports a new selection.
    ''' </summary>
    Private Sub actbpPledgerName_OnChange(ByVal Sender As Object, ByVal E As System.EventArgs) Handles actbpPledgerName.OnChange

        LoadData(actbpPledgerName.RoleID)
    End Sub


    ''' <summary>
    ''' Rebuilds lblDetails as HTML from scratch. The NRIC is looked up first, then one block of
    ''' phone, mobile and address lines per matching contact row. Each value is HTML-encoded, and an
    ''' empty field adds nothing.
    ''' </summary>
    Public Sub LoadData(RoleID As Integer)
        Dim DT1 As DataTable
        Dim NRIC As String
        Dim sSQL As String
        Dim ii As Integer
        Dim rolid As Integer
        Dim PersonID As Integer

        Me.lblDetails.Text = ""
        ' Uses the RoleID argument, while the NRIC lookup below goes through the picker's person
        ' instead.
        sSQL = "SELECT * FROM vwCtcPRoles WHERE Organisation IS NULL AND RoleID=" & NZInt(RoleID, 0)

        'get persoonid
        PersonID = NZInt(GetPersonID(Me.actbpPledgerName.RoleID, Me.lblError.Text), 0)

        'select roleid for persoonid from vwCtcPRoles
        rolid = NZInt(ExecSQLScalar("SELECT RoleID FROM vwCtcPRoles WHERE Organisation IS NULL AND PersonID=" & PersonID, 240, False, ""), 0)
        'use rolid to select nric

        DT1 = New DataTable
        ' Looks up the NRIC through the role found for the person id, which is the first value
        ' ExecSQLScalar returns and may differ from the RoleID argument. A missing NRIC gives "",
        ' so no NRIC line is shown.
        NRIC = NZStr(ExecSQLScalar("SELECT FieldData FROM tblCtcRoleData WHERE FieldName='NRIC' AND RoleID=" & rolid, 240, False, ""), "")
        Me.lblDetails.Text = Me.lblDetails.Text & IIf(Len(NRIC) > 0, "<span class='ViewerText SubSubTitle' >NRIC:&nbsp;</span>" & Server.HtmlEncode(NRIC) & "<BR>", "")


        ' With no matching rows, only the NRIC line (if any) is shown.
        If NZInt(ExecSQLDR(sSQL, DT1, 240, False, ""), 0) > 0 Then
            For ii = 0 To DT1.Rows.Count - 1
                With DT1.Rows(ii)
                    Me.lblDetails.Text = Me.lblDetails.Text & IIf(Len(NZStr(.Item("Tel1"), "")) > 0, "<span class='ViewerText SubSubTitle' >Telephone 1:&nbsp;</span>" & Server.HtmlEncode(NZStr(.Item("Tel1"), "")) & "<BR>", "")
                    Me.lblDetails.Text = Me.lblDetails.Text & IIf(Len(NZStr(.Item("Tel2"), "")) > 0, "<span class='ViewerText SubSubTitle' >Telephone 2:&nbsp;</span>" & Server.HtmlEncode(NZStr(.Item("Tel2"), "")) & "<BR>", "")
                    Me.lblDetails.Text = Me.lblDetails.Text & IIf(Len(NZStr(.Item("Mobile"), "")) > 0, "<span class='ViewerText SubSubTitle' >Mobile:&nbsp;</span>" & Server.HtmlEncode(NZStr(.Item("Mobile"), "")) & "<BR>", "")
                    Me.lblDetails.Text = Me.lblDetails.Text & IIf(Len(NZStr(.Item("Address"), "")) > 0, "<span class='ViewerText SubSubTitle' >Address</span><br>" & Server.HtmlEncode(NZStr(.Item("Address"), "")) & "<BR>", "")
                End With
            Next
        End If

    End Sub

    ''' <summary>
    ''' With False (the default) the panel is hidden. With True it is shown at a fixed position, and
    ''' the iframe loads InviteFriend.aspx with the pledger's URL-encoded name and Type=gpc.
    ''' </summary>
    Friend Sub LoadInvite(Optional con As Boolean = False)
        If con = False Then
            invite.Attributes("style") = "DISPLAY: none; MARGIN: 0px auto; POSITION: absolute; TOP: 130px; BACKGROUND-COLOR: #ffffff;"
        Else
            invite.Attributes("style") = "DISPLAY: block; MARGIN: 0px auto; POSITION: absolute; TOP: 145px; LEFT: 49px; BACKGROUND-COLOR: #ffffff;"
            Inviteframe.Attributes("src") = "InviteFriend.aspx?Name=" & Server.UrlEncode(actbpPledgerName.Text) & "&Type=gpc"
        End If
    End Sub

    ''' <summary>
    ''' These two links open and close the invite panel.
    ''' </summary>
    Private Sub lnkbtnRP_Click(sender As Object, e As EventArgs) Handles lnkbtnRP.Click
        LoadInvite(True)
    End Sub

    Private Sub lnkbtnClose_Click(sender As Object, e As EventArgs) Handles lnkbtnClose.Click
        LoadInvite(False)
    End Sub
End Class
