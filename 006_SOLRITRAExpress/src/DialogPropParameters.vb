''' <summary>
''' Lets the user view and edit the propagation settings. Load fills the controls from the
''' "Propagation" section of objINIFile, falling back to the def-prefixed defaults, except the two
''' minimum-quality fields, which come from the shared variables. Save parses the controls into
''' shared values, writes the same section, calls ForcePropagationUpdate, flushes the file and
''' closes.
''' </summary>
Public Class DialogPropParameters

    Private Sub DialogPropParameters_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        txtRFPower.Text = objINIFile.GetInteger("Propagation", "Power", intDefRFpower).ToString
        ' Minimum Angle is shown rounded to a whole number, so a stored 3.7 appears as "4" and is
        ' saved as 4 unless edited.
        txtMinAngle.Text = objINIFile.GetDouble("Propagation", "Minimum Angle", dblDefMinAngle).ToString("0")
        txtMultipathDelay.Text = objINIFile.GetDouble("Propagation", "Multipath Delay", dblDefMultipathDelay).ToString
        txtMultipathTolerance.Text = objINIFile.GetDouble("Propagation", "Multipath Tolerance", dblDefMultipathTolerance).ToString
        txtManmadeNoise.Text = objINIFile.GetInteger("Propagation", "Noise", intDefManmadeNoise).ToString
        txtSFIdelta.Text = objINIFile.GetInteger("Propagation", "SFI Delta", intDefSFIdelta).ToString
        txtMinQualityGreen.Text = intMinQualityGreen.ToString
        txtMinQualityYellow.Text = intMinQualityYellow.ToString
        chkIncludeMUF.Checked = objINIFile.GetBoolean("Propagation", "Include MUF", blnDefIncludeMUF)
    End Sub

    ''' <summary>
    ''' Fills the controls with their defaults but leaves the shared values and the file unchanged
    ''' until Save is pressed. Here Minimum Angle uses plain ToString, so a fractional default keeps
    ''' its decimals.
    ''' </summary>
    Private Sub btnSetDefaults_Click(sender As Object, e As EventArgs) Handles btnSetDefaults.Click
        txtRFPower.Text = intDefRFpower.ToString
        txtMinAngle.Text = dblDefMinAngle.ToString
        txtMultipathDelay.Text = dblDefMultipathDelay.ToString
        txtMultipathTolerance.Text = dblDefMultipathTolerance.ToString
        txtManmadeNoise.Text = intDefManmadeNoise.ToString
        txtMinQualityGreen.Text = intDefaultMinQualityGreen.ToString
        txtMinQualityYellow.Text = intDefaultMinQualityYellow.ToString
        chkIncludeMUF.Checked = blnDefIncludeMUF
        txtSFIdelta.Text = intDefSFIdelta.ToString
    End Sub

    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        ' An empty or non-numeric whole-number field keeps the dialog open with nothing saved.
        ' CInt rounds halves to even ("70.5" becomes 70).
        For Each txtField As TextBox In {txtRFPower, txtManmadeNoise, txtMinQualityYellow, txtMinQualityGreen, txtSFIdelta}
            If Not IsNumeric(txtField.Text.Trim) Then
                MessageBox.Show("Not a numeric value", "Bad value", MessageBoxButtons.OK, MessageBoxIcon.Error)
                txtField.Focus()
                Return
            End If
        Next
        intRFpower = CInt(txtRFPower.Text.Trim)
        ' The three decimal fields skip the numeric check above and go straight to
        ' ConvertStringToDouble.
        dblMinAngle = ConvertStringToDouble(txtMinAngle.Text.Trim, "")
        dblMultipathDelay = ConvertStringToDouble(txtMultipathDelay.Text.Trim, "")
        dblMultipathTolerance = ConvertStringToDouble(txtMultipathTolerance.Text.Trim, "")
        intManmadeNoise = CInt(txtManmadeNoise.Text.Trim)
        intMinQualityYellow = CInt(txtMinQualityYellow.Text.Trim)
        intMinQualityGreen = CInt(txtMinQualityGreen.Text.Trim)
        blnIncludeMUF = chkIncludeMUF.Checked
        intSFIdelta = CInt(txtSFIdelta.Text.Trim)
        objINIFile.WriteInteger("Propagation", "Power", intRFpower)
        objINIFile.WriteDouble("Propagation", "Minimum Angle", dblMinAngle)
        objINIFile.WriteDouble("Propagation", "Multipath Delay", dblMultipathDelay)
        objINIFile.WriteDouble("Propagation", "Multipath Tolerance", dblMultipathTolerance)
        objINIFile.WriteInteger("Propagation", "Noise", intManmadeNoise)
        objINIFile.WriteBoolean("Propagation", "Include MUF", blnIncludeMUF)
        objINIFile.WriteInteger("Propagation", "SFI Delta", intSFIdelta)
        ' These two keys are written, but Load shows the shared variables rather than reading them
        ' back.
        objINIFile.WriteInteger("Propagation", "Min Quality Green", intMinQualityGreen)
        objINIFile.WriteInteger("Propagation", "Min Quality Yellow", intMinQualityYellow)
        ' Runs only after every shared value and key above is set, and before the file is flushed.
        ForcePropagationUpdate()
        objINIFile.Flush()
        Me.Close()

    End Sub

    ''' <summary>
    ''' Closes without reading the controls, so any edits, including restored defaults, are lost.
    ''' </summary>
    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

End Class
