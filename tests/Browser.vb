''' <summary>
''' A visitor of the site started by "bash run.sh test": it keeps the session cookie, and posts
''' back a page's own form fields as a browser would, with the changes a test makes.
''' </summary>
Public Class Browser
    Private Const Site As String = "http://127.0.0.1:8080/"
    Private ReadOnly http As New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer})
    Private strUrl As String
    Public Html As String
    ''' <summary>The character set that the last post's answer declared.</summary>
    Public CharSet As String

    ''' <summary>
    ''' Signs in through the sign-in stand-in with the ROC year, then opens the page.
    ''' </summary>
    Public Shared Function Open(strPage As String, intYear As Integer) As Browser
        Dim browser As New Browser
        browser.Visit("SignIn.aspx?ReturnUrl=" & WebUtility.UrlEncode("/" & strPage))
        browser.Post(New Dictionary(Of String, String) From {{"TBUserName", "tester"}, {"TBYear", intYear}}, "BtnSignIn")
        Return browser
    End Function

    Public Function Visit(strPath As String) As String
        strUrl = Site & strPath
        Html = http.GetStringAsync(strUrl).Result
        Return Html
    End Function

    ''' <summary>
    ''' Posts the form with dicField's values in place of the page's (Nothing leaves a field out,
    ''' as an unchecked box), by clicking strButton or raising strTarget's postback event.
    ''' </summary>
    Public Function Post(dicField As Dictionary(Of String, String), Optional strButton As String = Nothing, Optional strTarget As String = Nothing) As String
        Dim dicForm As New Dictionary(Of String, String)
        For Each mInput As Match In Regex.Matches(Html, "<input ([^>]*)>")
            Dim strAttr As String = mInput.Groups(1).Value
            Dim strType As String = Attr(strAttr, "type")
            If strType = "submit" OrElse (strType = "checkbox" AndAlso Not strAttr.Contains("checked")) Then Continue For
            dicForm(Attr(strAttr, "name")) = If(strType = "checkbox", "on", Attr(strAttr, "value"))
        Next
        For Each mSelect As Match In Regex.Matches(Html, "<select name=""([^""]*)""[^>]*>(.*?)</select>", RegexOptions.Singleline)
            Dim mOption As Match = Regex.Match(mSelect.Groups(2).Value, "<option selected=""selected"" value=""([^""]*)""")
            If Not mOption.Success Then mOption = Regex.Match(mSelect.Groups(2).Value, "<option value=""([^""]*)""")
            dicForm(mSelect.Groups(1).Value) = WebUtility.HtmlDecode(mOption.Groups(1).Value)
        Next
        dicForm("__EVENTTARGET") = If(strTarget, "")
        If strButton IsNot Nothing Then dicForm(strButton) = "x"
        For Each kv As KeyValuePair(Of String, String) In dicField
            dicForm.Remove(kv.Key)
            If kv.Value IsNot Nothing Then dicForm(kv.Key) = kv.Value
        Next
        Dim response As HttpResponseMessage = http.PostAsync(strUrl, New FormUrlEncodedContent(dicForm)).Result
        strUrl = response.RequestMessage.RequestUri.ToString()
        CharSet = response.Content.Headers.ContentType?.CharSet
        Html = response.Content.ReadAsStringAsync().Result
        Return Html
    End Function

    Private Shared Function Attr(strAttr As String, strName As String) As String
        Return WebUtility.HtmlDecode(Regex.Match(strAttr, "\b" & strName & "=""([^""]*)""").Groups(1).Value)
    End Function

    ''' <summary>
    ''' The grid's data rows on this page, each as the HTML of its cells: 6 is the document
    ''' number, 7 the group box, 9 the link.
    ''' </summary>
    Public Function Rows() As List(Of String())
        Dim strGrid As String = Regex.Match(Html, "<table[^>]*id=""DataGrid1"".*?</table>", RegexOptions.Singleline).Value
        Return Regex.Matches(strGrid, "<tr[^>]*>(.*?)</tr>", RegexOptions.Singleline) _
            .Select(Function(m) Regex.Matches(m.Groups(1).Value, "<td[^>]*>(.*?)</td>", RegexOptions.Singleline).Select(Function(c) c.Groups(1).Value.Trim()).ToArray()) _
            .Where(Function(r) r.Length = 10 AndAlso r(0) <> "計畫").ToList()
    End Function

    ''' <summary>
    ''' The document numbers of the grid's rows, with the amount: "W001 1200".
    ''' </summary>
    Public Function Lines() As String()
        Return Rows().Select(Function(r) r(6) & " " & r(3)).OrderBy(Function(s) s).ToArray()
    End Function

    ''' <summary>
    ''' The name and text of the group box in the first row with that document number.
    ''' </summary>
    Public Function GroupBox(strWordNum As String) As (Name As String, Text As String)
        Dim strCell As String = Rows().First(Function(r) r(6) = strWordNum)(7)
        Return (Attr(strCell, "name"), Attr(strCell, "value"))
    End Function
End Class
