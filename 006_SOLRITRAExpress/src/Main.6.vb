Option Explicit On

Imports System
Imports System.IO
Imports System.Collections.Generic
Imports System.Net.Mail
Imports System.Net.Sockets
Imports System.Windows.Forms
Imports System.Security.Cryptography
Imports System.Drawing.Text
Imports System.Drawing
Imports SOLRITRA_Express.clsMapping
Imports SOLRITRA_Express.Globals
Imports nsoftware.IPWorks
Imports Microsoft.VisualBasic.FileIO


<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class Main
    Inherits System.Windows.Forms.Form

    'Required by the Windows Form Designer

End Class
