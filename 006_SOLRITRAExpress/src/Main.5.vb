Imports System.Windows.Forms.VisualStyles.VisualStyleElement
Imports nsoftware.IPWorks
Imports TortatraInterop
Imports TortatraServiceClasses
Partial Public Class Main
    Inherits System.Windows.Forms.Form

End Class
