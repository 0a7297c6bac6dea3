' Saves and reads pledge and collection records in the single table tblCtcPledges, where a Type of
' 'Pledge' or 'Collection' tells the rows apart and a collection row carries the PledgeID of its
' pledge. The insert functions send one batch that inserts a row and selects SCOPE_IDENTITY(),
' then use that row ID to read the stored PledgeID or CollectionID back into a ByRef argument. The
' update functions build a SET list, each entry led by ", ", from the arguments that were
' supplied, cut off the first separator, and stamp ModifiedBy and ModifiedDate. The lookup helpers
' look for active pledges of one person and fund by date range. A page helper adds client-side
' hover highlighting to DataGrid rows.
Option Strict Off
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HTMLControls
Imports Microsoft.VisualBasic
Imports UtilityManager
Imports IGWebAppSecure.Main
Imports iControls


Module PledgeAndCollection
    Friend Function setPledge(ByVal DateKeyedIn As Date, _
                              ByVal ForFund As String, _
                              ByVal FromDate As Date, _
                              ByVal ToDate As Date, _
                              ByVal PersonID As Integer, _
                              ByVal PledgeID As String, _
                              ByVal Interval As String, _
                              ByVal HeadCount As Integer, _
                              ByVal Amount As Double, _
                              ByVal Remarks As String, _
                              ByVal AnnualStatement As Boolean, _
                              ByVal Status As String, _
                              ByRef ErrorMessage As String, _
                              ByRef refPledgeID As String) As Boolean
        ' Any runtime error jumps to ErrHandler, which fills ErrorMessage and logs it; the
        ' function then ends without a Return, so the caller gets False.
        On Error GoTo ErrHandler
        ' The INSERT and SELECT SCOPE_IDENTITY() go in one batch, so the single scalar call
        ' returns the new row's ID from the same scope. A HeadCount of zero or less is written as
        ' NULL: 3 gives 3, and 0 gives NULL.
        Dim qryString = "INSERT INTO tblCtcPledges(Type,CreatedDate,Fund,FromDate,ToDate,PersonID,PledgeID,Category,HeadCount,Amount,Remarks,anStatement,Status) " & _
                                                        " VALUES('Pledge'," & _
                                                        SQLQuotes(NZDate(DateKeyedIn, Date.Now), DBType.DBDateTime) & "," & _
                                                        SQLQuotes(NZStr(ForFund, ""), DBType.DBStringN) & "," & _
                                                        SQLQuotes(FromDate, DBType.DBDateTime) & "," & _
                                                         SQLQuotes(ToDate, DBType.DBDateTime) & "," & _
                                                        PersonID & "," & _
                                                        SQLQuotes(NZStr(PledgeID, ""), DBType.DBStringN) & "," & _
                                                        SQLQuotes(Interval, DBType.DBStringN) & "," & _
                                                        IIf(NZInt(HeadCount, 0) > 0, HeadCount, "NULL") & "," & _
                                                        SQLQuotes(Amount, DBType.DBNumeric) & "," & _
                                                        SQLQuotes(NZStr(Remarks, ""), DBType.DBStringN) & "," & _
                                                        SQLQuotes(AnnualStatement, DBType.DBStringN) & "," & _
                                                          SQLQuotes(Status, DBType.DBStringN) & "); SELECT SCOPE_IDENTITY() as ID"

        ' A null or non-numeric scalar becomes 0 through NZInt, which sends control to the failure
        ' branch.
        Dim recId As Integer = NZInt(ExecSQLScalar(qryString, 240, False, ""), 0)
        If recId > 0 Then
            ' Writes the caller's PledgeID onto the new row again by its ID. An empty or
            ' one-character PledgeID skips this step: "P" is skipped, while "P1" is written.
            If Len(PledgeID) > 1 Then
                Dim updStr = "UPDATE tblCtcPledges SET PledgeID=" & SQLQuotes(PledgeID, DBType.DBStringN) & _
                   " WHERE ID=" & recId
                Call ExecSQLNonQuery(updStr, 240, False, "")
            End If
            ' The ID returned to the caller is read from the stored row, not taken from the
            ' argument; a null column gives an empty string.
            refPledgeID = NZStr(ExecSQLScalar("SELECT PledgeID FROM tblCtcPledges WHERE ID=" & recId, 240, False, ""), "")
            Return True
        Else
            ErrorMessage = "Error in Saving Pledge"
            Return False
        End If
ErrHandler:
        ErrorMessage = " PledgeAndCollection_setPledge: " & Err.Number & " " & Err.Description
        ModuleLog(" PledgeAndCollection_setPledge: " & Err.Number & " " & Err.Description, SeverityLvl.ErrorNotify, False)
    End Function
    ''' <summary>
    ''' Builds a partial update of every row with Type 'Pledge' and this PledgeID. A string argument
    ''' that is Nothing leaves its column alone, and "" writes NULL. A zero HeadCount or Amount
    ''' leaves that column alone. FromDate, ToDate, PersonID and anStatement are written every time.
    ''' </summary>
    Friend Function updatePledge(ByVal PledgeID As String, _
                                 ByVal ForFund As String, _
                              ByVal FromDate As Date, _
                              ByVal ToDate As Date, _
                              ByVal PersonID As Integer, _
                              ByVal Interval As String, _
                              ByVal HeadCount As Integer, _
                              ByVal Amount As Double, _
                              ByVal Remarks As String, _
                              ByVal AnnualStatement As Boolean, _
                              ByVal Status As String, _
                              ByRef ErrorMessage As String) As Boolean
        On Error GoTo ErrHandler
        Dim valuesString = "" & _
                            IIf(ForFund Is Nothing, "", ", Fund = " & IIf(ForFund = "", "NULL", SQLQuotes(ForFund, DBType.DBStringN))) & _
                            ", FromDate=" & SQLQuotes(FromDate, DBType.DBDate) & _
                            ", ToDate=" & SQLQuotes(ToDate, DBType.DBDate) & _
                            ", PersonID=" & SQLQuotes(PersonID, DBType.DBStringN) & _
                            IIf(Interval Is Nothing, "", ", Category = " & IIf(Interval = "", "NULL", SQLQuotes(Interval, DBType.DBStringN))) & _
                            IIf(HeadCount = 0, "", ", HeadCount = " & IIf(HeadCount = 0, "NULL", SQLQuotes(HeadCount, DBType.DBStringN))) & _
                            IIf(Amount = 0, "", ", Amount = " & IIf(Amount = 0, "NULL", SQLQuotes(Amount, DBType.DBNumeric))) & _
                            IIf(Remarks Is Nothing, "", ", Remarks = " & IIf(Remarks = "", "NULL", SQLQuotes(Remarks, DBType.DBStringN))) & _
                            IIf(Status Is Nothing, "", ", Status = " & IIf(Status = "", "NULL", SQLQuotes(Status, DBType.DBStringN))) & _
                            ", anStatement=" & SQLQuotes(AnnualStatement, DBType.DBStringN)
        ' Every entry starts with ", ", so Mid(valuesString, 3) drops the first separator: ", Fund
        ' = 'X', FromDate=..." becomes "Fund = 'X', FromDate=...".
        If Len(valuesString) > 2 Then
            ' Type='Pledge' keeps the collection rows that setCollection stored with the same
            ' PledgeID out of the update.
            Dim qryStr As String = "UPDATE tblCtcPledges SET " & Mid(valuesString, 3) & _
                                                           ", ModifiedBy = " & GetCurrentLoginID() & _
                                                           ", ModifiedDate = GETDATE() WHERE Type='Pledge' AND PledgeID=" & _
                                                            SQLQuotes(Trim(PledgeID), DBType.DBStringN)
            ' True comes back only when ExecSQLNonQuery reports success; otherwise control reaches
            ' Exit Function, which returns False and leaves ErrorMessage unchanged.
            If ExecSQLNonQuery(qryStr, 240, False, "") Then Return True
        End If

        Exit Function
ErrHandler:
        ErrorMessage = " PledgeAndCollection_updatePledge: " & Err.Number & " " & Err.Description
        ModuleLog(" PledgeAndCollection_setPledge: " & Err.Number & " " & Err.Description, SeverityLvl.ErrorNotify, False)
    End Function
    ''' <summary>
    ''' Same partial-update rules as updatePledge, but rows are matched by CollectionID, not by Type
    ''' and PledgeID. The collection date is stored in the FromDate column, as setCollection stores
    ''' it.
    ''' </summary>
    Friend Function updateCollection(ByVal CollectionID As String, _
                                     ByVal ForFund As String, _
                              ByVal CollectionDate As Date, _
                              ByVal PersonID As Integer, _
                              ByVal HeadCount As Integer, _
                              ByVal chequeNo As String, _
                              ByVal Amount As Double, _
                              ByVal Remarks As String, _
                              ByVal Status As String, _
                              ByRef ErrorMessage As String) As Boolean
        On Error GoTo ErrHandler
        Dim valuesString = "" & _
                            IIf(ForFund Is Nothing, "", ", Fund = " & IIf(ForFund = "", "NULL", SQLQuotes(ForFund, DBType.DBStringN))) & _
                            ", FromDate=" & SQLQuotes(CollectionDate, DBType.DBDate) & _
                            ", PersonID=" & SQLQuotes(PersonID, DBType.DBStringN) & _
                            IIf(chequeNo Is Nothing, "", ", chequeNo = " & IIf(chequeNo = "", "NULL", SQLQuotes(chequeNo, DBType.DBStringN))) & _
                            IIf(HeadCount = 0, "", ", HeadCount = " & IIf(HeadCount = 0, "NULL", SQLQuotes(HeadCount, DBType.DBStringN))) & _
                            IIf(Amount = 0, "", ", Amount = " & IIf(Amount = 0, "NULL", SQLQuotes(Amount, DBType.DBNumeric))) & _
                            IIf(Remarks Is Nothing, "", ", Remarks = " & IIf(Remarks = "", "NULL", SQLQuotes(Remarks, DBType.DBStringN))) & _
                            IIf(Status Is Nothing, "", ", Status = " & IIf(Status = "", "NULL", SQLQuotes(Status, DBType.DBStringN)))

        ' Mid(valuesString, 3) removes the leading ", " of the first entry.
        If Len(valuesString) > 2 Then
            Dim qryStr As String = "UPDATE tblCtcPledges SET " & Mid(valuesString, 3) & _
                                                           ", ModifiedBy = " & GetCurrentLoginID() & _
                                                           ", ModifiedDate = GETDATE() WHERE CollectionID=" & _
                                                            SQLQuotes(Trim(CollectionID), DBType.DBStringN)
            ' The failure message ends in an HTML line break, so it can sit directly in page
            ' output next to other messages.
            If ExecSQLNonQuery(qryStr, 240, False, "") Then
                Return True
            Else
                ErrorMessage = "Error in updating Collection<BR>"
                Return False
            End If
        End If

        Exit Function
ErrHandler:
        ErrorMessage = " PledgeAndCollection_updatePledge: " & Err.Number & " " & Err.Description
        ModuleLog(" PledgeAndCollection_setPledge: " & Err.Number & " " & Err.Description, SeverityLvl.ErrorNotify, False)
    End Function

    ''' <summary>
    ''' Inserts a 'Collection' row tied to a pledge through PledgeID. CollectionDate goes into
    ''' FromDate, and ToDate is not set. A Status of Nothing is stored as an empty string. This
    ''' function has no On Error handler, so a runtime error from the database calls goes up to the
    ''' caller.
    ''' </summary>
    Friend Function setCollection(ByVal PledgeID As String, _
                                  ByVal DateKeyedIn As Date, _
                                  ByVal ForFund As String, _
                                  ByVal CollectionDate As Date, _
                                  ByVal PersonID As Integer, _
                                  ByVal HeadCount As Integer, _
                                  ByVal ChequeNo As String, _
                                  ByVal Amount As Double, _
                                  ByVal Remarks As String, _
                                  ByRef ErrorMessage As String, _
                                  ByRef CollectionID As String, _
                                  Optional ByVal Status As String = Nothing) As Boolean
        Dim recId As Integer
        ' The same one-batch insert and SCOPE_IDENTITY() pattern as setPledge; a HeadCount of zero
        ' or less is stored as NULL.
        recId = NZInt(ExecSQLScalar("INSERT INTO tblCtcPledges(PledgeID,Type,CreatedDate,Fund,FromDate,PersonID,HeadCount,chequeNo,Amount,Remarks,Status) " & _
                                                        " VALUES(" & SQLQuotes(NZStr(PledgeID, ""), DBType.DBStringN) & _
                                                        ",'Collection'," & _
                                                        SQLQuotes(NZDate(DateKeyedIn, Date.Now), DBType.DBDateTime) & "," & _
                                                        SQLQuotes(NZStr(ForFund, ""), DBType.DBStringN) & "," & _
                                                        SQLQuotes(CollectionDate, DBType.DBDateTime) & "," & _
                                                        PersonID & "," & _
                                                        IIf(NZInt(HeadCount, 0) > 0, HeadCount, "NULL") & "," & _
                                                        SQLQuotes(ChequeNo, DBType.DBStringN) & "," & _
                                                        SQLQuotes(Amount, DBType.DBNumeric) & "," & _
                                                        SQLQuotes(NZStr(Remarks, ""), DBType.DBStringN) & "," & _
                                                        SQLQuotes(NZStr(Status, ""), DBType.DBStringN) & "); SELECT SCOPE_IDENTITY() as ID", 240, False, ""), 0)
        If recId > 0 Then
            ' CollectionID is not part of the insert; its value is read back from the stored row
            ' by the identity ID, and a null column gives an empty string.
            CollectionID = NZStr(ExecSQLScalar("SELECT CollectionID FROM tblCtcPledges WHERE ID=" & recId, 240, False, ""), "")
            Return True
        Else
            ErrorMessage = "Error in Saving Collection"
            Return False
        End If
    End Function
    ''' <summary>
    ''' The database function's scalar is made an Integer, with null becoming 0, then implicitly
    ''' converted to Boolean under Option Strict Off: any non-zero value gives True.
    ''' </summary>
    Friend Function isPledgeIDExist(ByVal PledgeID As String) As Boolean
        Return (NZInt(ExecSQLScalar("SELECT dbo.fnPC_isPledgeIDExist(" & SQLQuotes(PledgeID, DBType.DBStringN) & ")", 240, False, ""), 0))
    End Function
    ''' <summary>
    ''' Counts active pledges of this person and fund whose stored range overlaps FromDate to
    ''' ToDate, and returns True for a count above zero. For example, a stored pledge from January
    ''' to June and a query from March to December match, since March &lt;= June and December &gt;=
    ''' January. The dates arrive as strings and are quoted as strings.
    ''' </summary>
    Friend Function isPledgeValid(ByVal PersonID As Integer, ByVal Fund As String, ByVal FromDate As String, ByVal ToDate As String) As Boolean
        Return (NZInt(ExecSQLScalar("SELECT Count(ID) FROM tblCtcPledges WHERE PersonID=" & PersonID & _
                                     " AND Fund =" & SQLQuotes(Fund, DBType.DBStringN) & _
                                     " AND Status='Active' AND Type ='Pledge' AND " & SQLQuotes(FromDate, DBType.DBStringN) & _
                                     "<= ToDate AND " & SQLQuotes(ToDate, DBType.DBStringN) & ">= FromDate ", 240, False, ""), 0))

    End Function
    ''' <summary>
    ''' Returns the PledgeID of an active pledge of this person and fund whose range contains
    ''' FromDate. The same date is used for both bounds of the overlap test. The result is an empty
    ''' string when no row matches.
    ''' </summary>
    Friend Function getPledgeID(ByVal PersonID As Integer, ByVal Fund As String, ByVal FromDate As String) As String
        Return NZStr(ExecSQLScalar("SELECT PledgeID FROM tblCtcPledges WHERE PersonID=" & PersonID & _
                                   " AND Fund =" & SQLQuotes(Fund, DBType.DBStringN) & _
                                   " AND Status='Active' AND Type ='Pledge' AND " & SQLQuotes(FromDate, DBType.DBStringN) & _
                                   "<= ToDate AND " & SQLQuotes(FromDate, DBType.DBStringN) & ">= FromDate ", 240, False, ""), "")
    End Function
    ''' <summary>
    ''' The grid is optional; with no grid, only the shared script is registered.
    ''' </summary>
    Friend Sub HighlightRowOnHover(ByVal pg As Page, Optional ByVal dg As DataGrid = Nothing)
        'Highlight morethan 1 datagrid rows clientside using javascript
        If dg IsNot Nothing Then
            ' DataGrid.Items holds only data rows, so header and footer rows get no hover
            ' handlers.
            For Each itm As DataGridItem In dg.Items
                'adding attributes to datagrid items. since UI html is written by server, we're able to add attributes on server
                itm.Attributes.Add("onMouseOver", "highlight(this, 1)")
                ' Both handlers call the highlight function registered below, so that script must
                ' be on the page for the attributes to work.
                itm.Attributes.Add("onMouseOut", "highlight(this, 0)")
            Next
        End If
        'Js function to highlight row
        If Not pg.ClientScript.IsClientScriptBlockRegistered("hiLiteDgRow") Then
            ' Registration under one key happens once per page, so several grids passed in on the
            ' same request share one function. The class is appended with spaces on both sides
            ' because the mouse-out branch removes only the exact text ' hgh ' with a single
            ' replace.
            pg.ClientScript.RegisterClientScriptBlock("".GetType, "hiLiteDgRow", "<script>function highlight(elrw, flag) { " & _
                                                      "elrw.className = (flag == 1) ? elrw.className + ' hgh ' : elrw.className.replace(' hgh ','') } </script>")
        End If
    End Sub
End Module
