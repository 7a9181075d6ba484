'dl.aspx?month=N: ログインユーザーの N 月のスケジュールを CSV でダウンロード
Public Class dl
    Inherits System.Web.UI.Page

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim db As New System.Data.SqlClient.SqlConnection(CType(New System.Configuration.AppSettingsReader().GetValue("db.ConnectionString", GetType(System.String)), String))
        Dim comMonth As New System.Data.SqlClient.SqlCommand("SELECT sdate, stime, title, category, publicLevel, memo FROM schedule_master WHERE (uid = @uid) AND (MONTH(sdate) = @month) ORDER BY sdate, stime", db)
        comMonth.Parameters.Add("@uid", SqlDbType.VarChar, 10).Value = User.Identity.Name
        ' Only MONTH(sdate) is compared, so month=4 returns the user's April rows of every year,
        ' not just the current one.
        comMonth.Parameters.Add("@month", SqlDbType.Int, 4).Value = CInt(Request.QueryString("month"))

        Response.ContentType = "text/csv"
        Response.AddHeader("Content-Disposition", "attachment; filename=schedule" & Request.QueryString("month") & ".csv")
        Response.Write("日付,時刻,タイトル,分類,公開レベル,メモ" & vbCrLf)

        db.Open()
        Dim reader As System.Data.SqlClient.SqlDataReader = comMonth.ExecuteReader()
        While reader.Read()
            Response.Write(reader.GetDateTime(0).ToString("yyyy/MM/dd"))
            Dim i As Integer
            For i = 1 To 5
                ' Columns 1 to 5 follow the SELECT order (stime, title, category, publicLevel,
                ' memo), each quoted with inner quotes doubled, so a memo of メモ, "引用" is written
                ' as "メモ, ""引用""" and stays one field despite its comma; the date alone is
                ' unquoted.
                Response.Write(",""" & reader(i).ToString().Replace("""", """""") & """")
            Next
            Response.Write(vbCrLf)
        End While
        db.Close()
    End Sub

End Class
