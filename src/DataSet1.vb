'スケジュール (schedule_master) と利用者 (usr) を保持するデータセット
Public Class DataSet1
    Inherits DataSet

    Public ReadOnly schedule_master As DataTable = Tables.Add("schedule_master")

End Class
