''' <summary>
''' Drives the served site end to end as a browser does, through the Site helpers: each test makes
''' fresh users with NewUser, inserts schedules straight into the database, logs in, and then checks
''' the returned HTML, the database or the mail log. Fresh user IDs, and a NewDay for day lists,
''' keep one test's rows out of another's assertions; calendar tests use FirstDay because the
''' calendar opens on the current month. Login, logout, calendar display, CSV download and the day
''' list's add, mail, sort, paging, select, edit and delete are covered.
''' </summary>
Public Class LoginTests

    <Fact>
    Public Sub LogIn_OpensTheCalendar_AWrongPasswordStays()
        Dim uid = NewUser()
        Dim refused = LogIn(uid, "wrong")
        ' The unauthenticated request for index.aspx was sent on to login.aspx, and a refused post
        ' stays there.
        Assert.Contains("login.aspx", refused.Url.AbsolutePath)
        Assert.Contains("ユーザーIDまたはパスワードが違います", refused.Html)

        Dim page = LogIn(uid)
        Assert.EndsWith("/index.aspx", page.Url.AbsolutePath)
        ' The download button's caption names the month shown, which is the current one right
        ' after login.
        Assert.Contains(Now.Month & "月のデータをダウンロード", page.Html)
    End Sub

    <Fact>
    Public Sub LogOut_SendsBackToTheLoginPage()
        Dim page = LogIn(NewUser())
        Assert.Contains("login.aspx", page.Post("btnOut", "ログアウト").Url.AbsolutePath)
        ' A fresh request for index.aspx after logging out lands on the login page again.
        Assert.Contains("login.aspx", page.Open("index.aspx").Url.AbsolutePath)
    End Sub

End Class

Public Class CalendarTests

    <Fact>
    Public Sub DayCells_ShowOwnSchedules_AndReferencedOnesByPublicLevel()
        Dim other = NewUser(), stranger = NewUser()
        ' uid's reference list names other and stranger but not outsider, so outsider's schedule
        ' must never show, whatever its public level.
        Dim uid = NewUser(other & "," & stranger)
        Dim outsider = NewUser()
        AddSchedule(uid, "自分の予定 <準備>", FirstDay, "9:00")
        AddSchedule(other, "公開の予定 <会議室A>", FirstDay, "10:00", "公開")
        AddSchedule(other, "時間だけの予定", FirstDay, "11:00", "時間のみ公開")
        AddSchedule(stranger, "非公開の予定", FirstDay, "12:00", "非公開")
        AddSchedule(outsider, "参照外の予定", FirstDay, "13:00")

        Dim html = LogIn(uid).Html
        Assert.Contains("<br />9:00&nbsp;自分の予定 &lt;準備&gt;", html)
        ' A referenced user's entry is wrapped in red with the user ID in brackets; 公開 shows time
        ' and title, with < and > HTML-encoded.
        Assert.Contains("<span style=""color:Red;""><br />[" & other & "]10:00&nbsp;公開の予定 &lt;会議室A&gt;</span>", html)
        ' 時間のみ公開 shows only the time, so the span closes right after 11:00.
        Assert.Contains("<br />[" & other & "]11:00</span>", html)
        Assert.DoesNotContain("時間だけの予定", html)
        Assert.DoesNotContain("非公開の予定", html)
        Assert.DoesNotContain("参照外の予定", html)

        Dim page = LogIn(uid)
        ' Expiring the session cookie starts a new session while the authentication cookie stays;
        ' the user's own schedule must still appear then.
        page.Cookies.GetCookies(page.Url)("ASP.NET_SessionId").Expired = True
        Assert.Contains("<br />9:00&nbsp;自分の予定 &lt;準備&gt;", page.Open("index.aspx").Html)
    End Sub

    <Fact>
    Public Sub MovingAMonth_RenamesTheDownloadButton()
        ' The link text > arrives HTML-encoded as &gt;, and clicking it moves the calendar one
        ' month on.
        Dim page = LogIn(NewUser()).Click("&gt;")
        Assert.Equal(Today.AddMonths(1).Month & "月のデータをダウンロード", page.Value("btnDl"))
    End Sub

    <Fact>
    Public Sub Download_SendsTheMonthsSchedulesOfTheUserOnly()
        Dim uid = NewUser(), other = NewUser()
        Dim day = FirstDay
        ' The memo holds a comma and quotes so the CSV quoting is exercised.
        AddSchedule(uid, "今月の予定", day, "9:00", memo:="メモ, ""引用""")
        AddSchedule(uid, "来月の予定", day.AddMonths(1), "9:00")
        AddSchedule(other, "他人の予定", day, "9:00")

        Dim page = LogIn(uid).Post("btnDl", Today.Month & "月のデータをダウンロード")
        ' The button answers with a script that sends the browser to dl.aspx; the CSV itself is
        ' fetched by the separate request below.
        Assert.Contains("document.location.href='dl.aspx?month=" & Today.Month & "'", page.Html)

        Dim csv = page.Open("dl.aspx?month=" & Today.Month).Html
        ' Expected line: unquoted date, then time, title, 会議 (the category AddSchedule always
        ' sets), 公開 (its default level) and the memo with its quotes doubled.
        Assert.Contains(day.ToString("yyyy/MM/dd") & ",""9:00"",""今月の予定"",""会議"",""公開"",""メモ, """"引用""""""", csv)
        Assert.DoesNotContain("来月の予定", csv)
        Assert.DoesNotContain("他人の予定", csv)
    End Sub

End Class

Public Class DayTests

    <Fact>
    Public Sub PickingADay_OpensItsList_WithTheDatePicker()
        Dim uid = NewUser()
        Dim day = FirstDay.AddDays(1)
        AddSchedule(uid, "選んだ日の予定 <会議室B>", day, "")
        ' A calendar day postback carries the day's number counted from 2000-01-01, so 2000-01-11
        ' would be sent as "10".
        Dim page = LogIn(uid).Post("__EVENTTARGET", "objCal", "__EVENTARGUMENT", (day - New Date(2000, 1, 1)).Days.ToString())
        Assert.Equal(day.ToString("yyyy/MM/dd"), page.Value("txtDat"))
        Assert.Contains("<td>選んだ日の予定 &lt;会議室B&gt;</td>", page.Html)
        Assert.Matches("<img id=""imgCal"" onclick=""disp\(\)""", page.Html)
        Assert.Contains("function disp()", page.Html)

        AddSchedule(uid, "今日の予定", Today, "")
        ' insert.aspx without a day parameter lists today's schedules.
        Assert.Contains("<td>今日の予定</td>", page.Open("insert.aspx").Html)
    End Sub

    <Fact>
    Public Sub AddingASchedule_SavesItUnderTheUser_InTheListAndTheCalendar()
        Dim uid = NewUser()
        Dim day = FirstDay.AddDays(1)
        Dim page = LogIn(uid).Open("insert.aspx?day=" & day.ToString("yyyy/MM/dd"))
        ' Hour 14 and minute 5 come back as 14:5 in the list and the calendar, with no padding of
        ' the minutes.
        page.Post("txtTitle", "追加した予定", "cmbCtg", "来客", "rdoEvt", "時刻を指定", "cmbHour", "14", "cmbMin", "5", "RdoPub", "時間のみ公開", "txtMem", "持ち物", "btnSbm", "登録")
        Assert.Contains("<td>追加した予定</td><td>来客</td><td>14:5</td><td>持ち物</td><td>時間のみ公開</td>", page.Html)
        Assert.Equal(uid, CStr(Exec("SELECT uid FROM schedule_master WHERE title = '追加した予定' AND sdate = @p0 AND uid = @p1", day, uid)))

        ' Only the changed fields are posted; cmbCtg keeps 来客 from the re-rendered form, and an
        ' all-day event shows &nbsp; in place of a time.
        page.Post("txtTitle", "全日の予定", "rdoEvt", "全日のイベント", "btnSbm", "登録")
        Assert.Contains("<td>全日の予定</td><td>来客</td><td>&nbsp;</td>", page.Html)
        Dim calendar = page.Open("index.aspx").Html
        Assert.Contains("<br />14:5&nbsp;追加した予定", calendar)
        Assert.Contains("<br />&nbsp;全日の予定", calendar)
    End Sub

    <Fact>
    Public Sub AddingASchedule_MailsTheTickedUsersOnly()
        Dim uid = NewUser(), first = NewUser(), second = NewUser()
        Dim page = LogIn(uid).Open("insert.aspx?day=" & NewDay().ToString("yyyy/MM/dd"))
        ' Checkbox names are generated, so each user's box is found by its value, the user's mail
        ' address.
        Dim box = Function(u As String) Regex.Match(page.Html, "name=""([^""]*)""[^>]*value=""" & u & "@mail.example""").Groups(1).Value
        Dim before = MailLog().Length
        page.Post("txtTitle", "お知らせの予定", "txtMem", "会議室Aで", box(first), first & "@mail.example", box(second), second & "@mail.example", "btnSbm", "登録")

        Dim mail = MailLog().Substring(before)
        ' Only the log appended since before is read; its To line must list exactly the two ticked
        ' addresses, in any order.
        Dim sentTo = Regex.Match(mail, "b'To: (.*)'").Groups(1).Value.Split(", ")
        Assert.Equal({first & "@mail.example", second & "@mail.example"}.Order(), sentTo.Order())
        Assert.Contains("?="" <scheduler@mail.example>'", mail)
        ' Subject and sender name are UTF-8 Q-encoded words; replacing = with % turns =E3=81=82
        ' into %E3%81%82, which UnescapeDataString decodes.
        Dim words = Regex.Matches(mail, "=\?utf-8\?Q\?(.*?)\?=").Select(Function(m) Uri.UnescapeDataString(m.Groups(1).Value.Replace("=", "%")))
        Assert.Equal({"スケジュール管理システム", "お知らせの予定"}, words)
        ' The body is base64 UTF-8, logged over several lines after the blank line that ends the
        ' headers; they are joined before decoding.
        Assert.Equal("会議室Aで", Encoding.UTF8.GetString(Convert.FromBase64String(Regex.Match(mail, "b''\n((?:b'.*'\n)+)-").Groups(1).Value.Replace("b'", "").Replace("'", "").Replace(vbLf, ""))))

        before = MailLog().Length
        ' Nothing leaves both boxes out of the post as unticked boxes are, so the row is still
        ' added but no mail is sent.
        page.Post("txtTitle", "誰にも知らせない予定", box(first), Nothing, box(second), Nothing, "btnSbm", "登録")
        Assert.Contains("<td>誰にも知らせない予定</td>", page.Html)
        Assert.Equal(before, MailLog().Length)

        ' An empty title stores no row and sends no mail, even with a user ticked.
        page.Post("txtTitle", "", box(first), first & "@mail.example", "btnSbm", "登録")
        Assert.Equal(before, MailLog().Length)
        Assert.Equal(0L, CLng(Exec("SELECT COUNT(*) FROM schedule_master WHERE uid = @p0 AND title = ''", uid)))
    End Sub

    <Fact>
    Public Sub DayList_SortsByAHeader_TogglingTheOrder_AndPages()
        Dim uid = NewUser(), day = NewDay()
        Dim titles = {"い", "う", "あ", "え", "お", "か"}
        For i = 0 To titles.Length - 1
            ' Times 10:00 to 10:05 make the first listing follow insertion order.
            AddSchedule(uid, titles(i), day, "10:0" & i)
        Next
        Dim page = LogIn(uid).Open("insert.aspx?day=" & day.ToString("yyyy/MM/dd"))
        ' Only five rows are checked on the first page; か, sixth by time, is looked for after
        ' paging below.
        Assert.Matches("<td>い</td>.*<td>う</td>.*<td>あ</td>.*<td>え</td>.*<td>お</td>", page.Html.Replace(vbLf, ""))

        ' The first click on a header sorts descending (▼), the second ascending (▲).
        page.Click("タイトル")
        Assert.Contains("タイトル</a>▼", page.Html)
        Assert.Matches("<td>か</td>.*<td>お</td>.*<td>え</td>.*<td>う</td>.*<td>い</td>", page.Html.Replace(vbLf, ""))
        page.Click("タイトル")
        Assert.Contains("タイトル</a>▲", page.Html)
        Assert.Matches("<td>あ</td>.*<td>い</td>.*<td>う</td>.*<td>え</td>.*<td>お</td>", page.Html.Replace(vbLf, ""))

        ' Sorted ascending by title, か is sixth and moves to the second page, while あ stays behind
        ' on the first.
        page.Click("&gt;")
        Assert.Contains("<td>か</td>", page.Html)
        Assert.DoesNotContain("<td>あ</td>", page.Html)
    End Sub

    <Fact>
    Public Sub SelectingARow_FillsTheForm_WithOwnRowsOnly()
        Dim uid = NewUser(), other = NewUser(), day = NewDay()
        AddSchedule(uid, "自分の行", day, "9:00")
        AddSchedule(other, "他人の行", day, "10:00")
        Dim page = LogIn(uid).Open("insert.aspx?day=" & day.ToString("yyyy/MM/dd"))

        ' Selecting another user's row leaves the form's title empty.
        page.PressInRow("他人の行", "選択")
        Assert.Equal("", page.Value("txtTitle"))
        page.PressInRow("自分の行", "選択")
        Assert.Equal("自分の行", page.Value("txtTitle"))
        Assert.Contains("<option selected=""selected"" value=""会議"">", page.Html)
    End Sub

    <Fact>
    Public Sub EditingARow_UpdateSavesTitleAndMemo_CancelLeavesThem()
        Dim uid = NewUser(), other = NewUser(), day = NewDay()
        AddSchedule(uid, "元の題", day, "9:00", memo:="元のメモ")
        AddSchedule(other, "別人の題", day, "9:30")
        Dim page = LogIn(uid).Open("insert.aspx?day=" & day.ToString("yyyy/MM/dd")).Click("タイトル")
        ' edit presses 編集 in a row and returns the names of the text boxes the grid then shows,
        ' title first and memo second.
        Dim edit = Function(title As String) Regex.Matches(page.PressInRow(title, "編集").Html, "type=""text"" value=""[^""]*"" name=""(objDg[^""]*)""").Select(Function(m) m.Groups(1).Value).ToArray()

        Dim boxes = edit("元の題")
        Assert.Contains("type=""text"" value=""元の題"" name=""" & boxes(0), page.Html)
        ' Cancel posts the changed boxes, yet the row keeps its stored title and memo.
        page.Post(boxes(0), "捨てる題", boxes(1), "捨てるメモ", page.ButtonName("キャンセル"), "キャンセル")
        Assert.Contains("<td>元の題</td><td>会議</td><td>9:00</td><td>元のメモ</td>", page.Html)

        boxes = edit("元の題")
        page.Post(boxes(0), "新しい題", boxes(1), "新しいメモ", page.ButtonName("更新"), "更新")
        Assert.Contains("<td>新しい題</td><td>会議</td><td>9:00</td><td>新しいメモ</td>", page.Html)

        boxes = edit("別人の題")
        ' Pressing Update on another user's row must leave its stored title unchanged.
        page.Post(boxes(0), "書き換えた題", boxes(1), "", page.ButtonName("更新"), "更新")
        Assert.Equal("別人の題", CStr(Exec("SELECT title FROM schedule_master WHERE uid = @p0", other)))
    End Sub

    <Fact>
    Public Sub DeletingARow_RemovesIt()
        Dim uid = NewUser(), day = NewDay()
        AddSchedule(uid, "残す行", day, "9:00")
        AddSchedule(uid, "消す行", day, "10:00")
        Dim other = NewUser()
        AddSchedule(other, "他人の行", day, "11:00")
        Dim page = LogIn(uid).Open("insert.aspx?day=" & day.ToString("yyyy/MM/dd")).PressInRow("消す行", "削除")
        Assert.DoesNotContain("消す行", page.Html)
        Assert.Contains("<td>残す行</td>", page.Html)
        Assert.Equal(0L, CLng(Exec("SELECT COUNT(*) FROM schedule_master WHERE uid = @p0 AND title = '消す行'", uid)))

        ' Pressing Delete on another user's row must leave that row in the database.
        page.PressInRow("他人の行", "削除")
        Assert.Equal(1L, CLng(Exec("SELECT COUNT(*) FROM schedule_master WHERE uid = @p0", other)))
    End Sub

End Class
