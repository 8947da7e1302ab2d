Partial Public Class Main
    Inherits System.Windows.Forms.Form

#Region "Menu Definitions..."

#End Region

End Class
