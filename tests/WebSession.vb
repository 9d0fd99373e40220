Imports System.Net
Imports System.Text.RegularExpressions

''' <summary>
''' A browser for the tests: keeps cookies, sends Accept-Language, reads the page's form and posts it
''' back with its hidden fields and the clicked button, as WebForms expects.
''' </summary>
Public Class WebSession
    Public Shared ReadOnly BaseUrl As String = "http://127.0.0.1:" & If(Environment.GetEnvironmentVariable("PORT"), "8080") & "/"
    ''' <summary>
    ''' Every request of this session shares this container, including each redirect hop, so cookies
    ''' a response sets are sent on later requests.
    ''' </summary>
    Public ReadOnly Cookies As New CookieContainer()
    Public Property Language As String = "en-US"
    Public Property Url As String
    Public Property Html As String
    Public Property Status As Integer
    Public Property Headers As WebHeaderCollection

    Public Function [Get](ByVal path As String) As String
        Return Send("GET", If(path.StartsWith("http"), path, BaseUrl & path), Nothing)
    End Function

    ''' <summary>Posts the current page's form back: its fields, the given values (by the end of the
    ''' control's name) and the button, like a click on it.</summary>
    Public Function Post(ByVal button As String, Optional ByVal values As Dictionary(Of String, String) = Nothing,
                         Optional ByVal eventTarget As String = Nothing, Optional ByVal eventArgument As String = "") As String
        ' Starts from the fields of the page held in Html, so a Get or an earlier Post must have
        ' loaded a page first; Url must also be set, because the form action is resolved against
        ' it.
        Dim fields = FormFields()
        If eventTarget IsNot Nothing Then
            fields("__EVENTTARGET") = FieldName(eventTarget)
            fields("__EVENTARGUMENT") = eventArgument
        End If
        If values IsNot Nothing Then
            For Each pair In values
                Dim name = FieldName(pair.Key)
                ' A Nothing value drops the field, which lets a test uncheck a checkbox that
                ' FormFields included because it was checked.
                If pair.Value Is Nothing Then fields.Remove(name) Else fields(name) = pair.Value
            Next
        End If
        If button IsNot Nothing Then
            Dim name = FieldName(button)
            ' Submit inputs are left out by FormFields, so the clicked button's value is read from
            ' its own tag; the pattern needs name to come before value, and an empty string is
            ' posted if no such tag is found.
            Dim m = Regex.Match(Html, "<input[^>]*name=""" & Regex.Escape(name) & """[^>]*value=""([^""]*)""")
            fields(name) = If(m.Success, WebUtility.HtmlDecode(m.Groups(1).Value), "")
        End If
        ' Only the first form's action is used; a missing or empty action resolves to the current
        ' Url.
        Dim action = Regex.Match(Html, "<form[^>]*action=""([^""]*)""").Groups(1).Value
        Dim target = New Uri(New Uri(Url), WebUtility.HtmlDecode(action)).ToString()
        Dim body = String.Join("&", fields.Select(Function(f) WebUtility.UrlEncode(f.Key) & "=" & WebUtility.UrlEncode(f.Value)))
        Return Send("POST", target, body)
    End Function

    ''' <summary>The full name of the form control whose name ends with the given id.</summary>
    Public Function FieldName(ByVal id As String) As String
        ' Matches a name that ends in "$" plus the id, or one equal to the id, so "Save" finds
        ' "ctl00$Main$Save"; failing that, it looks for the id inside a __doPostBack call with
        ' quotes encoded as &#39;, and if nothing matches, the id itself is returned.
        Dim m = Regex.Match(Html, "name=""([^""]*\$" & Regex.Escape(id) & "|" & Regex.Escape(id) & ")""")
        If Not m.Success Then m = Regex.Match(Html, "__doPostBack\(&#39;([^&]*\$" & Regex.Escape(id) & ")&#39;")
        Return If(m.Success, m.Groups(1).Value, id)
    End Function

    Public Function FormFields() As Dictionary(Of String, String)
        Dim fields As New Dictionary(Of String, String)
        For Each m As Match In Regex.Matches(Html, "<input\b[^>]*>")
            Dim tag = m.Value
            Dim name = Attr(tag, "name")
            ' Inputs without a type attribute count as text.
            Dim type = If(Attr(tag, "type"), "text").ToLowerInvariant()
            If name Is Nothing OrElse type = "submit" OrElse type = "button" OrElse type = "image" Then Continue For
            If (type = "checkbox" OrElse type = "radio") AndAlso Not tag.Contains("checked") Then Continue For
            ' A checked checkbox with no value attribute posts "on".
            fields(name) = If(Attr(tag, "value"), If(type = "checkbox", "on", ""))
        Next
        For Each m As Match In Regex.Matches(Html, "<select\b[^>]*name=""([^""]*)""[^>]*>(.*?)</select>", RegexOptions.Singleline)
            ' Uses the option marked selected, or else the first option with a value; a select
            ' where neither matches is not posted.
            Dim selected = Regex.Match(m.Groups(2).Value, "<option[^>]*selected[^>]*value=""([^""]*)""")
            If Not selected.Success Then selected = Regex.Match(m.Groups(2).Value, "<option[^>]*value=""([^""]*)""")
            If selected.Success Then fields(WebUtility.HtmlDecode(m.Groups(1).Value)) = WebUtility.HtmlDecode(selected.Groups(1).Value)
        Next
        For Each m As Match In Regex.Matches(Html, "<textarea\b[^>]*name=""([^""]*)""[^>]*>(.*?)</textarea>", RegexOptions.Singleline)
            ' Leading CR and LF are trimmed because HTML ignores a newline right after the opening
            ' textarea tag.
            fields(WebUtility.HtmlDecode(m.Groups(1).Value)) = WebUtility.HtmlDecode(m.Groups(2).Value.TrimStart(ChrW(13), ChrW(10)))
        Next
        Return fields
    End Function

    Private Shared Function Attr(ByVal tag As String, ByVal name As String) As String
        ' The leading \s stops "name" from matching inside a longer attribute such as "data-name";
        ' only double-quoted values are recognised, and Nothing signals that the attribute is
        ' absent.
        Dim m = Regex.Match(tag, "\s" & name & "=""([^""]*)""")
        Return If(m.Success, WebUtility.HtmlDecode(m.Groups(1).Value), Nothing)
    End Function

    Private Function Send(ByVal method As String, ByVal target As String, ByVal body As String) As String
        ' Makes at most six requests, the first plus five redirects; after that, the last
        ' response's page is returned as it is.
        For hop = 0 To 5
            Dim request = CType(WebRequest.Create(target), HttpWebRequest)
            request.Method = method
            request.CookieContainer = Cookies
            ' Redirects are followed by hand so that Url, Status and Headers describe the page
            ' that was finally reached.
            request.AllowAutoRedirect = False
            request.Timeout = 120000
            If Language IsNot Nothing Then request.Headers("Accept-Language") = Language
            If body IsNot Nothing Then
                request.ContentType = "application/x-www-form-urlencoded"
                Dim bytes = Text.Encoding.UTF8.GetBytes(body)
                request.ContentLength = bytes.Length
                Using s = request.GetRequestStream() : s.Write(bytes, 0, bytes.Length) : End Using
            End If
            Dim response As HttpWebResponse
            Try
                response = CType(request.GetResponse(), HttpWebResponse)
            Catch ex As WebException When ex.Response IsNot Nothing
                response = CType(ex.Response, HttpWebResponse)
            End Try
            Using response
                Status = CInt(response.StatusCode)
                Headers = response.Headers
                Url = target
                Using reader As New IO.StreamReader(response.GetResponseStream())
                    Html = reader.ReadToEnd()
                End Using
                ' Only 301 and 302 are followed; the Location header is resolved against the
                ' current address, and the next hop is a GET with no body.
                If Status = 302 OrElse Status = 301 Then
                    target = New Uri(New Uri(target), response.Headers("Location")).ToString()
                    method = "GET" : body = Nothing
                    Continue For
                End If
            End Using
            Exit For
        Next
        Return Html
    End Function
End Class
