Imports System.Threading
Imports System.IO.Compression
Imports System.Net.Mail
Imports nsoftware.IPWorks
Imports System.Net.Mime
Imports System.ServiceModel
Imports System.Drawing.Imaging
Imports System.Windows.Forms.VisualStyles.VisualStyleElement
Imports CMS.B2F
Imports TortatraServiceClasses
Imports TortatraInterop
Imports TortatraServiceClasses.Proxy.FccService


Partial Public Class Main
    Inherits System.Windows.Forms.Form

End Class
