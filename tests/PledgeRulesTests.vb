Public Class PledgeRulesTests
    <Fact>
    Public Sub SetPledgeStoresRow()
        Dim Err As String = "", ID As String = ""
        Assert.True(setPledge(Now, "Building Fund", #1/1/2025#, #12/31/2025#, 901, "", "Monthly", 2, 100, "r", True, "Active", Err, ID))
        Assert.StartsWith("P", ID)
    End Sub
End Class
