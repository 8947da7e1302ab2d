Option Compare Text

''' <summary>
''' Lists the peer stations recorded in "WINMOR Peer Stations.dat" (callsign|frequency kHz).
''' </summary>
Public Class PeerSelector
    Inherits Form

    Friend WithEvents lstPeers As New ListBox With {.Dock = DockStyle.Fill}

    Public Sub New()
        Me.Text = "Peer stations"
        Me.StartPosition = FormStartPosition.CenterParent
        Me.ClientSize = New Size(260, 300)
        Me.Controls.Add(lstPeers)
    End Sub

    Private Sub PeerSelector_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        If Not IO.File.Exists(strDataDirectory & "WINMOR Peer Stations.dat") Then Return
        For Each strLine As String In IO.File.ReadAllLines(strDataDirectory & "WINMOR Peer Stations.dat")
            If strLine.Trim <> "" Then lstPeers.Items.Add(strLine.Replace("|", "   "))
        Next strLine
    End Sub

End Class
