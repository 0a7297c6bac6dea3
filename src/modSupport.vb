Imports System.Web

''' <summary>
''' Holds shared helpers for a web application: reversible encryption of integer IDs through two
''' cTripleDES instances, a role lookup that formats contact text for mailers, lookup-table queries,
''' and scripts that close or redirect a pop-up window. Database reads go through ExecSQLDR or
''' ExecSQLScalar, and NZStr and NZInt supply defaults for missing values. DTFI is built once by
''' GetDTFI when the module initializes. CloseMe and RedirectMe end the current response, so code
''' after a call to them does not run.
''' </summary>
Module modSupport
    Friend DTFI As System.Globalization.DateTimeFormatInfo = GetDTFI()
    Friend DateFormat As String = "d MMM yyyy"
    Dim DebugLevel As Integer = 0
    ''' <summary>
    ''' Each Encrypt/Decrypt pair below uses only one of these instances, so an ID must be decrypted
    ''' by the partner of the function that encrypted it.
    ''' </summary>
    Friend TriDes As New cTripleDES("CHANGE_ME_KEY_1", "CHANGE_ME_IV_1")
    Friend TriDes2 As New cTripleDES("CHANGE_ME_KEY_2", "CHANGE_ME_IV_2")
    Function DecryptID(Cipher As String) As Integer
        On Error Resume Next
        ' Setting -999 first means a decrypt that raises an error, which On Error Resume Next
        ' skips, still returns -999.
        DecryptID = -999
        DecryptID = NZInt(TriDes.DecryptFrAlphaNum(Cipher), -999)
    End Function
    Function EncryptID(ID As Integer) As String
        On Error Resume Next
        ' If encryption raises an error, the Return is skipped and the function yields Nothing.
        Return TriDes.EncryptToAlphaNum(CStr(ID))
    End Function

    ''' <summary>
    ''' Mirrors DecryptID but uses TriDes2, pairing only with EncryptID2.
    ''' </summary>
    Function DecryptID2(Cipher As String) As Integer
        On Error Resume Next
        DecryptID2 = -999
        DecryptID2 = NZInt(TriDes2.DecryptFrAlphaNum(Cipher), -999)
    End Function
    Function EncryptID2(ID As Integer) As String
        On Error Resume Next
        Return TriDes2.EncryptToAlphaNum(CStr(ID))
    End Function
    ''' <summary>
    ''' Returns True only when a row is found; otherwise it returns False and leaves the ByRef
    ''' arguments unchanged.
    ''' </summary>
    Friend Function GetRoleData(RoleID As Integer, ByRef Organisation As String, ByRef MailerDetails As String, ByRef AttnTo As String) As Boolean
        On Error GoTo ErrHandler
        Dim DT As DataTable = Nothing
        Dim SQL As String = "SELECT DisplayName, Organisation, Designation, Department, Address, City, State, Country, PostalCode, Tel1, Fax, Mobile, Email1 FROM vwCtcPRoles WHERE RoleID=" & RoleID
        Dim str As String
        If ExecSQLDR(SQL, DT, 240, False, "") > 0 Then
            Dim r As DataRow = DT.Rows(0)
            MailerDetails = NZStr(r("Address"), "")
            str = NZStr(r("Country"), "")
            ' Parts are joined country first, so Country "Malaysia", State "Selangor", City "Shah
            ' Alam" and PostalCode "40000" give "Malaysia, Selangor, Shah Alam, 40000".
            If Len(NZStr(r("State"), "")) > 0 Then str = IIf(Len(str) > 0, str & ", ", "") & NZStr(r("State"), "")
            If Len(NZStr(r("City"), "")) > 0 Then str = IIf(Len(str) > 0, str & ", ", "") & NZStr(r("City"), "")
            If Len(NZStr(r("PostalCode"), "")) > 0 Then str = IIf(Len(str) > 0, str & ", ", "") & NZStr(r("PostalCode"), "")
            ' The location line goes under the address after a CRLF; with an empty address it
            ' becomes the first line.
            If Len(str) > 0 Then MailerDetails = IIf(Len(MailerDetails) > 0, MailerDetails & vbCrLf, "") & str
            str = ""
            If Len(NZStr(r("Tel1"), "")) > 0 Then str = "Tel: " & NZStr(r("Tel1"), "")
            If Len(NZStr(r("Fax"), "")) > 0 Then str = IIf(Len(str) > 0, str & ", ", "") & "Fax: " & NZStr(r("Fax"), "")
            If Len(NZStr(r("Mobile"), "")) > 0 Then str = IIf(Len(str) > 0, str & ", ", "") & "Mobile: " & NZStr(r("Mobile"), "")
            If Len(NZStr(r("Email1"), "")) > 0 Then str = IIf(Len(str) > 0, str & ", ", "") & "Email: " & NZStr(r("Email1"), "")
            If Len(str) > 0 Then MailerDetails = IIf(Len(MailerDetails) > 0, MailerDetails & vbCrLf, "") & str

            str = NZStr(r("Designation"), "")
            If Len(NZStr(r("Department"), "")) > 0 Then str = IIf(Len(str) > 0, str & ", ", "") & NZStr(r("Department"), "")
            AttnTo = NZStr(r("DisplayName"), "")
            ' Designation "Manager" and Department "Finance" give the DisplayName followed by "
            ' (Manager, Finance)".
            If Len(str) > 0 Then AttnTo = AttnTo & " (" & str & ")"

            Organisation = NZStr(r("Organisation"), "")
            r = Nothing
            GetRoleData = True
        End If
' The success path and the error path both finish here.
ExitProc:
        DT = Nothing
        Exit Function

ErrHandler:
        ModuleLog("modSupport.GetRoleData() Err " & Err.Number & ": " & Err.Description, SeverityLvl.ErrorNotify, False)
        GoTo ExitProc
    End Function
    ''' <summary>
    ''' Uses the same "d MMM yyyy" pattern as DateFormat, with a space as the date separator.
    ''' </summary>
    Friend Function GetDTFI() As System.Globalization.DateTimeFormatInfo
        Dim tmpDTFI As New System.Globalization.DateTimeFormatInfo
        tmpDTFI.DateSeparator = " "
        tmpDTFI.ShortDatePattern = "d MMM yyyy"
        Return tmpDTFI
    End Function
    Friend Function GetBRLookupDesc(Category As String, Key As String) As String
        Dim SQL As String
        ' TOP 1 returns a single description even if the category and key are duplicated; when
        ' there is no row, the result is the empty string.
        SQL = "SELECT TOP 1 Description FROM tblBPLookup WHERE (LookupCat=" & SQLQuotes(Category, modData.DBType.DBStringN) & ") AND (LookupKey=" & SQLQuotes(Key, modData.DBType.DBStringN) & ")"
        Return NZStr(ExecSQLScalar(SQL, 240, False, ""), "")
    End Function
    Friend Function GetBRLookupDispOrder(Category As String, Key As String, Optional DefValue As Integer = 0) As Integer
        Dim SQL As String
        SQL = "SELECT TOP 1 DispOrder FROM tblBPLookup WHERE (LookupCat=" & SQLQuotes(Category, modData.DBType.DBStringN) & ") AND (LookupKey=" & SQLQuotes(Key, modData.DBType.DBStringN) & ")"
        ' DefValue is returned when no row matches or DispOrder is null.
        Return NZInt(ExecSQLScalar(SQL, 240, False, ""), DefValue)
    End Function
    Friend Sub CloseMe(Optional Message As String = "", Optional ParentSubmitData As String = "")
        Dim s As String = ""
        HttpContext.Current.Response.Clear()
        If Len(ParentSubmitData) > 0 Then
            ' Backslashes are escaped before quotes so the added escapes are not doubled; the
            ' opener's form is submitted only if the opener is open and has an hRefresh field.
            s = "if (window.opener && !window.opener.closed) {if (window.opener.document.getElementById('hRefresh') != null) {window.opener.document.getElementById('hRefresh').value='" & Replace(Replace(ParentSubmitData, "\", "\\"), "'", "\'") & "'; window.opener.document.forms[0].submit();}}"
        End If
        If Len(Message) > 0 Then s = IIf(Len(s) > 0, s & vbCrLf, "") & "alert('" & Replace(Replace(Message, "\", "\\"), "'", "\'") & "');"
        ' self.close comes last so that any alert is shown before the window closes.
        s = IIf(Len(s) > 0, s & vbCrLf, "") & "self.close();"
        HttpContext.Current.Response.Write("<SCRIPT>" & s & "</SCRIPT>")
        ' Together with the Clear call above, this sends only the script to the browser.
        HttpContext.Current.Response.End()
    End Sub
    Friend Sub RedirectMe(URL As String, Optional Message As String = "", Optional ParentSubmitData As String = "")
        Dim s As String = ""
        HttpContext.Current.Response.Clear()
        If Len(ParentSubmitData) > 0 Then
            s = "if (window.opener && !window.opener.closed) {if (window.opener.document.getElementById('hRefresh') != null) {window.opener.document.getElementById('hRefresh').value='" & Replace(Replace(ParentSubmitData, "\", "\\"), "'", "\'") & "'; window.opener.document.forms[0].submit();}}"
        End If
        If Len(Message) > 0 Then s = IIf(Len(s) > 0, s & vbCrLf, "") & "alert('" & Replace(Replace(Message, "\", "\\"), "'", "\'") & "');"
        ' Navigates the current window instead of closing it; the URL is escaped like the other
        ' strings.
        s = IIf(Len(s) > 0, s & vbCrLf, "") & "document.location.href='" & Replace(Replace(URL, "\", "\\"), "'", "\'") & "';"
        HttpContext.Current.Response.Write("<SCRIPT>" & s & "</SCRIPT>")
        HttpContext.Current.Response.End()
    End Sub
    Friend Function RTRIM_CRLF(Input As String) As String
        ' Trims only trailing CR, LF and spaces, so "abc \r\n" becomes "abc"; a trailing tab stops
        ' the loop.
        Do While Len(Input) > 0 AndAlso (Asc(Right(Input, 1)) = 13 Or Asc(Right(Input, 1)) = 10 Or Asc(Right(Input, 1)) = 32)
            Input = Left(Input, Len(Input) - 1)
        Loop
        Return Input
    End Function
    ''' <summary>
    ''' Every entry is logged under the source name "PledgeAndCollection".
    ''' </summary>
    Friend Sub ModuleLog(strData As String, Optional NotifySeverityLevel As SeverityLvl = SeverityLvl.ErrorNotify, Optional ForceLogToTxtFile As Boolean = False)
        Log("PledgeAndCollection", strData, NotifySeverityLevel, ForceLogToTxtFile, False)
    End Sub
    Friend Function GetCnnStr() As String
        On Error Resume Next
        ' If the "CydeVio" entry is missing, the error is skipped and the function returns
        ' Nothing.
        Return NZStr(System.Configuration.ConfigurationManager.ConnectionStrings("CydeVio").ConnectionString, "")
    End Function
End Module
