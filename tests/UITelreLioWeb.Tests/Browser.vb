Imports System.Net
Imports System.Text.RegularExpressions
Imports System.Web

''' <summary>
''' Drives the site on 127.0.0.1 as a browser does: signs in through the sign-in stand-in and posts
''' forms back with their hidden fields and the current values of their controls.
''' </summary>
Public Class Browser
    Public Const BaseUrl As String = "http://127.0.0.1:8080/"
    ''' <summary>
    ''' One container serves every request, so the session cookies set while signing in are sent
    ''' with all later gets and posts.
    ''' </summary>
    Private ReadOnly cookies As New CookieContainer
    ''' <summary>
    ''' Url is set after each response to the address it finally came from, following redirects, and
    ''' SignIn and Print post back to that address.
    ''' </summary>
    Public Url As String
    Public ContentType As String
    Public Disposition As String

    Public Function [Get](ByVal path As String) As String
        Return Send(CType(WebRequest.Create(BaseUrl & path), HttpWebRequest), Nothing)
    End Function

    Public Function Post(ByVal url As String, ByVal fields As Dictionary(Of String, String)) As String
        Dim req As HttpWebRequest = CType(WebRequest.Create(url), HttpWebRequest)
        req.Method = "POST"
        req.ContentType = "application/x-www-form-urlencoded"
        Return Send(req, String.Join("&", fields.Select(Function(f) f.Key & "=" & HttpUtility.UrlEncode(f.Value))))
    End Function

    Private Function Send(ByVal req As HttpWebRequest, ByVal body As String) As String
        req.CookieContainer = cookies
        If body IsNot Nothing Then
            Dim bytes As Byte() = Text.Encoding.UTF8.GetBytes(body)
            ' The body has to be written before GetResponse, which is the call that sends the
            ' request and throws a WebException for an error status.
            req.GetRequestStream().Write(bytes, 0, bytes.Length)
        End If
        Using resp As HttpWebResponse = CType(req.GetResponse(), HttpWebResponse)
            Url = resp.ResponseUri.ToString()
            ContentType = resp.ContentType
            Disposition = resp.Headers("Content-Disposition")
            Using reader As New IO.StreamReader(resp.GetResponseStream(), Text.Encoding.UTF8)
                Return reader.ReadToEnd()
            End Using
        End Using
    End Function

    ''' <summary>Signs in through the stand-in and returns the report page it goes on to.</summary>
    Public Function SignIn(ByVal year As Integer, ByVal unit As String, ByVal menu As String) As String
        Dim login As String = [Get]("Login.aspx")
        Dim fields As Dictionary(Of String, String) = FormFields(login)
        fields("TBYear") = year.ToString()
        fields("TBUnit") = unit
        fields("TBMenu") = menu
        fields("BtnLogin") = "登入"
        ' The sign-in form posts back to itself, and Url still holds Login.aspx's final address
        ' from the Get just above.
        Return Post(Url, fields)
    End Function

    ''' <summary>Presses 列印 on the page with some fields changed, and returns the Excel rows.</summary>
    Public Function Print(ByVal page As String, ByVal changes As Dictionary(Of String, String)) As List(Of Dictionary(Of String, String))
        Dim fields As Dictionary(Of String, String) = FormFields(page)
        For Each change In changes
            fields(change.Key) = change.Value
        Next
        ' ASP.NET WebForms learns which button was pressed from the name and value of the button
        ' field, so this is what triggers the print handler.
        fields("BtnPrint") = "列印"
        Return ExcelRows(Post(Url, fields))
    End Function

    ''' <summary>Hidden and text inputs with their values, and each list with its selected value.</summary>
    Public Shared Function FormFields(ByVal html As String) As Dictionary(Of String, String)
        Dim fields As New Dictionary(Of String, String)
        ' The lookahead keeps only inputs whose type is hidden or text; an input without a value
        ' attribute maps to "", and a repeated name keeps its last value.
        For Each m As Match In Regex.Matches(html, "<input (?=[^>]*type=""(?:hidden|text)"")[^>]*>")
            fields(Attr(m.Value, "name")) = HttpUtility.HtmlDecode(Attr(m.Value, "value"))
        Next
        For Each m As Match In Regex.Matches(html, "<select name=""(\w+)""[^>]*>(.*?)</select>", RegexOptions.Singleline)
            Dim opts As List(Of String) = Options(html, m.Groups(1).Value)
            ' This only matches when selected="selected" comes right before the value attribute,
            ' exactly as written here.
            Dim sel As Match = Regex.Match(m.Groups(2).Value, "<option selected=""selected"" value=""([^""]*)""")
            ' With no selected option, the first option's value is used: for "01=North" the text
            ' before the first "=" gives "01". An empty list gives "".
            fields(m.Groups(1).Value) = If(sel.Success, HttpUtility.HtmlDecode(sel.Groups(1).Value), If(opts.Count > 0, opts(0).Split("="c)(0), ""))
        Next
        Return fields
    End Function

    ''' <summary>The list's items as "value=text".</summary>
    Public Shared Function Options(ByVal html As String, ByVal name As String) As List(Of String)
        Dim list As Match = Regex.Match(html, "<select name=""" & name & """[^>]*>(.*?)</select>", RegexOptions.Singleline)
        Return Regex.Matches(list.Groups(1).Value, "<option[^>]*value=""([^""]*)"">([^<]*)</option>").Cast(Of Match)() _
            .Select(Function(o) HttpUtility.HtmlDecode(o.Groups(1).Value & "=" & o.Groups(2).Value)).ToList()
    End Function

    Private Shared Function Attr(ByVal tag As String, ByVal name As String) As String
        ' Gives "" when the tag has no such attribute, because the failed match's group is empty.
        Return Regex.Match(tag, "\b" & name & "=""([^""]*)""").Groups(1).Value
    End Function

    ''' <summary>The rows of the Excel HTML table, each as column name to cell text.</summary>
    Public Shared Function ExcelRows(ByVal html As String) As List(Of Dictionary(Of String, String))
        ' The first row is taken as the header, so a page without any <tr> makes rows(0) throw.
        Dim rows As List(Of String) = Regex.Matches(html, "<tr>(.*?)</tr>", RegexOptions.Singleline).Cast(Of Match)().Select(Function(m) m.Groups(1).Value).ToList()
        Dim names As List(Of String) = Regex.Matches(rows(0), "<th>(.*?)</th>").Cast(Of Match)().Select(Function(m) HttpUtility.HtmlDecode(m.Groups(1).Value)).ToList()
        ' Cells are paired with header names by position, so a row with more cells than headers
        ' throws, and two headers with the same text make ToDictionary throw.
        Return rows.Skip(1).Select(Function(r) Regex.Matches(r, "<td[^>]*>(.*?)</td>", RegexOptions.Singleline).Cast(Of Match)() _
            .Select(Function(m, i) New KeyValuePair(Of String, String)(names(i), HttpUtility.HtmlDecode(m.Groups(1).Value))) _
            .ToDictionary(Function(p) p.Key, Function(p) p.Value)).ToList()
    End Function
End Class
