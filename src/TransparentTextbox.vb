Partial Public Class TransparentTextbox

End Class
