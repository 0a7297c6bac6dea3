' PledgeEntry.aspx, used over HTTP on the started site.
Public Class PledgeEntryTests
    ''' <summary>
    ''' Creates a donor with a unique name, an NRIC, a Tel1 and a Mobile, then posts back the name
    ''' picker with that name so the page loads the donor. Name and PersonID come back ByRef so that
    ''' callers can find this donor's rows in tblCtcPledges.
    ''' </summary>
    Private Shared Function Form(ByRef Name As String, ByRef PersonID As Integer) As PageClient
        Name = UniqueName("Pledger")
        NewDonor(Name, PersonID, "S1234567A", "61234567", "91234567")
        Dim P As New PageClient("PledgeEntry.aspx")
        P.PostBack("actbpPledgerName", "", "actbpPledgerName", Name)
        Return P
    End Function

    <Fact>
    Public Sub SavesAPledgeOfThePickedDonor()
        Dim Name As String = "", PersonID As Integer
        Dim P = Form(Name, PersonID)
        ' The NRIC and the mobile number show up only after the picker postback has loaded the
        ' donor's role data.
        Assert.Contains("S1234567A", P.Html)
        Assert.Contains("91234567", P.Html)
        ' Click takes the button followed by flat field/value pairs; "on" ticks the annual
        ' statement box.
        P.Click("btnSave", "ddlFund", "Mission Fund", "dteFrom", "1 Jan 2025", "dteTo", "31 Dec 2025", "rbtnInterval", "Monthly",
                "txtHeadCount", "3", "txtAmount", "120", "txtRemarks", "first", "chkAnnualStatement", "on")
        ' No txtPledgeID is sent, so the page assigns the ID itself. It is read back by PersonID,
        ' which is safe because this freshly made person has exactly one pledge.
        Dim ID = NZStr(ExecSQLScalar("SELECT PledgeID FROM tblCtcPledges WHERE PersonID=" & PersonID))
        Assert.Contains("Pledge ID:&nbsp;<strong>" & ID & "</strong> Successfully Saved", P.Html)
        Dim DT As DataTable = Nothing
        ExecSQLDR("SELECT * FROM tblCtcPledges WHERE PersonID=" & PersonID, DT)
        With DT.Rows(0)
            ' Category holds the interval ("Monthly"). Amount reads "120.00" because it is stored
            ' with two decimals. The ticked box reads True, and ToDate is compared by date only.
            Assert.Equal("Pledge|Active|Mission Fund|Monthly|3|120.00|first|True|2025-12-31",
                         String.Join("|", .Item("Type"), .Item("Status"), .Item("Fund"), .Item("Category"), .Item("HeadCount"), .Item("Amount"), .Item("Remarks"), .Item("anStatement"), CDate(.Item("ToDate")).ToString("yyyy-MM-dd")))
        End With
        ' After a save the page clears the donor and the amount but keeps the period and the fund,
        ' ready for the next pledge.
        Assert.Equal("", P.Fields("actbpPledgerName"))
        Assert.Equal("", P.Fields("txtAmount"))
        Assert.Equal("31 Dec 2025", P.Fields("dteTo"))
        Assert.Equal("Mission Fund", P.Fields("ddlFund"))
    End Sub

    <Fact>
    Public Sub KeepsATypedPledgeIDAndTakesTheDonorFromTheInvitePage()
        Dim Name = UniqueName("Invited"), PersonID As Integer
        Dim RoleID = NewDonor(Name, PersonID, "T7654321B")
        Dim P As New PageClient("PledgeEntry.aspx")
        ' The "MyCustomArgument" postback, with txtRoleID set, picks the donor by role instead of
        ' by name. The page then fills the picker with the donor's name and shows their NRIC.
        P.PostBack("actbpPledgerName", "MyCustomArgument", "txtRoleID", CStr(RoleID))
        Assert.Contains("T7654321B", P.Html)
        Assert.Equal(Name, P.Fields("actbpPledgerName"))
        ' A typed pledge ID is saved as given; adding PersonID keeps it unique between runs.
        P.Click("btnSave", "dteFrom", "1 Jan 2025", "dteTo", "31 Dec 2025", "rbtnInterval", "Yearly", "txtAmount", "50", "txtPledgeID", "PX" & PersonID)
        Assert.Contains("<strong>PX" & PersonID & "</strong> Successfully Saved", P.Html)
    End Sub

    <Fact>
    Public Sub EachCheckStopsTheSaveWithItsMessage()
        Dim Name As String = "", PersonID As Integer
        Dim P = Form(Name, PersonID)
        ' Good passes every check on its own. Each case below appends one pair for a field already
        ' in Good, and the test expects that later value to be the one the page sees. Nothing
        ' leaves the interval unset.
        Dim Good = {"dteFrom", "1 Jan 2025", "dteTo", "31 Dec 2025", "rbtnInterval", "Monthly", "txtHeadCount", "", "txtAmount", "10", "txtPledgeID", ""}
        P.Click("btnSave", Good.Concat({"rbtnInterval", Nothing}).ToArray())
        Assert.Contains("Interval Required", P.Label("lblError"))
        P.Click("btnSave", Good.Concat({"txtHeadCount", "abc"}).ToArray())
        Assert.Contains("Head Count Invalid", P.Label("lblError"))
        P.Click("btnSave", Good.Concat({"txtAmount", ""}).ToArray())
        Assert.Contains("Amount Required", P.Label("lblError"))
        ' This save clears the donor, so the same click straight after fails on the missing name.
        P.Click("btnSave", Good)
        Assert.Contains("Successfully Saved", P.Label("lblError"))
        P.Click("btnSave", Good)
        Assert.Contains("Name Required", P.Label("lblError"))
        P.PostBack("actbpPledgerName", "", "actbpPledgerName", Name)
        Dim Saved = NZStr(ExecSQLScalar("SELECT PledgeID FROM tblCtcPledges WHERE PersonID=" & PersonID))
        ' Typing the ID of the pledge just saved must be refused as a duplicate.
        P.Click("btnSave", Good.Concat({"txtPledgeID", Saved}).ToArray())
        Assert.Contains("Pledge ID Exist", P.Label("lblError"))
        ' A blank ID with a range of 1 Dec 2025 to 31 Jan 2026 overlaps the saved 2025 pledge in
        ' the same fund, so it is refused.
        P.Click("btnSave", Good.Concat({"dteFrom", "1 Dec 2025", "dteTo", "31 Jan 2026"}).ToArray())
        Assert.Contains("still active pledge under this fund category", P.Label("lblError"))
        ' Only the one successful click wrote a row; every refused click wrote nothing.
        Assert.Equal(1, NZInt(ExecSQLScalar("SELECT COUNT(*) FROM tblCtcPledges WHERE PersonID=" & PersonID)))
    End Sub

    <Fact>
    Public Sub ReferLinkOpensTheInvitePanelAndCloseHidesIt()
        Dim Name As String = "", PersonID As Integer
        Dim P = Form(Name, PersonID)
        ' The invite link carries the picked name with spaces as "+", and its "&" is HTML-encoded
        ' as "&amp;".
        P.PostBack("lnkbtnRP", "")
        Assert.Matches("id=""invite""[^>]*DISPLAY: block", P.Html)
        Assert.Contains("InviteFriend.aspx?Name=" & Replace(Name, " ", "+") & "&amp;Type=gpc", P.Html)
        P.PostBack("lnkbtnClose", "")
        Assert.Matches("id=""invite""[^>]*DISPLAY: none", P.Html)
        ' Clear empties both the picker and the keyed-in date.
        P.Click("btnClear")
        Assert.Equal("", P.Fields("actbpPledgerName"))
        Assert.Equal("", P.Fields("dteKeyedIn"))
    End Sub
End Class
