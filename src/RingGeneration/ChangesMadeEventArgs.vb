' Event data with one flag, False unless set, telling handlers whether to refresh the view.
Namespace RingGeneration
    Public Class ChangesMadeEventArgs
        Inherits EventArgs

        '檢視當前資料庫定義的戒環是否有增、減或修改，回傳需要更新介面的設定（新增或刪減需要更新，僅限值異動才不更新）（型別Boolean）
        Public Property NeedUpdateView As Boolean

    End Class
End Namespace
