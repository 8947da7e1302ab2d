Option Compare Text

''' <summary>
''' Settings of the mesh session: its mesh node list (DialogUpdateMeshNodes). Closing the dialog
''' returns OK so the session restarts with the list as it now stands.
''' </summary>
Public Class TelnetMESHSetup
    Inherits DialogUpdateMeshNodes

    Private Sub TelnetMESHSetup_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        Me.DialogResult = DialogResult.OK
    End Sub

End Class
