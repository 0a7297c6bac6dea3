Imports System
Imports System.ComponentModel
Imports System.Data
Imports System.Drawing
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports PetersDatePackage
Imports IGWebAppSecure
Imports System.IO
Imports iContact.iContact.PersonRoleContactReturn


''' <summary>
''' Adds a new contact person for the signed-in user, using the name, group, leader and type taken
''' from the query string, and first checks whether existing records share the entered phone, mobile
''' or email. The invite button runs the contact-detail and duplicate checks. When matches exist,
''' the duplicate panel and grid are shown. Otherwise SaveData creates the person, stores the new
''' RoleID in ViewState, tags the role, queues emails through the makeEmail and SentEmailSchedule
''' pairs, and writes script calling the parent window's showhide. The "gpc" type drops the
''' contact-detail requirement and the duplicate stop, uses a different invite template and returns
''' the RoleID to the parent. Picking a listed match instead tags that existing role with the group
''' and sends the group-added email.
''' </summary>
Public Class InviteFriend
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' These four fields are refilled from the query string in Page_Load on every request, so
    ''' handlers on postbacks see the same values as the first load.
    ''' </summary>
    Dim Name As String
    Dim Group As String
    Dim Leader As String
    Dim inviteType As String

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Name = Request.QueryString("Name")
        ' In the query string "xxx" stands in for "&", because a raw & would split the parameter;
        ' "Sales xxx Marketing" becomes "Sales & Marketing" after Trim.
        Group = Trim(Replace(Request.QueryString("Group"), "xxx", "&"))
        Leader = Request.QueryString("Leader")
        inviteType = Request.QueryString("Type")
        ' Called with no argument, LoadDup hides the duplicate panel and re-enables the invite
        ' button on every request. The panel stays visible only on the response where
        ' btnInvite_Click calls LoadDup(True).
        LoadDup()
        ' The surname is prefilled only on first load, so the user's edits survive postbacks.
        If Not Page.IsPostBack Then
            txtLName.Text = Name
        End If
    End Sub

    Private Sub btnInvite_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnInvite.Click
        Dim RoleID As Integer
        lblErrorMsg.Text = ""
        ' For "gpc", checkContacts returns True, so that type can be saved with no contact detail
        ' at all.
        If Not checkContacts() Then
            lblErrorMsg.Text &= "*Please provide at least 1 contact detail"
        Else
            ' For "gpc", CheckDuplicates returns False even when matches exist, so that type goes
            ' straight to SaveData.
            If Not CheckDuplicates(txtTel1.Text, txtMobile.Text, txtEmail1.Text) Then
                ' lblErrorMsg.Text is passed ByRef, so VB copies any text SaveData appends back
                ' into the label. Exit Sub leaves that text on screen.
                If Not SaveData(txtLName.Text, txtFName.Text, txtEmail1.Text, txtMName.Text, ddlTitle.SelectedItem.Text, txtTel1.Text, txtMobile.Text, lblErrorMsg.Text) Then Exit Sub
                ' SaveData wrote this ViewState value. It is 0 when no role row was found for the
                ' new person.
                RoleID = Me.ViewState("RoleID")
                If inviteType = "gpc" Then
                    ' Registered as a client script block, this hands the new RoleID to the parent
                    ' and closes the window. The other branch writes its script ahead of the page
                    ' markup instead.
                    ClientScript.RegisterClientScriptBlock(Me.GetType(), "transferRoleID", "<SCRIPT>parent.showhide('" & RoleID & "');self.close();</SCRIPT>")
                Else
                    Response.Write("<SCRIPT>parent.showhide('invite');</SCRIPT>")
                End If
            Else
                ' This shows the duplicate panel and disables the invite button, then fills the
                ' grid with the matching records.
                LoadDup(True)
                PopDup(txtTel1.Text, txtMobile.Text, txtEmail1.Text)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Creates the person with display name "LastName FirstName", for example "Smith Jane", then
    ''' looks up the role. Returns True only when the returned PersonID is positive, and clears the
    ''' form only in that case.
    ''' </summary>
    Private Function SaveData(ByVal LastName As String, ByVal FirstName As String, ByVal Email As String, Optional ByVal MiddleName As String = Nothing, Optional ByVal Title As String = Nothing,
                        Optional ByVal Telephone As String = Nothing, Optional ByVal Mobile As String = Nothing, Optional ByRef msgError As String = Nothing) As Boolean
        'Save Data
        Dim PersonID As Integer = iContact.iContact.CreatePersonRoleContact2(Title, FirstName, MiddleName, LastName, , LastName & " " & FirstName, , , , , , , "Default", , , , , , Telephone, , , Mobile, Email, , , , , msgError)
        Dim ret As Integer

        ' The RoleID lookup and the ViewState write happen before the PersonID check, so ViewState
        ' is set even when creation fails.
        Dim strSQL As String = "SELECT RoleID FROM vwCtcPRoles Where PersonID=" & PersonID
        ret = NZInt(ExecSQLScalar(strSQL), 0)
        Me.ViewState("RoleID") = ret

        If PersonID > 0 Then


            ' "gpc" sends only the invite email. When the user entered no phone, mobile or email,
            ' the role is tagged "Groups\NoContactInfo", which is why checkContacts2 ignores the
            ' "gpc" exemption.
            If inviteType = "gpc" Then
                sendEmail(ret, msgError)
                If Not checkContacts2() Then
                    iContact.iContact.AddRoleTags(ret, "Groups\NoContactInfo")
                End If
            Else
                ' Other types tag the role with the page's Group and send both the invite and the
                ' group-added emails. The emails' return values are ignored, and failures only
                ' append text to msgError.
                iContact.iContact.AddRoleTags(ret, Group)
                sendEmail(ret, msgError)
                sendEmail2(ret, msgError)
            End If
            ClearThemAll()
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Resets the title to the second list item (index 1), not the first.
    ''' </summary>
    Private Sub ClearThemAll()
        'clear the form
        ddlTitle.SelectedIndex = 1
        txtFName.Text = ""
        txtLName.Text = ""
        txtMName.Text = ""
        txtEmail1.Text = ""
        txtMobile.Text = ""
        txtTel1.Text = ""
    End Sub

    ''' <summary>
    ''' Records an outgoing email by calling CreateSingleContact2 with the current login ID, the
    ''' time formatted as day, abbreviated month, four-digit year and 24-hour time, and the RoleID
    ''' and recipient. Returns True when the new ID is positive. The local strError is not passed
    ''' back, so callers only get True or False.
    ''' </summary>
    Friend Function SentEmailSchedule(ByVal subject As String, ByVal body As String, ByVal fromAddress As String, ByVal toAddress As String, ByVal RoleID As Integer, Optional ByVal bccAddress As String = "") As Boolean
        Dim ID As Integer
        Dim strError As String = ""
        ID = iContact.iContact.CreateSingleContact2(NZStr(Main.GetCurrentLoginID, ""), , , , Format(Now, "d MMM yyyy HH:mm:ss"), fromAddress, subject, body, "Email", , , "O", bccAddress, NZStr(RoleID, ""), , "P", , toAddress,
               strMsgError:=strError)
        If ID > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Loads the invited role's person. It uses Email1, or Email2 when Email1 is blank. The email
    ''' is built and queued only when an address exists and the login ID is above 0. Otherwise it
    ''' falls through and returns the Boolean default False without setting an error.
    ''' </summary>
    Friend Function sendEmail(ByVal RoleID As Integer, ByRef strError As String) As Boolean
        Dim _body As String = ""
        Dim _strSQL As String = ""
        Dim from2 As String = ""
        Dim personEmail As String = ""
        Dim adminPersonID As Integer
        Dim ret As Boolean
        Dim Subject As String = ""
        Dim EMail1 As String
        _strSQL = "SELECT cp.PersonID, Title, LastName, Email1, Email2 FROM tblCtcPersons cp INNER JOIN tblCtcRoles cr ON cr.PersonID = cp.PersonID WHERE Organisation IS NULL AND RoleID = " & RoleID
        Dim dt As New DataTable
        ExecSQLDR(_strSQL, dt)
        'get the person who invited this new person ( who is signed in)
        _strSQL = "SELECT Email1, Email2 FROM vwCtcPRoles WHERE LoginID = " & Main.GetCurrentLoginID()
        Dim dt2 As New DataTable
        ExecSQLDR(_strSQL, dt2)
        If dt2.Rows.Count > 0 Then EMail1 = IIf(Len(NZStr(dt2.Rows(0)("Email1"), "")) <= 0, NZStr(dt2.Rows(0)("Email2"), ""), NZStr(dt2.Rows(0)("Email1"), ""))
        If dt.Rows.Count > 0 Then
            personEmail = IIf(Len(NZStr(dt.Rows(0)("Email1"), "")) <= 0, NZStr(dt.Rows(0)("Email2"), ""), NZStr(dt.Rows(0)("Email1"), ""))
            ' This is the person's own PersonID from the first row. makeEmail uses it to look up
            ' the role again for the signup link.
            adminPersonID = dt.Rows(0)("PersonID")
            If Len(personEmail) > 0 Then
                If Main.GetCurrentLoginID() > 0 Then
                    'Add Record to Schedule table
                    makeEmail(adminPersonID, NZStr(dt.Rows(0)("Title"), "") & " " & NZStr(dt.Rows(0)("LastName"), ""), _body, Subject, from2, Group, Leader)
                    ret = SentEmailSchedule(Subject, _body, from2, NZStr(personEmail, ""), RoleID)
                    If ret Then
                        Return True
                    Else
                        strError &= "<br><br>An error occured when trying to send the confirmation email."
                        Return False
                    End If
                End If
            End If
        Else
            ' This assigns rather than appends, replacing any earlier text in strError.
            strError = "Error Retrieving Person Info for Email Send"
        End If

    End Function

    ''' <summary>
    ''' Works like sendEmail but uses makeEmail2's group-added template. It passes the signed-in
    ''' user's Email1, or Email2, as the bcc address. EMail1 stays Nothing when the user's row is
    ''' not found.
    ''' </summary>
    Friend Function sendEmail2(ByVal RoleID As Integer, ByRef strError As String) As Boolean
        Dim _body As String = ""
        Dim _strSQL As String = ""
        Dim from2 As String = ""
        Dim personEmail As String = ""
        Dim adminPersonID As Integer

        Dim ret As Boolean
        Dim Subject As String = ""
        Dim EMail1 As String
        _strSQL = "SELECT cp.PersonID, Title, LastName, Email1, Email2 FROM tblCtcPersons cp INNER JOIN tblCtcRoles cr ON cr.PersonID = cp.PersonID WHERE Organisation IS NULL AND RoleID = " & RoleID
        Dim dt As New DataTable
        ExecSQLDR(_strSQL, dt)
        'get the person who invited this new person ( who is signed in)
        _strSQL = "SELECT Email1, Email2 FROM vwCtcPRoles WHERE LoginID = " & Main.GetCurrentLoginID()
        Dim dt2 As New DataTable
        ExecSQLDR(_strSQL, dt2)
        If dt2.Rows.Count > 0 Then EMail1 = IIf(Len(NZStr(dt2.Rows(0)("Email1"), "")) <= 0, NZStr(dt2.Rows(0)("Email2"), ""), NZStr(dt2.Rows(0)("Email1"), ""))
        If dt.Rows.Count > 0 Then
            personEmail = IIf(Len(NZStr(dt.Rows(0)("Email1"), "")) <= 0, NZStr(dt.Rows(0)("Email2"), ""), NZStr(dt.Rows(0)("Email1"), ""))
            adminPersonID = dt.Rows(0)("PersonID")
            If Len(personEmail) > 0 Then
                If Main.GetCurrentLoginID() > 0 Then
                    'Add Record to Schedule table
                    makeEmail2(adminPersonID, NZStr(dt.Rows(0)("Title"), "") & " " & NZStr(dt.Rows(0)("LastName"), ""), _body, Subject, from2, Group, Leader)
                    ret = SentEmailSchedule2(Subject, _body, from2, NZStr(personEmail, ""), RoleID, EMail1)
                    If ret Then
                        Return True
                    Else
                        strError &= "<br><br>An error occured when trying to send the confirmation email."
                        Return False
                    End If
                End If
            End If
        Else
            strError = "Error Retrieving Person Info for Email Send"
        End If

    End Function

    ''' <summary>
    ''' Picks the template by invite type. The template's first line is the subject, the second is
    ''' the sender address and the rest is the body. The function fills the ByRef arguments after
    ''' replacing [Rep], [Group], [Sender] and [URL]. It returns False without touching them when
    ''' the file is missing.
    ''' </summary>
    Friend Function makeEmail(ByVal PersonID As Integer, ByVal Name As String, ByRef body As String, ByRef subject As String, ByRef fromAddress As String, ByVal Group As String, ByVal Leader As String) As Boolean

        Dim filePath As String


        filePath = IIf(Me.inviteType = "gpc", MapPath("templates/gpc_invite.txt"), MapPath("templates/email_invite.txt"))
        If Not File.Exists(filePath) Then Return False

        ' This takes the person's non-organisation role, or 0 when there is none.
        Dim strSQLRole As String = "SELECT RoleID FROM tblCtcRoles WHERE Organisation IS NULL and PersonID = " & PersonID
        Dim RoleID As Integer = NZInt(ExecSQLScalar(strSQLRole), 0)

        Dim objreader As StreamReader
        objreader = New StreamReader(filePath)

        Dim _strSQL As String
        _strSQL = "SELECT Description FROM tblCtcLookup WHERE LookupCat='AppSettings' AND Lookupkey='SignupURL'"

        Dim strEnc As String = ""
        ' "#00000000" pads the RoleID to at least eight digits, so 1234 becomes "00001234". The
        ' result is encrypted to alphanumeric text, URL-encoded and appended as rid to the
        ' SignupURL read from the lookup table.
        strEnc = modSupport.TriDes.EncryptToAlphaNum("" & Format(RoleID, "#00000000"))
        Dim URL As String = NZStr(ExecSQLScalar(_strSQL), "") & "?rid=" & Server.UrlEncode(strEnc)

        subject = objreader.ReadLine()
        subject = subject.Replace("[Sender]", Leader)
        fromAddress = objreader.ReadLine()
        body = objreader.ReadToEnd()
        body = body.Replace("[Rep]", Name)
        body = body.Replace("[Group]", Group)
        body = body.Replace("[Sender]", Leader)
        body = body.Replace("[URL]", URL)
        objreader.Close()

        Return True

    End Function

    ''' <summary>
    ''' Builds the group-added email from templates/groupadd.txt with the same layout as makeEmail,
    ''' but with no link. In the subject, [Group] is replaced rather than [Sender].
    ''' </summary>
    Friend Function makeEmail2(ByVal PersonID As Integer, ByVal Name As String, ByRef body As String, ByRef subject As String, ByRef fromAddress As String, ByVal Group As String, ByVal Leader As String) As Boolean

        Dim filePath As String


        filePath = MapPath("templates/groupadd.txt")
        If Not File.Exists(filePath) Then Return False

        Dim strSQLRole As String = "SELECT RoleID FROM tblCtcRoles WHERE Organisation IS NULL and PersonID = " & PersonID
        Dim RoleID As Integer = NZInt(ExecSQLScalar(strSQLRole), 0)


        Dim objreader As StreamReader
        objreader = New StreamReader(filePath)

        subject = objreader.ReadLine()
        subject = subject.Replace("[Group]", Group)
        fromAddress = objreader.ReadLine()
        body = objreader.ReadToEnd()
        body = body.Replace("[Rep]", Name)
        body = body.Replace("[Group]", Group)
        body = body.Replace("[Sender]", Leader)
        objreader.Close()

        Return True

    End Function

    ''' <summary>
    ''' Matches SentEmailSchedule. sendEmail2 uses it to supply the bcc address.
    ''' </summary>
    Friend Function SentEmailSchedule2(ByVal subject As String, ByVal body As String, ByVal fromAddress As String, ByVal toAddress As String, ByVal RoleID As Integer, Optional ByVal bccAddress As String = "") As Boolean
        Dim ID As Integer
        Dim strError As String = ""
        ID = iContact.iContact.CreateSingleContact2(NZStr(Main.GetCurrentLoginID, ""), , , , Format(Now, "d MMM yyyy HH:mm:ss"), fromAddress, subject, body, "Email", , , "O", bccAddress, NZStr(RoleID, ""), , "P", , toAddress,
               strMsgError:=strError)
        If ID > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Builds an OR chain from the non-empty values. Replace with start 1 and count 1 turns only
    ''' the leading OR into WHERE, so " OR Tel1=x OR Email1=y" becomes " WHERE Tel1=x OR Email1=y".
    ''' From btnInvite at least one value is non-empty for types other than "gpc", since
    ''' checkContacts must pass first.
    ''' </summary>
    Friend Function CheckDuplicates(Optional ByVal Tel As String = "", Optional ByVal Mobile As String = "", Optional ByVal Email As String = "") As Boolean
        Dim strSQL As String
        Dim Where As String = ""
        Where &= IIf(Len(Tel) > 0, " OR Tel1=" & SQLQuotes(Tel, DBStringN), "")
        Where &= IIf(Len(Mobile) > 0, " OR Mobile=" & SQLQuotes(Mobile, DBStringN), "")
        Where &= IIf(Len(Email) > 0, " OR Email1=" & SQLQuotes(Email, DBStringN), "")
        If Len(Where) > 0 Then Where = Replace(Where, "OR", "WHERE", 1, 1)
        strSQL = "SELECT count(*) FROM vwCtcPRoles" & Where
        Dim cou As Integer = NZInt(ExecSQLScalar(strSQL), 0)
        If cou > 0 Then
            ' Matches count as duplicates only when the type is not "gpc".
            Return Me.inviteType <> "gpc"
        End If
        Return False
    End Function

    ''' <summary>
    ''' For "gpc" this is always True. Other types need at least one of phone, mobile or email.
    ''' </summary>
    Private Function checkContacts() As Boolean
        If inviteType = "gpc" Then Return True
        Return Len(txtTel1.Text) > 0 Or Len(txtMobile.Text) > 0 Or Len(txtEmail1.Text) > 0
    End Function

    ''' <summary>
    ''' This is the same test without the "gpc" exemption. SaveData uses it to decide on the
    ''' no-contact-info tag.
    ''' </summary>
    Private Function checkContacts2() As Boolean
        Return Len(txtTel1.Text) > 0 Or Len(txtMobile.Text) > 0 Or Len(txtEmail1.Text) > 0
    End Function

    ''' <summary>
    ''' Uses the same WHERE construction as CheckDuplicates and lists DisplayName and RoleID. The
    ''' grid reads these columns back by position in dgDup_UpdateCommand.
    ''' </summary>
    Private Sub PopDup(Optional ByVal Tel As String = "", Optional ByVal Mobile As String = "", Optional ByVal Email As String = "")
        Dim strSQL As String
        Dim cou As Integer
        Dim dt As New DataTable
        Dim Where As String = ""

        Where &= IIf(Len(Tel) > 0, " OR Tel1=" & SQLQuotes(Tel, DBStringN), "")
        Where &= IIf(Len(Mobile) > 0, " OR Mobile=" & SQLQuotes(Mobile, DBStringN), "")
        Where &= IIf(Len(Email) > 0, " OR Email1=" & SQLQuotes(Email, DBStringN), "")
        If Len(Where) > 0 Then Where = Replace(Where, "OR", "WHERE", 1, 1)

        strSQL = "SELECT DisplayName, RoleID FROM vwCtcPRoles" & Where
        cou = ExecSQLDR(strSQL, dt)

        If cou > 0 Then
            dgDup.DataSource = dt
            dgDup.DataBind()
            Label1.Text = dt.Rows.Count & " Possible Duplicate(s)"
        Else
            ' With no rows, the grid is bound to an empty source and Label1 keeps its previous
            ' text.
            dgDup.DataSource = ""
            dgDup.DataBind()
        End If
    End Sub

    ''' <summary>
    ''' False shows the form and hides the duplicate overlay. True shows the overlay at the top-left
    ''' and disables the invite button, so the user must act on the listed matches.
    ''' </summary>
    Friend Sub LoadDup(Optional ByVal con As Boolean = False)
        If Not con Then
            btnInvite.Enabled = True
            divdup.Attributes("style") = "DISPLAY: none; MARGIN: 0px auto; POSITION: absolute; TOP:0px; BACKGROUND-COLOR: #ffffff"
        Else
            btnInvite.Enabled = False
            divdup.Attributes("style") = "DISPLAY: block; MARGIN: 0px auto; POSITION: absolute; TOP: 0px; LEFT: 0px; BACKGROUND-COLOR: #ffffff"
        End If
    End Sub

    ''' <summary>
    ''' Cell 1 holds the RoleID and cell 0 the display name, matching PopDup's column order. The
    ''' label text is passed ByRef so messages land in it.
    ''' </summary>
    Private Sub dgDup_UpdateCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles dgDup.UpdateCommand
        SaveDataDup(NZInt(e.Item.Cells(1).Text, 0), Group, NZStr(e.Item.Cells(0).Text, ""), lblErrorMsg.Text)
    End Sub

    ''' <summary>
    ''' This skips checkContacts and CheckDuplicates, so it creates the person even when matches
    ''' were listed. For "gpc" it writes the script directly and leaves the window open, unlike
    ''' btnInvite.
    ''' </summary>
    Private Sub lnkbtnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lnkbtnSave.Click
        Dim RoleID As Integer

        If Not SaveData(txtLName.Text, txtFName.Text, txtEmail1.Text, txtMName.Text, ddlTitle.SelectedItem.Text, txtTel1.Text, txtMobile.Text, lblErrorMsg.Text) Then Exit Sub
        RoleID = Me.ViewState("RoleID")
        If inviteType = "gpc" Then
            Response.Write("<SCRIPT>parent.showhide('" & RoleID & "');</SCRIPT>")
        Else
            Response.Write("<SCRIPT>parent.showhide('invite');</SCRIPT>")
        End If

    End Sub

    ''' <summary>
    ''' Tags the existing role with the group. Only when AddRoleTags returns a positive value does
    ''' it send the group-added email, hide the panel and signal the parent. The success message is
    ''' appended only when sendEmail2 returns True.
    ''' </summary>
    Friend Sub SaveDataDup(ByVal RoleID As Integer, ByVal Groups As String, ByVal DisplayName As String, ByRef errMsg As String)
        'Save Data
        Dim ret As Integer

        'need to add the group tag to this person
        If NZInt(RoleID) > 0 Then
            ret = iContact.iContact.AddRoleTags(NZInt(RoleID), Groups, errMsg)
            If ret > 0 Then
                If sendEmail2(RoleID, errMsg) Then
                    errMsg &= DisplayName & " has been successfully added, an email has been sent to notify this person. " & "&nbsp;"
                End If
                LoadDup()
                Response.Write("<SCRIPT>parent.showhide('invite');</SCRIPT>")
            End If
        End If

    End Sub

End Class
