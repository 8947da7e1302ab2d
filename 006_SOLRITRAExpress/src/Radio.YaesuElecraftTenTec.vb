Option Compare Text
Option Strict Off
Option Explicit On

Imports System.IO.Ports
Imports System
Imports System.Security.Cryptography.X509Certificates
Imports NetSpell.SpellChecker
Imports System.Text.RegularExpressions

Partial Public Class Radio
    Inherits System.Windows.Forms.Form
#Region "Class Level Variables"

#End Region

    ''' <summary>
    ''' The mode is read before the MD command changes it, and that earlier reply is appended last,
    ''' so the saved string keeps the operator's mode rather than the one set here.
    ''' </summary>
    Private Sub SaveYaesuFTdx10State()

        'The FTdx10 is more-or-less compatible with the FT2000 for the commands we want to use
        SendYaesuCommand("MD0;")
        Dim strCurrentMode As String = GetYaesuReply(600)
        If blnUSBDigital Then
            SendASCIICommand("MD0C;", -1, "Select Data-USB", Nothing)
        Else
            SendASCIICommand("MD02;", -1, "Select upper sideband not digital", Nothing)
        End If

        ' Cleared only after the mode switch, so strCurrentMode holds the one reply that comes
        ' before this reset.
        strSavedYaesuState = ""

        ' Now get the current setting of some significant parameters
        'Narrow CW Mode
        SendYaesuCommand("CO00;")
        strSavedYaesuState &= GetYaesuReply(600)
        SendYaesuCommand("CO02;")
        strSavedYaesuState &= GetYaesuReply(600)

        ' Auto notch 
        SendYaesuCommand("IS0;")
        strSavedYaesuState &= GetYaesuReply(600)
        'TX bandwidth
        SendYaesuCommand("EX010114;")
        strSavedYaesuState &= GetYaesuReply(600)
        SendYaesuCommand("EX010416;")
        strSavedYaesuState &= GetYaesuReply(600)

        'Turn off speech processor
        SendYaesuCommand("EX010113;")
        strSavedYaesuState &= GetYaesuReply(600)
        SendYaesuCommand("EX010116;")
        strSavedYaesuState &= GetYaesuReply(600)
        SendYaesuCommand("EX010418;")
        strSavedYaesuState &= GetYaesuReply(600)

        'Capture speech processor setting
        SendYaesuCommand("EX010112;")
        strSavedYaesuState &= GetYaesuReply(600)

        'Capture antenna selection
        SendYaesuCommand("VS;")
        strSavedYaesuState &= GetYaesuReply(600)

        'Capture VOX setting
        SendYaesuCommand("VX;")
        strSavedYaesuState &= GetYaesuReply(600)

        ' Make sure the AF ROOFING is not too wide because that will let the bass boards in
        SendYaesuCommand("RF0;")
        ' The roofing reply is stored after FixYaesuRoofing narrows it, so a wide setting is saved
        ' as its narrower code, and any other reply adds nothing.
        strSavedYaesuState &= FixYaesuRoofing(GetYaesuReply(600))
        ' Turn off Sel-SSB
        SendYaesuCommand("SH0;")
        strSavedYaesuState &= GetYaesuReply(600)
        'Make sure the DSP SSB Transmit Mode is wide
        SendYaesuCommand("ST;")
        strSavedYaesuState &= GetYaesuReply(600)


        SendYaesuCommand("FA;")
        strSavedYaesuState &= GetYaesuReply(600)
        strSavedYaesuState &= strCurrentMode

    End Sub
    ''' <summary>
    ''' Follows the same pattern as the FTdx10 routine but reads different EX menu items; the
    ''' roofing, Sel-SSB, ST, FA and mode tail is identical.
    ''' </summary>
    Private Sub SaveYaesuFTdx101State()

        'The FTdx101 is more-or-less compatible with the FTdx-1200 for the commands we want to use
        SendYaesuCommand("MD0;")
        Dim strCurrentMode As String = GetYaesuReply(600)
        If blnUSBDigital Then
            SendASCIICommand("MD0C;", -1, "Select Data-USB", Nothing)
        Else
            SendASCIICommand("MD02;", -1, "Select upper sideband not digital", Nothing)
        End If

        strSavedYaesuState = ""

        ' Now get the current setting of some significant parameters
        'Narrow CW Mode
        SendYaesuCommand("CO00;")
        strSavedYaesuState &= GetYaesuReply(600)
        SendYaesuCommand("CO02;")
        strSavedYaesuState &= GetYaesuReply(600)

        ' Auto notch 
        SendYaesuCommand("IS0;")
        strSavedYaesuState &= GetYaesuReply(600)
        'TX bandwidth - USB
        SendYaesuCommand("EX010111;")
        strSavedYaesuState &= GetYaesuReply(600)
        SendYaesuCommand("EX010108;")
        strSavedYaesuState &= GetYaesuReply(600)

        ' AMC bandwidth
        SendYaesuCommand("EX010114;")
        strSavedYaesuState &= GetYaesuReply(600)
        SendYaesuCommand("EX010416;")
        strSavedYaesuState &= GetYaesuReply(600)

        'Turn off speech processor
        SendYaesuCommand("EX010112;")
        strSavedYaesuState &= GetYaesuReply(600)
        SendYaesuCommand("EX010414;")
        strSavedYaesuState &= GetYaesuReply(600)

        'Capture antenna selection
        SendYaesuCommand("VS;")
        strSavedYaesuState &= GetYaesuReply(600)

        'Capture VOX setting
        SendYaesuCommand("VX;")
        strSavedYaesuState &= GetYaesuReply(600)

        ' Make sure the AF ROOFING is not too wide because that will let the bass boards in
        SendYaesuCommand("RF0;")
        strSavedYaesuState &= FixYaesuRoofing(GetYaesuReply(600))
        ' Turn off Sel-SSB
        SendYaesuCommand("SH0;")
        strSavedYaesuState &= GetYaesuReply(600)
        'Make sure the DSP SSB Transmit Mode is wide
        SendYaesuCommand("ST;")
        strSavedYaesuState &= GetYaesuReply(600)


        SendYaesuCommand("FA;")
        strSavedYaesuState &= GetYaesuReply(600)
        strSavedYaesuState &= strCurrentMode

    End Sub
    ''' <summary>
    ''' Maps RF06 through RF0A to RF01 through RF05, five steps narrower; for example "RF08;"
    ''' becomes "RF03;". Any other reply, including an empty one or an already narrow value, returns
    ''' "".
    ''' </summary>
    Private Function FixYaesuRoofing(ByVal strIn As String) As String
        Select Case strIn
            Case "RF06;"
                Return "RF01;"
            Case "RF07;"
                Return "RF02;"
            Case "RF08;"
                Return "RF03;"
            Case "RF09;"
                Return "RF04;"
            Case "RF0A;"
                Return "RF05;"
            Case Else
                Return ""
        End Select
    End Function
    ''' <summary>
    ''' Unlike the other two Yaesu routines, this one checks the first query's reply and gives up if
    ''' the radio is silent. It reads no ST or roofing setting.
    ''' </summary>
    Private Sub SaveYaesuFT710State()
        'In digital modes, the Yaesu FT-710 automatically processes audio input (in TYPE A Data modes only)
        'from the RJ-45 data connector at the fixed gain of 50%, without regard to the TX setting potentiometer 
        'positions. The DATA MODE switching (DATA MODE submenu No. 5 01/USER-MIC) MUST be set to USER-DAT when 
        'input to the data connector is 600 ohms at 1 volt, as from a TNC or soundcard.

        SendYaesuCommand("MD0;")
        Dim strCurrentMode As String = GetYaesuReply(600)
        If blnUSBDigital Then
            SendASCIICommand("MD0C;", -1, "Select Data-USB", Nothing)
        Else
            SendASCIICommand("MD02;", -1, "Select upper sideband not digital", Nothing)
        End If


        strSavedYaesuState = ""

        ' Menu #6 09 TX AUDIO SRC - should be REAR so that we don't get the mic audio with the data
        SendYaesuCommand("EX010114;")
        strSavedYaesuState &= GetYaesuReply(600)
        ' Only the first reply is checked. The mode command has already been sent by then, so on
        ' this exit the radio stays in the new mode while strSavedYaesuState is left empty.
        If strSavedYaesuState = "" Then
            RadioLog("The Yaesu FT-710 did not respond to a request to query its state")
            Exit Sub
        End If
        ' Now get the current setting of some significant parameters
        'Narrow CW Mode
        SendYaesuCommand("CO00;")
        strSavedYaesuState &= GetYaesuReply(600)
        SendYaesuCommand("CO02;")
        strSavedYaesuState &= GetYaesuReply(600)

        ' Menu #6 14 SSB TX BANDWIDTH - should be WIDE because the bass boost will pass a 500W mod signal otherwise
        SendYaesuCommand("EX010414;")
        strSavedYaesuState &= GetYaesuReply(600)


        'Menu #6 23 NOTCH TYPE - should be MANUAL (minimum auto notch just confuses the decoders)
        SendYaesuCommand("EX010117;")
        strSavedYaesuState &= GetYaesuReply(600)
        ' Turn auto notch off
        SendYaesuCommand("EX010417;")
        strSavedYaesuState &= GetYaesuReply(600)

        ' The FT710 doesn't support a selectable AF roofing filter

        'Capture antenna selection
        SendYaesuCommand("VS;")
        strSavedYaesuState &= GetYaesuReply(600)

        'Capture VOX setting
        SendYaesuCommand("VX;")
        strSavedYaesuState &= GetYaesuReply(600)

        ' Turn off Sel-SSB
        SendYaesuCommand("SH0;")
        strSavedYaesuState &= GetYaesuReply(600)

        SendYaesuCommand("FA;")
        strSavedYaesuState &= GetYaesuReply(600)
        strSavedYaesuState &= strCurrentMode

    End Sub
 
    ''' <summary>
    ''' Returns at once, sending nothing, below 1801500 Hz.
    ''' </summary>
    Private Sub ProcessElecraft(ByVal intHertz As Integer)
        If intHertz < 1801500 Then Exit Sub       ' Out of range
        Dim intQSFOHertz As Integer
        ' The logged dial frequency includes the offset only outside FM. For example, 14074000
        ' minus 1500 is logged as "14072.500".
        If Not blnFM Then
            intQSFOHertz = intHertz - intOffset
        Else
            intQSFOHertz = intHertz
        End If
        If Globals.blnLogRadioCommands Then RadioLog("Set radio dial frequency = " & (intQSFOHertz / 1000).ToString("0.000"))
        If strControlPort = "Via TNC" Then
            ' P4 modems and TNC types ending in "IIpro" or "IIusb" get the V24 suffix; all other
            ' TNC types get the plain command.
            If Globals.P4modem(strTNCType) Or strTNCType.EndsWith("IIpro") Or strTNCType.EndsWith("IIusb") Then
                RaiseEvent RadioCommand(GetBytes("#TRX TY K " & intControlBaud.ToString & " A V24"))
            Else
                RaiseEvent RadioCommand(GetBytes("#TRX TY K " & intControlBaud.ToString & " A"))
            End If
        End If

        ' FM stops here, after the log line and the TNC setup, so an FM radio is never retuned.
        If blnFM Then Exit Sub
        ' Since the FM case has already returned, this is the same value as intQSFOHertz, padded
        ' to eleven digits. For example, 14072500 becomes "00014072500".
        Dim strHertz As String = Format((intHertz - intOffset), "00000000000")  ' Frequency must be in the form 00014074000
        'QSF mode
        SendASCIICommand("FA" & strHertz & ";", 100, "", Nothing)
        SendASCIICommand("FR0;", 100, "", Nothing) ' Select VFO A
        SendASCIICommand("RT0;", 100, "", Nothing)   'turn RTTY Decode mode off
        SendASCIICommand("XT0;", 100, "", Nothing)   'turn CW decode mode off
        ' Sent before the digital branch, so for data modes the model-specific command below
        ' replaces it. With Option Compare Text, the model name comparisons ignore case.
        If blnUSB Then SendASCIICommand("MD2;", 0, "", Nothing)
        If blnUSBDigital Then
            If strModel = "Elecraft K2" Then
                ' NOTE: EX1-5,1 is AFSK A so it does not work on the K2
                ' So we use old data type-A
                SendASCIICommand("MD9;", 100, "", Nothing)
            ElseIf strModel = "Elecraft K3" Or strModel = "Elecraft K4" Then
                '*** To set to Mode SSB and data set on PKT send ***
                SendASCIICommand("MD6;", 100, "", Nothing)
                '*** DT0; = SSB DATA MODE ***
                SendASCIICommand("DT0;", 0, "", Nothing)
            Else
                ' Models other than K2, K3 and K4 get plain USB as their data mode.
                SendASCIICommand("MD2;", 0, "", Nothing)
            End If
        End If

    End Sub
    ''' <summary>
    ''' Uses the same range check, offset, logging and TNC setup as ProcessElecraft, then sends
    ''' carriage-return-terminated commands.
    ''' </summary>
    Private Sub ProcessTenTecOrion(ByVal intHertz As Integer)
        If intHertz < 1801500 Then Exit Sub       ' Out of range
        Dim intQSFOHertz As Integer
        If Not blnFM Then
            intQSFOHertz = intHertz - intOffset
        Else
            intQSFOHertz = intHertz
        End If
        If Globals.blnLogRadioCommands Then RadioLog("Set radio dial frequency = " & (intQSFOHertz / 1000).ToString("0.000"))
        If strControlPort = "Via TNC" Then
            If Globals.P4modem(strTNCType) Or strTNCType.EndsWith("IIpro") Or strTNCType.EndsWith("IIusb") Then
                RaiseEvent RadioCommand(GetBytes("#TRX TY K " & intControlBaud.ToString & " A V24"))
            Else
                RaiseEvent RadioCommand(GetBytes("#TRX TY K " & intControlBaud.ToString & " A"))
            End If
        End If

        If blnFM Then Exit Sub
        ' Sent before the frequency, as the first command of the sequence.
        SendASCIICommand("*KVAAA" & vbCr, 50, "", Nothing)
        ' The frequency is given in MHz with six decimals. For example, 14074000 minus 1500 is
        ' sent as "*AF14.072500".
        Dim strHertz As String = Globals.ConvertDoubleToString(CDbl(intHertz - intOffset) / 1000000, "#0.000000")  ' The frequency is sent in MHz with decimals
        SendASCIICommand("*AF" & strHertz & vbCr, 50, "", Nothing)
        If blnUSB Then SendASCIICommand("*RMM0" & vbCr, 50, "", Nothing)
        ' These three commands are sent whether or not blnUSB is set.
        SendASCIICommand("*RMF2800" & vbCr, 50, "", Nothing)
        SendASCIICommand("*RMAF" & vbCr, 50, "", Nothing)
        SendASCIICommand("*RMNA0" & vbCr, 50, "", Nothing)
        ' An override that is not empty always wins; otherwise the configured selection is used.
        If strAntennaSelectionOverride = "" Then
            If strAntennaSelection = "Internal 1" Then
                SendASCIICommand("*KABNN" & vbCr, 50, "", Nothing)
            ElseIf strAntennaSelection = "Internal 2" Then
                SendASCIICommand("*KANBN" & vbCr, 50, "", Nothing)
            End If
        Else
            If strAntennaSelectionOverride = "Internal 1" Then
                SendASCIICommand("*KABNN" & vbCr, 50, "", Nothing)
            ElseIf strAntennaSelectionOverride = "Internal 2" Then
                SendASCIICommand("*KANBN" & vbCr, 50, "", Nothing)
            End If
        End If

    End Sub
    ''' <summary>
    ''' Unlike the other tuning methods, this one logs no dial frequency, and it sends the frequency
    ''' as binary bytes rather than text.
    ''' </summary>
    Private Sub ProcessTenTecOmni(ByVal intHertz As Integer)
        If intHertz < 1801500 Then Exit Sub       ' Out of range
        If strControlPort = "Via TNC" Then
            If Globals.P4modem(strTNCType) Or strTNCType.EndsWith("IIpro") Or strTNCType.EndsWith("IIusb") Then
                RaiseEvent RadioCommand(GetBytes("#TRX TY K " & intControlBaud.ToString & " A V24"))
            Else
                RaiseEvent RadioCommand(GetBytes("#TRX TY K " & intControlBaud.ToString & " A"))
            End If
        End If

        If blnFM Then Exit Sub
        ' Seven bytes are used: "*" and "A", then indices 2 to 5, which are not set here and carry
        ' the bytes MakeByteArray writes, then a carriage return at index 6.
        Dim bytOutBuff(6) As Byte
        bytOutBuff(0) = Asc("*")
        bytOutBuff(1) = Asc("A")
        MakeByteArray(intHertz - intOffset, bytOutBuff, 4, 2)
        bytOutBuff(6) = Asc(vbCr)
        ' Sent through SendHybridCommand, the one path here that takes a byte array instead of a
        ' string.
        SendHybridCommand(bytOutBuff, -1, "Set frequency")

        If blnUSB Then SendASCIICommand("*M11" & vbCr, -1, "Select USB", Nothing)
        SendASCIICommand("*W" & BinaryString(16, 1) & vbCr, 50, "", Nothing)
        SendASCIICommand("*L" & BinaryString(0, 3) & vbCr, 50, "", Nothing)
        SendASCIICommand("*G3" & vbCr, 50, "", Nothing)
        ' The three characters after "*K" are NUL characters, not digits.
        SendASCIICommand("*K" & vbNullChar & vbNullChar & vbNullChar & vbCr, 50, "", Nothing)
        ' Select antenna
        If strAntennaSelectionOverride = "" Then
            If strAntennaSelection = "Internal 1" Then
                SendASCIICommand("*CIV" & BinaryString(0, 1) & vbCr, 50, "", Nothing)
            ElseIf strAntennaSelection = "Internal 2" Then
                SendASCIICommand("*CIV" & BinaryString(1, 1) & vbCr, 50, "", Nothing)
            End If
        Else
            If strAntennaSelectionOverride = "Internal 1" Then
                SendASCIICommand("*CIV" & BinaryString(0, 1) & vbCr, 50, "", Nothing)
            ElseIf strAntennaSelectionOverride = "Internal 2" Then
                SendASCIICommand("*CIV" & BinaryString(1, 1) & vbCr, 50, "", Nothing)
            End If
        End If

    End Sub
 
End Class
