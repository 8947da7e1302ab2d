Imports nsoftware.IPWorks

Partial Public Class VaraSession
    Inherits Form

#Region "Common Code"

#End Region

End Class
