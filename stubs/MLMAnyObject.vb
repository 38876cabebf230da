' Stands in for MLMAnyObject, the licence manager of a third-party mining package (cannot be had).
' IMineRPLicense only names its type; nothing calls a member of it.
Namespace Global.MLMAnyObject

    Public Class MLMAnyObject
    End Class

End Namespace
