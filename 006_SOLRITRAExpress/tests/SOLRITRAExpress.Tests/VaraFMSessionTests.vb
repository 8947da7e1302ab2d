''' <summary>
''' The Vara FM session types, opened as the main window's Start Session does, run in the VARA
''' session form with the [Vara FM TNC] settings: a Tortatra call through the VARA stand-in with
''' the set-up of SessionTncTests, and a P2P call answered by a second copy of the program that
''' opens "Vara FM P2P" at start, with the set-up of SessionP2PTests. The calls use a 2 m frequency.
''' </summary>
<Collection("Globals")>
Public Class VaraFMSessionTests

    <Fact>
    Public Sub VaraFMCallExchangesMessagesThroughTheTnc()
        Using objTnc As New SessionTncTests
            objINIFile.WriteInteger("Vara FM TNC", "TCP Port", objTnc.StartTncHosts("vara"))
            objINIFile.WriteBoolean("Vara FM TNC", "Auto Launch Vara FM", False)
            objINIFile.WriteString(CallsignAndQualifier, "Vara SELSALOR Remote Callsign", "W1AW-10")
            objINIFile.WriteString(CallsignAndQualifier, "Vara SELSALOR Center Frequency", "145050.000")
            Dim frmSession As System.Windows.Forms.Form = objTnc.StartCall("Vara FM Tortatra")
            Try
                objTnc.AssertExchange(frmSession)
            Finally
                objTnc.CloseSession(frmSession)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub VaraFMP2PCallIsAnsweredByASecondCopy()
        Using objP2P As New SessionP2PTests
            Dim intCaller As Integer = FreePort()
            Dim intAnswerer As Integer = FreePort(intCaller)
            Dim fncSettings As Action(Of INIFile) = Sub(objIni)
                                                        objIni.WriteBoolean("Vara FM TNC", "Auto Launch Vara FM", False)
                                                        objIni.WriteInteger("Vara FM TNC", "TCP Port", If(objIni Is objINIFile, intCaller, intAnswerer))
                                                    End Sub
            objP2P.StartStations("vara=" & intCaller.ToString & "," & intAnswerer.ToString, "Vara FM P2P", fncSettings)
            fncSettings(objINIFile)
            objINIFile.WriteString(CallsignAndQualifier, "Vara P2P Remote Callsign", "W2XYZ")
            objINIFile.WriteString(CallsignAndQualifier, "Vara P2P Center Frequency", "145050.000")
            objP2P.CallSecondCopy("Vara FM P2P", "VARA " & intAnswerer.ToString & " < LISTEN ON")
        End Using
    End Sub

End Class
