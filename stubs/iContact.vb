' Stand-in for the iContact contact library: people, their roles, role tags and scheduled contact
' records (e-mails to send) kept in the application's database, and the contact picker control.
' Sending the e-mails is the mail server's work and is not rebuilt.
Imports System.Collections.Specialized

Namespace iContact
    Public Class iContact
        Public Shared Function GetPersonID(RoleID As Integer, Optional ByRef ErrMsg As String = "") As Integer
            Try
                Dim v = Scalar("SELECT PersonID FROM tblCtcRoles WHERE RoleID=@p0", RoleID)
                Return If(v Is Nothing OrElse IsDBNull(v), 0, CInt(v))
            Catch ex As Exception
                ErrMsg &= ex.Message
                Return 0
            End Try
        End Function

        ''' <summary>Creates a person and one role of RoleName for them; returns the PersonID, 0 on error.</summary>
        Public Shared Function CreatePersonRoleContact2(Optional Title As String = Nothing, Optional FirstName As String = Nothing,
                Optional MiddleName As String = Nothing, Optional LastName As String = Nothing, Optional Suffix As String = Nothing,
                Optional DisplayName As String = Nothing, Optional Gender As String = Nothing, Optional DOB As String = Nothing,
                Optional Organisation As String = Nothing, Optional Designation As String = Nothing, Optional Department As String = Nothing,
                Optional Salutation As String = Nothing, Optional RoleName As String = Nothing, Optional Address As String = Nothing,
                Optional City As String = Nothing, Optional State As String = Nothing, Optional Country As String = Nothing,
                Optional PostalCode As String = Nothing, Optional Tel1 As String = Nothing, Optional Tel2 As String = Nothing,
                Optional Fax As String = Nothing, Optional Mobile As String = Nothing, Optional Email1 As String = Nothing,
                Optional Email2 As String = Nothing, Optional Website As String = Nothing, Optional Remarks As String = Nothing,
                Optional Tags As String = Nothing, Optional ByRef ErrMsg As String = Nothing) As Integer
            Try
                Dim PersonID As Integer = CInt(Scalar("INSERT INTO tblCtcPersons (Title, FirstName, MiddleName, LastName) VALUES (@p0, @p1, @p2, @p3); SELECT SCOPE_IDENTITY()",
                                                      NullIfEmpty(Title), NullIfEmpty(FirstName), NullIfEmpty(MiddleName), NullIfEmpty(LastName)))
                Table("INSERT INTO tblCtcRoles (PersonID, RoleName, DisplayName, Organisation, Designation, Department, Address, City, State, Country, PostalCode, Tel1, Tel2, Fax, Mobile, Email1, Email2) " &
                      "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, @p11, @p12, @p13, @p14, @p15, @p16)",
                      PersonID, NullIfEmpty(RoleName), NullIfEmpty(DisplayName), NullIfEmpty(Organisation), NullIfEmpty(Designation), NullIfEmpty(Department),
                      NullIfEmpty(Address), NullIfEmpty(City), NullIfEmpty(State), NullIfEmpty(Country), NullIfEmpty(PostalCode), NullIfEmpty(Tel1),
                      NullIfEmpty(Tel2), NullIfEmpty(Fax), NullIfEmpty(Mobile), NullIfEmpty(Email1), NullIfEmpty(Email2))
                Return PersonID
            Catch ex As Exception
                ErrMsg &= ex.Message
                Return 0
            End Try
        End Function

        ''' <summary>Tags the role with each comma-separated tag it lacks; returns how many it has of them afterwards.</summary>
        Public Shared Function AddRoleTags(RoleID As Integer, Tags As String, Optional ByRef ErrMsg As String = "") As Integer
            Dim n As Integer
            Try
                For Each Tag In Split(Tags, ",").Select(Function(t) Trim(t)).Where(Function(t) t <> "")
                    Table("INSERT INTO tblCtcRoleTags (RoleID, Tag) SELECT @p0, @p1 WHERE NOT EXISTS (SELECT 1 FROM tblCtcRoleTags WHERE RoleID=@p0 AND Tag=@p1)", RoleID, Tag)
                    n += 1
                Next
            Catch ex As Exception
                ErrMsg &= ex.Message
                Return 0
            End Try
            Return n
        End Function

        ''' <summary>Records one contact (here an e-mail, Status "P" = pending) for the mail server to send; returns its ID.</summary>
        Public Shared Function CreateSingleContact2(Optional CreatedBy As String = Nothing, Optional ParentID As String = Nothing,
                Optional CampaignID As String = Nothing, Optional Priority As String = Nothing, Optional ContactDate As String = Nothing,
                Optional FromAddress As String = Nothing, Optional Subject As String = Nothing, Optional Body As String = Nothing,
                Optional ContactType As String = Nothing, Optional CCAddress As String = Nothing, Optional Attachments As String = Nothing,
                Optional Direction As String = Nothing, Optional BCCAddress As String = Nothing, Optional RoleIDs As String = Nothing,
                Optional DueDate As String = Nothing, Optional Status As String = Nothing, Optional Remarks As String = Nothing,
                Optional ToAddress As String = Nothing, Optional ByRef strMsgError As String = Nothing) As Integer
            Try
                Return CInt(Scalar("INSERT INTO tblCtcContacts (CreatedBy, ContactDate, FromAddress, ToAddress, BCCAddress, Subject, Body, ContactType, Direction, RoleID, Status) " &
                                   "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10); SELECT SCOPE_IDENTITY()",
                                   CInt(Val(CreatedBy)), If(IsDate(ContactDate), CDate(ContactDate), Now), NullIfEmpty(FromAddress), NullIfEmpty(ToAddress),
                                   NullIfEmpty(BCCAddress), NullIfEmpty(Subject), NullIfEmpty(Body), NullIfEmpty(ContactType), NullIfEmpty(Direction),
                                   CInt(Val(RoleIDs)), NullIfEmpty(Status)))
            Catch ex As Exception
                strMsgError &= ex.Message
                Return 0
            End Try
        End Function
    End Class

    ''' <summary>
    ''' Contact picker: a text box for a name. On postback a changed name is looked up in vwCtcPRoles
    ''' (first display name starting with it), RoleID is set to that role (-1 when none) and OnChange is
    ''' raised. Setting RoleID shows that role's name; -1 clears it.
    ''' </summary>
    Public Class iContactPickerACTB
        Inherits TextBox
        Public Event OnChange(Sender As Object, E As EventArgs)

        Public Property RoleID As Integer
            Get
                Return If(ViewState("RoleID"), -1)
            End Get
            Set(value As Integer)
                ViewState("RoleID") = value
                Text = If(value > 0, CStr(If(Scalar("SELECT DisplayName FROM vwCtcPRoles WHERE RoleID=@p0", value), "")), "")
            End Set
        End Property

        Protected Overrides Function LoadPostData(postDataKey As String, postCollection As NameValueCollection) As Boolean
            If Not MyBase.LoadPostData(postDataKey, postCollection) Then Return False
            Dim ID = If(Trim(Text) = "", Nothing, Scalar("SELECT TOP 1 RoleID FROM vwCtcPRoles WHERE LOWER(DisplayName) LIKE LOWER(@p0) ORDER BY DisplayName", Trim(Text) & "%"))
            ViewState("RoleID") = If(ID Is Nothing, -1, CInt(ID))
            Return True
        End Function

        Protected Overrides Sub RaisePostDataChangedEvent()
            MyBase.RaisePostDataChangedEvent()
            RaiseEvent OnChange(Me, EventArgs.Empty)
        End Sub
    End Class
End Namespace
