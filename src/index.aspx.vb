Imports System.Data.SqlClient
Imports System.Drawing
Imports System.Web.UI.WebControls

''' <summary>
''' Shows a calendar for the signed-in user. Each rendered day cell gets that user's schedule_master
''' rows for the date, then red rows for every user named in the comma-separated session value
''' "ref". The three SQL commands are built during Init and share one connection, which DayRender
''' opens and closes for each cell. Picking a date transfers to insert.aspx with the date. The
''' download button's command argument follows the visible month and leads to dl.aspx.
''' </summary>
Public Class index
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim configurationAppSettings As System.Configuration.AppSettingsReader = New System.Configuration.AppSettingsReader
        Me.db = New System.Data.SqlClient.SqlConnection()
        Me.objCom = New System.Data.SqlClient.SqlCommand()
        Me.comNam = New System.Data.SqlClient.SqlCommand()
        Me.objRef = New System.Data.SqlClient.SqlCommand()
        '
        'db
        '
        Me.db.ConnectionString = CType(configurationAppSettings.GetValue("db.ConnectionString", GetType(System.String)), String)
        '
        'objCom
        '
        Me.objCom.CommandText = "SELECT schedule_master.* FROM schedule_master WHERE (sdate = @sdate) AND (uid = @" & _
        "uid)"
        Me.objCom.Connection = Me.db
        Me.objCom.Parameters.Add(New System.Data.SqlClient.SqlParameter("@sdate", System.Data.SqlDbType.DateTime, 8, "sdate"))
        Me.objCom.Parameters.Add(New System.Data.SqlClient.SqlParameter("@uid", System.Data.SqlDbType.VarChar, 10, "uid"))
        '
        'comNam
        '
        Me.comNam.CommandText = "SELECT unam FROM usr WHERE (uid = @uid)"
        Me.comNam.Connection = Me.db
        Me.comNam.Parameters.Add(New System.Data.SqlClient.SqlParameter("@uid", System.Data.SqlDbType.VarChar, 50, "uid"))
        '
        'objRef
        '
        Me.objRef.CommandText = "SELECT schedule_master.* FROM schedule_master WHERE (uid = @uid) AND (sdate = @sd" & _
        "ate) AND (publicLevel <> '非公開')"
        Me.objRef.Connection = Me.db
        Me.objRef.Parameters.Add(New System.Data.SqlClient.SqlParameter("@uid", System.Data.SqlDbType.VarChar, 10, "uid"))
        Me.objRef.Parameters.Add(New System.Data.SqlClient.SqlParameter("@sdate", System.Data.SqlDbType.DateTime, 8, "sdate"))

    End Sub

    Protected WithEvents btnDl As System.Web.UI.WebControls.Button
    Protected WithEvents objCal As System.Web.UI.WebControls.Calendar
    Protected WithEvents objLtr As System.Web.UI.WebControls.Literal
    Protected WithEvents db As System.Data.SqlClient.SqlConnection
    Protected WithEvents objCom As System.Data.SqlClient.SqlCommand
    Protected WithEvents comNam As System.Data.SqlClient.SqlCommand
    Protected WithEvents btnOut As System.Web.UI.WebControls.Button
    Protected WithEvents objRef As System.Data.SqlClient.SqlCommand

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '最初の一回
        If Page.IsPostBack = False Then
            'ダウンロード月名表記
            btnDl.CommandArgument = Now().Month
            btnDl.Text = Now().Month & "月のデータをダウンロード"
        End If

    End Sub

    '日付が選択された時
    Private Sub objCal_SelectionChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles objCal.SelectionChanged
        'insert.aspx?day=選択日付に転送（GETでデータ渡し）
        Server.Transfer("insert.aspx?day=" & objCal.SelectedDate.ToString("yyyy/MM/dd"))
    End Sub

    '表示時
    Private Sub objCal_DayRender(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DayRenderEventArgs) Handles objCal.DayRender

        db.Open()
        ' The day is passed as a short date string and converted back by the DateTime parameter,
        ' so it carries no time of day.
        objCom.Parameters("@sdate").Value = FormatDateTime(e.Day.Date, DateFormat.ShortDate)
        objCom.Parameters("@uid").Value = User.Identity.Name

        Dim objRdr As SqlDataReader = objCom.ExecuteReader
        While objRdr.Read
            Dim objText As New System.Web.UI.LiteralControl
            ' Each own entry becomes a line break followed by columns 6 and 2, both HTML-encoded.
            objText.Text = "<br />" & Server.HtmlEncode(objRdr.GetString(6)) & "&nbsp;" & Server.HtmlEncode(objRdr.GetString(2))
            e.Cell.Controls.Add(objText)
        End While
        ' The reader is closed before objRef runs because both commands use the same connection.
        objRdr.Close()

        '■参照リスト表示

        'セッション(Session.Contents("ref"))内のユーザーリストを分割し配列へ
        Dim refList As String = Session.Contents("ref") & ""
        ' Concatenating with "" turns a missing session entry into a string rather than Nothing;
        ' for example "a,b" gives two uids and one query each per day cell.
        Dim refUids() As String = refList.Split(",")

        Dim i As Integer
        For i = 0 To refUids.GetLength(0) - 1
            objRef.Parameters("@sdate").Value = FormatDateTime(e.Day.Date, DateFormat.ShortDate)
            objRef.Parameters("@uid").Value = refUids(i)
            Dim objRefRdr As SqlDataReader = objRef.ExecuteReader

            While objRefRdr.Read
                Dim myLabel As New Label
                ' objRef already excludes 非公開 rows. 公開 shows columns 6 and 2, and 時間のみ公開 shows
                ' only column 6, each after column 1 in brackets. Any other level leaves the label
                ' empty, but it is still added.
                Dim publicLevel As String = objRefRdr.GetString(3)

                If publicLevel = "公開" Then
                    myLabel.Text = "<br />[" & objRefRdr.GetString(1) & "]" & Server.HtmlEncode(objRefRdr.GetString(6)) & "&nbsp;" & Server.HtmlEncode(objRefRdr.GetString(2))
                ElseIf publicLevel = "時間のみ公開" Then
                    myLabel.Text = "<br />[" & objRefRdr.GetString(1) & "]" & Server.HtmlEncode(objRefRdr.GetString(6))
                End If
                myLabel.ForeColor = Color.Red

                e.Cell.Controls.Add(myLabel)
            End While
            objRefRdr.Close()
        Next

        db.Close()
    End Sub

    '月遷移される時
    Private Sub objCal_VisibleMonthChanged(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.MonthChangedEventArgs) Handles objCal.VisibleMonthChanged
        'ダウンロード月名表記
        btnDl.CommandArgument = e.NewDate.Month
        ' Only the month number is kept, not the year.
        btnDl.Text = e.NewDate.Month & "月のデータをダウンロード"
    End Sub

    'ダウンロード
    Private Sub btnDl_Command(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.CommandEventArgs) Handles btnDl.Command
        ' Emits a script statement that sends the browser to dl.aspx with the chosen month.
        objLtr.Text = "document.location.href='dl.aspx?month=" & e.CommandArgument & "'"
    End Sub

    'ログアウト
    Private Sub btnOut_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOut.Click
        ' Removes the forms authentication ticket before returning to this page.
        System.Web.Security.FormsAuthentication.SignOut()
        Response.Redirect("index.aspx")
    End Sub

End Class
