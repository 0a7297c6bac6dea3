' Streams a DataTable or DataSet to the browser as a downloaded file: delimited text, CSV, an HTML
' table, an Excel workbook, or a nested XML document. Each Send routine clears the current HTTP
' response, sets the content type and an attachment header, writes the body and ends the response,
' so nothing after the call runs for that request. The text, CSV and HTML exports build rows in a
' StringBuilder and flush it to the response once it passes 50,000 characters. The Excel exports
' build a ClosedXML workbook through GetExcel and ProcessSheetData, then copy it to the output
' stream. Small helpers format each cell and turn DBNull into empty text.
Imports System.Data
Imports System.Web
Imports System.Web.HttpContext
Imports PetersWebApp.PeteDB
Imports PetersWebApp.PeteDBUtils
Imports ClosedXML
Imports DocumentFormat.OpenXml
Imports System.Xml
Imports System.Text
Imports System.IO
Imports ClosedXML.Excel


Module modExport

#Region "Internal methods (send export)"
    ''' <summary>
    ''' Sends a string that is already built as an attachment. The filename goes into the quoted
    ''' header value exactly as given.
    ''' </summary>
    Friend Sub SendFile(ByRef Content As String, Filename As String)
        Current.Response.ClearContent()
        Current.Response.ContentType = "APPLICATION/OCTET-STREAM"
        Current.Response.AddHeader("Content-Disposition", "attachment;filename=""" & Filename & """")
        Current.Response.Write(Content)
        Current.Response.End()
    End Sub

    ''' <summary>
    ''' Writes one line per row, with fields separated by Delimiter and each line ending in CRLF.
    ''' Delimiter characters are removed from values so every line keeps the same field count; with
    ''' a tab delimiter, a value "a&lt;tab&gt;b" is sent as "ab".
    ''' </summary>
    Friend Sub SendTXT(DT As DataTable, Filename As String, Optional SendHeaderColNames As Boolean = True,
                       Optional Delimiter As String = vbTab)
        Dim cnt As Integer
        Dim Content As New Text.StringBuilder
        Dim MaxContSize As Integer = 50000
        Dim DR As DataRow
        Current.Response.ClearContent()
        Current.Response.ContentType = "APPLICATION/OCTET-STREAM"
        Current.Response.ContentEncoding = Encoding.UTF8
        Current.Response.AddHeader("Content-Disposition", "attachment;filename=""" & Filename & """")
        If SendHeaderColNames = True Then
            For cnt = 0 To DT.Columns.Count - 1
                Content.Append(GetStrExclDelimiter(DT.Columns(cnt).ColumnName, Delimiter))
                ' The separator goes only between columns, so three columns give "A<tab>B<tab>C"
                ' with nothing after the last one.
                If cnt <> DT.Columns.Count - 1 Then
                    Content.Append(Delimiter)
                End If
            Next
            Content.Append(vbCrLf)
        End If
        For Each DR In DT.Rows
            For cnt = 0 To DT.Columns.Count - 1
                Content.Append(GetStrExclDelimiter(DR(cnt), Delimiter))
                If cnt <> DT.Columns.Count - 1 Then
                    Content.Append(Delimiter)
                End If
            Next
            Content.Append(vbCrLf)
            ' The size is checked only after a whole row, so a chunk can exceed 50,000 characters
            ' by up to one row. Replacing the builder keeps memory bounded no matter how many rows
            ' the table has.
            If Content.Length > MaxContSize Then
                Current.Response.Write(Content.ToString)
                Content = New Text.StringBuilder
            End If
        Next
        ' Sends the remainder. An empty table with no header row sends headers and an empty body.
        If Content.Length > 0 Then
            Current.Response.Write(Content.ToString)
        End If
        Current.Response.End()
    End Sub

    ''' <summary>
    ''' Every non-null value, including column names, is quoted, with inner quotes doubled. DBNull
    ''' becomes an empty, unquoted field. Fields are comma-separated and lines end in CRLF.
    ''' </summary>
    Friend Sub SendCSV(DT As DataTable, Filename As String, Optional SendHeaderColNames As Boolean = True)
        Dim cnt As Integer
        Dim Content As New Text.StringBuilder
        Dim MaxContSize As Integer = 50000
        Dim DR As DataRow
        Current.Response.ClearContent()
        Current.Response.ContentType = "APPLICATION/OCTET-STREAM"
        Current.Response.ContentEncoding = Encoding.UTF8
        Current.Response.AddHeader("Content-Disposition", "attachment;filename=""" & Filename & """")
        If SendHeaderColNames = True Then
            For cnt = 0 To DT.Columns.Count - 1
                Content.Append(GetCSVStr(DT.Columns(cnt).ColumnName))
                If cnt <> DT.Columns.Count - 1 Then
                    Content.Append(",")
                End If
            Next
            Content.Append(vbCrLf)
        End If

        'NOTE: Even though this scrolls through DT row by row and checks to see whether max size is
        'exceeded after each row, appending is so fast that there is no discernable delay in
        'execution compared to appending entire DT to rowany worse. Checking after each row appears to
        'track along really close to the max size, so the real benefit of this is to ensure
        'that when sending really big files (like 250MB) no single
        'string gets > 1GB in size (which Framework did not like) and gives OutOfMemoryException
        For Each DR In DT.Rows
            For cnt = 0 To DT.Columns.Count - 1
                Content.Append(GetCSVStr(DR(cnt)))
                If cnt <> DT.Columns.Count - 1 Then
                    Content.Append(",")
                End If
            Next
            Content.Append(vbCrLf)
            ' Same chunking as SendTXT; see the note above about keeping any single string from
            ' growing too large.
            If Content.Length > MaxContSize Then
                Current.Response.Write(Content.ToString)
                Content = New Text.StringBuilder
            End If
        Next
        If Content.Length > 0 Then
            Current.Response.Write(Content.ToString)
        End If
        Current.Response.End()
    End Sub

    ''' <summary>
    ''' The workbook is built before the response is touched.
    ''' </summary>
    Friend Sub SendXLSX(DT As DataTable, Filename As String)
        Dim wb As XLWorkbook
        Dim resp As System.Web.HttpResponse

        'Export file to Browser Response Stream
        wb = GetExcel(DT)

        ' Prepare the response
        resp = Current.Response
        resp.Clear()
        resp.ContentType = "application/vnd.openxmlformats-officedocument.spreadsheetml.sheet"
        resp.Cache.SetCacheability(HttpCacheability.NoCache)
        ' Filename is normalised: an empty name becomes Export.xlsx, and ".xlsx" is appended
        ' unless the last five characters already match it case-insensitively. "Report" becomes
        ' "Report.xlsx", while "Data.XLSX" is left unchanged.
        If Len(Filename) = 0 Then
            Filename = "Export.xlsx"
        ElseIf LCase(Right(Filename, 5)) <> ".xlsx" Then
            Filename = Filename & ".xlsx"
        End If
        ' Double quotes are stripped so the name cannot close the quoted header value early.
        Current.Response.AddHeader("Content-Disposition", "attachment;filename=""" & Replace(Filename, """", "") & """")
        ' Flush the workbook to the Response.OutputStream

        Using strm = New MemoryStream()
            ' The whole file is held in memory before WriteTo copies it to the response.
            wb.SaveAs(strm)
            strm.WriteTo(resp.OutputStream)
            strm.Close()
        End Using

        resp.End()
    End Sub

    ''' <summary>
    ''' DataSet overload: same response handling, but GetExcel adds one worksheet per table.
    ''' </summary>
    Friend Sub SendXLSX(DS As DataSet, Filename As String)
        Dim wb As XLWorkbook
        Dim resp As System.Web.HttpResponse

        'Export file to Browser Response Stream
        wb = GetExcel(DS)

        ' Prepare the response
        resp = Current.Response
        resp.Clear()
        resp.ContentType = "application/vnd.openxmlformats-officedocument.spreadsheetml.sheet"
        resp.Cache.SetCacheability(HttpCacheability.NoCache)
        If Len(Filename) = 0 Then
            Filename = "Export.xlsx"
        ElseIf LCase(Right(Filename, 5)) <> ".xlsx" Then
            Filename = Filename & ".xlsx"
        End If
        Current.Response.AddHeader("Content-Disposition", "attachment;filename=""" & Replace(Filename, """", "") & """")
        ' Flush the workbook to the Response.OutputStream

        Using strm = New MemoryStream()
            wb.SaveAs(strm)
            strm.WriteTo(resp.OutputStream)
            strm.Close()
        End Using

        resp.End()
    End Sub

    ''' <summary>
    ''' Unlike the TXT and CSV exports, the header row is always sent. The opening document tags are
    ''' written directly to the response, and the closing tags only after the last buffered chunk.
    ''' Cell text is HTML-encoded.
    ''' </summary>
    Friend Sub SendHTML(DT As DataTable, Filename As String)
        Dim cnt As Integer
        Dim Content As New Text.StringBuilder
        Dim MaxContSize As Integer = 50000
        Dim DR As DataRow
        Current.Response.ClearContent()
        Current.Response.ContentType = "APPLICATION/OCTET-STREAM"
        Current.Response.AppendHeader("Content-Disposition", "attachment;filename=""" & Filename & """")
        Current.Response.AppendHeader("charset", "UTF-8")
        Current.Response.ContentEncoding = Encoding.UTF8
        ' The meta tag repeats the UTF-8 charset inside the document, so the file decodes
        ' correctly when opened locally.
        Current.Response.Write("<html><head><meta http-equiv=""Content-Type"" content=""text/html; charset=utf-8""/></head><body><table>")
        Content.Append("<tr>")
        For cnt = 0 To DT.Columns.Count - 1
            Content.Append("<th>")
            Content.Append(GetHTMLStr(DT.Columns(cnt).ColumnName))
            Content.Append("</th>")
        Next
        Content.Append("</tr>")
        Content.Append(vbCrLf)
        For Each DR In DT.Rows
            Content.Append("<tr>")
            For cnt = 0 To DT.Columns.Count - 1
                Content.Append("<td>")
                Content.Append(GetHTMLStr(DR(cnt)))
                Content.Append("</td>")
            Next
            Content.Append("</tr>")
            Content.Append(vbCrLf)
            If Content.Length > MaxContSize Then
                Current.Response.Write(Content.ToString)
                Content = New Text.StringBuilder
            End If
        Next
        If Content.Length > 0 Then
            Current.Response.Write(Content.ToString)
        End If
        Current.Response.Write("</table></body></html>")
        Current.Response.End()
    End Sub

    ''' <summary>
    ''' Produces &lt;data&gt;, containing one &lt;variable name="table"&gt; per table, one
    ''' &lt;row&gt; per DataRow, and one &lt;column&gt; per value in column order. A value that
    ''' NZStr turns into an empty string is written as &lt;column/&gt;. A Nothing DataSet, or one
    ''' with no tables, sends an empty text/xml body.
    ''' </summary>
    Friend Sub SendCrystalDashXML(DS As DataSet)
        Dim str As String
        Dim Cols As Integer


        Dim httpRes As System.Web.HttpResponse = System.Web.HttpContext.Current.Response
        httpRes.Clear()
        httpRes.ContentType = "text/xml"
        httpRes.Cache.SetCacheability(HttpCacheability.NoCache)

        If DS Is Nothing Then
            ' Nothing to send
        ElseIf DS.Tables.Count > 0 Then
            str = "<data>"
            WriteOutputXMLLn(str, httpRes)
            For Each dt As DataTable In DS.Tables
                str = "<variable name=""" & EncodeXMLFragment(dt.TableName) & """>"
                ' Indent levels 1, 2 and 3 mirror the nesting depth of variable, row and column.
                WriteOutputXMLLn(str, httpRes, 1)
                For Each dr As DataRow In dt.Rows
                    str = "<row>"
                    WriteOutputXMLLn(str, httpRes, 2)
                    For Cols = 0 To dt.Columns.Count - 1
                        Dim s As String = NZStr(dr(Cols), "")
                        If Len(s) > 0 Then
                            str = "<column>" & EncodeXMLFragment(s) & "</column>"
                            WriteOutputXMLLn(str, httpRes, 3)
                        Else
                            str = "<column/>"
                            WriteOutputXMLLn(str, httpRes, 3)
                        End If
                    Next
                    str = "</row>"
                    WriteOutputXMLLn(str, httpRes, 2)
                Next
                str = "</variable>"
                WriteOutputXMLLn(str, httpRes, 1)
            Next
            str = "</data>"
            WriteOutputXMLLn(str, httpRes)
        End If
        httpRes.End()
    End Sub
#End Region

#Region "Private helper methods"
    ''' <summary>
    ''' Writes two spaces per indent level, then the line and CRLF. Level 3 gives six spaces. Levels
    ''' above 10 are capped, so the indent is at most 20 spaces.
    ''' </summary>
    Private Sub WriteOutputXMLLn(ByRef OutputString As String, ByRef httpResponse As HttpResponse, Optional ByVal IndentLvl As Integer = 0)
        If (IndentLvl > 10) Then
            IndentLvl = 10
        End If
        Do While (IndentLvl > 0)
            httpResponse.Write("  ")
            IndentLvl = IndentLvl - 1
        Loop
        httpResponse.Write(OutputString & vbCrLf)
    End Sub

    ''' <summary>
    ''' An XmlWriter in Fragment conformance escapes markup characters such as &amp; to &amp;amp;
    ''' and &lt; to &amp;lt; without adding an XML declaration or root element. Empty input returns
    ''' at once, without creating a writer.
    ''' </summary>
    Private Function EncodeXMLFragment(ByVal s As String) As String
        If Len(s) = 0 Then
            Return ""
        End If
        Dim sb As New StringBuilder
        Dim settings As New XmlWriterSettings()
        settings.Encoding = New UTF8Encoding(False)
        settings.ConformanceLevel = ConformanceLevel.Fragment
        Using writer As XmlWriter = XmlWriter.Create(sb, settings)
            writer.WriteString(s)
        End Using
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' DBNull gives an empty string. Any other value is converted to text by Replace, with every
    ''' occurrence of Delimiter removed.
    ''' </summary>
    Private Function GetStrExclDelimiter(Data As Object, Delimiter As String) As String
        On Error Resume Next
        If Not IsDBNull(Data) Then
            GetStrExclDelimiter = Replace(Data, Delimiter, "")
        Else
            GetStrExclDelimiter = ""
        End If
    End Function

    ''' <summary>
    ''' For example, the value He said "hi" becomes "He said ""hi""", with the outer quotes added.
    ''' The leading "" &amp; forces string concatenation.
    ''' </summary>
    Private Function GetCSVStr(Data As Object) As String
        On Error Resume Next
        If Not IsDBNull(Data) Then
            GetCSVStr = "" & Chr(34) & Replace(Data, Chr(34), Chr(34) & Chr(34)) & Chr(34)
        Else
            GetCSVStr = ""
        End If
    End Function

    ''' <summary>
    ''' DBNull gives an empty string. Other values are HTML-encoded, so &lt;b&gt; appears as literal
    ''' text in the cell.
    ''' </summary>
    Private Function GetHTMLStr(Data As Object) As String
        On Error Resume Next
        If Not IsDBNull(Data) Then
            GetHTMLStr = System.Web.HttpUtility.HtmlEncode(Data)
        Else
            GetHTMLStr = ""
        End If
    End Function

    ''' <summary>
    ''' Creates a one-sheet workbook. If an error is raised, it is logged and the function returns
    ''' Nothing.
    ''' </summary>
    Private Function GetExcel(DT As DataTable, Optional fieldsToExpose As String() = Nothing) As XLWorkbook
        On Error GoTo Err_Handler

        Dim wb As XLWorkbook
        Dim WorkSheet As ClosedXML.Excel.IXLWorksheet

        wb = New XLWorkbook()

        ' Add worksheets, headers, cells, styling... here goes the logic 
        '   of your application, this is just a basic example
        ' Add a worksheet to the workbook
        If Len(DT.TableName) > 0 Then
            ' Sheet names are cut to their first 31 characters. A table with no name gets
            ' "Sheet1".
            WorkSheet = wb.Worksheets.Add(Mid(DT.TableName, 1, 31)) ' XLS/X limitation of sheet name length
        Else
            WorkSheet = wb.Worksheets.Add(Mid("Sheet1", 1, 31))
        End If

        'Process data in the sheet
        ProcessSheetData(WorkSheet, DT)
        GetExcel = wb

        Exit Function
Err_Handler:
        ModuleLog("Err " & Err.Number & " in GetExcel2: " & Err.Description, SeverityLvl.ErrorNotify, False)
        GetExcel = Nothing
    End Function

    ''' <summary>
    ''' One sheet per table, in DataSet order. cnt counts every table, named or not, so an unnamed
    ''' second table becomes "Sheet2". Any error is logged and the function returns Nothing.
    ''' </summary>
    Private Function GetExcel(DS As DataSet) As XLWorkbook
        On Error GoTo Err_Handler

        Dim wb As XLWorkbook
        Dim WorkSheet As ClosedXML.Excel.IXLWorksheet
        Dim DT As DataTable
        Dim cnt As Integer

        wb = New XLWorkbook()

        ' Add worksheets, headers, cells, styling... here goes the logic 
        '   of your application, this is just a basic example
        ' Add a worksheet for each table
        cnt = 1
        For Each DT In DS.Tables
            If Len(DT.TableName) > 0 Then
                WorkSheet = wb.Worksheets.Add(Mid(DT.TableName, 1, 31)) ' XLS/X limitation of sheet name length
            Else
                WorkSheet = wb.Worksheets.Add(Mid("Sheet" & cnt, 1, 31))
            End If

            'Process data in the sheet
            ProcessSheetData(WorkSheet, DT)
            cnt = cnt + 1
        Next
        GetExcel = wb

        Exit Function
Err_Handler:
        ModuleLog("Err " & Err.Number & " in GetExcel2: " & Err.Description, SeverityLvl.ErrorNotify, False)
        GetExcel = Nothing
    End Function

    ''' <summary>
    ''' With no field list, every column is exported in table order. The header goes in row 1 and
    ''' data starts at row 2. Cell columns are the field index plus one because ClosedXML addresses
    ''' cells from 1.
    ''' </summary>
    Private Sub ProcessSheetData(ByRef WorkSheet As ClosedXML.Excel.IXLWorksheet, DT As DataTable, Optional fieldsToExpose As String() = Nothing)
        Dim rowNo As Integer
        Dim colNo As Integer
        Dim colDB As Integer
        Dim dr As DataRow

        ' Creating a dummy list of fields that are to be exposed in Excel;
        ' in your application you could get them from an DB or a config file
        If fieldsToExpose Is Nothing Then
            ' ReDim sizes the array to the column count, so a zero-column table gives an empty
            ' array and only an empty header row.
            ReDim fieldsToExpose(DT.Columns.Count - 1)
            For colDB = 0 To DT.Columns.Count - 1
                fieldsToExpose(colDB) = DT.Columns(colDB).ColumnName
            Next
        End If

        ' Adding a header to the Excel sheet
        rowNo = 1
        For colNo = 0 To fieldsToExpose.Length - 1
            WorkSheet.Cell(rowNo, colNo + 1).SetValue(fieldsToExpose(colNo))
        Next

        ' Fill sheet with data
        For Each dr In DT.Rows
            rowNo = rowNo + 1
            For colno = 0 To fieldsToExpose.Length - 1
                ' Values are looked up by column name, so a supplied field list can reorder or
                ' subset the columns. A name that is not in the table raises an error.
                WorkSheet.Cell(rowNo, colno + 1).SetValue(dr(fieldsToExpose(colno)))

                ' Issue with ClosexXML handlind DateTime types with low precision
                Select Case DT.Columns(fieldsToExpose(colno)).DataType()
                    ' Date and DateTime columns have their values written to the cell again.
                    Case GetType(Date), GetType(DateTime)
                        WorkSheet.Cell(rowNo, colno + 1).SetValue(dr(fieldsToExpose(colno)))
                End Select
            Next
        Next

        ' Make ocolumn names bold
        WorkSheet.FirstRow().Style.Font.Bold = True

        ' Formatting all cells with a DateTime type
        For colno = 0 To fieldsToExpose.Length - 1
            Select Case DT.Columns(fieldsToExpose(colno)).DataType()
                Case GetType(Date), GetType(DateTime)
                    WorkSheet.Column(colno + 1).Style.NumberFormat.Format = "d MMM yyyy HH:mm:ss"
            End Select
        Next
    End Sub
#End Region
End Module
