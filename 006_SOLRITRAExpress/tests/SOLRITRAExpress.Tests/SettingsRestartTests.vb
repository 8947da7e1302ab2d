Imports System.Diagnostics

''' <summary>
''' What a setting or an update leaves for the next start or the next look: the radio-command log
''' and the position-report location read with the callsign (made current through the main
''' window's callsign list, which calls the same SetCallSign as the start), a callsign and password
''' changed in Site Properties, and the MPS lists and catalog an Internet update fetched. Callsign
''' N0CALL in a fresh program folder, the web-service stand-in (stubs/WebServices) serving
''' hybrid.txt and catalog.txt; each message box is answered OK.
''' </summary>
<Collection("Globals")>
Public Class SettingsRestartTests
    Implements IDisposable

    Private ReadOnly strFolder As String
    Private ReadOnly frmMain As Main
    Private ReadOnly lstProcesses As New List(Of Process)
    Private ReadOnly sbdStandIn As New Text.StringBuilder

    Public Sub New()
        strFolder = OpenProgramFolder("SettingsRestart")
        objUsageStats = New UsageStats
        frmMain = New Main
        objMain = frmMain
        File.WriteAllText(strFolder & "/hybrid.txt", "K1MPS|True|False" & vbLf & "W2HYB|False|True" & vbLf)
        File.WriteAllText(strFolder & "/catalog.txt", "WEATHER|WX_US_NE|Northeast US forecast|2400|2026-12-01" & vbLf)
        Dim intPort As Integer = FreePort()
        StartStandIn("WebServices", intPort.ToString & " """ & strFolder & """", intPort, lstProcesses, sbdStandIn)
        objSELSALORInterop = New TortatraInterop.TortatraInterop("http://127.0.0.1:" & intPort.ToString & "/", "127.0.0.1")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        WaitFor(Function() thrRegisterCallsign Is Nothing, 30)
        blnLogRadioCommands = False
        blnUsePositionReportLocation = False
        objPositionReportLocation.blnValid = False
        CloseProgramFolder(strFolder, lstProcesses, frmMain)
    End Sub

    <Fact>
    Public Sub RadioLogAndPositionReportLocationAreReadWithTheCallsign()
        ' As the radio setup and the position report dialog saved them before the restart
        objINIFile.WriteBoolean("Properties", "Debug Radio", True)
        objINIFile.WriteBoolean("W1XYZ", "Use Position Report Location", True)
        objINIFile.WriteString("Position Report", "Latitude", "45-30.00N")
        objINIFile.WriteString("Position Report", "Longitude", "122-40.20W")
        frmMain.cmbCallSign.Items.Add("W1XYZ")
        frmMain.cmbCallSign.SelectedIndex = 0

        Assert.True(blnLogRadioCommands)
        Assert.True(blnUsePositionReportLocation)
        Assert.True(objPositionReportLocation.blnValid)
        Assert.Equal(45.5, objPositionReportLocation.dblLatitude, 6)
        Assert.Equal(-122.67, objPositionReportLocation.dblLongitude, 6)
        Assert.Equal("No valid registration key for W1XYZ", frmMain.lblAdvice.Text)
    End Sub

    <Fact>
    Public Sub CallsignAndPasswordChangedTogetherAreRegistered()
        strCallSigns = "N0CALL"
        objINIFile.WriteString("Properties", "Call signs", "N0CALL")
        InitializeExpressPasswordEncryptionSeed()
        StorePassword("N0CALL", "Oldpass12")
        strMyPassword = "Oldpass12"

        Dim tmrSetup As New System.Windows.Forms.Timer With {.Interval = 200}
        AddHandler tmrSetup.Tick, Sub()
                                      Dim dlgSetup As SiteProperties = System.Windows.Forms.Application.OpenForms.OfType(Of SiteProperties).FirstOrDefault
                                      If dlgSetup Is Nothing Then Exit Sub
                                      tmrSetup.Stop()
                                      dlgSetup.txtCallsign.Text = "N1NEW"
                                      dlgSetup.txtPassword.Text = "Newpass34"
                                      dlgSetup.btnOK.PerformClick()
                                  End Sub
        tmrSetup.Start()
        frmMain.mnuProperties.PerformClick()
        Assert.Equal("N1NEW", CallsignAndQualifier())
        Assert.True(WaitFor(Function()
                                SyncLock sbdStandIn
                                    Return sbdStandIn.ToString.Contains("/account/add") AndAlso sbdStandIn.ToString.Contains("""Callsign"":""N1NEW"",""Password"":""Newpass34""")
                                End SyncLock
                            End Function, 60), "the new callsign was not registered: " & sbdStandIn.ToString)
    End Sub

    <Fact>
    Public Sub WhatAnInternetUpdateFetchedIsShownAndPacked()
        ' The MPS lists of Hybrid Network Parameters, loaded before Update via Internet
        File.WriteAllText(strDataDirectory & "MPS Available.dat", "")
        File.WriteAllText(strDataDirectory & "SOLRITRA Channels.dat", "W1GW|FN42|7101000|11|00-23|PUBLIC" & vbCrLf)
        Using frmParameters As New RadioNetworkParameters, objAnswerer As New ModalAnswerer
            frmParameters.Show()
            Assert.True(WaitFor(Function() frmParameters.lblLastUpdateDate.Text.StartsWith("Last MPS list update"), 30))
            frmParameters.btnUpdateMPSavailable.PerformClick()
            Assert.Equal({"", "K1MPS", "W2HYB"}, frmParameters.cmbMPS1.Items.Cast(Of String))

            ' Settings > Make default SOLRITRA channel files packs the catalog the update before it wrote
            frmMain.mnuMakeDefChannelsFile.PerformClick()
            Assert.Contains("Created " & strExecutionDirectory & "Def_SOLRITRA_Channels_Ham.zip", objAnswerer.lstShown)
        End Using
        Using objZip As New Ionic.Zip.ZipFile(strExecutionDirectory & "Def_SOLRITRA_Channels_Ham.zip")
            Assert.Contains("SELSALOR Catalog.txt", objZip.EntryFileNames.Select(Function(n) n.Substring(n.LastIndexOfAny({"/"c, "\"c}) + 1)))
        End Using
    End Sub

End Class
