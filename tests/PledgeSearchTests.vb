Imports System.Text.RegularExpressions

' popPCSearch.aspx (class WebForm1), used over HTTP on the started site.
Public Class PledgeSearchTests
    ''' <summary>
    ''' Saves a pledge running six months from FromDate with the given status. The result of
    ''' setPledge is not checked; the ID it assigns is returned.
    ''' </summary>
    Private Shared Function Pledge(PersonID As Integer, Fund As String, FromDate As Date, Optional Status As String = "Active") As String
        Dim Err As String = "", ID As String = ""
        setPledge(Now, Fund, FromDate, FromDate.AddMonths(6), PersonID, "", "Monthly", 1, 10, "", False, Status, Err, ID)
        Return ID
    End Function

    ''' <summary>
    ''' Scrapes the text of each pledge ID link in the dgPledges grid, in the order the page lists
    ''' them.
    ''' </summary>
    Private Shared Function Found(P As PageClient) As String()
        Return Regex.Matches(P.Html, "id=""dgPledges_[^""]*lnkPledgeID[^""]*""[^>]*>([^<]*)<").Cast(Of Match).Select(Function(m) m.Groups(1).Value).ToArray()
    End Function

    ''' <summary>Searches with the given filters set and the rest cleared; gives the pledge IDs found, sorted.</summary>
    Private Shared Function Search(P As PageClient, ParamArray Filters() As String) As String
        ' Every filter is first set to empty or unticked, and the given Filters are appended after
        ' it. The result is sorted so that it can be compared with IDs in any order.
        P.Click("btnSearch", {"actbpPledgerName", "", "chkRelatives", Nothing, "dteFrom", "", "dteTo", "", "ddlFund", "", "txtPledgeID", "",
                              "txtContactNumber", "", "ddlPledgeStatus", "", "txtNRIC", "", "txtEmail", ""}.Concat(Filters).ToArray())
        Return String.Join(",", Found(P).OrderBy(Function(x) x))
    End Function

    ''' <summary>Clicks the pledge ID link; the popup must hand that ID to its opener.</summary>
    Private Shared Sub Choose(P As PageClient, ID As String)
        ' Finds the postback target of the link whose text is ID and posts it. The reply must be a
        ' script that passes ID to the opener and closes the popup.
        P.PostBack(Regex.Match(P.Html, "__doPostBack\(&#39;([^&]*)&#39;,&#39;&#39;\)""[^>]*>" & ID & "<").Groups(1).Value, "")
        Assert.Contains("opener.searchPledgeID('" & ID & "');self.close();", P.Html)
    End Sub

    <Fact>
    Public Sub ListsEveryPledgeNewestFirstAndHandsTheChosenIDToTheOpener()
        Dim Newest = Pledge(PledgeRulesTests.NewPersonID(), "Building Fund", #1/1/2025#)
        ' Counted after Newest is saved; other rows may be added during the test, so the shown
        ' total only has to lie between this count and a later one.
        Dim Before = NZInt(ExecSQLScalar("SELECT COUNT(*) FROM vwCtcPledges"))
        Dim P As New PageClient("popPCSearch.aspx")
        Dim n = CInt(Regex.Match(P.Html, "Search Result: (\d+) Record\(s\) Found").Groups(1).Value)
        Assert.InRange(n, Before, NZInt(ExecSQLScalar("SELECT COUNT(*) FROM vwCtcPledges")))
        Assert.Equal(n, Found(P).Length)
        ' The fund list shows each fund once, however many pledges use it.
        Assert.Equal(1, Regex.Matches(P.Html, ">Mission Fund</option>").Count)
        Assert.Contains(Newest, Found(P))
        Choose(P, Newest)
        Dim Name = UniqueName("Marked"), PersonID As Integer
        NewDonor(Name, PersonID, Tel1:="<b>61</b>")
        Dim ID = Pledge(PersonID, "Building Fund", #1/1/2025#)
        ExecSQLNonQuery("UPDATE tblCtcPledges SET PledgeID='" & ID & "''<i>' WHERE PledgeID='" & ID & "'")
        Search(P, "actbpPledgerName", Name)
        Assert.Contains("<strong>Tel1:</strong> &lt;b&gt;61&lt;/b&gt;<BR>", P.Html)
        P.PostBack(Regex.Match(P.Html, "__doPostBack\(&#39;([^&]*)&#39;,&#39;&#39;\)""[^>]*>" & ID & "&#39;&lt;i&gt;<").Groups(1).Value, "")
        Assert.Contains("opener.searchPledgeID('" & ID & "\u0027\u003ci\u003e');self.close();", P.Html)
    End Sub

    <Fact>
    Public Sub SearchNarrowsByEachFilter()
        Dim Name = UniqueName("Searched"), PersonID As Integer, Tag = PledgeRulesTests.NewPersonID()
        ' The random Tag makes the NRIC, the phone "6"+Tag and the email unique. Searching on the
        ' bare Tag and on a prefix of the email therefore finds only this donor.
        Dim RoleID = NewDonor(Name, PersonID, "Z9" & Tag, "6" & Tag, Email:=Tag & "@mail.example")
        Dim A = Pledge(PersonID, "Building Fund", #1/1/2025#), B = Pledge(PersonID, "Mission Fund", #3/1/2024#, "Completed")
        Dim Relative = UniqueName("Relative"), RelPersonID As Integer
        Dim RelRoleID = NewDonor(Relative, RelPersonID)
        Dim C = Pledge(RelPersonID, "Building Fund", #1/1/2025#)
        ' Links the relative's role to the donor's role. With chkRelatives ticked, a search on the
        ' donor's name returns only the relative's pledge C and adds a Relative column.
        ExecSQLNonQuery("INSERT INTO tblCtcRelationships (RoleID_A, RoleID_B) VALUES (" & RelRoleID & "," & RoleID & ")")
        Dim P As New PageClient("popPCSearch.aspx")
        Assert.Equal(String.Join(",", {A, B}.OrderBy(Function(x) x)), Search(P, "actbpPledgerName", Name))
        Assert.Equal(A, Search(P, "actbpPledgerName", Name, "ddlFund", "Building Fund"))
        Assert.Equal(B, Search(P, "actbpPledgerName", Name, "ddlPledgeStatus", "Completed"))
        ' B starts on 1 Mar 2024, inside this range; A starts in 2025, outside it.
        Assert.Equal(B, Search(P, "actbpPledgerName", Name, "dteFrom", "1 Feb 2024", "dteTo", "1 Mar 2024"))
        Assert.Equal(A, Search(P, "txtPledgeID", A))
        Assert.Equal(String.Join(",", {A, B}.OrderBy(Function(x) x)), Search(P, "txtContactNumber", CStr(Tag)))
        Assert.Equal(String.Join(",", {A, B}.OrderBy(Function(x) x)), Search(P, "txtNRIC", "Z9" & Tag))
        Assert.Equal(String.Join(",", {A, B}.OrderBy(Function(x) x)), Search(P, "txtEmail", Tag & "@mail"))
        Assert.DoesNotContain(">Relative<", P.Html)
        Assert.Equal(C, Search(P, "actbpPledgerName", Name, "chkRelatives", "on"))
        Assert.Contains(">Relative<", P.Html)
        Assert.Equal("", Search(P, "txtPledgeID", "NO SUCH PLEDGE"))
        Assert.Contains("Search Result: 0 Record(s) Found", P.Html)
    End Sub

    <Fact>
    Public Sub PagesMoveThroughTheCurrentSearch()
        Dim Name = UniqueName("Paged"), PersonID As Integer
        NewDonor(Name, PersonID)
        ' Twelve pledges start seven months apart. The list is reversed so that it matches the
        ' newest-first order in which the grid is expected to list them.
        Dim IDs = Enumerable.Range(0, 12).Select(Function(i) Pledge(PersonID, "Building Fund", #1/1/2020#.AddMonths(i * 7))).Reverse().ToArray()
        Dim P As New PageClient("popPCSearch.aspx")
        P.Click("btnSearch", "actbpPledgerName", Name)
        Assert.Contains("Search Result: 12 Record(s) Found", P.Html)
        ' Twelve rows at the default page size make two pages: ten on the first and two on the
        ' last.
        Assert.Contains("of 2", P.Label("lblTotalPages"))
        Choose(P, IDs(11))
        P.PostBack("NextPage", "")
        Assert.Equal(IDs.Skip(10), Found(P))
        P.PostBack("FirstPage", "")
        Assert.Equal(IDs.Take(10), Found(P))
        P.PostBack("LastPage", "")
        Assert.Equal(IDs.Skip(10), Found(P))
        P.PostBack("PrevPage", "")
        Assert.Equal(IDs.Take(10), Found(P))
        P.PostBack("cmbPage", "", "cmbPage", "2")
        Assert.Equal(IDs.Skip(10), Found(P))
        ' With a page size of 20, all twelve rows fit on one page.
        P.PostBack("ddlPageSize", "", "ddlPageSize", "20")
        Assert.Equal(IDs, Found(P))
    End Sub
End Class
