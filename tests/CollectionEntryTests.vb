Imports System.Text.RegularExpressions
' CollectionEntry.aspx, used over HTTP on the started site.
Public Class CollectionEntryTests
    ''' <summary>
    ''' Creates a donor with a fixed NRIC and mobile and gives them an active monthly 2025 pledge:
    ''' head count 4, amount 80, remark "yearly gift". Returns the pledge ID, and Name and PersonID
    ''' come back by reference.
    ''' </summary>
    Private Shared Function DonorWithPledge(ByRef Name As String, ByRef PersonID As Integer, Optional Fund As String = "Mission Fund") As String
        Name = UniqueName("Collectee")
        NewDonor(Name, PersonID, "C1111111D", Mobile:="98887777")
        Dim Err As String = "", ID As String = ""
        setPledge(Now, Fund, #1/1/2025#, #12/31/2025#, PersonID, "", "Monthly", 4, 80, "yearly gift", False, "Active", Err, ID)
        Return ID
    End Function

    <Fact>
    Public Sub SavesACollectionAgainstASearchedPledge()
        Dim Name As String = "", PersonID As Integer
        Dim ID = DonorWithPledge(Name, PersonID)
        Dim P As New PageClient("CollectionEntry.aspx")
        ' Searching by pledge ID shows the pledge panel and sets the form's fund and head count
        ' from the pledge.
        P.Click("btnSearchPledge", "txtPledgeID", ID)
        Assert.Contains("Pledge ID:&nbsp;</span>" & ID, P.Html)
        Assert.Contains("yearly gift", P.Html)
        Assert.Contains("C1111111D", P.Html)
        Assert.Equal("Mission Fund", P.Fields("ddlFund"))
        Assert.Equal("4", P.Fields("txtHeadCount"))
        ' The collection ID is read back by PersonID, which works because this donor has just this
        ' one collection. The stored row joins the pledge's ID and fund with the keyed date, head
        ' count, amount and remarks.
        P.Click("btnSave", "dteCollection", "15 Mar 2025", "txtAmount", "80", "txtRemarks", "March")
        Dim CID = NZStr(ExecSQLScalar("SELECT CollectionID FROM tblCtcPledges WHERE Type='Collection' AND PersonID=" & PersonID))
        Assert.Contains("Collection ID:&nbsp;<strong>" & CID & "</strong> Successfully Saved", P.Label("lblError"))
        Dim DT As DataTable = Nothing
        ExecSQLDR("SELECT * FROM tblCtcPledges WHERE CollectionID='" & CID & "'", DT)
        With DT.Rows(0)
            Assert.Equal(ID & "|Mission Fund|2025-03-15|4|80.00|March", String.Join("|", .Item("PledgeID"), .Item("Fund"), CDate(.Item("FromDate")).ToString("yyyy-MM-dd"), .Item("HeadCount"), .Item("Amount"), .Item("Remarks")))
        End With
        ' After a successful save the name, amount, head count and pledge ID fields are all
        ' emptied, so together they give "".
        Assert.Equal("", P.Fields("actbpName") & P.Fields("txtAmount") & P.Fields("txtHeadCount") & P.Fields("txtPledgeID"))
    End Sub

    <Fact>
    Public Sub PickingADonorShowsTheirPledgeAndTheirLastCollection()
        Dim Name As String = "", PersonID As Integer
        Dim ID = DonorWithPledge(Name, PersonID, "Building Fund")
        Dim Err As String = "", CID As String = ""
        ' Records an earlier cheque collection (head count 6, cheque CHQ9, amount 75) for the page
        ' to prefill from.
        setCollection(ID, Now, "Building Fund", #2/1/2025#, PersonID, 6, "CHQ9", 75, "", Err, CID)
        Dim P As New PageClient("CollectionEntry.aspx")
        ' Picking the donor with a fund and a date inside the pledge period shows the pledge. It
        ' also copies the last collection's head count, amount and cheque number, with the mode
        ' set to Cheque.
        P.PostBack("actbpName", "", "actbpName", Name, "ddlFund", "Building Fund", "dteCollection", "1 Mar 2025")
        Assert.Contains("Pledge ID:&nbsp;</span>" & ID, P.Html)
        Assert.Equal("6|75|CHQ9|Cheque", String.Join("|", P.Fields("txtHeadCount"), P.Fields("txtAmount"), P.Fields("txtChequeNo"), P.Fields("ddlPaymentMode")))
        P = New PageClient("CollectionEntry.aspx")
        ' The same pick dated 2026, after the pledge ends on 31 Dec 2025, finds no pledge, so no
        ' pledge panel appears.
        P.PostBack("actbpName", "", "actbpName", Name, "ddlFund", "Building Fund", "dteCollection", "1 Mar 2026")
        Assert.DoesNotContain("Pledge ID:", P.Html)
    End Sub

    <Fact>
    Public Sub PopupChoiceLoadsThePledgeAndAnUnknownIDStillAllowsACollection()
        Dim Name As String = "", PersonID As Integer
        Dim ID = DonorWithPledge(Name, PersonID)
        Dim P As New PageClient("CollectionEntry.aspx")
        ' The popup's MyCustomArgument postback loads a pledge as the search button does. An
        ' unknown ID shows a not-found message instead of failing.
        P.PostBack("btnSearchPledge", "MyCustomArgument", "txtPledgeID", ID)
        Assert.Contains("Pledge ID:&nbsp;</span>" & ID, P.Html)
        P.PostBack("btnSearchPledge", "MyCustomArgument", "txtPledgeID", "NO-SUCH-ID")
        Assert.Contains("No Pledge ID Found (!)", P.Html)
        Dim Other As String = UniqueName("AdHoc"), OtherID As Integer
        NewDonor(Other, OtherID)
        ' A donor without a pledge can still be saved, and the stored collection has an empty
        ' pledge ID.
        P.PostBack("actbpName", "", "actbpName", Other)
        P.Click("btnSave", "dteCollection", "15 Mar 2025", "txtAmount", "5")
        Assert.Contains("Successfully Saved", P.Label("lblError"))
        Assert.Equal("", NZStr(ExecSQLScalar("SELECT PledgeID FROM tblCtcPledges WHERE Type='Collection' AND PersonID=" & OtherID)))
    End Sub

    <Fact>
    Public Sub EachCheckStopsTheSaveWithItsMessage()
        Dim Name = UniqueName("Checked"), PersonID As Integer
        NewDonor(Name, PersonID)
        Dim P As New PageClient("CollectionEntry.aspx")
        ' The checks run in order: date, name, cheque number under Cheque, head count format, then
        ' amount. Each click fixes the previous fault so that the next message shows.
        P.Click("btnSave", "txtAmount", "5")
        Assert.Contains("Collection Date Required", P.Label("lblError"))
        P.Click("btnSave", "dteCollection", "1 Mar 2025")
        Assert.Contains("Name Required", P.Label("lblError"))
        P.PostBack("actbpName", "", "actbpName", Name)
        ' Choosing Cheque enables the cheque number box, and choosing Cash at the end disables it
        ' again.
        P.PostBack("ddlPaymentMode", "", "ddlPaymentMode", "Cheque")
        Assert.DoesNotContain("disabled", Regex.Match(P.Html, "<input[^>]*txtChequeNo[^>]*>").Value)
        P.Click("btnSave", "txtChequeNo", "")
        Assert.Contains("Cheque No Required", P.Label("lblError"))
        P.Click("btnSave", "txtChequeNo", "123", "txtHeadCount", "abc")
        Assert.Contains("Head Count Invalid", P.Label("lblError"))
        P.Click("btnSave", "txtHeadCount", "", "txtAmount", "")
        Assert.Contains("Amount Required", P.Label("lblError"))
        ' Sixty repeats of a 20-character phrase (1200 characters) make the save fail with the
        ' general error, and nothing is written for the donor.
        P.Click("btnSave", "txtAmount", "5", "txtRemarks", String.Concat(Enumerable.Repeat("Paid at the office. ", 60)))
        Assert.Equal("Error in Saving Collection", P.Label("lblError"))
        Assert.Equal(0, NZInt(ExecSQLScalar("SELECT COUNT(*) FROM tblCtcPledges WHERE PersonID=" & PersonID)))
        P.PostBack("ddlPaymentMode", "", "ddlPaymentMode", "Cash")
        Assert.Contains("disabled", Regex.Match(P.Html, "<input[^>]*txtChequeNo[^>]*>").Value)
    End Sub

    <Fact>
    Public Sub InvitePanelOpensClosesAndHandsBackItsPersonAndClearEmptiesTheForm()
        Dim P As New PageClient("CollectionEntry.aspx")
        ' The invite link opens the panel with an iframe on InviteFriend.aspx of type gpc,
        ' carrying the empty name, and Close hides it.
        P.PostBack("lnkbtnRP", "", "actbpName", "")
        Assert.Matches("id=""invite""[^>]*DISPLAY: block", P.Html)
        Assert.Contains("src=""InviteFriend.aspx?Name=&amp;Type=gpc""", P.Html)
        P.PostBack("lnkbtnClose", "")
        Assert.Matches("id=""invite""[^>]*DISPLAY: none", P.Html)
        Dim PersonID As Integer, RoleID = NewDonor(UniqueName("Invited"), PersonID, "G2222222K")
        ' A postback with RoleIDCustomArgument and a role ID in txtRoleID loads that person,
        ' showing their NRIC. It shows no not-found message, even though this donor has no pledge.
        P.PostBack("actbpName", "RoleIDCustomArgument", "txtRoleID", CStr(RoleID))
        Assert.Contains("NRIC:&nbsp;</span>G2222222K", P.Html)
        Assert.DoesNotContain("No Pledge ID Found", P.Html)
        ' Clear empties the amount, the collection date and the keyed-in date.
        P.Click("btnClear", "txtAmount", "9", "dteCollection", "1 Mar 2025")
        Assert.Equal("", P.Fields("txtAmount") & P.Fields("dteCollection") & P.Fields("dteKeyedIn"))
    End Sub
End Class
