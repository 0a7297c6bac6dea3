Imports System.Text.RegularExpressions

' InviteFriend.aspx, used over HTTP on the started site.
Public Class InviteFriendTests
    ''' <summary>
    ''' Returns the contact rows queued for a role, ordered by ID so the first queued comes first.
    ''' </summary>
    Private Shared Function Mails(RoleID As Integer) As DataTable
        Dim DT As DataTable = Nothing
        ExecSQLDR("SELECT * FROM tblCtcContacts WHERE RoleID=" & RoleID & " ORDER BY ID", DT)
        Return DT
    End Function

    ''' <summary>
    ''' Reads the role ID for a last name. The callers pass names built for the test with the spaces
    ''' removed.
    ''' </summary>
    Private Shared Function RoleOf(LastName As String) As Integer
        Return NZInt(ExecSQLScalar("SELECT RoleID FROM vwCtcPRoles WHERE LastName='" & LastName & "'"))
    End Function

    <Fact>
    Public Sub InvitesANewPersonIntoAGroupAndSchedulesTheEmails()
        Dim Last = UniqueName("Lim").Replace(" ", "")
        Dim P As New PageClient("InviteFriend.aspx?Name=" & Last & "&Group=Choirxxx Band&Leader=Ann&Type=")
        ' The Name query value prefills the last name box.
        Assert.Equal(Last, P.Fields("txtLName"))
        P.Click("btnInvite", "ddlTitle", "Ms", "txtFName", "May", "txtEmail1", Last & "@mail.example")
        ' On success the answer holds script telling the parent page to hide its invite panel.
        Assert.Contains("parent.showhide('invite');", P.Html)
        Dim RoleID = RoleOf(Last)
        Assert.Equal(Last & " May|Ms", NZStr(ExecSQLScalar("SELECT DisplayName || '|' || Title FROM vwCtcPRoles WHERE RoleID=" & RoleID)))
        Assert.Equal("Choir& Band", NZStr(ExecSQLScalar("SELECT Tag FROM tblCtcRoleTags WHERE RoleID=" & RoleID)))
        Dim M = Mails(RoleID)
        ' Two mails are queued for the new role: the invitation first, then the group notice
        ' checked below.
        Assert.Equal(2, M.Rows.Count)
        Assert.Equal("Ann invites you to join us|office@example.org|" & Last & "@mail.example|P|Email", String.Join("|", M.Rows(0)("Subject"), M.Rows(0)("FromAddress"), M.Rows(0)("ToAddress"), M.Rows(0)("Status"), M.Rows(0)("ContactType")))
        ' The invitation body carries a signup link, and its rid token decrypts back to the new
        ' role ID.
        Dim Token = Regex.Match(CStr(M.Rows(0)("Body")), "Signup\.aspx\?rid=([0-9A-Za-z]+)\s").Groups(1).Value
        Assert.Equal(RoleID, CInt(modSupport.TriDes.DecryptFrAlphaNum(Token)))
        Assert.Contains("Dear Ms " & Last & ",", CStr(M.Rows(0)("Body")))
        Assert.Equal("You have been added to Choir& Band", M.Rows(1)("Subject"))
        ' After an invite the form resets to title Mr and an empty last name, ready for the next
        ' person.
        Assert.Equal("Mr|", P.Fields("ddlTitle") & "|" & P.Fields("txtLName"))
        ' The signed-in login has no role of its own: the invite still goes out.
        Dim Staff = NZInt(ExecSQLScalar("SELECT RoleID FROM tblCtcRoles WHERE LoginID=1"))
        ' Detaches login 1 from its role for the second invite. The Finally restores it even if
        ' the click throws, so later tests still find that role.
        ExecSQLNonQuery("UPDATE tblCtcRoles SET LoginID=NULL WHERE RoleID=" & Staff)
        Try
            Last &= "n"
            P.Click("btnInvite", "txtLName", Last, "txtFName", "Ned", "txtEmail1", Last & "@mail.example")
        Finally
            ExecSQLNonQuery("UPDATE tblCtcRoles SET LoginID=1 WHERE RoleID=" & Staff)
        End Try
        Assert.Contains("parent.showhide('invite');", P.Html)
        Assert.Equal(2, Mails(RoleOf(Last)).Rows.Count)
    End Sub

    <Fact>
    Public Sub GpcInviteHandsTheNewRoleToTheParentPage()
        Dim Last = UniqueName("Goh").Replace(" ", "")
        Dim P As New PageClient("InviteFriend.aspx?Name=" & Last & "&Type=gpc")
        P.Click("btnInvite", "txtFName", "Kim")
        Dim RoleID = RoleOf(Last)
        ' For type gpc the new role ID goes to the parent page and the window closes.
        Assert.Contains("parent.showhide('" & RoleID & "');self.close();", P.Html)
        ' With no contact details the person is tagged Groups\NoContactInfo and no mail is queued.
        Assert.Equal("Groups\NoContactInfo", NZStr(ExecSQLScalar("SELECT Tag FROM tblCtcRoleTags WHERE RoleID=" & RoleID)))
        Assert.Equal(0, Mails(RoleID).Rows.Count)
        Last &= "e"
        P.Click("btnInvite", "txtLName", Last, "txtFName", "Kim", "txtMobile", "98765432", "txtEmail1", Last & "@mail.example")
        Dim M = Mails(RoleOf(Last))
        ' With contact details a gpc invite queues a pledge thank-you mail and adds no tag.
        Assert.Equal("Thank you for your pledge", M.Rows(0)("Subject"))
        Assert.Equal(0, NZInt(ExecSQLScalar("SELECT COUNT(*) FROM tblCtcRoleTags WHERE RoleID=" & RoleOf(Last))))
        ' The person cannot be stored (the telephone does not fit its column): the page stays open and says so.
        P.Click("btnInvite", "txtLName", Last & "t", "txtFName", "Kim", "txtTel1", "6123 4567 (office), 6123 9999 (home, after 7 pm), 9876 5432")
        Assert.DoesNotContain("parent.showhide(", P.Html)
        Assert.Contains("too long", P.Label("lblErrorMsg"))
    End Sub

    <Fact>
    Public Sub AsksForAContactAndOffersPossibleDuplicates()
        Dim P As New PageClient("InviteFriend.aspx?Name=Nobody&Group=Choir&Leader=Ann&Type=")
        P.Click("btnInvite", "txtFName", "No")
        ' An invite without any telephone or email is refused with this message.
        Assert.Contains("*Please provide at least 1 contact detail", P.Label("lblErrorMsg"))
        ' A freshly made person ID serves as the telephone number, so only the donor seeded here
        ' should share it.
        Dim Dup = UniqueName("Dup"), DupPerson As Integer, Tel = CStr(PledgeRulesTests.NewPersonID())
        Dim DupRole = NewDonor(Dup, DupPerson, Tel1:=Tel, Email:="dup@mail.example")
        P.Click("btnInvite", "txtFName", "No", "txtTel1", Tel)
        Assert.Contains("1 Possible Duplicate(s)", P.Html)
        Assert.Contains(">" & Dup & "<", P.Html)
        Assert.Matches("id=""divdup""[^>]*DISPLAY: block", P.Html)
        ' Choosing the offered duplicate adds that existing person to the group instead of
        ' creating one. The role gets the group tag and a group mail.
        P.PostBack(Regex.Match(P.Html, "__doPostBack\(&#39;(dgDup[^&]*)&#39;").Groups(1).Value, "")
        Assert.Contains(Dup & " has been successfully added", P.Html)
        Assert.Equal("Choir", NZStr(ExecSQLScalar("SELECT Tag FROM tblCtcRoleTags WHERE RoleID=" & DupRole)))
        Assert.Equal("You have been added to Choir", Mails(DupRole).Rows(0)("Subject"))
        P = New PageClient("InviteFriend.aspx?Name=Nobody&Group=Choir&Leader=Ann&Type=")
        P.Click("btnInvite", "txtFName", "Again", "txtTel1", Tel)
        ' Saving from the duplicate panel ignores the match and stores a second person with the
        ' same telephone.
        P.PostBack("lnkbtnSave", "")
        Assert.Equal(2, NZInt(ExecSQLScalar("SELECT COUNT(*) FROM vwCtcPRoles WHERE Tel1='" & Tel & "'")))
    End Sub
End Class
