Imports System.Net
Imports System.Text.RegularExpressions

''' <summary>
''' A browser's part for the page tests: opens a page of the started site, keeps the values of its
''' form fields as the page set them, and posts the form back with what the test changes.
''' </summary>
Friend Class PageClient
    Private Shared ReadOnly Http As New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer, .AllowAutoRedirect = False}) With {.BaseAddress = New Uri("http://127.0.0.1:8080/")}
    Public Url As String
    Public Html As String
    Public Fields As Dictionary(Of String, String)

    Public Sub New(Url As String)
        Me.Url = Url
        Read(Http.GetAsync(Url).Result)
    End Sub

    Private Sub Read(r As HttpResponseMessage)
        Html = r.Content.ReadAsStringAsync().Result
        Assert.True(r.IsSuccessStatusCode, Html)
        Fields = New Dictionary(Of String, String)
        For Each m As Match In Regex.Matches(Html, "<input\b[^>]*>", RegexOptions.IgnoreCase)
            Dim Name = Attr(m.Value, "name"), Type = LCase(Attr(m.Value, "type"))
            If Name Is Nothing OrElse Type = "submit" OrElse Type = "button" Then Continue For
            If (Type = "checkbox" Or Type = "radio") AndAlso Not m.Value.Contains("checked") Then Continue For
            Fields(Name) = If(Attr(m.Value, "value"), If(Type = "checkbox", "on", ""))
        Next
        For Each m As Match In Regex.Matches(Html, "<select\b[^>]*>(.*?)</select>", RegexOptions.Singleline Or RegexOptions.IgnoreCase)
            Dim Opts = Regex.Matches(m.Groups(1).Value, "<option\b[^>]*>", RegexOptions.IgnoreCase).Cast(Of Match)
            Dim Sel = If(Opts.FirstOrDefault(Function(o) o.Value.Contains("selected")), Opts.FirstOrDefault())
            If Sel IsNot Nothing Then Fields(Attr(m.Value, "name")) = Attr(Sel.Value, "value")
        Next
        For Each m As Match In Regex.Matches(Html, "<textarea\b[^>]*>(.*?)</textarea>", RegexOptions.Singleline Or RegexOptions.IgnoreCase)
            Fields(Attr(m.Value, "name")) = WebUtility.HtmlDecode(m.Groups(1).Value)
        Next
    End Sub

    Private Shared Function Attr(Tag As String, Name As String) As String
        Dim m = Regex.Match(Tag, "\s" & Name & "=""([^""]*)""", RegexOptions.IgnoreCase)
        Return If(m.Success, WebUtility.HtmlDecode(m.Groups(1).Value), Nothing)
    End Function

    ''' <summary>Posts the form back with the given name/value pairs changed (Nothing removes a field).</summary>
    Public Function Post(ParamArray Changes() As String) As String
        For i = 0 To Changes.Length - 1 Step 2
            If Changes(i + 1) Is Nothing Then Fields.Remove(Changes(i)) Else Fields(Changes(i)) = Changes(i + 1)
        Next
        Dim Body = String.Join("&", Fields.Select(Function(f) WebUtility.UrlEncode(f.Key) & "=" & WebUtility.UrlEncode(f.Value)))
        Read(Http.PostAsync(Url, New StringContent(Body, Text.Encoding.UTF8, "application/x-www-form-urlencoded")).Result)
        Return Html
    End Function

    ''' <summary>Clicks a submit button.</summary>
    Public Function Click(Button As String, ParamArray Changes() As String) As String
        Return Post(Changes.Concat({Button, "x", "__EVENTTARGET", "", "__EVENTARGUMENT", ""}).ToArray())
    End Function

    ''' <summary>Fires __doPostBack(Target, Argument), as a link button or a script does.</summary>
    Public Function PostBack(Target As String, Argument As String, ParamArray Changes() As String) As String
        Return Post(Changes.Concat({"__EVENTTARGET", Target, "__EVENTARGUMENT", Argument}).ToArray())
    End Function

    ''' <summary>The text of the span that a Label with this ID renders.</summary>
    Public Function Label(ID As String) As String
        Return Regex.Match(Html, "<span id=""" & ID & """[^>]*>(.*?)</span>", RegexOptions.Singleline).Groups(1).Value
    End Function

    Public Shared Function [Get](Url As String) As HttpResponseMessage
        Return Http.GetAsync(Url).Result
    End Function
End Class
