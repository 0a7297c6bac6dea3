Imports System.Text.RegularExpressions

' CollectionPersonal.aspx, used over HTTP on the started site.
Public Class CollectionPersonalTests
    ''' <summary>
    ''' Records a Received Building Fund collection with head count 2 for the given day and amount,
    ''' and returns its collection ID.
    ''' </summary>
    Private Shared Function Collect(PledgeID As String, PersonID As Integer, Day As Date, Amount As Double) As String
        Dim Err As String = "", CID As String = ""
        setCollection(PledgeID, Now, "Building Fund", Day, PersonID, 2, "", Amount, "", Err, CID, "Received")
        Return CID
    End Function

    ''' <summary>The posted name of the edit row's control with this ID.</summary>
    Private Shared Function Field(P As PageClient, ID As String) As String
        ' The edit row's controls post under container-prefixed names, so the field is found by
        ' its "$ID" suffix. First throws if the page has no such field.
        Return P.Fields.Keys.First(Function(k) k.EndsWith("$" & ID))
    End Function

    Private Shared Function LinkTarget(P As PageClient, Text As String, Optional Row As Integer = 0) As String
        ' Returns the postback target of the Row-th link whose text is Text, read from its
        ' HTML-encoded __doPostBack call.
        Return Regex.Matches(P.Html, "__doPostBack\(&#39;([^&]*)&#39;,&#39;&#39;\)"">" & Text & "<")(Row).Groups(1).Value
    End Function

    <Fact>
    Public Sub AddsACollectionAgainstTheActivePledgeAndListsItNewestFirst()
        Dim PersonID = PledgeRulesTests.NewPersonID(), Err As String = "", PledgeID As String = ""
        setPledge(Now, "Building Fund", #1/1/2025#, #12/31/2025#, PersonID, "", "Monthly", 2, 30, "", True, "Active", Err, PledgeID)
        Dim Older = Collect(PledgeID, PersonID, #1/5/2025#, 30)
        ' Counts the logged item-data-bound errors before the page loads. The count must be the
        ' same afterwards, so listing the rows logs no error.
        Dim Logged = "SELECT COUNT(*) FROM tblMainLogs WHERE Details LIKE 'Error PledgePersonal_dgPledge_ItemDataBound%'", Before = NZInt(ExecSQLScalar(Logged))
        Dim P As New PageClient("CollectionPersonal.aspx?PID=" & PersonID)
        Assert.Contains(">" & Older & "<", P.Html)
        Assert.Equal(Before, NZInt(ExecSQLScalar(Logged)))
        P.Click("btnNew")
        Assert.Contains(">New Collection<", P.Html)
        ' The amount is keyed as -30 but is stored as 30.00, against the active pledge.
        P.PostBack(LinkTarget(P, "Update"), "", Field(P, "txtFromDate"), "10 Feb 2025", Field(P, "ddlFund"), "Building Fund",
                   Field(P, "txtAmount"), "-30", Field(P, "txtHeadCount"), "2", Field(P, "ddlCollectionStatus"), "Received")
        Dim CID = NZStr(ExecSQLScalar("SELECT CollectionID FROM tblCtcPledges WHERE Type='Collection' AND FromDate='2025-02-10' AND PersonID=" & PersonID))
        Assert.Contains("Collection ID:&nbsp;<strong>" & CID & "</strong> Successfully Saved", P.Label("lblError"))
        Assert.Equal(PledgeID & "|30.00", NZStr(ExecSQLScalar("SELECT PledgeID || '|' || Amount FROM tblCtcPledges WHERE CollectionID='" & CID & "'")))
        ' The February collection is listed before the January one, so the newest comes first.
        Assert.True(P.Html.IndexOf(">" & CID & "<") < P.Html.IndexOf(">" & Older & "<"))
        Assert.Contains(">No<", P.Html)
    End Sub

    <Fact>
    Public Sub APersonWithNoneGetsANewRowAndAnAdHocCollection()
        Dim PersonID = PledgeRulesTests.NewPersonID()
        ' With no collections the list opens straight onto a new row.
        Dim P As New PageClient("CollectionPersonal.aspx?PID=" & PersonID)
        Assert.Contains(">New Collection<", P.Html)
        ' Saving a collection for a person with no pledge stores AdHoc as its pledge ID.
        P.PostBack(LinkTarget(P, "Update"), "", Field(P, "txtFromDate"), "1 Mar 2025", Field(P, "txtAmount"), "12")
        Assert.Contains("Successfully Saved", P.Label("lblError"))
        Assert.Equal("AdHoc", NZStr(ExecSQLScalar("SELECT PledgeID FROM tblCtcPledges WHERE PersonID=" & PersonID)))
    End Sub

    <Fact>
    Public Sub EditsCancelsAndDeletesARow()
        Dim PersonID = PledgeRulesTests.NewPersonID()
        Dim Err As String = "", CID As String = ""
        setCollection("AdHoc", Now, "Mission Fund", #4/2/2025#, PersonID, 2, "", 30, "", Err, CID, "Returned")
        Dim Other = Collect("AdHoc", PersonID, #1/1/2025#, 5)
        Dim P As New PageClient("CollectionPersonal.aspx?PID=" & PersonID)
        P.Click(Regex.Match(P.Html, "name=""([^""]*\$Edit)""").Groups(1).Value)
        ' Edit fills the row from the stored collection, showing the date as "2 Apr 2025".
        Assert.Equal("Mission Fund|Returned|2 Apr 2025", String.Join("|", P.Fields(Field(P, "ddlFund")), P.Fields(Field(P, "ddlCollectionStatus")), P.Fields(Field(P, "txtFromDate"))))
        ' Cancel leaves edit mode, so the page has no date box left.
        P.PostBack(LinkTarget(P, "Cancel"), "")
        Assert.DoesNotContain("txtFromDate", P.Html)
        P.Click(Regex.Match(P.Html, "name=""([^""]*\$Edit)""").Groups(1).Value)
        P.PostBack(LinkTarget(P, "Update"), "", Field(P, "txtAmount"), "44", Field(P, "ddlCollectionStatus"), "Received")
        Assert.Contains("Collection ID:&nbsp;<strong>" & CID & "</strong> Successfully Updated", P.Label("lblError"))
        Assert.Equal("44.00|Received", NZStr(ExecSQLScalar("SELECT Amount || '|' || Status FROM tblCtcPledges WHERE CollectionID='" & CID & "'")))
        ' Deletes from the second row (index 1). With newest first this is the January collection,
        ' so the April one stays.
        P.PostBack(LinkTarget(P, "Delete", 1), "")
        Assert.Equal(0, NZInt(ExecSQLScalar("SELECT COUNT(*) FROM tblCtcPledges WHERE CollectionID='" & Other & "'")))
        Assert.DoesNotContain(">" & Other & "<", P.Html)
        Assert.Contains(">" & CID & "<", P.Html)
    End Sub
End Class
