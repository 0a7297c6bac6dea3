Imports System.Text.RegularExpressions
' CollectionBatchInput.aspx and its cell handler CollectionBatchInput.ashx, on the started site (login 1).
Public Class CollectionBatchInputTests
    ''' <summary>
    ''' Calls the cell handler for one field of one input row and returns the HTTP status, handing
    ''' the response text back through Body so the tests can check the JSON in it. FD is escaped but
    ''' FN is not, so field names must already be safe in a URL.
    ''' </summary>
    Private Shared Function Cell(FN As String, FD As String, RowID As Integer, ByRef Body As String) As Integer
        Dim r = PageClient.Get("CollectionBatchInput.ashx?FN=" & FN & "&FD=" & Uri.EscapeDataString(FD) & "&RowID=" & RowID)
        Body = r.Content.ReadAsStringAsync().Result
        Return r.StatusCode
    End Function

    ''' <summary>
    ''' Returns login 1's input RowIDs in ascending order. Where is appended as it stands after the
    ''' login filter, so it must begin with " AND".
    ''' </summary>
    Private Shared Function Rows(Optional Where As String = "") As Integer()
        Dim DT As DataTable = Nothing
        ExecSQLDR("SELECT RowID FROM tblPNCCollectionBatchInput WHERE InputByLoginID=1" & Where & " ORDER BY RowID", DT)
        Return DT.Rows.Cast(Of DataRow).Select(Function(r) CInt(r(0))).ToArray()
    End Function

    <Fact>
    Public Sub KeysInCellsAndSubmitsCompleteRowsAsCollections()
        Dim Name = UniqueName("Batch"), PersonID As Integer, Err As String = "", PledgeID As String = "", Body As String = ""
        NewDonor(Name, PersonID)
        setPledge(Now, "Building Fund", #1/1/2025#, #12/31/2025#, PersonID, "", "Monthly", 1, 10, "", False, "Active", Err, PledgeID)
        Dim P As New PageClient("CollectionBatchInput.aspx")
        ' Opening the page leaves login 1 with exactly 50 input rows. After the submit the count
        ' is still 50, so processed rows are replaced and the grid never shrinks.
        Assert.Equal(50, Rows().Length)
        Assert.Contains("var dbCols = ['RowID','PledgeID'", P.Html)
        Assert.Contains("<th>Collection Date</th>", P.Html)
        Dim R = Rows()
        ' Keying a known pledge ID answers 200 with RetVal -1, and the body carries the donor's
        ' name for the row.
        Assert.Equal(200, Cell("PledgeID", PledgeID, R(0), Body))
        Assert.Contains("""RetVal"":-1", Body)
        Assert.Contains(Name, Body)
        ' A typed day such as "Mon 15 Jan 2025" comes back in the body as the ISO date
        ' 2025-01-15T00:00:00.
        Cell("CollectionDate", "Mon 15 Jan 2025", R(0), Body)
        Assert.Contains("2025-01-15T00:00:00", Body)
        Cell("Amount", "10", R(0), Body)
        ' Row R(1) gets only an amount, so it counts as incomplete and is reported rather than
        ' processed. Only R(0) becomes a collection.
        Cell("Amount", "5", R(1), Body)
        P.Click("btnSubmit")
        Assert.Matches("^1 processed successfully, return msg: \d+ incomplete row", P.Label("lblMsg"))
        Assert.Equal("Building Fund|2025-01-15|10.00", NZStr(ExecSQLScalar("SELECT Fund || '|' || to_char(FromDate, 'YYYY-MM-DD') || '|' || Amount FROM tblCtcPledges WHERE Type='Collection' AND PledgeID='" & PledgeID & "'")))
        Assert.Equal(50, Rows().Length)
        Assert.Equal(50, Regex.Matches(P.Html, "data-col=""0""").Count)
        ' Blanks the partial row so later tests start from empty rows.
        Cell("Amount", "", R(1), Body)
    End Sub

    <Fact>
    Public Sub HandlerTypesTheValueAndAnswersFailedChecksWith403()
        Dim P As New PageClient("CollectionBatchInput.aspx")
        Dim Row = Rows().Last(), Body As String = ""
        ' A date without a year takes the current year, and a bare day number takes the current
        ' month and year.
        Cell("CollectionDate", "15 Jan", Row, Body)
        Assert.Contains(Now.Year & "-01-15T00:00:00", Body)
        Cell("CollectionDate", "15", Row, Body)
        Assert.Contains(Now.ToString("yyyy-MM") & "-15T00:00:00", Body)
        ' Failed checks answer 403 with a message. After the bad amount the body still holds the
        ' last good amount, 7.
        Assert.Equal(403, Cell("PledgeID", "NO-SUCH-PLEDGE", Row, Body))
        Assert.Contains("Pledge ID NO-SUCH-PLEDGE not found", Body)
        Assert.Equal(403, Cell("CollectionDate", "not a day", Row, Body))
        Assert.Contains("""RetVal"":3", Body)
        Cell("Amount", "7", Row, Body)
        Assert.Equal(403, Cell("Amount", "abc", Row, Body))
        Assert.Contains("'abc' is not a valid Amount", Body)
        Assert.Contains("""amount"":7", Body)
        Assert.Equal(403, Cell("DisplayName", "x", Row, Body))
        ' A row owned by another login (999) is refused, and the body's Rows list comes back
        ' empty.
        Dim Foreign = NZInt(ExecSQLScalar("INSERT INTO tblPNCCollectionBatchInput (InputByLoginID) VALUES (999); SELECT SCOPE_IDENTITY()"))
        Assert.Equal(403, Cell("Amount", "1", Foreign, Body))
        Assert.Contains("not an input row of this login", Body)
        Assert.Contains("""Rows"":[]", Body)
        Cell("Remarks", "refreshed", Row, Body)
        ' A plain Update postback does not reload the cells. Only with hRefresh set to 1 does the
        ' grid show the remark keyed through the handler.
        P.PostBack("fpsItemDetails", "Update")
        Assert.DoesNotContain("refreshed", P.Html)
        P.PostBack("fpsItemDetails", "Update", "hRefresh", "1")
        Assert.Contains("value=""refreshed""", P.Html)
        ' Blanking each field in turn leaves every column of the row null or empty, and the final
        ' query checks this.
        Cell("Remarks", "", Row, Body)
        Cell("CollectionDate", "", Row, Body)
        Cell("Amount", "", Row, Body)
        Assert.Equal(200, Cell("PledgeID", "", Row, Body))
        Assert.Equal("", NZStr(ExecSQLScalar("SELECT coalesce(PledgeID, Remarks, CollectionDate::text, Amount::text, '') FROM tblPNCCollectionBatchInput WHERE RowID=" & Row)))
    End Sub
End Class
