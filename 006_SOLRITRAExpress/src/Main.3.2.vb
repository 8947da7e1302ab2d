Partial Public Class Main
    Inherits System.Windows.Forms.Form

End Class
