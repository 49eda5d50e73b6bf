''' <summary>
''' The example page (003_RalleRia/example) as a browser holds it: fetched over HTTP, and posted
''' back with every field of its form, view state and event validation included.
''' </summary>
Public NotInheritable Class ExamplePage

    Public Shared ReadOnly Address As String =
        If(Environment.GetEnvironmentVariable("RALLERIA_URL"), "http://127.0.0.1:8081/Default.aspx")

    Public ReadOnly Html As String

    Private Sub New(ByVal html As String)
        Me.Html = html
    End Sub

    Public Shared Function Open() As ExamplePage
        Using client As New WebClient()
            client.Encoding = Encoding.UTF8
            Return New ExamplePage(client.DownloadString(Address))
        End Using
    End Function

    ''' <summary>
    ''' Posts the form back with the given changes as name, value pairs; a clicked submit button is
    ''' one such pair, as only the clicked one is sent.
    ''' </summary>
    Public Function PostBack(ByVal ParamArray changes() As String) As ExamplePage
        Dim form As NameValueCollection = FormFields()
        For i As Integer = 0 To changes.Length - 2 Step 2
            form(changes(i)) = changes(i + 1)
        Next
        Using client As New WebClient()
            Return New ExamplePage(Encoding.UTF8.GetString(client.UploadValues(Address, "POST", form)))
        End Using
    End Function

    ''' <summary>
    ''' The events the page reports in its EventLog label, one per line.
    ''' </summary>
    Public Function EventLog() As String
        Dim m As Match = Regex.Match(Html, "<span id=""EventLog"">(.*?)</span>", RegexOptions.Singleline)
        Assert.True(m.Success, "no EventLog label in the page")
        Return WebUtility.HtmlDecode(m.Groups(1).Value.Replace("<br />", vbLf))
    End Function

    ''' <summary>
    ''' The attributes of the first tag of the given name whose attribute attr has the given value.
    ''' </summary>
    Public Function Tag(ByVal name As String, ByVal attr As String, ByVal value As String) As Dictionary(Of String, String)
        For Each m As Match In Tags(Markup(), name)
            Dim a As Dictionary(Of String, String) = Attributes(m.Groups("attrs").Value)
            If a.ContainsKey(attr) AndAlso a(attr) = value Then Return a
        Next
        Throw New Xunit.Sdk.XunitException("no <" & name & " " & attr & "=""" & value & """> in the page")
    End Function

    ''' <summary>
    ''' The form's fields as a browser sends them: inputs other than buttons, text areas, and each
    ''' select's chosen option (else its first); disabled fields are left out.
    ''' </summary>
    Public Function FormFields() As NameValueCollection
        Dim form As New NameValueCollection()
        Dim markupText As String = Markup()
        For Each m As Match In Tags(markupText, "input|textarea|select")
            Dim a As Dictionary(Of String, String) = Attributes(m.Groups("attrs").Value)
            If Not a.ContainsKey("name") OrElse a.ContainsKey("disabled") Then Continue For
            Dim rest As String = markupText.Substring(m.Index + m.Length)
            Select Case m.Groups("name").Value.ToLower()
                Case "input"
                    Dim type As String = If(a.ContainsKey("type"), a("type").ToLower(), "text")
                    If type = "submit" OrElse type = "button" OrElse type = "image" OrElse type = "reset" Then Continue For
                    If (type = "checkbox" OrElse type = "radio") AndAlso Not a.ContainsKey("checked") Then Continue For
                    form(a("name")) = If(a.ContainsKey("value"), a("value"), "")
                Case "textarea"
                    Dim text As String = rest.Substring(0, rest.IndexOf("</textarea>", StringComparison.OrdinalIgnoreCase))
                    If text.StartsWith(vbCrLf) Then text = text.Substring(2) Else If text.StartsWith(vbLf) Then text = text.Substring(1)
                    form(a("name")) = WebUtility.HtmlDecode(text)
                Case "select"
                    Dim options As String = rest.Substring(0, rest.IndexOf("</select>", StringComparison.OrdinalIgnoreCase))
                    Dim chosen As String = Nothing
                    For Each o As Match In Regex.Matches(options, "<option\b((?:""[^""]*""|'[^']*'|[^'"">])*)>([^<]*)", RegexOptions.IgnoreCase)
                        Dim oa As Dictionary(Of String, String) = Attributes(o.Groups(1).Value)
                        Dim value As String = If(oa.ContainsKey("value"), oa("value"), WebUtility.HtmlDecode(o.Groups(2).Value.Trim()))
                        If chosen Is Nothing OrElse oa.ContainsKey("selected") Then chosen = value
                        If oa.ContainsKey("selected") Then Exit For
                    Next
                    If chosen IsNot Nothing Then form(a("name")) = chosen
            End Select
        Next
        Return form
    End Function

    ''' <summary>
    ''' The page without its script blocks, which a browser does not read as markup.
    ''' </summary>
    Private Function Markup() As String
        Return Regex.Replace(Html, "<script\b.*?</script>", "", RegexOptions.Singleline Or RegexOptions.IgnoreCase)
    End Function

    Private Shared Function Tags(ByVal markupText As String, ByVal names As String) As MatchCollection
        Return Regex.Matches(markupText, "<(?<name>" & names & ")\b(?<attrs>(?:""[^""]*""|'[^']*'|[^'"">])*)>", RegexOptions.IgnoreCase)
    End Function

    Private Shared Function Attributes(ByVal text As String) As Dictionary(Of String, String)
        Dim result As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each m As Match In Regex.Matches(text, "([\w:.-]+)(?:\s*=\s*(?:""([^""]*)""|'([^']*)'|([^\s""'>]+)))?")
            If Not result.ContainsKey(m.Groups(1).Value) Then
                result(m.Groups(1).Value) = WebUtility.HtmlDecode(m.Groups(2).Value & m.Groups(3).Value & m.Groups(4).Value)
            End If
        Next
        Return result
    End Function

End Class
