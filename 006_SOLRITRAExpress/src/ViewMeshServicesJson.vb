Public Class ViewMeshServicesJson
    Public Sub New(strJson As String)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

        Dim Lines As String() = strJson.Split(vbLf)
        txtJson.Lines = Lines

    End Sub
End Class
