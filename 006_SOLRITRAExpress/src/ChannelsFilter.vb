' Filter settings for the channel list round-trip through this dialog: Load copies the shared
' Globals values into the controls, and Update copies them back, saves them to the INI "Channels"
' section and closes with OK.
Option Strict On
Public Class ChannelsFilter

    '
    '   Just accept filter values on OK click, no validation is
    '   done on the inputs.
    '

    Private Sub ChannelsFilter_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' A NumericUpDown throws if given a value outside its Minimum–Maximum range, so stored
        ' settings must fit the designer limits.
        numMinimumQuality.Value = Globals.intMinimumPathQuality
        numMaximumRange.Value = Globals.intMaximumPathRange
        numMinimumFrequency.Value = Globals.intLowerFrequencyLimit
        numMaximumFrequency.Value = Globals.intUpperFrequencyLimit
        chkCurrentHourOnly.Checked = Globals.blnHourlyChannelsOnly

    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        ' Closing a modal form this way leaves DialogResult as Cancel, and Globals and the INI
        ' file stay unchanged.
        Me.Close()
    End Sub

    Private Sub btnUpdate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUpdate.Click
        ' CInt rounds the Decimal value to the nearest integer, with halves going to the even
        ' number, so 2.5 becomes 2.
        Globals.intMinimumPathQuality = CInt(numMinimumQuality.Value)
        Globals.intMaximumPathRange = CInt(numMaximumRange.Value)
        Globals.intLowerFrequencyLimit = CInt(numMinimumFrequency.Value)
        Globals.intUpperFrequencyLimit = CInt(numMaximumFrequency.Value)
        Globals.blnHourlyChannelsOnly = chkCurrentHourOnly.Checked

        'Persist in the INI file
        Globals.objINIFile.WriteInteger("Channels", "Minimum Path Quality", Globals.intMinimumPathQuality)
        Globals.objINIFile.WriteInteger("Channels", "Maximum Path Range", Globals.intMaximumPathRange)
        Globals.objINIFile.WriteInteger("Channels", "Lower Frequency Limit", Globals.intLowerFrequencyLimit)
        Globals.objINIFile.WriteInteger("Channels", "Upper Frequency Limit", Globals.intUpperFrequencyLimit)
        Globals.objINIFile.WriteBoolean("Channels", "Show Hourly Only", Globals.blnHourlyChannelsOnly)
        Globals.objINIFile.Flush()

        ' On a modal dialog, setting DialogResult closes the form and returns OK to the ShowDialog
        ' caller.
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
    End Sub
End Class
