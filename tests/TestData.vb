''' <summary>Donors for the page tests, stored as the contact library stores them.</summary>
Friend Module TestData
    Private ReadOnly Rnd As New Random

    ''' <summary>A unique name, so that the picker finds just this donor.</summary>
    Function UniqueName(Prefix As String) As String
        Return Prefix & " " & Rnd.Next(100000000)
    End Function

    ''' <summary>Adds a person with a personal role; returns the RoleID and sets PersonID.</summary>
    Function NewDonor(Name As String, ByRef PersonID As Integer, Optional NRIC As String = "", Optional Tel1 As String = "", Optional Mobile As String = "", Optional Email As String = "") As Integer
        PersonID = NZInt(ExecSQLScalar("INSERT INTO tblCtcPersons (LastName) VALUES (" & SQLQuotes(Name, DBType.DBString) & "); SELECT SCOPE_IDENTITY()"))
        Dim RoleID = NZInt(ExecSQLScalar("INSERT INTO tblCtcRoles (PersonID, DisplayName, Tel1, Mobile, Email1, Address) VALUES (" & PersonID & "," &
                                         SQLQuotes(Name, DBType.DBString) & "," & SQLQuotes(Tel1, DBType.DBString) & "," & SQLQuotes(Mobile, DBType.DBString) & "," &
                                         SQLQuotes(Email, DBType.DBString) & ",'1 Main Street'); SELECT SCOPE_IDENTITY()"))
        If NRIC <> "" Then ExecSQLNonQuery("INSERT INTO tblCtcRoleData (RoleID, FieldName, FieldData) VALUES (" & RoleID & ",'NRIC','" & NRIC & "')")
        Return RoleID
    End Function
End Module
