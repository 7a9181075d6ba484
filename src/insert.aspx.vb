Imports System
Imports System.Web
Imports System.Web.UI.WebControls
Imports System.Data.SqlClient

''' <summary>
''' Web page that adds schedule entries for the signed-in user and lists one day's entries in a grid
''' that can be sorted, paged, edited and deleted. On the first request it builds the minute list,
''' sets the date, loads categories and users, and then calls BindData, which fills ds1 with the
''' day's rows and binds them through a DataView sorted by strSrt and strOrd. Insert, delete and
''' update each open db, run a single command that carries the current user name, close the
''' connection and rebind. Sort state lives in ViewState: the key "strSrt" holds the column, and a
''' key named after that column holds its direction. Page_Load restores both on postbacks before the
''' grid events run.
''' </summary>
Public Class insert

    Inherits System.Web.UI.Page

#Region " Web フォーム デザイナで生成されたコード "

    Private designerPlaceholderDeclaration As System.Object

    ''' <summary>
    ''' Default sort column and direction. Field values reset on every request, so Page_Load reloads
    ''' them from ViewState on postbacks.
    ''' </summary>
    Dim strSrt As String = "stime"
    Dim strOrd As String = "ASC"

    '呼び出し時 InitializeComponent() に対して必要なメソッドです。
    'コード エディタを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim configurationAppSettings As System.Configuration.AppSettingsReader = New System.Configuration.AppSettingsReader
        Me.db = New System.Data.SqlClient.SqlConnection
        Me.com = New System.Data.SqlClient.SqlCommand
        Me.objAdp1 = New System.Data.SqlClient.SqlDataAdapter
        Me.SqlDeleteCommand1 = New System.Data.SqlClient.SqlCommand
        Me.SqlConnection2 = New System.Data.SqlClient.SqlConnection
        Me.SqlInsertCommand1 = New System.Data.SqlClient.SqlCommand
        Me.SqlSelectCommand1 = New System.Data.SqlClient.SqlCommand
        Me.SqlUpdateCommand1 = New System.Data.SqlClient.SqlCommand
        Me.db2 = New System.Data.SqlClient.SqlConnection
        Me.objAdp2 = New System.Data.SqlClient.SqlDataAdapter
        Me.SqlDeleteCommand2 = New System.Data.SqlClient.SqlCommand
        Me.SqlInsertCommand2 = New System.Data.SqlClient.SqlCommand
        Me.SqlSelectCommand2 = New System.Data.SqlClient.SqlCommand
        Me.SqlUpdateCommand2 = New System.Data.SqlClient.SqlCommand
        Me.ds1 = New beginAspnet.DataSet1
        Me.ds2 = New beginAspnet.DataSet2
        Me.SqlConnection1 = New System.Data.SqlClient.SqlConnection
        Me.comSelect = New System.Data.SqlClient.SqlCommand
        Me.comDelete = New System.Data.SqlClient.SqlCommand
        Me.comUpdate = New System.Data.SqlClient.SqlCommand
        Me.adpUser = New System.Data.SqlClient.SqlDataAdapter
        Me.SqlSelectCommand3 = New System.Data.SqlClient.SqlCommand
        CType(Me.ds1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.ds2, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'db
        '
        Me.db.ConnectionString = CType(configurationAppSettings.GetValue("db.ConnectionString", GetType(System.String)), String)
        '
        'com
        '
        Me.com.CommandText = "INSERT INTO schedule_master (uid, title, publicLevel, category, sdate, stime, mem" & _
        "o) VALUES (@uid, @title, @publicLevel, @category, @sdate, @stime, @memo)"
        Me.com.Connection = Me.db
        Me.com.Parameters.Add(New System.Data.SqlClient.SqlParameter("@uid", System.Data.SqlDbType.VarChar, 10, "uid"))
        Me.com.Parameters.Add(New System.Data.SqlClient.SqlParameter("@title", System.Data.SqlDbType.VarChar, 255, "title"))
        Me.com.Parameters.Add(New System.Data.SqlClient.SqlParameter("@publicLevel", System.Data.SqlDbType.VarChar, 50, "publicLevel"))
        Me.com.Parameters.Add(New System.Data.SqlClient.SqlParameter("@category", System.Data.SqlDbType.VarChar, 50, "category"))
        Me.com.Parameters.Add(New System.Data.SqlClient.SqlParameter("@sdate", System.Data.SqlDbType.DateTime, 8, "sdate"))
        Me.com.Parameters.Add(New System.Data.SqlClient.SqlParameter("@stime", System.Data.SqlDbType.VarChar, 8, "stime"))
        Me.com.Parameters.Add(New System.Data.SqlClient.SqlParameter("@memo", System.Data.SqlDbType.VarChar, 255, "memo"))
        '
        'objAdp1
        '
        Me.objAdp1.DeleteCommand = Me.SqlDeleteCommand1
        Me.objAdp1.InsertCommand = Me.SqlInsertCommand1
        Me.objAdp1.SelectCommand = Me.SqlSelectCommand1
        Me.objAdp1.TableMappings.AddRange(New System.Data.Common.DataTableMapping() {New System.Data.Common.DataTableMapping("Table", "schedule_master", New System.Data.Common.DataColumnMapping() {New System.Data.Common.DataColumnMapping("sid", "sid"), New System.Data.Common.DataColumnMapping("title", "title"), New System.Data.Common.DataColumnMapping("publicLevel", "publicLevel"), New System.Data.Common.DataColumnMapping("category", "category"), New System.Data.Common.DataColumnMapping("sdate", "sdate"), New System.Data.Common.DataColumnMapping("stime", "stime"), New System.Data.Common.DataColumnMapping("memo", "memo")})})
        Me.objAdp1.UpdateCommand = Me.SqlUpdateCommand1
        '
        'SqlDeleteCommand1
        '
        Me.SqlDeleteCommand1.CommandText = "DELETE FROM schedule_master WHERE (sid = @Original_sid) AND (category = @Original" & _
        "_category) AND (memo = @Original_memo OR @Original_memo IS NULL AND memo IS NULL" & _
        ") AND (publicLevel = @Original_publicLevel) AND (sdate = @Original_sdate) AND (s" & _
        "time = @Original_stime) AND (title = @Original_title)"
        Me.SqlDeleteCommand1.Connection = Me.SqlConnection2
        Me.SqlDeleteCommand1.Parameters.Add(New System.Data.SqlClient.SqlParameter("@Original_sid", System.Data.SqlDbType.Int, 4, System.Data.ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "sid", System.Data.DataRowVersion.Original, Nothing))
        Me.SqlDeleteCommand1.Parameters.Add(New System.Data.SqlClient.SqlParameter("@Original_category", System.Data.SqlDbType.VarChar, 50, System.Data.ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "category", System.Data.DataRowVersion.Original, Nothing))
        Me.SqlDeleteCommand1.Parameters.Add(New System.Data.SqlClient.SqlParameter("@Original_memo", System.Data.SqlDbType.VarChar, 255, System.Data.ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "memo", System.Data.DataRowVersion.Original, Nothing))
        Me.SqlDeleteCommand1.Parameters.Add(New System.Data.SqlClient.SqlParameter("@Original_publicLevel", System.Data.SqlDbType.VarChar, 50, System.Data.ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "publicLevel", System.Data.DataRowVersion.Original, Nothing))
        Me.SqlDeleteCommand1.Parameters.Add(New System.Data.SqlClient.SqlParameter("@Original_sdate", System.Data.SqlDbType.DateTime, 8, System.Data.ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "sdate", System.Data.DataRowVersion.Original, Nothing))
        Me.SqlDeleteCommand1.Parameters.Add(New System.Data.SqlClient.SqlParameter("@Original_stime", System.Data.SqlDbType.VarChar, 8, System.Data.ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "stime", System.Data.DataRowVersion.Original, Nothing))
        Me.SqlDeleteCommand1.Parameters.Add(New System.Data.SqlClient.SqlParameter("@Original_title", System.Data.SqlDbType.VarChar, 255, System.Data.ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "title", System.Data.DataRowVersion.Original, Nothing))
        '
        'SqlConnection2
        '
        Me.SqlConnection2.ConnectionString = CType(configurationAppSettings.GetValue("SqlConnection2.ConnectionString", GetType(System.String)), String)
        '
        'SqlInsertCommand1
        '
        Me.SqlInsertCommand1.CommandText = "INSERT INTO schedule_master(title, publicLevel, category, sdate, stime, memo) VA" & _
        "LUES (@title, @publicLevel, @category, @sdate, @stime, @memo); SELECT sid, title" & _
        ", publicLevel, category, sdate, stime, memo FROM schedule_master WHERE (sid = @@" & _
        "IDENTITY) ORDER BY sdate, stime"
        Me.SqlInsertCommand1.Connection = Me.SqlConnection2
        Me.SqlInsertCommand1.Parameters.Add(New System.Data.SqlClient.SqlParameter("@title", System.Data.SqlDbType.VarChar, 255, "title"))
        Me.SqlInsertCommand1.Parameters.Add(New System.Data.SqlClient.SqlParameter("@publicLevel", System.Data.SqlDbType.VarChar, 50, "publicLevel"))
        Me.SqlInsertCommand1.Parameters.Add(New System.Data.SqlClient.SqlParameter("@category", System.Data.SqlDbType.VarChar, 50, "category"))
        Me.SqlInsertCommand1.Parameters.Add(New System.Data.SqlClient.SqlParameter("@sdate", System.Data.SqlDbType.DateTime, 8, "sdate"))
        Me.SqlInsertCommand1.Parameters.Add(New System.Data.SqlClient.SqlParameter("@stime", System.Data.SqlDbType.VarChar, 8, "stime"))
        Me.SqlInsertCommand1.Parameters.Add(New System.Data.SqlClient.SqlParameter("@memo", System.Data.SqlDbType.VarChar, 255, "memo"))
        '
        'SqlSelectCommand1
        '
        Me.SqlSelectCommand1.CommandText = "SELECT sid, title, publicLevel, category, sdate, stime, memo FROM schedule_master" & _
        " WHERE (sdate = @sdate) ORDER BY sdate, stime"
        Me.SqlSelectCommand1.Connection = Me.SqlConnection2
        Me.SqlSelectCommand1.Parameters.Add(New System.Data.SqlClient.SqlParameter("@sdate", System.Data.SqlDbType.DateTime, 8, "sdate"))
        '
        'SqlUpdateCommand1
        '
        Me.SqlUpdateCommand1.CommandText = "UPDATE schedule_master SET title = @title, publicLevel = @publicLevel, category =" & _
        " @category, sdate = @sdate, stime = @stime, memo = @memo WHERE (sid = @Original_" & _
        "sid) AND (category = @Original_category) AND (memo = @Original_memo OR @Original" & _
        "_memo IS NULL AND memo IS NULL) AND (publicLevel = @Original_publicLevel) AND (s" & _
        "date = @Original_sdate) AND (stime = @Original_stime) AND (title = @Original_tit" & _
        "le); SELECT sid, title, publicLevel, category, sdate, stime, memo FROM schedule_" & _
        "master WHERE (sid = @sid) ORDER BY sdate, stime"
        Me.SqlUpdateCommand1.Connection = Me.SqlConnection2
        Me.SqlUpdateCommand1.Parameters.Add(New System.Data.SqlClient.SqlParameter("@title", System.Data.SqlDbType.VarChar, 255, "title"))
        Me.SqlUpdateCommand1.Parameters.Add(New System.Data.SqlClient.SqlParameter("@publicLevel", System.Data.SqlDbType.VarChar, 50, "publicLevel"))
        Me.SqlUpdateCommand1.Parameters.Add(New System.Data.SqlClient.SqlParameter("@category", System.Data.SqlDbType.VarChar, 50, "category"))
        Me.SqlUpdateCommand1.Parameters.Add(New System.Data.SqlClient.SqlParameter("@sdate", System.Data.SqlDbType.DateTime, 8, "sdate"))
        Me.SqlUpdateCommand1.Parameters.Add(New System.Data.SqlClient.SqlParameter("@stime", System.Data.SqlDbType.VarChar, 8, "stime"))
        Me.SqlUpdateCommand1.Parameters.Add(New System.Data.SqlClient.SqlParameter("@memo", System.Data.SqlDbType.VarChar, 255, "memo"))
        Me.SqlUpdateCommand1.Parameters.Add(New System.Data.SqlClient.SqlParameter("@Original_sid", System.Data.SqlDbType.Int, 4, System.Data.ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "sid", System.Data.DataRowVersion.Original, Nothing))
        Me.SqlUpdateCommand1.Parameters.Add(New System.Data.SqlClient.SqlParameter("@Original_category", System.Data.SqlDbType.VarChar, 50, System.Data.ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "category", System.Data.DataRowVersion.Original, Nothing))
        Me.SqlUpdateCommand1.Parameters.Add(New System.Data.SqlClient.SqlParameter("@Original_memo", System.Data.SqlDbType.VarChar, 255, System.Data.ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "memo", System.Data.DataRowVersion.Original, Nothing))
        Me.SqlUpdateCommand1.Parameters.Add(New System.Data.SqlClient.SqlParameter("@Original_publicLevel", System.Data.SqlDbType.VarChar, 50, System.Data.ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "publicLevel", System.Data.DataRowVersion.Original, Nothing))
        Me.SqlUpdateCommand1.Parameters.Add(New System.Data.SqlClient.SqlParameter("@Original_sdate", System.Data.SqlDbType.DateTime, 8, System.Data.ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "sdate", System.Data.DataRowVersion.Original, Nothing))
        Me.SqlUpdateCommand1.Parameters.Add(New System.Data.SqlClient.SqlParameter("@Original_stime", System.Data.SqlDbType.VarChar, 8, System.Data.ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "stime", System.Data.DataRowVersion.Original, Nothing))
        Me.SqlUpdateCommand1.Parameters.Add(New System.Data.SqlClient.SqlParameter("@Original_title", System.Data.SqlDbType.VarChar, 255, System.Data.ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "title", System.Data.DataRowVersion.Original, Nothing))
        Me.SqlUpdateCommand1.Parameters.Add(New System.Data.SqlClient.SqlParameter("@sid", System.Data.SqlDbType.Int, 4, "sid"))
        '
        'db2
        '
        Me.db2.ConnectionString = CType(configurationAppSettings.GetValue("db2.ConnectionString", GetType(System.String)), String)
        '
        'objAdp2
        '
        Me.objAdp2.DeleteCommand = Me.SqlDeleteCommand2
        Me.objAdp2.InsertCommand = Me.SqlInsertCommand2
        Me.objAdp2.SelectCommand = Me.SqlSelectCommand2
        Me.objAdp2.TableMappings.AddRange(New System.Data.Common.DataTableMapping() {New System.Data.Common.DataTableMapping("Table", "category", New System.Data.Common.DataColumnMapping() {New System.Data.Common.DataColumnMapping("category", "category")})})
        Me.objAdp2.UpdateCommand = Me.SqlUpdateCommand2
        '
        'SqlDeleteCommand2
        '
        Me.SqlDeleteCommand2.CommandText = "DELETE FROM category WHERE (category = @Original_category)"
        Me.SqlDeleteCommand2.Connection = Me.db2
        Me.SqlDeleteCommand2.Parameters.Add(New System.Data.SqlClient.SqlParameter("@Original_category", System.Data.SqlDbType.VarChar, 50, System.Data.ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "category", System.Data.DataRowVersion.Original, Nothing))
        '
        'SqlInsertCommand2
        '
        Me.SqlInsertCommand2.CommandText = "INSERT INTO category(category) VALUES (@category); SELECT category FROM category " & _
        "WHERE (category = @category)"
        Me.SqlInsertCommand2.Connection = Me.db2
        Me.SqlInsertCommand2.Parameters.Add(New System.Data.SqlClient.SqlParameter("@category", System.Data.SqlDbType.VarChar, 50, "category"))
        '
        'SqlSelectCommand2
        '
        Me.SqlSelectCommand2.CommandText = "SELECT category FROM category"
        Me.SqlSelectCommand2.Connection = Me.db2
        '
        'SqlUpdateCommand2
        '
        Me.SqlUpdateCommand2.CommandText = "UPDATE category SET category = @category WHERE (category = @Original_category); SE" & _
        "LECT category FROM category WHERE (category = @category)"
        Me.SqlUpdateCommand2.Connection = Me.db2
        Me.SqlUpdateCommand2.Parameters.Add(New System.Data.SqlClient.SqlParameter("@category", System.Data.SqlDbType.VarChar, 50, "category"))
        Me.SqlUpdateCommand2.Parameters.Add(New System.Data.SqlClient.SqlParameter("@Original_category", System.Data.SqlDbType.VarChar, 50, System.Data.ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "category", System.Data.DataRowVersion.Original, Nothing))
        '
        'ds1
        '
        Me.ds1.DataSetName = "DataSet1"
        Me.ds1.Locale = New System.Globalization.CultureInfo("ja-JP")
        '
        'ds2
        '
        Me.ds2.DataSetName = "DataSet2"
        Me.ds2.Locale = New System.Globalization.CultureInfo("ja-JP")
        '
        'SqlConnection1
        '
        Me.SqlConnection1.ConnectionString = "workstation id=devhost.example;packet size=4096;user id=sa;integrated security=SSPI" & _
        ";data source=""devhost.example\VSDOTNET"";persist security info=False;initial catalog=" & _
        "master"
        '
        'comSelect
        '
        Me.comSelect.CommandText = "SELECT schedule_master.* FROM schedule_master WHERE (sid = @sid) AND (uid = @uid)"
        Me.comSelect.Connection = Me.db
        Me.comSelect.Parameters.Add(New System.Data.SqlClient.SqlParameter("@sid", System.Data.SqlDbType.Int, 4, "sid"))
        Me.comSelect.Parameters.Add(New System.Data.SqlClient.SqlParameter("@uid", System.Data.SqlDbType.VarChar, 10, "uid"))
        '
        'comDelete
        '
        Me.comDelete.CommandText = "DELETE FROM schedule_master WHERE (sid = @sid) AND (uid = @uid)"
        Me.comDelete.Connection = Me.db
        Me.comDelete.Parameters.Add(New System.Data.SqlClient.SqlParameter("@sid", System.Data.SqlDbType.Int, 4, System.Data.ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "sid", System.Data.DataRowVersion.Original, Nothing))
        Me.comDelete.Parameters.Add(New System.Data.SqlClient.SqlParameter("@uid", System.Data.SqlDbType.VarChar, 10, "uid"))
        '
        'comUpdate
        '
        Me.comUpdate.CommandText = "UPDATE schedule_master SET title = @title, memo = @memo WHERE (sid = @sid) AND (uid = @uid)"
        Me.comUpdate.Connection = Me.db
        Me.comUpdate.Parameters.Add(New System.Data.SqlClient.SqlParameter("@title", System.Data.SqlDbType.VarChar, 255, "title"))
        Me.comUpdate.Parameters.Add(New System.Data.SqlClient.SqlParameter("@memo", System.Data.SqlDbType.VarChar, 255, "memo"))
        Me.comUpdate.Parameters.Add(New System.Data.SqlClient.SqlParameter("@sid", System.Data.SqlDbType.Int, 4, System.Data.ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "sid", System.Data.DataRowVersion.Original, Nothing))
        Me.comUpdate.Parameters.Add(New System.Data.SqlClient.SqlParameter("@uid", System.Data.SqlDbType.VarChar, 10, "uid"))
        '
        'adpUser
        '
        Me.adpUser.SelectCommand = Me.SqlSelectCommand3
        Me.adpUser.TableMappings.AddRange(New System.Data.Common.DataTableMapping() {New System.Data.Common.DataTableMapping("Table", "usr", New System.Data.Common.DataColumnMapping() {New System.Data.Common.DataColumnMapping("unam", "unam"), New System.Data.Common.DataColumnMapping("email", "email")})})
        '
        'SqlSelectCommand3
        '
        Me.SqlSelectCommand3.CommandText = "SELECT unam, email FROM usr"
        Me.SqlSelectCommand3.Connection = Me.SqlConnection2
        CType(Me.ds1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ds2, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub
    ''' <summary>
    ''' InitializeComponent must run at Init so the connections, commands and adapters exist before
    ''' Load and the event handlers use them.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: この呼び出しは ASP.NET Web フォーム デザイナで必要です。
        InitializeComponent()
    End Sub

#End Region

    Protected WithEvents txtTitle As System.Web.UI.WebControls.TextBox
    Protected WithEvents cmbCtg As System.Web.UI.WebControls.DropDownList
    Protected WithEvents txtDat As System.Web.UI.WebControls.TextBox
    Protected WithEvents rdoEvt As System.Web.UI.WebControls.RadioButtonList
    Protected WithEvents cmbHour As System.Web.UI.WebControls.DropDownList
    Protected WithEvents cmbMin As System.Web.UI.WebControls.DropDownList
    Protected WithEvents txtMem As System.Web.UI.WebControls.TextBox
    Protected WithEvents db As System.Data.SqlClient.SqlConnection
    Protected WithEvents com As System.Data.SqlClient.SqlCommand
    Protected WithEvents btnSbm As System.Web.UI.WebControls.Button
    Protected WithEvents reqTitle As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents RdoPub As System.Web.UI.WebControls.RadioButtonList
    Protected WithEvents reqDat As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents rngDat As System.Web.UI.WebControls.RangeValidator
    Protected WithEvents valSum As System.Web.UI.WebControls.ValidationSummary
    Protected WithEvents imgCal As System.Web.UI.WebControls.Image
    Protected WithEvents objDg As System.Web.UI.WebControls.DataGrid
    Protected WithEvents db2 As System.Data.SqlClient.SqlConnection
    Protected WithEvents objAdp2 As System.Data.SqlClient.SqlDataAdapter
    Protected WithEvents SqlSelectCommand2 As System.Data.SqlClient.SqlCommand
    Protected WithEvents SqlInsertCommand2 As System.Data.SqlClient.SqlCommand
    Protected WithEvents SqlUpdateCommand2 As System.Data.SqlClient.SqlCommand
    Protected WithEvents SqlDeleteCommand2 As System.Data.SqlClient.SqlCommand
    Protected WithEvents ds1 As beginAspnet.DataSet1
    Protected WithEvents ds2 As beginAspnet.DataSet2
    Protected WithEvents objAdp1 As System.Data.SqlClient.SqlDataAdapter
    Protected WithEvents SqlConnection1 As System.Data.SqlClient.SqlConnection
    Protected WithEvents SqlSelectCommand1 As System.Data.SqlClient.SqlCommand
    Protected WithEvents SqlInsertCommand1 As System.Data.SqlClient.SqlCommand
    Protected WithEvents SqlUpdateCommand1 As System.Data.SqlClient.SqlCommand
    Protected WithEvents SqlDeleteCommand1 As System.Data.SqlClient.SqlCommand
    Protected WithEvents SqlConnection2 As System.Data.SqlClient.SqlConnection
    Protected WithEvents comSelect As System.Data.SqlClient.SqlCommand
    Protected WithEvents comDelete As System.Data.SqlClient.SqlCommand
    Protected WithEvents comUpdate As System.Data.SqlClient.SqlCommand
    Protected WithEvents adpUser As System.Data.SqlClient.SqlDataAdapter
    Protected WithEvents chkUsr As System.Web.UI.WebControls.CheckBoxList
    Protected WithEvents SqlSelectCommand3 As System.Data.SqlClient.SqlCommand
    Protected WithEvents SqlInsertCommand3 As System.Data.SqlClient.SqlCommand

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        '初回アクセス時に実行
        If Not Page.IsPostBack Then

            Dim min As Integer

            imgCal.Attributes.Add("onclick", "disp()")

            '分コンボを生成
            For min = 0 To 59
                ' Minutes are added without padding, so minute 5 has the value "5" and the stored
                ' time ends in ":5", not ":05".
                cmbMin.Items.Add(CStr(min))
            Next min

            ' A "day" query value overrides today's date. BindData applies the same rule, so the
            ' form and the grid show the same day.
            If Request.QueryString("day") <> "" Then
                txtDat.Text = Request.QueryString("day")
            Else
                txtDat.Text = FormatDateTime(Now, DateFormat.ShortDate)
            End If

            ' Both fills must come before Me.DataBind, which binds every data-bound control on the
            ' page. BindData then fills and binds the grid with its own sort.
            objAdp2.Fill(ds2)
            adpUser.Fill(ds1)

            Me.DataBind()
            BindData()

        ElseIf Not IsDBNull(ViewState("strSrt")) And ViewState("strSrt") <> "" Then
            '並べ替えの列と向きを引き継ぐ
            strSrt = ViewState("strSrt")
            ' The direction is stored under a key named after the column, for example
            ' ViewState("stime").
            strOrd = ViewState(strSrt)
        End If


    End Sub

    Private Sub btnSbm_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSbm.Click
        ' Stops here if any server-side validator on the page failed.
        If Not Page.IsValid Then Exit Sub

        Dim sendTo As String = ""
        Dim i As Integer

        ' Each checked user's value is followed by a semicolon. For example, checked users a and b
        ' give "a;b;".
        For i = 0 To chkUsr.Items.Count() - 1
            If chkUsr.Items(i).Selected Then
                sendTo = sendTo & chkUsr.Items(i).Value & ";"
            End If
        Next

        db.Open()

        ' The authenticated name is stored as uid. The select, delete and update commands later
        ' match rows against the same name.
        com.Parameters("@uid").Value = User.Identity.Name
        com.Parameters("@title").Value = txtTitle.Text
        com.Parameters("@publicLevel").Value = RdoPub.SelectedValue
        com.Parameters("@category").Value = cmbCtg.SelectedValue
        com.Parameters("@sdate").Value = txtDat.Text

        If rdoEvt.SelectedValue = "全日のイベント" Then
            ' An all-day event is stored with an empty start time. Otherwise the time is
            ' hour:minute, built from the two lists.
            com.Parameters("@stime").Value = ""
        Else
            com.Parameters("@stime").Value = cmbHour.SelectedValue & ":" & cmbMin.SelectedValue
        End If

        com.Parameters("@memo").Value = txtMem.Text

        com.ExecuteNonQuery()

        db.Close()

        ' The mail server name is read from the app setting "Sendmail.Server" and passed to the
        ' constructor.
        Dim doSendMail As New Sendmail(New System.Configuration.AppSettingsReader().GetValue("Sendmail.Server", GetType(System.String)))

        doSendMail.SendMail(sendTo, "scheduler@mail.example", "スケジュール管理システム", txtTitle.Text, txtMem.Text)

        ' Rebinds so the grid reflects the insert, but it still shows only the day taken from the
        ' query string or today.
        BindData()

    End Sub

    ''' <summary>
    ''' Toggles the direction for the clicked column. The first click on a column with no stored
    ''' direction compares an empty value with "DESC", so it sorts descending. The next click sorts
    ''' ascending, and later clicks alternate. Each column keeps its own direction in ViewState.
    ''' </summary>
    Private Sub objDg_SortCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles objDg.SortCommand

        Dim strSort As String

        strSrt = e.SortExpression
        ViewState("strSrt") = strSrt

        strSort = CStr(ViewState(strSrt))

        If IsDBNull(strSort) Or strSort = "DESC" Then
            strOrd = "ASC"
        Else
            strOrd = "DESC"
        End If

        ViewState(strSrt) = strOrd

        BindData()

    End Sub

    ''' <summary>
    ''' Loads the selected day's rows into ds1.schedule_master and binds them sorted by a string
    ''' such as "stime ASC". Every event handler calls this after changing data, edit mode, sort or
    ''' page.
    ''' </summary>
    Private Sub BindData()

        Dim objDv As DataView

        objAdp1.SelectCommand.Parameters("@sdate").Value = IIf(Request.QueryString("day") <> "", Request.QueryString("day"), FormatDateTime(Now, DateFormat.ShortDate))
        objAdp1.Fill(ds1.schedule_master)

        objDv = New DataView(ds1.Tables("schedule_master"))
        objDv.Sort = strSrt & " " & strOrd

        objDg.DataSource = objDv
        objDg.DataBind()

    End Sub

    '一覧表示コントロールのメソッド
    Private Sub objDg_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles objDg.SelectedIndexChanged

        ' The grid's data key at the selected row's index supplies sid. Adding uid means only the
        ' user's own entries load into the form.
        comSelect.Parameters("@sid").Value = objDg.DataKeys.Item(objDg.SelectedItem.ItemIndex)
        comSelect.Parameters("@uid").Value = User.Identity.Name

        db.Open()

        Dim reader As SqlDataReader
        reader = comSelect.ExecuteReader()

        If reader.Read() Then
            ' The reader reads by column ordinal in schedule_master.*, so a change in the table's
            ' column order shifts these fields.
            txtTitle.Text = reader.GetString(2)
            cmbCtg.SelectedValue = reader.GetString(4)
        End If

        db.Close()

    End Sub

    ''' <summary>
    ''' For the header, the handler appends ▲ or ▼ to the column whose SortExpression matches
    ''' strSrt. On a first load with no stored direction, the default stime column shows ▲.
    ''' </summary>
    Private Sub objDg_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles objDg.ItemDataBound

        If e.Item.ItemType = ListItemType.Header Then

            Dim i As Integer

            For i = 0 To objDg.Columns.Count() - 1

                If objDg.Columns(i).SortExpression = strSrt Then
                    Dim litDir As New System.Web.UI.LiteralControl

                    If CStr(ViewState(strSrt)) = "DESC" Then
                        litDir.Text = "▼"
                    Else
                        litDir.Text = "▲"
                    End If

                    e.Item.Cells(i).Controls.Add(litDir)

                End If

            Next

        ElseIf e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.SelectedItem Then

            '登録された文字列を文字のまま表示
            Dim c As TableCell

            For Each c In e.Item.Cells
                ' Cells holding controls are skipped, as is "&nbsp;", which the grid uses for
                ' empty cells. Encoding "&nbsp;" would show it as literal text.
                If Not c.HasControls() And c.Text <> "&nbsp;" Then c.Text = Server.HtmlEncode(c.Text)
            Next

        End If

    End Sub

    Private Sub objDg_DeleteCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles objDg.DeleteCommand

        ' Matching on both sid and uid means a row owned by another user is not deleted.
        comDelete.Parameters("@sid").Value = objDg.DataKeys.Item(e.Item.ItemIndex)
        comDelete.Parameters("@uid").Value = User.Identity.Name

        db.Open()

        comDelete.ExecuteNonQuery()

        db.Close()

        BindData()

    End Sub

    Private Sub objDg_EditCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles objDg.EditCommand

        ' The grid creates the edit row's controls only during binding, so BindData must run
        ' before the button in cell 5 can be reached.
        objDg.EditItemIndex = e.Item.ItemIndex

        BindData()

        ' Turning validation off on that button keeps the page validators, such as the title and
        ' date checks, from blocking it.
        CType(objDg.Items(e.Item.ItemIndex).Cells(5).Controls(0), Button).CausesValidation = False

    End Sub

    Private Sub objDg_CancelCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles objDg.CancelCommand

        objDg.EditItemIndex = -1

        BindData()

    End Sub

    Private Sub objDg_UpdateCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles objDg.UpdateCommand

        ' Only title and memo change. They are read from the edit textboxes in cells 0 and 3, and
        ' the row is matched by sid and the current user.
        comUpdate.Parameters("@sid").Value = objDg.DataKeys.Item(e.Item.ItemIndex)
        comUpdate.Parameters("@uid").Value = User.Identity.Name
        comUpdate.Parameters("@title").Value = CType(e.Item.Cells(0).Controls(0), TextBox).Text
        comUpdate.Parameters("@memo").Value = CType(e.Item.Cells(3).Controls(0), TextBox).Text

        db.Open()

        comUpdate.ExecuteNonQuery()

        db.Close()

        ' An EditItemIndex of -1 leaves edit mode before the rebind.
        objDg.EditItemIndex = -1

        BindData()

    End Sub

    Private Sub objDg_PageIndexChanged(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles objDg.PageIndexChanged

        ' The grid does not page by itself, so the new index has to be set and the data rebound.
        objDg.CurrentPageIndex = e.NewPageIndex

        BindData()

    End Sub

End Class
