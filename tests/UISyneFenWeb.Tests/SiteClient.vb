Imports System.Net
Imports System.Net.Http
Imports System.Text.RegularExpressions

' Drives the running site over HTTP as a browser would: keeps the session cookie, and posts a
' form back with every field the last page rendered (hidden view state included), like a submit.
Public Class SiteClient
    ''' <summary>
    ''' SYNEFEN_SITE is used when set; If(a, b) falls back only when the variable is missing, not
    ''' when it is empty.
    ''' </summary>
    Public Shared ReadOnly BaseUrl As String = If(Environment.GetEnvironmentVariable("SYNEFEN_SITE"), "http://127.0.0.1:8080")
    ''' <summary>
    ''' Each SiteClient owns its HttpClient, whose cookie container keeps the session cookie, so
    ''' every signed-in client is a separate session.
    ''' </summary>
    Private ReadOnly http As HttpClient
    Public Property Url As String
    ''' <summary>
    ''' Every completed request sets Html and Url, and Post, Value, Rows and Alerts read them, so
    ''' each call acts on the page fetched just before.
    ''' </summary>
    Public Property Html As String
    Public Property ContentType As String
    ''' <summary>
    ''' Disposition is "" unless the response carries a Content-Disposition header.
    ''' </summary>
    Public Property Disposition As String

    Public Sub New()
        ' Redirects are followed, so after a redirecting post Url holds the final page's address.
        http = New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer, .AllowAutoRedirect = True})
        ' The timeout is raised from HttpClient's 100-second default to three minutes.
        http.Timeout = TimeSpan.FromMinutes(3)
    End Sub

    ' Signs in on the start page with the working year, month and unit.
    Public Shared Function SignIn(Optional year As String = "113", Optional month As String = "12", Optional unitNo As String = "1") As SiteClient
        Dim c As New SiteClient
        ' The start page is fetched first so that the login post carries its form fields and view
        ' state; whether sign-in succeeded is not checked.
        c.GetPage("Default.aspx")
        c.Post("BtnLogin", New Dictionary(Of String, String) From {
            {"TBUserName", "tester"}, {"TBYear", year}, {"TBMonth", month}, {"TBUnitNo", unitNo}})
        Return c
    End Function

    Public Function GetPage(path As String) As String
        Return Send(New HttpRequestMessage(HttpMethod.Get, BaseUrl & "/" & path))
    End Function

    ' Posts the current form back. button is the name of the submit button clicked (or Nothing);
    ' eventTarget names a control for an __doPostBack postback (links, AutoPostBack controls).
    Public Function Post(button As String, Optional values As Dictionary(Of String, String) = Nothing,
                         Optional eventTarget As String = "", Optional eventArgument As String = "") As String
        ' Starts from the fields a browser would submit from the last page.
        Dim fields = FormFields()
        If values IsNot Nothing Then
            For Each kv In values
                ' Values are keyed by control ID and mapped to the posted name, and every rendered
                ' entry of that name is removed first.
                Dim key = FullName(kv.Key)
                fields.RemoveAll(Function(f) f.Key = key)
                ' A Nothing value leaves the field out, as with an unticked box; a value
                ' containing ChrW(1) splits into several entries under one name, the way a
                ' multi-select posts.
                If kv.Value IsNot Nothing Then
                    For Each v In kv.Value.Split(ChrW(1))
                        fields.Add(New KeyValuePair(Of String, String)(key, v))
                    Next
                End If
            Next
        End If
        ' The rendered event fields are replaced, so with an empty eventTarget the post reads as
        ' an ordinary button submit.
        fields.RemoveAll(Function(f) f.Key = "__EVENTTARGET" OrElse f.Key = "__EVENTARGUMENT")
        fields.Add(New KeyValuePair(Of String, String)("__EVENTTARGET", FullName(eventTarget)))
        fields.Add(New KeyValuePair(Of String, String)("__EVENTARGUMENT", eventArgument))
        ' The clicked button is posted under its own name, which is how ASP.NET tells which button
        ' raised the postback.
        If button IsNot Nothing Then fields.Add(New KeyValuePair(Of String, String)(FullName(button), "x"))
        Dim action = Regex.Match(Html, "<form[^>]*action=""([^""]*)""", RegexOptions.IgnoreCase).Groups(1).Value
        ' A relative or empty action is resolved against the current Url, and HtmlDecode turns
        ' &amp; in the action back into &.
        Dim target = New Uri(New Uri(Url), WebUtility.HtmlDecode(action)).ToString()
        Dim req As New HttpRequestMessage(HttpMethod.Post, target) With {.Content = New FormUrlEncodedContent(fields)}
        Return Send(req)
    End Function

    ' The name attribute of the field whose name ends with the given ID (controls inside grids
    ' and containers carry a prefix).
    Private Function FullName(id As String) As String
        ' An empty ID, as with the default eventTarget, or a client with no page yet, returns the
        ' ID unchanged.
        If String.IsNullOrEmpty(id) OrElse Html Is Nothing Then Return id
        ' Matches a name that ends in "$" plus the ID, or the ID exactly; the first such name in
        ' the page wins, so a full name like "DataGrid1$ctl01$ctl01" also works.
        Dim m = Regex.Match(Html, "name=""([^""]*\$" & Regex.Escape(id) & "|" & Regex.Escape(id) & ")""")
        Return If(m.Success, m.Groups(1).Value, id)
    End Function

    ' Value of an input or text area, the selected value of a select, or the text of a span, by ID.
    Public Function Value(id As String) As String
        ' Inputs are tried first, then textareas, selects and spans, and the first kind found
        ' wins; Nothing means nothing matched.
        Dim m = Regex.Match(Html, "<input[^>]*id=""" & Regex.Escape(id) & """[^>]*>", RegexOptions.IgnoreCase)
        If m.Success Then Return WebUtility.HtmlDecode(Attr(m.Value, "value"))
        m = Regex.Match(Html, "<textarea[^>]*id=""" & Regex.Escape(id) & """[^>]*>([^<]*)</textarea>", RegexOptions.IgnoreCase)
        ' The newline right after <textarea> is dropped, as browsers drop it.
        If m.Success Then Return Regex.Replace(WebUtility.HtmlDecode(m.Groups(1).Value), "^\r?\n", "")
        m = Regex.Match(Html, "<select[^>]*id=""" & Regex.Escape(id) & """[^>]*>(.*?)</select>", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        If m.Success Then
            Dim s = Regex.Match(m.Groups(1).Value, "<option[^>]*selected[^>]*>", RegexOptions.IgnoreCase)
            ' A select with no selected option gives Nothing here, although FormFields posts its
            ' first option.
            Return If(s.Success, WebUtility.HtmlDecode(Attr(s.Value, "value")), Nothing)
        End If
        m = Regex.Match(Html, "<span[^>]*id=""" & Regex.Escape(id) & """[^>]*>(.*?)</span>", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        Return If(m.Success, WebUtility.HtmlDecode(m.Groups(1).Value), Nothing)
    End Function

    ' The cells of each row of the tables in the last response (a downloaded sheet or a grid),
    ' as text without markup.
    Public Function Rows() As List(Of List(Of String))
        ' Each <tr> becomes the list of its <td> and <th> texts, with tags stripped, entities
        ' decoded and spaces trimmed.
        Return Regex.Matches(Html, "<tr[^>]*>(.*?)</tr>", RegexOptions.IgnoreCase Or RegexOptions.Singleline).Cast(Of Match)().
            Select(Function(r) Regex.Matches(r.Groups(1).Value, "<t[dh][^>]*>(.*?)</t[dh]>", RegexOptions.IgnoreCase Or RegexOptions.Singleline).
                Cast(Of Match)().Select(Function(c) WebUtility.HtmlDecode(Regex.Replace(c.Groups(1).Value, "<[^>]*>", "")).Trim()).ToList()).ToList()
    End Function

    ' Texts of the alerts the last response shows.
    Public Function Alerts() As List(Of String)
        ' Only alert("...") calls with double quotes are found; Regex.Unescape turns escapes such
        ' as \" back into characters.
        Return Regex.Matches(Html, "alert\(""((?:[^""\\]|\\.)*)""\)").Cast(Of Match)().
            Select(Function(m) Regex.Unescape(m.Groups(1).Value)).ToList()
    End Function

    Private Function FormFields() As List(Of KeyValuePair(Of String, String))
        Dim list As New List(Of KeyValuePair(Of String, String))
        For Each m As Match In Regex.Matches(Html, "<input[^>]*>", RegexOptions.IgnoreCase)
            Dim name = Attr(m.Value, "name")
            ' An input without a type attribute counts as text.
            Dim type = If(Attr(m.Value, "type"), "text").ToLower()
            ' Unnamed inputs and buttons are skipped; a button is posted only when Post adds it.
            If name Is Nothing OrElse type = "submit" OrElse type = "button" OrElse type = "image" Then Continue For
            ' Unticked boxes and radios are left out, as browsers leave them out.
            If (type = "checkbox" OrElse type = "radio") AndAlso Not Regex.IsMatch(m.Value, "\schecked", RegexOptions.IgnoreCase) Then Continue For
            Dim v = Attr(m.Value, "value")
            ' A ticked checkbox without a value posts "on".
            If v Is Nothing AndAlso type = "checkbox" Then v = "on"
            list.Add(New KeyValuePair(Of String, String)(name, WebUtility.HtmlDecode(If(v, ""))))
        Next
        For Each m As Match In Regex.Matches(Html, "<textarea[^>]*name=""([^""]*)""[^>]*>([^<]*)</textarea>", RegexOptions.IgnoreCase)
            list.Add(New KeyValuePair(Of String, String)(m.Groups(1).Value, Regex.Replace(WebUtility.HtmlDecode(m.Groups(2).Value), "^\r?\n", "")))
        Next
        For Each m As Match In Regex.Matches(Html, "<select([^>]*)>(.*?)</select>", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            Dim name = Attr(m.Groups(1).Value, "name")
            Dim opts = Regex.Matches(m.Groups(2).Value, "<option[^>]*>", RegexOptions.IgnoreCase).Cast(Of Match)().ToList()
            Dim chosen = opts.Where(Function(o) Regex.IsMatch(o.Value, "\sselected", RegexOptions.IgnoreCase)).ToList()
            ' With nothing selected, a single select posts its first option as a browser would,
            ' while a multiple select posts nothing.
            If chosen.Count = 0 AndAlso opts.Count > 0 AndAlso Not m.Groups(1).Value.ToLower().Contains("multiple") Then chosen.Add(opts(0))
            For Each o In chosen
                list.Add(New KeyValuePair(Of String, String)(name, WebUtility.HtmlDecode(If(Attr(o.Value, "value"), ""))))
            Next
        Next
        Return list
    End Function

    Private Shared Function Attr(tag As String, name As String) As String
        ' Only double-quoted attributes that follow whitespace are found, and the name goes into
        ' the pattern unescaped.
        Dim m = Regex.Match(tag, "\s" & name & "=""([^""]*)""", RegexOptions.IgnoreCase)
        Return If(m.Success, m.Groups(1).Value, Nothing)
    End Function

    Private Function Send(req As HttpRequestMessage) As String
        ' .Result blocks until the response arrives.
        Dim resp = http.SendAsync(req).Result
        ' RequestMessage holds the request as it stood after any redirects.
        Url = resp.RequestMessage.RequestUri.ToString()
        ContentType = If(resp.Content.Headers.ContentType Is Nothing, "", resp.Content.Headers.ContentType.ToString())
        Disposition = If(resp.Content.Headers.ContentDisposition Is Nothing, "", resp.Content.Headers.ContentDisposition.ToString())
        Dim bytes = resp.Content.ReadAsByteArrayAsync().Result
        ' The body is decoded as UTF-8 whatever charset the response declares.
        Html = Text.Encoding.UTF8.GetString(bytes)
        ' Only 5xx answers throw, with the page text attached; 4xx answers return normally.
        If CInt(resp.StatusCode) >= 500 Then Throw New Exception("HTTP " & CInt(resp.StatusCode) & " " & Url & vbLf & Html)
        Return Html
    End Function
End Class
