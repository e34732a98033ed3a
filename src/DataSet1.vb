' 画面のユーザー一覧（user_table）を保持するデータセット
Public Class DataSet1
    Inherits DataSet

    Public Sub New()
        ' Columns added by name alone are String columns, in the order user, pass.
        With Tables.Add("user_table").Columns
            .Add("user")
            .Add("pass")
        End With
    End Sub
End Class
