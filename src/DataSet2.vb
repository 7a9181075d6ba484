'分類 (category) を保持するデータセット
Public Class DataSet2
    Inherits DataSet

    Public ReadOnly category As DataTable = Tables.Add("category")

End Class
