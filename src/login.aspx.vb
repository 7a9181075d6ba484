''' <summary>
''' Checks a submitted user ID and password against the usr table and signs the user in on a match.
''' btnLogin_Click reads the usr row for the ID, compares its password with the typed one, and only
''' on a match stores the row's ref list in Session("ref") and issues a non-persistent
''' forms-authentication cookie for the ID as stored. The connection is closed before
''' Response.Redirect, which ends the request; an unknown ID or wrong password shows an error
''' instead.
''' </summary>
Public Class login
    Inherits System.Web.UI.Page

    Protected WithEvents txtUid As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtPwd As System.Web.UI.WebControls.TextBox
    Protected WithEvents btnLogin As System.Web.UI.WebControls.Button
    Protected WithEvents lblMsg As System.Web.UI.WebControls.Label

    'ログイン
    Private Sub btnLogin_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnLogin.Click
        Dim db As New System.Data.SqlClient.SqlConnection(CType(New System.Configuration.AppSettingsReader().GetValue("db.ConnectionString", GetType(System.String)), String))
        Dim comLogin As New System.Data.SqlClient.SqlCommand("SELECT uid, pwd, ref FROM usr WHERE (uid = @uid)", db)
        comLogin.Parameters.Add("@uid", SqlDbType.VarChar, 10).Value = txtUid.Text

        db.Open()
        Dim reader As System.Data.SqlClient.SqlDataReader = comLogin.ExecuteReader()

        'パスワードは大文字小文字を区別して比較
        Dim ok As Boolean = reader.Read() AndAlso reader.GetString(1) = txtPwd.Text
        If ok Then
            '参照リスト（カンマ区切りのユーザーID）をセッションへ
            Session("ref") = reader.GetString(2)
            System.Web.Security.FormsAuthentication.SetAuthCookie(reader.GetString(0), False)
        End If

        db.Close()

        If ok Then
            Response.Redirect("index.aspx")
        Else
            lblMsg.Text = "ユーザーIDまたはパスワードが違います"
        End If
    End Sub

End Class
