' Stand-in for FarPoint.Web.Spread: the sheet is rendered as an HTML table of text inputs, headed by
' the column headers. Its Update button posts the control back, which raises UpdateCommand. The sheet
' is kept in the control's view state between postbacks.
Namespace FarPoint.Web.Spread
    <Serializable>
    Public Class RowHeader
        Public Property Visible As Boolean = True
    End Class

    <Serializable>
    Public Class SheetView
        Public Property DefaultRowHeight As Integer = 20
        Public Property RowHeader As New RowHeader
        Public Property Headers As New List(Of String)
        Public Property Locked As New List(Of Boolean)
        Public Property ColWidths As New List(Of Integer)
        Public Property Data As DataTable
        Public Property Editable As Boolean = True
    End Class

    Public Class SpreadCommandEventArgs
        Inherits EventArgs
        Public Property CommandName As String
        Public Property Handled As Boolean
    End Class

    Public Class FpSpread
        Inherits WebControl
        Implements IPostBackEventHandler
        Public Event UpdateCommand(sender As Object, e As SpreadCommandEventArgs)
        Public Property ActiveSheetView As New SheetView

        Protected Overrides Sub LoadViewState(savedState As Object)
            MyBase.LoadViewState(savedState)
            If ViewState("Sheet") IsNot Nothing Then ActiveSheetView = ViewState("Sheet")
        End Sub

        Protected Overrides Function SaveViewState() As Object
            ViewState("Sheet") = ActiveSheetView
            Return MyBase.SaveViewState()
        End Function

        Public Sub RaisePostBackEvent(eventArgument As String) Implements IPostBackEventHandler.RaisePostBackEvent
            RaiseEvent UpdateCommand(Me, New SpreadCommandEventArgs With {.CommandName = eventArgument})
        End Sub

        Protected Overrides Sub Render(w As HtmlTextWriter)
            Dim S = ActiveSheetView
            w.Write("<div id=""" & ClientID & """><table class=""fpSheet"" border=""1"" cellspacing=""0""><tr>")
            If S.RowHeader.Visible Then w.Write("<th></th>")
            For Each h In S.Headers
                w.Write("<th>" & HttpUtility.HtmlEncode(h) & "</th>")
            Next
            w.Write("</tr>")
            If S.Data IsNot Nothing Then
                For r = 0 To S.Data.Rows.Count - 1
                    w.Write("<tr style=""height:" & S.DefaultRowHeight & "px"">")
                    If S.RowHeader.Visible Then w.Write("<th>" & (r + 1) & "</th>")
                    For c = 0 To S.Headers.Count - 1
                        Dim v = S.Data.Rows(r)(c)
                        Dim t As String = If(TypeOf v Is Date, CDate(v).ToString("d MMM yyyy", Globalization.CultureInfo.InvariantCulture), Convert.ToString(v, Globalization.CultureInfo.InvariantCulture))
                        w.Write("<td><input type=""text"" data-col=""" & c & """ style=""width:" & S.ColWidths(c) & "px""" &
                                If(S.Locked(c) Or Not S.Editable, " readonly=""readonly""", "") & " value=""" & HttpUtility.HtmlAttributeEncode(t) & """ /></td>")
                    Next
                    w.Write("</tr>")
                Next
            End If
            ' Only an Update button is rendered, where FarPoint's Spread has a command bar of
            ' several buttons.
            w.Write("</table><input type=""button"" value=""Update"" onclick=""" & Page.ClientScript.GetPostBackEventReference(Me, "Update") & """ /></div>")
        End Sub
    End Class
End Namespace
