Imports System.Web

Public Module modLogging
    ''' <summary>
    ''' A lower value means more severe. Values of 100 and below, the three error levels, are also
    ''' written to tblMainLogs.
    ''' </summary>
    Friend Enum SeverityLvl
        InfoOnly = 200
        DebugInfo = 150
        ErrorLogOnly = 100
        ErrorNotify = 50
        ErrorNotifyUrgent = 0
    End Enum
    Friend LogDir As String = System.Configuration.ConfigurationManager.AppSettings("LogPath")
    ''' <summary>
    ''' At 999, InfoOnly (200) and DebugInfo (150) both pass the _DebugLvl &gt;= level test, so
    ''' every level reaches the text file.
    ''' </summary>
    Friend _DebugLvl As Integer = 999 ' when this value <= or > than global debug level web config setting, will log to text file, if NOT a urgent log to console

    ''' <summary>
    ''' Writes one text file per category per day, named _&lt;category&gt;_&lt;d MMM yyyy&gt;.txt
    ''' under LogDir. Error levels are always written to it; other levels only when forced or
    ''' allowed by _DebugLvl.
    ''' </summary>
    Friend Sub Log(LogModuleCategory As String, LogData As String, NotifySeverityLevel As SeverityLvl, ForceLogToTxtFile As Boolean, Optional ForceDoNotLogToDB As Boolean = False)

        ' NOTE: On all other calls, within the application should log to DB (but do not need to log to a file
        ' by also making calls directly into the internal log file (via Debug.Write), we can summarize/work with file-based logs
        ' while still having a DB component)

        ' LocalTime.Today => midnight of today (same as: Date.Today)
        Dim strLogFilePathAndFileName As String = LogDir & "\_" & LogModuleCategory & "_" & Format(Today, "d MMM yyyy") & ".txt"

        ' Skipping the DB forces the file write, so the entry is not lost entirely.
        If ForceDoNotLogToDB Then ForceLogToTxtFile = True

        ' NOTE: Came up with strange naming for severity here, as just seemed to be an easy way to hook up the msgbox on the client side
        Select Case NotifySeverityLevel
            Case SeverityLvl.ErrorLogOnly
                _LogToTxt("ErrorLogOnly" & vbNewLine & LogData, strLogFilePathAndFileName)
            Case SeverityLvl.ErrorNotify
                _LogToTxt("ErrorNotify" & vbNewLine & LogData, strLogFilePathAndFileName)
            Case SeverityLvl.ErrorNotifyUrgent
                _LogToTxt("!!! ErrorNotifyUrgent" & vbNewLine & LogData, strLogFilePathAndFileName)
            Case Else
                If ForceLogToTxtFile OrElse modLogging._DebugLvl >= NotifySeverityLevel Then
                    _LogToTxt(LogData, strLogFilePathAndFileName)
                End If

        End Select

        ' ForceDoNotLogToDB wins here, even for error levels.
        If NotifySeverityLevel <= SeverityLvl.ErrorLogOnly AndAlso Not ForceDoNotLogToDB Then

            ExecSQLNonQuery("INSERT INTO tblMainLogs (LogBy,LogModuleCategory,Details,NotifySeverityLvl) VALUES (" _
                             & IGWebAppSecure.Main.GetCurrentLoginID() & "," _
                             & SQLQuotes(LogModuleCategory, DBType.DBStringN) & "," _
                             & SQLQuotes(LogData, DBType.DBStringN) & "," _
                             & CInt(NotifySeverityLevel) & _
                             ")", 240, False, "")
        End If
    End Sub


    ''' <summary>
    ''' Writes only to the _ReqLog_ text file, never to the DB. Values whose key contains PASS,
    ''' COOKIE, AUTH, TOKEN, SESSION, ALL_HTTP or ALL_RAW, in any case, are masked; for example
    ''' HTTP_COOKIE and AUTH_USER. Params also covers server variables. Failing steps are skipped by
    ''' On Error Resume Next.
    ''' </summary>
    Friend Sub LogRequestParamAllKeys(LogModuleCategory As String, Optional LogMsg As String = "")
        'only dump request params on error condition.
        On Error Resume Next

        Dim strLogFilePathAndFileName As String = LogDir & "\_" & LogModuleCategory & "_ReqLog_" & Format(Today, "d MMM yyyy") & ".txt"

        Dim strParamVals As String = String.Empty
        Dim strKey As String
        Dim strKeyU As String
        Dim strVal As String

        Dim strArrKeys() As String = HttpContext.Current.Request.Params.AllKeys
        For Each strKey In strArrKeys
            strVal = HttpContext.Current.Request.Params(strKey)
            strKeyU = UCase(strKey)
            If InStr(strKeyU, "PASS") > 0 OrElse InStr(strKeyU, "COOKIE") > 0 OrElse InStr(strKeyU, "AUTH") > 0 OrElse InStr(strKeyU, "TOKEN") > 0 OrElse InStr(strKeyU, "SESSION") > 0 OrElse InStr(strKeyU, "ALL_HTTP") > 0 OrElse InStr(strKeyU, "ALL_RAW") > 0 Then
                strVal = "***"
            End If
            strParamVals &= vbNewLine & vbTab & strKey & "=" & strVal
        Next
        _LogToTxt("Request " & Now() & " LogMsg:" & LogMsg & vbNewLine &
                  "====================" & vbNewLine &
                  strParamVals & vbNewLine &
                  "====================",
                  strLogFilePathAndFileName)
    End Sub

    ''' <summary>
    ''' AppendText creates the file if it is missing. Any IO error, such as a missing folder or a
    ''' file held by another request, is swallowed and the entry is lost.
    ''' </summary>
    Private Sub _LogToTxt(ByVal strData As String, FullPath As String)
        '  CAN NOT: USE System.Diagnostics.Debug.WriteLine(Now() & " -> " & strData)
        '  string not null catch if console server feed not actually pulling from here ?  Asking too much?
        On Error GoTo L0
        Using TW As IO.TextWriter = IO.File.AppendText(FullPath)
            TW.Write(Now() & " -> " & strData & vbNewLine)
            TW.Close()
        End Using
L0:
    End Sub

End Module
