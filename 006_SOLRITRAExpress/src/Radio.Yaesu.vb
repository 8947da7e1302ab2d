Option Compare Text

Imports System.Threading
Imports System.IO.Ports

Partial Public Class Radio
    Inherits System.Windows.Forms.Form

#Region " Yaesu Setup "

#End Region

#Region " Set Yaesu Dial Frequency "

    ''' <summary>
    ''' Turns the requested frequency and sideband flags into the command sequence for strModel.
    ''' ASCII models get semicolon-terminated text through SendASCIICommand, and older models get
    ''' five-byte binary frames through SendHybridCommand with the frequency packed as BCD. Each
    ''' branch sends mode and setup commands first and the frequency last.
    ''' </summary>
    Private Sub ProcessYaesu(ByVal intHertz As Integer)                ' Handle Yaesu radios.  intHertz is dial frequency if found else zero

        ' The test is made on the requested frequency before intOffset is subtracted, so the dial
        ' value actually sent can be up to intOffset below 1,801,500.
        If intHertz < 1801500 Then Exit Sub  ' Don't send bogus dial frequency if outside of ham band (can result in firmware lock)

        Dim strHertz As String
        ' Five-byte frame for the binary models: bytes 0 to 3 carry parameters, and byte 4 carries
        ' the command code named by each send's description. The array is new on every call, so
        ' any byte a branch leaves unset is zero.
        Dim bBytes(4) As Byte
        Dim strMode As String

        Dim intTempHertz As Integer

        If blnFM = False Then
            ' Under Option Compare Text this comparison ignores case. The hybrid-mode command is
            ' raised before any radio command is sent in this call.
            If strControlPort = "Via TNC" Then       ' Set into hybrid mode for hamlib compatibility
                If P4modem(strTNCType) Or strTNCType.EndsWith("IIpro") Or strTNCType.EndsWith("IIusb") Then
                    RaiseEvent RadioCommand(GetBytes("#TRX TY Y " & intControlBaud & " A V24"))
                Else
                    RaiseEvent RadioCommand(GetBytes("#TRX TY Y " & intControlBaud & " A"))
                End If
            End If

            If blnFM = False Then
                ' intTempHertz feeds only the log line below; the commands use strHertz, which is
                ' built from the same subtraction.
                intTempHertz = intHertz - intOffset
            Else
                intTempHertz = intHertz
            End If
            If blnLogRadioCommands = True Then
                ' Logged in kilohertz with three decimals, so a dial of 14,098,500 Hz logs as
                ' "14098.500".
                Dim tmp As Double = intTempHertz / 1000.0
                RadioLog("Set radio dial frequency = " & tmp.ToString("0.000"))
            End If
            ' Nine digits with leading zeros, so 14,098,500 becomes "014098500". The binary
            ' branches read only characters 0 to 7, which run from hundreds of megahertz down to
            ' tens of hertz. The units digit is therefore dropped, and those radios are set to 10
            ' Hz resolution.
            strHertz = Format(intHertz - intOffset, "000000000")


            Select Case strModel

                Case "Yaesu FT-450"
                    If intHertz >= 1801500 Then
                        ' Data mode is tested first, so it wins when both flags are set; with
                        ' neither flag set, no mode command is sent.
                        If blnUSBDigital Then
                            strMode = "MD0C;"
                            SendASCIICommand(strMode, -1, "Select digital port", Nothing)
                        ElseIf blnUSB Then
                            strMode = "MD02;"
                            SendASCIICommand(strMode, -1, "Select USB soundcard", Nothing)
                        End If

                        ' This model takes eight frequency digits, for example "FA14098500;",
                        ' rather than the nine used by the FT-891 and later branches.
                        strHertz = Format(intHertz - intOffset, "00000000")
                        SendASCIICommand("FA" & strHertz & ";", -1, "Set frequency", Nothing)
                        Exit Sub

                    End If

                Case "Yaesu FT-2000", "Yaesu FT-950"
                    If intHertz >= 1801500 Then
                        strHertz = Format(intHertz - intOffset, "00000000")
                        ' The two mode tests run independently. If both flags are set, "MD02;" is
                        ' sent and then "MD0C;", which leaves the radio in data mode.
                        If blnUSB Then
                            strMode = "MD02;"
                            SendASCIICommand(strMode, -1, "Select USB soundcard", Nothing)
                        End If
                        If blnUSBDigital Then
                            strMode = "MD0C;"
                            SendASCIICommand(strMode, -1, "Select data port", Nothing)
                        End If

                        SendASCIICommand("FA" & strHertz & ";", -1, "Set frequency", Nothing)
                        Exit Sub
                    End If

                Case "Yaesu FT-857" '*** UNTESTED!
                    ' blnUSB is tested first, so it wins when both flags are set. If neither is
                    ' set, byte 0 stays zero and strMode stays Nothing.
                    If blnUSB = True Then
                        bBytes(0) = 1
                        strMode = "Select upper sideband non-digital"
                    ElseIf blnUSBDigital = True Then
                        bBytes(0) = &HA
                        strMode = "Select upper sideband digital mode"
                    End If
                    ' Bytes 1 to 3 are still zero from the array's creation, so this mode frame
                    ' carries only byte 0 and the command code.
                    bBytes(4) = &H7
                    SendHybridCommand(bBytes, -1, strMode)

                    ' Byte 0 is reset so the split-off frame carries no leftover mode value.
                    bBytes(0) = 0
                    bBytes(4) = &H82
                    SendHybridCommand(bBytes, -1, "Turn off split")

                    ' Packs two decimal digits per byte, with the high digit in the upper nibble
                    ' and the most significant pair first. For "014098500" the bytes are 0x01,
                    ' 0x40, 0x98, 0x50 (9*16+8 = 0x98), and byte 4 is then set to the frequency
                    ' command.
                    bBytes(0) = CInt(strHertz.Substring(0, 1)) * 16 + CInt(strHertz.Substring(1, 1))
                    bBytes(1) = CInt(strHertz.Substring(2, 1)) * 16 + CInt(strHertz.Substring(3, 1))
                    bBytes(2) = CInt(strHertz.Substring(4, 1)) * 16 + CInt(strHertz.Substring(5, 1))
                    bBytes(3) = CInt(strHertz.Substring(6, 1)) * 16 + CInt(strHertz.Substring(7, 1))
                    bBytes(4) = 1
                    SendHybridCommand(bBytes, -1, "Set frequency")
                    Exit Sub

                Case "Yaesu FT-897", "Yaesu FT-817", "Yaesu FT-847"
                    ' The mode choice follows the same order as the FT-857 branch, but this family
                    ' sends no split-off frame before the frequency.
                    If blnUSB = True Then
                        bBytes(0) = 1
                        strMode = "Select upper sideband non-digital mode"
                    ElseIf blnUSBDigital = True Then
                        If strModel = "Yaesu FT-847" Then
                            bBytes(0) = 1 ' FT-847 claims not to have a data sideband mode
                            strMode = "Select upper sideband mode for digital audio"
                        Else
                            bBytes(0) = &HA ' so-called "PKT-U"
                            strMode = "Select upper sideband digital mode"
                        End If
                    End If
                    bBytes(4) = 7
                    SendHybridCommand(bBytes, -1, strMode)

                    ' Same big-endian BCD packing as the FT-857 branch, again dropping the
                    ' units-of-hertz digit.
                    bBytes(0) = CInt(strHertz.Substring(0, 1)) * 16 + CInt(strHertz.Substring(1, 1))
                    bBytes(1) = CInt(strHertz.Substring(2, 1)) * 16 + CInt(strHertz.Substring(3, 1))
                    bBytes(2) = CInt(strHertz.Substring(4, 1)) * 16 + CInt(strHertz.Substring(5, 1))
                    bBytes(3) = CInt(strHertz.Substring(6, 1)) * 16 + CInt(strHertz.Substring(7, 1))
                    bBytes(4) = &H1
                    SendHybridCommand(bBytes, -1, "Set frequency")
                    Exit Sub

                Case "Yaesu FT-100"      '*** UNTESTED!
                    ' This family takes the mode in byte 3, with bytes 0 to 2 zero and command
                    ' code 0x0C in byte 4.
                    bBytes(0) = 0
                    bBytes(1) = 0
                    bBytes(2) = 0
                    If blnUSB = True Then
                        bBytes(3) = 1
                    End If
                    ' This test has no Else, so data mode overwrites byte 3 when both flags are
                    ' set; with neither set, byte 3 stays zero.
                    If blnUSBDigital = True Then
                        bBytes(3) = 5
                    End If
                    bBytes(4) = &HC
                    SendHybridCommand(bBytes, -1, "Select upper sideband and digital or analog mode")

                    ' The BCD pairs are written in reverse order here, least significant first, so
                    ' "014098500" gives 0x50, 0x98, 0x40, 0x01.
                    bBytes(0) = CInt(strHertz.Substring(6, 1)) * 16 + CInt(strHertz.Substring(7, 1))
                    bBytes(1) = CInt(strHertz.Substring(4, 1)) * 16 + CInt(strHertz.Substring(5, 1))
                    bBytes(2) = CInt(strHertz.Substring(2, 1)) * 16 + CInt(strHertz.Substring(3, 1))
                    bBytes(3) = CInt(strHertz.Substring(0, 1)) * 16 + CInt(strHertz.Substring(1, 1))
                    bBytes(4) = &HA
                    SendHybridCommand(bBytes, -1, "Set frequency")
                    Exit Sub

                Case "Yaesu FT-600", "Yaesu FT-840"     '*** UNTESTED!
                    bBytes(0) = 0
                    bBytes(1) = 0
                    bBytes(2) = 0
                    ' blnUSB wins over blnUSBDigital here; with neither set, byte 3 stays zero and
                    ' strMode is Nothing.
                    If blnUSB = True Then
                        bBytes(3) = 1
                        strMode = "Select upper sideband non-digital mode"
                    ElseIf blnUSBDigital = True Then
                        bBytes(3) = &HA
                        strMode = "Select upper sideband digital mode"
                    End If
                    bBytes(4) = &HC
                    SendHybridCommand(bBytes, -1, strMode)

                    bBytes(0) = CInt(strHertz.Substring(6, 1)) * 16 + CInt(strHertz.Substring(7, 1))
                    bBytes(1) = CInt(strHertz.Substring(4, 1)) * 16 + CInt(strHertz.Substring(5, 1))
                    bBytes(2) = CInt(strHertz.Substring(2, 1)) * 16 + CInt(strHertz.Substring(3, 1))
                    bBytes(3) = CInt(strHertz.Substring(0, 1)) * 16 + CInt(strHertz.Substring(1, 1))
                    bBytes(4) = &HA
                    SendHybridCommand(bBytes, -1, "Set frequency")

                    ' The same little-endian BCD frame is built again and sent a second time, this
                    ' time with 0x8A in byte 4 instead of 0x0A.
                    bBytes(0) = CInt(strHertz.Substring(6, 1)) * 16 + CInt(strHertz.Substring(7, 1))
                    bBytes(1) = CInt(strHertz.Substring(4, 1)) * 16 + CInt(strHertz.Substring(5, 1))
                    bBytes(2) = CInt(strHertz.Substring(2, 1)) * 16 + CInt(strHertz.Substring(3, 1))
                    bBytes(3) = CInt(strHertz.Substring(0, 1)) * 16 + CInt(strHertz.Substring(1, 1))
                    bBytes(4) = &H8A
                    SendHybridCommand(bBytes, -1, "Set frequency")
                    Exit Sub

                Case "Yaesu FT-891"

                    If intHertz >= 1801500 Then

                        ' VOX and split are turned off and the rear-port routing and PTT menu
                        ' items are written before the mode, filter and shift settings, and the
                        ' frequency goes last. SaveYaesuFT891State queries these same items so
                        ' RestoreYaesuState can put them back.
                        SendASCIICommand("VX0;", -1, "VOX off", Nothing)
                        SendASCIICommand("ST0;", -1, "Split mode off", Nothing)

                        SendASCIICommand("EX11070;", -1, "SSB BFO USB", Nothing)
                        SendASCIICommand("EX08120;", -1, "Data BFO USB", Nothing)
                        SendASCIICommand("EX08091;", -1, "Data in rear port", Nothing)
                        SendASCIICommand("EX08100;", -1, "Data PTT DAKY", Nothing)
                        SendASCIICommand("EX11051;", -1, "SSB mic select rear", Nothing)
                        SendASCIICommand("EX11080;", -1, "SSB PTT DAKY", Nothing)


                        ' The filter command sent also depends on the mode, with a different width
                        ' code for Data-USB than for plain upper sideband.
                        If blnUSBDigital Then
                            SendASCIICommand("MD0C;", -1, "Select Data-USB", Nothing)
                            SendASCIICommand("SH0117;", -1, "SSB Filter width 3k", Nothing)
                        Else
                            SendASCIICommand("MD02;", -1, "Select upper sideband not digital", Nothing)
                            SendASCIICommand("SH0120;", -1, "RTTY Filter width 3k", Nothing)
                        End If

                        SendASCIICommand("CO000000;", -1, "Contour off", Nothing)
                        SendASCIICommand("CO020000;", -1, "APF off", Nothing)

                        SendASCIICommand("IS00+0000;", -1, "IF-Shift 0", Nothing)

                        ' Nine-digit form, so 14,098,500 is sent as "FA014098500;".
                        strHertz = Format(intHertz - intOffset, "000000000")
                        SendASCIICommand("FA" & strHertz & ";", -1, "Select frequency", Nothing)
                        Exit Sub
                    End If

                Case "Yaesu FT-991"

                    If intHertz >= 1801500 Then
                        ' Follows the FT-891 sequence but without split-off or the BFO menu items.
                        ' Its mic-select and SSB PTT menu numbers differ from those of the
                        ' FT-991/A branch.
                        SendASCIICommand("VX0;", -1, "VOX off", Nothing)
                        SendASCIICommand("EX0701;", -1, "Data in rear port", Nothing)
                        SendASCIICommand("EX0710;", -1, "Data PTT DAKY", Nothing)
                        SendASCIICommand("EX1081;", -1, "SSB mic select rear", Nothing)
                        SendASCIICommand("EX1100;", -1, "SSB PTT DAKY", Nothing)

                        If blnUSBDigital Then
                            SendASCIICommand("MD0C;", -1, "Select Data-USB", Nothing)
                        Else
                            SendASCIICommand("MD02;", -1, "Select upper sideband not digital", Nothing)
                        End If
                        SendASCIICommand("SH017;", -1, "RTTY Filter width 3k", Nothing)

                        SendASCIICommand("CO000000;", -1, "Contour off", Nothing)
                        SendASCIICommand("CO020000;", -1, "APF off", Nothing)

                        SendASCIICommand("IS0+0000;", -1, "IF-Shift 0", Nothing)

                        strHertz = Format(intHertz - intOffset, "000000000")
                        SendASCIICommand("FA" & strHertz & ";", -1, "Select frequency", Nothing)
                        Exit Sub
                    End If

                Case "Yaesu FT-991/A"

                    If intHertz >= 1801500 Then

                        ' Differs from the FT-991 branch only in the menu numbers used for mic
                        ' select and SSB PTT.
                        SendASCIICommand("VX0;", -1, "VOX off", Nothing)
                        SendASCIICommand("EX0701;", -1, "Data in rear port", Nothing)
                        SendASCIICommand("EX0710;", -1, "Data PTT DAKY", Nothing)
                        SendASCIICommand("EX1061;", -1, "SSB mic select rear", Nothing)
                        SendASCIICommand("EX1080;", -1, "SSB PTT DAKY", Nothing)

                        If blnUSBDigital Then
                            SendASCIICommand("MD0C;", -1, "Select Data-USB", Nothing)
                        Else
                            SendASCIICommand("MD02;", -1, "Select upper sideband not digital", Nothing)
                        End If
                        SendASCIICommand("SH017;", -1, "RTTY Filter width 3k", Nothing)

                        SendASCIICommand("CO000000;", -1, "Contour off", Nothing)
                        SendASCIICommand("CO020000;", -1, "APF off", Nothing)

                        SendASCIICommand("IS0+0000;", -1, "IF-Shift 0", Nothing)

                        strHertz = Format(intHertz - intOffset, "000000000")
                        SendASCIICommand("FA" & strHertz & ";", -1, "Select frequency", Nothing)
                        Exit Sub
                    End If

                Case "Yaesu FTDX10"

                    If intHertz >= 1801500 Then
                        ' The main VFO is selected and split turned off before the menu, mode and
                        ' frequency commands are sent.
                        SendASCIICommand("VS0;", -1, "Select main VFO", Nothing)
                        SendASCIICommand("VX0;", -1, "VOX off", Nothing)
                        SendASCIICommand("ST0;", -1, "Split mode off", Nothing)
                        SendASCIICommand("EX0101131;", -1, "Data in rear", Nothing)
                        SendASCIICommand("EX0101160;", -1, "SSB PTT DAKY", Nothing)
                        SendASCIICommand("EX0104180;", -1, "Data PTT DAKY", Nothing)

                        If blnUSBDigital Then
                            SendASCIICommand("MD0C;", -1, "Select Data-USB", Nothing)
                        Else
                            SendASCIICommand("MD02;", -1, "Select upper sideband not digital", Nothing)
                        End If

                        ' Besides the filter width, this model also gets a roofing-filter setting
                        ' before contour, APF and IF shift are cleared.
                        SendASCIICommand("SH0020;", -1, "Filter width 3k", Nothing)
                        SendASCIICommand("RF02;", -1, "Roofing filter 3k", Nothing)
                        SendASCIICommand("CO000000;", -1, "Contour off", Nothing)
                        SendASCIICommand("CO020000;", -1, "APF off", Nothing)
                        SendASCIICommand("IS00+0000;", -1, "IF-Shift 0", Nothing)
                        strHertz = Format(intHertz - intOffset, "000000000")
                        SendASCIICommand("FA" & strHertz & ";", -1, "Select frequency", Nothing)

                        Exit Sub
                    End If

                Case "Yaesu FTDX101D/MP"

                    If intHertz >= 1801500 Then
                        ' Same sequence as the FTDX10 but with different menu numbers, a different
                        ' filter-width value, and an extra menu item labelled "SSB out main".
                        SendASCIICommand("VS0;", -1, "Select main VFO", Nothing)
                        SendASCIICommand("VX0;", -1, "VOX off", Nothing)
                        SendASCIICommand("ST0;", -1, "Split mode off", Nothing)
                        SendASCIICommand("EX0101111;", -1, "Data in rear", Nothing)
                        SendASCIICommand("EX0101080;", -1, "SSB out main", Nothing)
                        SendASCIICommand("EX0101140;", -1, "SSB PTT DAKY", Nothing)
                        SendASCIICommand("EX0104160;", -1, "Data PTT DAKY", Nothing)

                        If blnUSBDigital Then
                            SendASCIICommand("MD0C;", -1, "Select Data-USB", Nothing)
                        Else
                            SendASCIICommand("MD02;", -1, "Select upper sideband not digital", Nothing)
                        End If

                        SendASCIICommand("SH0018;", -1, "Filter width 3k", Nothing)
                        SendASCIICommand("RF02;", -1, "Roofing filter 3k", Nothing)
                        SendASCIICommand("CO000000;", -1, "Contour off", Nothing)
                        SendASCIICommand("CO020000;", -1, "APF off", Nothing)
                        SendASCIICommand("IS00+0000;", -1, "IF-Shift 0", Nothing)
                        strHertz = Format(intHertz - intOffset, "000000000")
                        SendASCIICommand("FA" & strHertz & ";", -1, "Select frequency", Nothing)

                        Exit Sub
                    End If

                Case "Yaesu FT-710"

                    If intHertz >= 1801500 Then

                        ' Here the filter width is set before the menu items, and no split-off or
                        ' roofing-filter command is sent.
                        SendASCIICommand("VS0;", -1, "Select main VFO", Nothing)
                        SendASCIICommand("VX0;", -1, "VOX off", Nothing)
                        SendASCIICommand("SH0018;", -1, "Filter width 3k", Nothing)
                        SendASCIICommand("EX0101142;", -1, "Data in rear", Nothing)
                        SendASCIICommand("EX0101173;", -1, "SSB PTT DAKY", Nothing)
                        SendASCIICommand("EX0104173;", -1, "Data PTT DAKY", Nothing)

                        If blnUSBDigital Then
                            SendASCIICommand("MD0C;", -1, "Select Data-USB", Nothing)
                        Else
                            SendASCIICommand("MD02;", -1, "Select upper sideband not digital", Nothing)
                        End If
                        SendASCIICommand("CO000000;", -1, "Contour off", Nothing)
                        SendASCIICommand("CO020000;", -1, "APF off", Nothing)
                        SendASCIICommand("IS00+0000;", -1, "IF-Shift 0", Nothing)

                        strHertz = Format(intHertz - intOffset, "000000000")
                        SendASCIICommand("FA" & strHertz & ";", -1, "Select frequency", Nothing)
                        Exit Sub
                    End If

                Case Else
                    'Experimental code for unlisted Yaesus, USB

                    SendHybridCommand(bBytes, -1, "Enable CAT commands")
                    ' The frame sent just above was five zero bytes, because the array had not yet
                    ' been filled. From here the layout matches the FT-100 branch: mode in byte 3
                    ' and 0x0C in byte 4.
                    bBytes(0) = 0
                    bBytes(1) = 0
                    bBytes(2) = 0
                    If blnUSB = True Then
                        bBytes(3) = 1
                        strMode = "Set upper sideband non-digital mode"
                    End If
                    ' This test has no Else, so data mode overwrites byte 3 when both flags are
                    ' set; with neither set, byte 3 stays zero and strMode is Nothing.
                    If blnUSBDigital = True Then
                        bBytes(3) = 10 '0xA = DATA-USB
                        strMode = "Set upper sideband digital mode"
                    End If
                    bBytes(4) = &HC
                    SendHybridCommand(bBytes, -1, strMode)

                    ' Little-endian BCD frame with command code 10 (0x0A). This branch has no Exit
                    ' Sub, but nothing follows the Select, so the method ends after the send.
                    bBytes(0) = CInt(strHertz.Substring(6, 1)) * 16 + CInt(strHertz.Substring(7, 1))
                    bBytes(1) = CInt(strHertz.Substring(4, 1)) * 16 + CInt(strHertz.Substring(5, 1))
                    bBytes(2) = CInt(strHertz.Substring(2, 1)) * 16 + CInt(strHertz.Substring(3, 1))
                    bBytes(3) = CInt(strHertz.Substring(0, 1)) * 16 + CInt(strHertz.Substring(1, 1))
                    bBytes(4) = 10
                    SendHybridCommand(bBytes, -1, "Set frequency")

            End Select

        End If

    End Sub
#End Region

#Region " Yaesu EX1107 and auto EX0812 mode changes "

    ''' <summary>
    ''' Resets the reply state and sends the command, and the return value is always the empty
    ''' string. Callers must read the answer with GetYaesuReply before the next send clears the
    ''' buffer. RestoreYaesuState uses this method to send set commands without reading any reply.
    ''' </summary>
    Private Function SendYaesuCommand(strCommand As String) As String
        strYaesuRcvBuf = ""
        blnYaesuReplyComplete = False
        SendASCIICommand(strCommand, 50, "", Nothing)
        Return ""
    End Function

    ''' <summary>
    ''' Polls every 15 ms until the reply flag is set or intMilliSec has passed, which is about 40
    ''' polls for the default 600. Windows messages are pumped between polls so the form keeps
    ''' responding. On timeout it logs and returns "", which callers append as nothing.
    ''' </summary>
    Private Function GetYaesuReply(Optional intMilliSec As Integer = 600) As String
        Dim timeout As Date = Date.UtcNow.AddMilliseconds(intMilliSec)
        Do While Not blnYaesuReplyComplete AndAlso timeout > Date.UtcNow
            Application.DoEvents()
            Thread.Sleep(15)
        Loop
        If blnYaesuReplyComplete Then
            RadioLog("Radio reply->" & strYaesuRcvBuf)
            Return strYaesuRcvBuf
        End If
        RadioLog("Timeout while waiting for Yaesu radio to reply to query")
        Return ("")
    End Function

    ''' <summary>
    ''' Reads the current mode first and only then switches the radio to the mode ProcessYaesu will
    ''' use. That original mode reply is appended at the very end, so the restore sets the mode
    ''' last. Every other setting is queried one at a time, each send followed by its reply wait.
    ''' </summary>
    Private Sub SaveYaesuFT891State()
        SendYaesuCommand("MD0;")                'GetCurrentMode()
        Dim ModeReply As String = GetYaesuReply()
        If blnUSBDigital Then
            SendASCIICommand("MD0C;", -1, "Select Data-USB", Nothing)
        Else
            SendASCIICommand("MD02;", -1, "Select upper sideband not digital", Nothing)
        End If
        strSavedYaesuState = ""
        SendYaesuCommand("EX1107;")             'GetSsbBfo()
        strSavedYaesuState &= GetYaesuReply()
        ' If the first setting query gets no reply, the save stops with strSavedYaesuState empty
        ' and the mode reply discarded. A later RestoreYaesuState then only logs that nothing is
        ' saved.
        If strSavedYaesuState = "" Then
            RadioLog("The Yaesu FT-891 did not respond to a request to query its state")
            Exit Sub
        End If

        SendYaesuCommand("CO00;")               'GetContour()
        strSavedYaesuState &= GetYaesuReply()
        SendYaesuCommand("CO02;")               'GetApf()
        strSavedYaesuState &= GetYaesuReply()
        SendYaesuCommand("IS0;")                'GetIfShift()
        strSavedYaesuState &= GetYaesuReply()
        SendYaesuCommand("EX0812;")             'GetDataBfo()
        strSavedYaesuState &= GetYaesuReply()
        SendYaesuCommand("EX0809;")             'GetDataInPort()
        strSavedYaesuState &= GetYaesuReply()
        SendYaesuCommand("EX0810;")             'GetDataPttPin()
        strSavedYaesuState &= GetYaesuReply()
        SendYaesuCommand("EX1105;")             'GetMicSelectPort()
        strSavedYaesuState &= GetYaesuReply()
        SendYaesuCommand("EX1108;")             'GetSsbPttPin()
        strSavedYaesuState &= GetYaesuReply()
        SendYaesuCommand("VX;")                 'GetVoxOn()
        strSavedYaesuState &= GetYaesuReply()
        SendYaesuCommand("SH0;")                'GetFilterWidth()
        strSavedYaesuState &= GetYaesuReply()
        SendYaesuCommand("ST;")                 'GetSplitMode()
        strSavedYaesuState &= GetYaesuReply()
        ' The frequency reply goes in after all the menu items, so on restore the dial frequency
        ' is set just before the original mode.
        SendYaesuCommand("FA;")                 'GetFrequency()
        strSavedYaesuState &= GetYaesuReply()
        strSavedYaesuState &= ModeReply         'GetCurrentMode
    End Sub

    ''' <summary>
    ''' Same save pattern as the FT-891 with this model's own queries, but with no check for an
    ''' unresponsive radio. Queries that time out add nothing, and if no query is answered the saved
    ''' state stays empty.
    ''' </summary>
    Private Sub SaveYaesuFT991State()
        SendYaesuCommand("MD0;") 'GetCurrentMode()
        Dim ModeReply As String = GetYaesuReply()
        If blnUSBDigital Then
            SendASCIICommand("MD0C;", -1, "Select Data-USB", Nothing)
        Else
            SendASCIICommand("MD02;", -1, "Select upper sideband not digital", Nothing)
        End If
        strSavedYaesuState = ""
        SendYaesuCommand("CO00;") 'GetContour()
        strSavedYaesuState &= GetYaesuReply()
        SendYaesuCommand("CO02;") 'GetApf()
        strSavedYaesuState &= GetYaesuReply()
        SendYaesuCommand("IS0;") 'GetIfShift()
        strSavedYaesuState &= GetYaesuReply()
        ' The EX items without a label are saved and replayed exactly like the labelled ones.
        SendYaesuCommand("EX062;")
        strSavedYaesuState &= GetYaesuReply()
        SendYaesuCommand("EX070;") 'GetDataInPort()
        strSavedYaesuState &= GetYaesuReply()
        SendYaesuCommand("EX071;") 'GetDataPttPin()
        strSavedYaesuState &= GetYaesuReply()
        SendYaesuCommand("EX072;")
        strSavedYaesuState &= GetYaesuReply()
        SendYaesuCommand("EX111;")
        strSavedYaesuState &= GetYaesuReply()
        SendYaesuCommand("EX108;") 'GetMicSelectPort()
        strSavedYaesuState &= GetYaesuReply()
        SendYaesuCommand("EX110;") 'GetSsbPttPin()
        strSavedYaesuState &= GetYaesuReply()
        SendYaesuCommand("VX;") 'GetVoxOn()
        strSavedYaesuState &= GetYaesuReply()
        SendYaesuCommand("SH0;") 'GetFilterWidth()
        strSavedYaesuState &= GetYaesuReply()
        SendYaesuCommand("FA;") 'GetFrequency()
        strSavedYaesuState &= GetYaesuReply()
        strSavedYaesuState &= ModeReply '  GetCurrentMode()
    End Sub

    ''' <summary>
    ''' Differs from the FT-991 save only in the menu items read after "EX072;": here it reads
    ''' EX106, EX108 and EX109.
    ''' </summary>
    Private Sub SaveYaesuFT991AState()
        SendYaesuCommand("MD0;") 'GetCurrentMode()
        Dim ModeReply As String = GetYaesuReply()
        If blnUSBDigital Then
            SendASCIICommand("MD0C;", -1, "Select Data-USB", Nothing)
        Else
            SendASCIICommand("MD02;", -1, "Select upper sideband not digital", Nothing)
        End If
        strSavedYaesuState = ""
        SendYaesuCommand("CO00;") 'GetContour()
        strSavedYaesuState &= GetYaesuReply()
        SendYaesuCommand("CO02;") 'GetApf()
        strSavedYaesuState &= GetYaesuReply()
        SendYaesuCommand("IS0;") 'GetIfShift()
        strSavedYaesuState &= GetYaesuReply()
        SendYaesuCommand("EX062;")
        strSavedYaesuState &= GetYaesuReply()
        SendYaesuCommand("EX070;") 'GetDataInPort()
        strSavedYaesuState &= GetYaesuReply()
        SendYaesuCommand("EX071;") 'GetDataPttPin()
        strSavedYaesuState &= GetYaesuReply()
        SendYaesuCommand("EX072;")

        strSavedYaesuState &= GetYaesuReply()
        SendYaesuCommand("EX106;") 'GetMicSelectPort()
        strSavedYaesuState &= GetYaesuReply()
        SendYaesuCommand("EX108;") 'GetSsbPttPin()
        strSavedYaesuState &= GetYaesuReply()
        SendYaesuCommand("EX109;")
        strSavedYaesuState &= GetYaesuReply()
        SendYaesuCommand("VX;") 'GetVoxOn()
        strSavedYaesuState &= GetYaesuReply()
        SendYaesuCommand("SH0;") 'GetFilterWidth()
        strSavedYaesuState &= GetYaesuReply()
        SendYaesuCommand("FA;") 'GetFrequency()
        strSavedYaesuState &= GetYaesuReply()
        strSavedYaesuState &= ModeReply '  GetCurrentMode()
    End Sub

    ''' <summary>
    ''' Sends the saved replies back to the radio as commands, one per semicolon-terminated piece,
    ''' in the order they were read, without waiting for any answer.
    ''' </summary>
    Private Sub RestoreYaesuState()
        ' Settings are restored in the order they were saved
        If strSavedYaesuState <> "" Then
            ' Splitting leaves an empty last element after the final semicolon, which the check
            ' below skips. For example, "A1;B2;" splits into "A1", "B2" and "", and sends "A1;"
            ' then "B2;".
            Dim strYaesuCommands() As String = strSavedYaesuState.Split(";"c)
            For Each strCmd As String In strYaesuCommands
                If strCmd <> "" Then
                    SendYaesuCommand(strCmd & ";")

                End If
            Next
            ' Cleared so that a second restore without a new save only logs that nothing is saved.
            strSavedYaesuState = ""
        Else
            RadioLog("There are no saved radio settings to restore")
        End If
    End Sub
#End Region

End Class
