' The served site (SITE), its database (DB) and the recorded mail (MAIL_LOG), as ./site.sh test hands them on
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Module Site

    ' A new user (name = uid, password "pw") with the reference list given
    Public Function NewUser(Optional ref As String = "") As String
        Dim uid = "t" & Guid.NewGuid().ToString("N").Substring(0, 9)
        Exec("INSERT INTO usr (uid, unam, email, pwd, ref) VALUES (@p0, @p0, CONCAT(@p0, '@mail.example'), 'pw', @p1)", uid, ref)
        Return uid
    End Function

    Public Sub AddSchedule(uid As String, title As String, day As Date, stime As String, Optional publicLevel As String = "公開", Optional memo As String = "")
        Exec("INSERT INTO schedule_master (uid, title, publicLevel, category, sdate, stime, memo) VALUES (@p0, @p1, @p2, '会議', @p3, @p4, @p5)", uid, title, publicLevel, day, stime, memo)
    End Sub

    Public Function Exec(sql As String, ParamArray values As Object()) As Object
        Using db As New MySqlConnector.MySqlConnection(Environment.GetEnvironmentVariable("DB"))
            db.Open()
            Dim cmd As New MySqlConnector.MySqlCommand(sql, db)
            For i = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            Return cmd.ExecuteScalar()
        End Using
    End Function

    ' The first of this month: the calendar shows it
    Public Function FirstDay() As Date
        Return New Date(Today.Year, Today.Month, 1)
    End Function

    ' A far day of its own, so that no other test's rows share its day list
    Public Function NewDay() As Date
        Return New Date(2030, 1, 1).AddDays(Random.Shared.Next(25000))
    End Function

    Public Function LogIn(uid As String, Optional password As String = "pw") As Browser
        Return New Browser().Open("index.aspx").Post("txtUid", uid, "txtPwd", password, "btnLogin", "ログイン")
    End Function

    Public Function MailLog() As String
        Return IO.File.ReadAllText(Environment.GetEnvironmentVariable("MAIL_LOG"))
    End Function

End Module

' Requests the pages as a browser does: cookies kept, forms posted with their current values
Public Class Browser

    Public ReadOnly Cookies As New CookieContainer
    ReadOnly client As New HttpClient(New HttpClientHandler With {.CookieContainer = Cookies}) With {.BaseAddress = New Uri(Environment.GetEnvironmentVariable("SITE"))}
    Public Html As String
    Public Url As Uri

    Public Function Open(path As String) As Browser
        Return Load(client.GetAsync(path).Result)
    End Function

    Function Load(response As HttpResponseMessage) As Browser
        response.EnsureSuccessStatusCode()
        Url = response.RequestMessage.RequestUri
        Html = response.Content.ReadAsStringAsync().Result
        Return Me
    End Function

    ' Posts the form, its fields changed by pairs of name and value (Nothing: left out, as an unticked box)
    Public Function Post(ParamArray changes As String()) As Browser
        Dim fields As New Dictionary(Of String, String)
        For Each m As Match In Regex.Matches(Html, "<input ([^>]*)>")
            Dim type = Attr(m.Value, "type")
            If type <> "submit" AndAlso (type = "text" OrElse type = "hidden" OrElse type = "password" OrElse m.Value.Contains("checked")) Then fields(Attr(m.Value, "name")) = Attr(m.Value, "value")
        Next
        For Each m As Match In Regex.Matches(Html, "<select name=""([^""]*)""(.*?)</select>", RegexOptions.Singleline)
            Dim selected = Regex.Match(m.Groups(2).Value, "<option [^>]*selected[^>]*>")
            If Not selected.Success Then selected = Regex.Match(m.Groups(2).Value, "<option [^>]*>")
            fields(m.Groups(1).Value) = WebUtility.HtmlDecode(Attr(selected.Value, "value"))
        Next
        For Each m As Match In Regex.Matches(Html, "<textarea [^>]*name=""([^""]*)""[^>]*>(?:\r?\n)?(.*?)</textarea>", RegexOptions.Singleline)
            fields(m.Groups(1).Value) = WebUtility.HtmlDecode(m.Groups(2).Value)
        Next
        For i = 0 To changes.Length - 1 Step 2
            fields(changes(i)) = changes(i + 1)
            If changes(i + 1) Is Nothing Then fields.Remove(changes(i))
        Next
        Dim action = WebUtility.HtmlDecode(Attr(Regex.Match(Html, "<form [^>]*>").Value, "action"))
        Return Load(client.PostAsync(New Uri(Url, action), New FormUrlEncodedContent(fields)).Result)
    End Function

    ' Clicks a link that posts back, found by its text
    Public Function Click(text As String) As Browser
        Dim m = Regex.Match(Html, "__doPostBack\((?:'|&#39;)([^'&]*)(?:'|&#39;),(?:'|&#39;)([^'&]*)(?:'|&#39;)\)""[^>]*>" & Regex.Escape(text) & "<")
        Assert.True(m.Success, "no link " & text)
        Return Post("__EVENTTARGET", m.Groups(1).Value, "__EVENTARGUMENT", m.Groups(2).Value)
    End Function

    ' Presses a button of the day list, in the row of the title given
    Public Function PressInRow(title As String, caption As String) As Browser
        Dim m = Regex.Match(Html, "<td>" & title & "</td>(?:(?!</tr>).)*?name=""([^""]*)"" value=""" & caption & """", RegexOptions.Singleline)
        Assert.True(m.Success, "no " & caption & " for " & title)
        Return Post(m.Groups(1).Value, caption)
    End Function

    Public Function ButtonName(caption As String) As String
        Return Regex.Match(Html, "name=""([^""]*)"" value=""" & caption & """").Groups(1).Value
    End Function

    Public Function Value(id As String) As String
        Return WebUtility.HtmlDecode(Attr(Regex.Match(Html, "<input [^>]*id=""" & id & """[^>]*>").Value, "value"))
    End Function

    Shared Function Attr(tag As String, name As String) As String
        Return Regex.Match(tag, "\b" & name & "=""([^""]*)""").Groups(1).Value
    End Function

End Class
