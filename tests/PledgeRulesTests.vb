' The rules that the pledge and collection pages rest on, run on the database as the pages call them.
Public Class PledgeRulesTests
    ''' <summary>
    ''' Shared by all tests in this class, and also reached from the search tests through
    ''' NewPersonID.
    ''' </summary>
    Private Shared ReadOnly Rnd As New Random

    ''' <summary>
    ''' Rnd.Next(100000000) gives 0 to 99,999,999, so IDs run from 1,000,000 to 100,999,999. No
    ''' person row is made; the rule functions are called with the bare ID.
    ''' </summary>
    Friend Shared Function NewPersonID() As Integer
        Return 1000000 + Rnd.Next(100000000)
    End Function

    ''' <summary>
    ''' Saves an Active monthly pledge: head count 2, amount 150.5, annual statement on. The assert
    ''' fails with setPledge's Err text. An empty PledgeID lets setPledge assign one, which comes
    ''' back through ID.
    ''' </summary>
    Private Shared Function Pledge(PersonID As Integer, Fund As String, FromDate As Date, ToDate As Date, Optional PledgeID As String = "") As String
        Dim Err As String = "", ID As String = ""
        Assert.True(setPledge(Now, Fund, FromDate, ToDate, PersonID, PledgeID, "Monthly", 2, 150.5, "rem", True, "Active", Err, ID), Err)
        Return ID
    End Function

    <Fact>
    Public Sub SetPledgeStoresTheRowAndReadsBackGivenOrAssignedPledgeID()
        Dim PersonID = NewPersonID()
        Dim Given = "G" & PersonID
        ' A given PledgeID comes back unchanged through the ID out parameter.
        Assert.Equal(Given, Pledge(PersonID, "Building Fund", #1/1/2025#, #12/31/2025#, Given))
        Dim DT As DataTable = Nothing
        ExecSQLDR("SELECT * FROM tblCtcPledges WHERE PledgeID='" & Given & "'", DT)
        With DT.Rows(0)
            Assert.Equal("Pledge", .Item("Type"))
            Assert.Equal(#1/1/2025#, .Item("FromDate"))
            Assert.Equal(150.5D, CDec(.Item("Amount")))
            Assert.Equal(True, .Item("anStatement"))
            Assert.Equal("Active", .Item("Status"))
        End With
        ' A second pledge for the same person but another fund, with no ID given. The assigned ID
        ' must match the stored row and not be empty.
        Dim Assigned = Pledge(PersonID, "Mission Fund", #1/1/2025#, #12/31/2025#)
        Assert.Equal(Assigned, NZStr(ExecSQLScalar("SELECT PledgeID FROM tblCtcPledges WHERE Fund='Mission Fund' AND PersonID=" & PersonID)))
        Assert.NotEqual("", Assigned)
    End Sub

    <Fact>
    Public Sub IsPledgeIDExistFindsOnlyStoredPledgeIDs()
        Dim ID = Pledge(NewPersonID(), "Building Fund", #1/1/2025#, #12/31/2025#)
        Assert.True(isPledgeIDExist(ID))
        ' Appending "x" makes an ID that was never stored, so the check matches whole IDs only.
        Assert.False(isPledgeIDExist(ID & "x"))
    End Sub

    <Fact>
    Public Sub IsPledgeValidReportsOverlapsOfTheSamePersonAndFund()
        Dim PersonID = NewPersonID()
        Pledge(PersonID, "Building Fund", #1/1/2025#, #12/31/2025#)
        ' True means an overlap exists. A range of 1 Dec 2024 to 1 Jan 2025 touches only the first
        ' day of the stored 2025 pledge and still counts as an overlap.
        Assert.True(isPledgeValid(PersonID, "Building Fund", CStr(#6/1/2025#), CStr(#7/31/2025#)))
        Assert.True(isPledgeValid(PersonID, "Building Fund", CStr(#12/1/2024#), CStr(#1/1/2025#)))
        ' Neither a range after the pledge nor the same range in another fund overlaps.
        Assert.False(isPledgeValid(PersonID, "Building Fund", CStr(#1/1/2026#), CStr(#12/31/2026#)))
        Assert.False(isPledgeValid(PersonID, "Mission Fund", CStr(#6/1/2025#), CStr(#7/31/2025#)))
    End Sub

    <Fact>
    Public Sub GetPledgeIDFindsThePledgeWhoseRangeHoldsTheDay()
        Dim PersonID = NewPersonID()
        Dim ID = Pledge(PersonID, "Building Fund", #1/1/2025#, #6/30/2025#)
        ' The ToDate is inclusive: 30 Jun finds the pledge and 1 Jul does not. When nothing
        ' matches, the result is an empty string.
        Assert.Equal(ID, getPledgeID(PersonID, "Building Fund", CStr(#6/30/2025#)))
        Assert.Equal("", getPledgeID(PersonID, "Building Fund", CStr(#7/1/2025#)))
        Assert.Equal("", getPledgeID(PersonID, "Mission Fund", CStr(#3/1/2025#)))
    End Sub

    <Fact>
    Public Sub SetCollectionReturnsCollectionIDAndKeepsPledgeID()
        Dim PersonID = NewPersonID()
        Dim Err As String = "", CID As String = ""
        ' "P-KEPT" is not a stored pledge, yet it is kept on the collection row as given. The new
        ' CollectionID comes back through CID.
        Assert.True(setCollection("P-KEPT", Now, "Building Fund", #2/1/2025#, PersonID, 3, "CH1", 40, "r", Err, CID))
        Assert.NotEqual("", CID)
        Dim DT As DataTable = Nothing
        ExecSQLDR("SELECT * FROM tblCtcPledges WHERE CollectionID='" & CID & "'", DT)
        Assert.Equal("Collection", DT.Rows(0)("Type"))
        Assert.Equal("P-KEPT", DT.Rows(0)("PledgeID"))
        Assert.Equal("CH1", DT.Rows(0)("chequeNo"))
    End Sub

    <Fact>
    Public Sub UpdatePledgeChangesThePledgeAndNotItsCollections()
        Dim PersonID = NewPersonID()
        Dim ID = Pledge(PersonID, "Building Fund", #1/1/2025#, #12/31/2025#)
        Dim Err As String = "", CID As String = ""
        setCollection(ID, Now, "Building Fund", #2/1/2025#, PersonID, 3, "", 40, "feb", Err, CID)
        ' Nothing is passed for the interval and the remarks, and 0 for the head count; only the
        ' fund, dates, amount, statement flag and status are checked afterwards.
        Assert.True(updatePledge(ID, "Mission Fund", #2/1/2025#, #6/30/2025#, PersonID, Nothing, 0, 300, Nothing, False, "Closed", Err))
        ' The || operator joins the columns in SQL. The filter on Type='Pledge' picks the pledge
        ' row out of the rows that share its PledgeID.
        Assert.Equal("Mission Fund|300.00|Closed", NZStr(ExecSQLScalar("SELECT Fund || '|' || Amount || '|' || Status FROM tblCtcPledges WHERE Type='Pledge' AND PledgeID='" & ID & "'")))
        ' The collection row keeps its own fund and amount; its NULL status is read as ''.
        Assert.Equal("Building Fund|40.00|", NZStr(ExecSQLScalar("SELECT Fund || '|' || Amount || '|' || coalesce(Status, '') FROM tblCtcPledges WHERE CollectionID='" & CID & "'")))
    End Sub

    <Fact>
    Public Sub UpdateCollectionWritesNullForEmptyAndLeavesNothingAlone()
        Dim PersonID = NewPersonID()
        Dim Err As String = "", CID As String = ""
        setCollection("", Now, "Building Fund", #2/1/2025#, PersonID, 3, "CH1", 40, "keep", Err, CID)
        ' An empty cheque number is written as NULL, Nothing leaves the remarks unchanged, and a
        ' head count of 0 leaves the stored 3 in place.
        Assert.True(updateCollection(CID, "Mission Fund", #3/1/2025#, PersonID, 0, "", 55, Nothing, Nothing, Err))
        Dim DT As DataTable = Nothing
        ExecSQLDR("SELECT * FROM tblCtcPledges WHERE CollectionID='" & CID & "'", DT)
        With DT.Rows(0)
            Assert.Equal("Mission Fund", .Item("Fund"))
            Assert.True(IsDBNull(.Item("chequeNo")))
            Assert.Equal("keep", .Item("Remarks"))
            Assert.Equal(3, .Item("HeadCount"))
            Assert.Equal(55D, CDec(.Item("Amount")))
        End With
    End Sub
End Class
