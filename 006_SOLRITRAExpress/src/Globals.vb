Imports System.IO
Imports System.Text
Imports System.Threading
Imports System.Collections.Concurrent

''' <summary>
''' Every member of a Module is shared and can be used anywhere in the namespace without qualifying
''' it by the module name. All field initializers below run once, together, the first time any
''' member is touched. An initializer that throws, such as one of the New object creations,
''' therefore surfaces as a type initialization error at that first access and leaves the whole
''' module unusable.
''' </summary>
Module Globals

    ''' <summary>
    ''' With no initializer this starts at the enum's zero value until a mode assigns it.
    ''' </summary>
    Public enmMuxState As MuxState   ' Used by Pactor (and perhaps, someday, Ardop)

    ''' <summary>
    ''' Boolean fields with no initializer start False in VB. Those that must start True, such as
    ''' the enable flag on the next line, are given an explicit = True.
    ''' </summary>
    Public blnAutoupdateInProgress As Boolean
    Public blnAutoupdateEnable As Boolean = True
    Public blnAutoupdateNoPrompt As Boolean = False
    Public blnAutoupdateRestart As Boolean
    Public blnAutoupdateTest As Boolean              ' Force available status to true

    Public blnAutoupdateForce As Boolean
    Public blnFormsUpdateForce As Boolean
    Public blnFormsAutoupdateEnable As Boolean = True
    Public blnFormsUpdateProgress As Boolean
    ''' <summary>
    ''' blnClosing and blnProgramClosing further down are two separate flags that both start False;
    ''' setting one does not set the other.
    ''' </summary>
    Public blnClosing As Boolean

    Public blnInVSDevelopment As Boolean  ' VB development mode in the VS environment
    ''' <summary>
    ''' Starts False, so nothing asks for the HF channel indices until some code sets it.
    ''' </summary>
    Public blnNeedHfIndices As Boolean  ' Compute HF channel indices

    Public blnNeedMessageLogging As Boolean = True
    Public blnPactorFecIdEnabled As Boolean     ' Use FEC to send IDs
    Public blnProgramClosing As Boolean
    Public blnRPRFecIdEnabled As Boolean
    Public blnRPRRelayEnabled As Boolean        ' Set True if RPR Relay
    Public blnPactorBusy As Boolean = False  ' Running autoconnect or high-level
    Public blnPactorAES As Boolean = False
    Public blnSetPactorLicenseKey As Boolean = False
    Public blnSecureLogin As Boolean = False

    Public blnArdop2 As Boolean = False

    ''' <summary>
    ''' The three mode values are distinct powers of two, so they can be combined with Or and tested
    ''' with And. ARDOP plus VARA gives 1 Or 4 = 5, and 5 And bitModePactor = 0 shows Pactor is not
    ''' included. They are Public variables rather than constants, so assigning to one would change
    ''' the meaning of every combined value already stored.
    ''' </summary>
    Public bitModeARDOP As Integer = 1
    Public bitModePactor As Integer = 2
    Public bitModeVara As Integer = 4

    Public blnRefreshRequest As Boolean        ' Request catalog/inbox update

    Public blnRestartSession As Boolean

    Public blnWMConnected As Boolean
    Public blnWMMorseIdEnabled As Boolean       ' Send morse ID per FCC
    Public blnVaraMorseIdEnabled As Boolean     ' Send data bursts to send VARA MorseId
    Public blnWMShowTNC As Boolean              ' Launched TNC shows on desktop

    Public blnArdopConnected As Boolean
    Public blnArdopMorseIdEnabled As Boolean       ' Send morse ID per FCC
    Public blnArdopShowTNC As Boolean              ' Launched TNC shows on desktop

    Public blnDisableXmitAdjust As Boolean             ' VARA: Don't try to change Leveldb in TNC

    ' Autoupdate (common to all forms and programs by same publisher).  Don't do any automatic autoupdates
    ' if more than N hours late getting the clearance

    Public strNewAUVersion As String            ' Stage new war file version here
    Public blnAbortAU As Boolean

    ' Packet

    Public intPacketAirDataRate As Integer
    ''' <summary>
    ''' The packet settings have no initializers, so every Integer here is 0 and every Boolean is
    ''' False until settings are loaded. A port or baud rate used before then would be 0.
    ''' </summary>
    Public intPacketMaxFrames As Integer
    Public intPacketMaxFrameSize As Integer
    Public intPacketMaxRetries As Integer
    Public intPacketFrack As Integer
    Public intPacketPersistance As Integer
    Public intPacketSerialPortBaud As Integer
    Public intPacketSlotTime As Integer
    Public intPacketRespTime As Integer
    Public intPacketTXDelay As Integer
    Public intPacketTXLevel As Integer
    Public bPacketIPoll As Boolean
    ''' <summary>
    ''' Nothing, not an empty string, until loaded, so string methods called on it before then raise
    ''' a null reference error.
    ''' </summary>
    Public strPacketTCPHost As String
    Public intPacketTCPPort As Integer

    ''' <summary>
    ''' The 9600 group mirrors the base packet group field for field but has no air data rate,
    ''' serial baud or TCP entries, so those are shared by both profiles.
    ''' </summary>
    Public intPacket9600MaxFrames As Integer
    Public intPacket9600MaxFrameSize As Integer
    Public intPacket9600MaxRetries As Integer
    Public intPacket9600Frack As Integer
    Public intPacket9600Persistance As Integer
    Public intPacket9600SlotTime As Integer
    Public intPacket9600RespTime As Integer
    Public intPacket9600TXDelay As Integer
    Public intPacket9600TXLevel As Integer
    Public bPacket9600IPoll As Boolean

    ' Pactor (HF)

    Public intPactorFSKLevel As Integer
    Public intPactorPSKLevel As Integer
    Public intPactorTxDelay As Integer
    Public intPactorCsDelay As Integer
    Public intPactorSerialBaud As Integer
    Public intPactorCallTries As Integer  ' Number of connect attempts

    ' Robust Packet Radio

    Public intRPRSerialPortBaud As Integer
    Public intRPRMaxRetries As Integer
    Public intRPRTXDelay As Integer
    Public intRPRTXLevel As Integer

    ' Winmor (HF)

    Public intWMBandwidth As Integer
    Public intWMCommandPort As Integer
    Public intWMDataport As Integer
    Public intWMDriveLevel As Integer       ' App relative: 0 to 100%

    ''' <summary>
    ''' These two ports are given explicit zero initializers, the same value VB would give them
    ''' anyway, unlike the Winmor and Ardop ports, which are left implicit.
    ''' </summary>
    Public intVaraCommandPort As Integer = 0
    Public intVaraDataPort As Integer = 0
    ''' <summary>
    ''' VARA defaults to 2750 while Mercury and Ultra start at 2300. strBestChanMinVaraBW further
    ''' down holds a VARA figure as the string "2300", so comparing it with this Integer needs a
    ''' conversion first.
    ''' </summary>
    Public intVaraBandwidth As Integer = 2750
    Public intMercuryBandwidth As Integer = 2300
    Public intUltraBandwidth As Integer = 2300

    ' Ardop (HF)

    Public strArdopBandwidth As String
    ''' <summary>
    ''' The Ardop bandwidth above is a String, while the VARA and Winmor bandwidths are Integers, so
    ''' code that handles both has to convert one of them.
    ''' </summary>
    Public intArdopCommandPort As Integer
    Public intArdopDataport As Integer
    Public intArdopDriveLevel As Integer    ' App relative: 0 to 100%
    ''' <summary>
    ''' Starts at 10 tries, whereas intPactorCallTries has no initializer and is 0 until loaded.
    ''' </summary>
    Public intArdopNumCallTries As Integer = 10

    ' Session

    Public strCurrentSession As String = ""      ' User-selected session type
    ''' <summary>
    ''' All four window values start at 0, so a window restored from them before settings load would
    ''' sit at 0,0 with zero width and height.
    ''' </summary>
    Public intSessionHeight As Integer
    Public intSessionLeft As Integer
    Public intSessionTop As Integer
    Public intSessionWidth As Integer
    ''' <summary>
    ''' Both start as empty strings rather than Nothing, so comparisons and Length work on them
    ''' before any session sets them.
    ''' </summary>
    Public strSessionType As String = ""
    Public strPacketType As String = ""

    ' Twisted ARDOP
    Public strTwArdopBandwidth As String
    ''' <summary>
    ''' The Twisted Ardop levels and baud start at 0, and the bandwidth and serial port strings
    ''' start as Nothing.
    ''' </summary>
    Public intTwArdopTxLevel As Integer
    Public intTwArdopRxLevel As Integer
    Public strTwArdopSerialPort As String
    Public intTwArdopSerialBaud As Integer

    ' General

    Public Const intMaxB2MessageSize As Integer = 52428800 ' Maximum message size for the B2 Protocol.
    ''' <summary>
    ''' 104857600 is 100 × 1024 × 1024, twice the 52428800 (50 × 1024 × 1024) B2 message cap
    ''' declared just above. Both are Const, so their values are compiled into every place that uses
    ''' them, and a change takes effect only in code rebuilt against this module.
    ''' </summary>
    Public Const lngP2PStorageReserveBytes As Long = 104857600
    Public blnGaveNoMPSWarning As Boolean = False      ' True if we gave "no MPS list" warning
    Public blnGetMessageList As Boolean = False
    ''' <summary>
    ''' Both start False, so no message list fetch or automatic send is requested at startup.
    ''' </summary>
    Public blnAutoSend As Boolean = False
    Public blnNetPOonlyPOmessages As Boolean = False

    ''' <summary>
    ''' These integer bounds start at 0. The "07:00" and "17:00" strings further down are separate
    ''' fields, so this pair stays 0 until something derives it from them.
    ''' </summary>
    Public intMessageNotifyStartTime As Integer
    Public intMessageNotifyEndTime As Integer

    ''' <summary>
    ''' Both start at 0.0, which is a real coordinate on the equator at the prime meridian. 0,0
    ''' therefore cannot by itself tell "no fix" apart from a real position; blnGPSPositionValid and
    ''' dttLastGPSFix carry that.
    ''' </summary>
    Public dblGPSLatitude As Double         ' Current position (are we home?)
    Public dblGPSLongitude As Double

    ''' <summary>
    ''' Both are 0 until assigned. The default pair further down, 46 and 40, keeps green stricter
    ''' than yellow.
    ''' </summary>
    Public intMinQualityGreen As Integer        ' Defaults according to experiments
    Public intMinQualityYellow As Integer

    ''' <summary>
    ''' Nothing until the catalog dialog is created, so callers must test it before use.
    ''' </summary>
    Public dlgSELSALORCatalog As SELSALORCatalog

    ''' <summary>
    ''' Every reference in this group starts as Nothing and has to be created during startup. Code
    ''' that runs before that point and uses one of them gets a null reference error.
    ''' </summary>
    Public objAutoupdate As Autoupdate ' Instance of an Autoupdate object.
    Public objExpressDatabase As ExpressDatabase ' Local database instance
    Public objGlobalDatabase As GlobalDatabase
    ''' <summary>
    ''' objINIFile and objPrivateINIfile are two separate references of the same type, so which one
    ''' a setting is read from or written to matters.
    ''' </summary>
    Public objINIFile As INIFile ' Current INI file
    Public objPrivateINIfile As INIFile ' Private version of INI file
    Public objMain As Main
    Public objSession As Session
    Public objSELSALORInterop As TortatraInterop.TortatraInterop
    Public objUsageStats As UsageStats
    Public objSFI As TortatraInterop.SFIhelper

    Public objPrinterStream As StringReader    ' Simulates the input stream from the printer
    ''' <summary>
    ''' Private and Nothing until created. A Bitmap holds GDI resources, which DisposeSilently at
    ''' the end of the module can release.
    ''' </summary>
    Private objPrintImage As Bitmap ' Content to be printed.

    ''' <summary>
    ''' Private cap that belongs with the serial port diagnostic queue and its lock at the end of
    ''' the module.
    ''' </summary>
    Private Const intMaximumSerialPortDiagnostics As Integer = 8

    ' Sound file names
    Public strNewMessageNotificationSound As String = "(none)"
    ''' <summary>
    ''' Both address lists start as empty strings, not Nothing.
    ''' </summary>
    Public strNewMessageForwardAddresses As String = ""
    Public strNewMessageNotifyAddresses As String = ""
    Public blnNewMessageNotificationRepeat As Boolean = True
    Public blnNewMessageForwardEnable As Boolean = False
    Public blnNewMessageForwardToCMS As Boolean = True
    Public blnNewMessageNotify As Boolean = False
    Public intNewMessageNotificationPriority As Integer = 3
    Public intNewMessageForwardPriority As Integer = 3
    Public intNewMessageNotifyPriority As Integer = 2
    Public blnMessageNotifyTime As Boolean = False
    ''' <summary>
    ''' Held as 24-hour text, so by default the window runs from 7 in the morning to 5 in the
    ''' afternoon. A window whose end is earlier than its start, such as "22:00" to "06:00", crosses
    ''' midnight, and any comparison of the two has to allow for that.
    ''' </summary>
    Public strMessageNotifyStartTime As String = "07:00"
    Public strMessageNotifyEndTime As String = "17:00"
    Public blnRepeatMessageSound As Boolean = False

    Public intMessageEditOpen As Integer = 0
    Public blnSatPhoneMode As Boolean = False
    Private intSatPhoneTimeout As Integer = 120
    Public blnUseAWS As Boolean = True
    ''' <summary>
    ''' The # suffix makes -12.0 a Double literal. Because the value is negative, an SNR of -15
    ''' falls below it and -10 is above it.
    ''' </summary>
    Public dblMinAutoSNR As Double = -12.0#  ' Default
    ''' <summary>
    ''' If the delay falls only between attempts, 5 tries at 500 each add 4 × 500 = 2000 of waiting,
    ''' in the delay's own units, before the last attempt.
    ''' </summary>
    Public intCOMopenTries As Integer = 5
    Public intCOMopenDelay As Integer = 500         ' Delay between serial port open retries
    Public blnDoIoTrace As Boolean = False
    Public blnVaraLog As Boolean = False
    Public blnArdopLog As Boolean = False
    Public blnTelnetRelayLocal As Boolean = False
    Public intNewAccountDelay As Integer = 30
    Public intVara2300 As Integer = 50
    Public intVara2750 As Integer = 54
    Public intVara500 As Integer = 53
    ''' <summary>
    ''' Read once from Application.ProductVersion when the module initializes. It stays fixed while
    ''' the program runs unless code assigns it.
    ''' </summary>
    Public strTortatraExpressVersion As String = Application.ProductVersion
    Public blnUseOldVoacap As Boolean = False
    Public blnDoCompression As Boolean = True
    Public objCompressionLock As New Object() ' Purpose: Avoid /simultaneous/ compression from high-level and autoconnect
    Public blnPactorCompression As Boolean = False
    Public blnPactorSysLog As Boolean = True
    Public blnAllowOldPactorVersion As Boolean = False
    ''' <summary>
    ''' The same 52428800 (50 × 1024 × 1024) as the B2 maximum constant, but this one is a variable,
    ''' so it can be changed at run time while the B2 constant cannot.
    ''' </summary>
    Public intMaxP2PMessageSize As Integer = 52428800
    Public intP3UnsentThreshold As Integer = 20
    Public intP4UnsentThreshold As Integer = 50
    ''' <summary>
    ''' Both counters start at 0 and only change when code assigns them.
    ''' </summary>
    Public intPactorUnsentCount As Integer = 0
    Public intTotalPingMessages As Integer = 0
    Public intB2BlockSize As Integer = 250
    ''' <summary>
    ''' objDatabaseLock, objGlobalDatabaseLock and objFormDataLock are separate monitors, and
    ''' holding one does not exclude work guarded by another. Code that needs two of them should
    ''' always take them in the same order to avoid deadlock.
    ''' </summary>
    Public objDatabaseLock As New Object()
    Public objGlobalDatabaseLock As New Object()
    Public objFormDataLock As New Object()
    Public blnAutoAddContact As Boolean = False  ' Add contact when receive message
    ''' <summary>
    ''' At 180.0 days, a channel recorded 181 days ago is past the limit and one recorded 179 days
    ''' ago is not.
    ''' </summary>
    Public dblBestChannelExpireDays As Double = 180.0   ' Expiration time (days)
    Public blnGaveContactAddConfirmation As Boolean = False  ' If asked for autoadd in session
    ''' <summary>
    ''' Public and not ReadOnly, unlike the three private locks that follow, and named for
    ''' dicMyAuxCallsigns further down. Replacing a lock object while a thread holds it would let a
    ''' second thread enter.
    ''' </summary>
    Public objAuxCallsignsLock As New Object()
    ''' <summary>
    ''' The first two private locks pair by name with the private dictionaries declared further
    ''' down. Dictionary(Of TKey, TValue) is not safe for concurrent writes, so each access goes
    ''' through its matching lock. Being ReadOnly, these locks cannot be swapped out.
    ''' </summary>
    Private ReadOnly objCallsignToGridSquareLock As New Object()
    Private ReadOnly objGridSquaresLock As New Object()
    Private ReadOnly objPathQualityLock As New Object()
    Public blnAutoLaunchVara As Boolean = True  ' Enable auto launch of Vara program
    Public blnAutoLaunchVaraFM As Boolean = True  ' Enable auto launch of Vara FM program
    Public blnLaunchVaraShowTNC As Boolean = False  ' Show TNC when auto launching Vara program
    Public blnLaunchVaraFMShowTNC As Boolean = False  ' Show TNC when auto launching Vara FM program
    Public blnLaunchARDOPShowTNC As Boolean = False  ' Show TNC when auto launching Ardop program
    ''' <summary>
    ''' Date.MaxValue means nothing is scheduled: a test such as Now &gt;= dttAutoSessionStart can
    ''' never be true until a real time is stored. dttAutoSend two lines below uses the same
    ''' convention.
    ''' </summary>
    Public dttAutoSessionStart As Date = Date.MaxValue ' Launch new session at this time
    Public strAutoSessionType As String = ""        ' Session type to launch
    Public dttAutoSend As Date = Date.MaxValue
    Public blnKISSmodemEnable As Boolean = False     ' Use external program's KISS interface
    Public blnSendFormsAsPdf As Boolean = False     ' Launch and send new forms as PDF
    Public blnPactorLongpath As Boolean = False     ' Set if user installs Longpath driver.
    Public strMaxPactorLevel As String = ""         ' DR level currently being used. "" if None
    Public blnVaraFMTraceFiles As Boolean = False   ' File-based VaraFM logging
    Public blnVaraCompression As Boolean = True     ' VARA data compression enable
    Public objLogLock As New Object()      ' Mutex session log file
    Public blnHamUser As Boolean = False
    Public blnDebugPactor As Boolean = False
    Public blnLogPactorCommands As Boolean = False   ' For debugging, this enables Pactor command logging 
    Public blnModalEdit As Boolean = False          ' Set if EditDraftMessage is a Modal Edit
    Public blnCallIfPendingVaraFM As Boolean = False        ' Set if we should give tac call if pending while in AutoP2P
    Public blnCallIfPendingPacket As Boolean = False        ' Set if we should give tac call if pending while in AutoP2P
    Public strAutoConnectPacket As String = ""      ' When launch is complete, connectis answer
    Public blnOutgoingMessagePending As Boolean = False   ' True if messages pending for send (i.e., draft)
    ''' <summary>
    ''' Speed and course are kept twice, as raw text and as parsed numbers. The numeric pair starts
    ''' at 0, so 0 knots on heading 0 is also what appears before any RMC sentence arrives.
    ''' </summary>
    Public strGPSSpeed As String = ""       ' GPS ground speed (from RMC message)
    Public strGPSCourse As String = ""      ' GPS heading in degrees (from RMC message)
    Public intGPSCourse As Integer = 0      ' As above, numeric "degrees from true north or 0"
    Public dblGPSSpeed As Double = 0.0      ' As above, numeric "knots"
    Public intComCloseTime As Integer = 200     ' Wait time from com port open to close

    ''' <summary>
    ''' Private and starts at 0.
    ''' </summary>
    Private intMPSExpireDays As Integer = 0
    Public intMaxMPSdistance As Integer = 3000
    ''' <summary>
    ''' Starts at 100 with a delta of 10. intDefSFIdelta below holds the same 10 as a separate
    ''' value.
    ''' </summary>
    Public intSFI As Integer = 100
    Public intSFIdelta As Integer = 10
    ''' <summary>
    ''' Counted in weeks, so a day-based comparison needs 2 × 7 = 14 days.
    ''' </summary>
    Public intLogsTTLWeeks As Integer = 2
    Public intDelMsgExpire As Integer = 720

    '2022-12-19
    Public intRFpower As Integer = 50       ' HF operating power (watts)
    Public intRequiredSNR As Integer = 40   ' Needed to make the bandwidth (dB)
    Public intPropagationMethod As Integer = 30      ' Method = 30 (REL) or 31 (Path Reliability)
    Public dblMultipathTolerance As Double = 0.5    ' Reliability = 0..1 (0..95%)
    Public dblMultipathDelay As Double = 0.1        ' Complementary reliability (% above 95%)
    Public dblSFIpercent As Double = 95             ' Probability (95 = 95% of the time)
    Public dblRequiredReliability As Double = 80    ' Required path reliability (percent)
    Public dblMinAngle As Double = 15               ' Maximum takeoff angle (degrees)
    Public intManmadeNoise As Integer = 145         ' Man-made noise level (dB)
    Public blnIncludeMUF As Boolean = True          ' Set = True to include MUF in SNR calculation
    ' Path-specific "mean" area parameters (see VOACAP manual)
    Public dblFoE As Double = 1.0                   '   E region critical frequency (MHz)
    Public dblFoF1 As Double = 1.0                  '   F1-region critical frequency (MHz)
    Public dblFoF2 As Double = 1.0                  '   F2-region critical frequency (MHz)
    Public dblFoEs As Double = 0.0                  '   Es layer critical frequency (MHz)
    Public strCoeffs As String = "CCIR"             '   Ionospheric coefficients
    ' Default values for checking and resetting a user's propagation parameters.
    Public intDefRFpower As Integer = 50            ' HF operating power (watts)
    ''' <summary>
    ''' These defaults duplicate the live values above one for one (50, 0.5, 0.1, 15, 145, True).
    ''' They are separate fields, so resetting means copying each Def value back, and editing a live
    ''' value never changes its default.
    ''' </summary>
    Public dblDefMultipathTolerance As Double = 0.5    ' Reliability = 0..1 (0..95%)
    Public dblDefMultipathDelay As Double = 0.1        ' Complementary reliability (% above 95%)
    Public dblDefMinAngle As Double = 15               ' Maximum takeoff angle (degrees)
    Public intDefManmadeNoise As Integer = 145         ' Man-made noise level (dB)
    Public blnDefIncludeMUF As Boolean = True          ' Set = True to include MUF in SNR calculation
    Public intDefSFIdelta As Integer = 10           ' Allow variation in SFI when checking cache
    ''' <summary>
    ''' Read as minimums, a quality of 43 meets yellow (40) but not green (46).
    ''' </summary>
    Public intDefaultMinQualityGreen As Integer = 46
    Public intDefaultMinQualityYellow As Integer = 40
    '2024-09-05
    Public dicSOLRITRARelay As Dictionary(Of String, SOLRITRARelayInfo) = Nothing 'SOLRITRA relays
    ''' <summary>
    ''' Created with the False argument when the module initializes, so it is not Nothing unless
    ''' something assigns it.
    ''' </summary>
    Public objPositionReportLocation As New LatitudeLongitude(False)   'Lat/Long to use when sending available station reports

    ' Form server variables 
    Public strFormServer As String = "localhost"
    ''' <summary>
    ''' Held as text, so it has to be parsed before it can be used as a port number; non-numeric
    ''' text would fail that parse.
    ''' </summary>
    Public strFormPort As String = "8001"
    Public strFormSubmit As String = "Submit"
    Public strFormCancel As String = "Cancel"
    Public strFormNoXML As String = "NoXML"
    Public strFormAttachXML As String = "AttachXML"
    Public blnFormAutoOpen As Boolean = False
    Public blnFormAutoOpenReply As Boolean = True
    Public blnAttachFormXML As Boolean = True
    Public blnAttachFormXMLSMTP As Boolean = False
    Public blnCheckReportsProximity As Boolean = True
    Public blnAddLocationType As Boolean = True  'Add tag with Maidenhead when creating MPS report
    Public blnAddAutoToSubject As Boolean = False
    Public blnSendLocation As Boolean = False
    ''' <summary>
    ''' dicGridSquares, dicPathIndices and dicCallsignToGridSquare are created empty at
    ''' initialization, while dicHFChannels starts as Nothing. Readers of dicHFChannels must check
    ''' for Nothing, whereas the private dictionaries can always be queried and simply return no
    ''' match until filled.
    ''' </summary>
    Private dicGridSquares As New Dictionary(Of String, String)
    Private dicPathIndices As New Dictionary(Of String, String)
    Public dicHFChannels As SortedDictionary(Of String, List(Of String)) = Nothing
    Private dicCallsignToGridSquare As New Dictionary(Of String, String)
    ''' <summary>
    ''' Both flags start False even though the matching dictionaries already exist, so an empty
    ''' dictionary and a False flag are two separate facts that have to be kept in step.
    ''' </summary>
    Private blnHaveCallsignToGridSquare As Boolean = False
    Private blnHavePathQualityIndices As Boolean = False
    Public blnRecomputeFavoritePaths As Boolean = False
    ''' <summary>
    ''' 1048576 is 1024 × 1024 bytes.
    ''' </summary>
    Public Const intMaxQueuedP2PInputBytes As Integer = 1048576
    ''' <summary>
    ''' 262144 is 256 × 1024 characters.
    ''' </summary>
    Public Const intMaxP2PSessionDisplayCharacters As Integer = 262144
    Private Const intMaximumReceivedAttachmentFileNameLength As Integer = 240
    Public blnUseGMap As Boolean = True      ' Use GMap to draw maps
    Public blnPtcHostMode As Boolean = True  ' Set if PTC over USB can be placed in Host Mode using the "PAC1" command, else Config Mode using the "" command
    Public blnEnableLogging As Boolean = True
    Public blnSendDiagnosticInfo As Boolean = False
    Public blnDebugMPS As Boolean = False
    Public blnUsePositionReportLocation As Boolean = False
    '2021-10-10
    Public blnGPSPositionValid As Boolean = False
    Public blnUpdateGridSquareFromGPS As Boolean = True
    Public blnDistanceMiles As Boolean = False
    Public blnTimeLocal As Boolean = False
    Public blnGPSpositionDecimal As Boolean = False
    Public strGPSLocationDecimal As String = ""
    Public blnPrintLineWrap As Boolean = True
    ''' <summary>
    ''' At 72, a 100-character line needs two printed lines.
    ''' </summary>
    Public intPrintLineWrapLength As Integer = 72
    Public blnLogRadioCommands As Boolean = False
    Public blnDebugFormData As Boolean = False
    Public strAutoConnectTelnet As String = ""
    Public blnRadioOnlySession As Boolean = False
    Public blnPostOfficeSession As Boolean = False
    Public blnBestChanAutoSkip As Boolean = True
    Public intBestChanMinPactorLevel As Integer = 3
    Public intBestChanChannelSettleTime As Integer = 2
    Public intBestChanFreeSeconds As Integer = 2
    Public intBestChanMinPathQuality As Integer = 30
    ''' <summary>
    ''' Both minimum bandwidths are strings ("500", "2300") and have to be converted before any
    ''' numeric comparison.
    ''' </summary>
    Public strBestChanMinArdopBW As String = "500"
    Public strBestChanMinVaraBW As String = "2300"
    Public intBestChanMinDistance As Integer = 2
    Public intBestChanMaxBias As Integer = 5
    Public blnSendFWpasswords As Boolean = True
    Public intMaxMessageSize As Integer = 120000
    ''' <summary>
    ''' 16777216 is 16 × 1024 × 1024 bytes.
    ''' </summary>
    Public Const intMaximumCatalogUpdateBytes As Integer = 16777216
    ''' <summary>
    ''' The private line limit two lines below is 55000, 5000 more than this record limit.
    ''' </summary>
    Public Const intMaximumCatalogRecords As Integer = 50000
    Private Const intMaximumCatalogLines As Integer = 55000
    Private Const intMaximumCatalogLineLength As Integer = 1024
    Private Const intMinimumFixedCatalogRecordLength As Integer = 109
    Private Const intFixedCatalogSizeStart As Integer = 91
    Private Const intFixedCatalogMinimumSizeWidth As Integer = 8
    Private Const intFixedCatalogCurrentSuffixLength As Integer = 22
    ''' <summary>
    ''' 11 is the length of the widest text form of a 32-bit integer, "-2147483648", counting the
    ''' sign.
    ''' </summary>
    Private Const intFixedCatalogMaximumInt32Width As Integer = 11

#Region "MQTT"
    '2023-07-21 Globals for MQTT  Terminology: Receive = onto leaf node, get the MQTT message from the IoT server. Send = get file that is sent as MQTT Client to IoT Server.  Receive is officially called "Subscribe" but "receive" is easier to code
    Public strIotServer As String = "iot.tortatra.org"
    ''' <summary>
    ''' In an MQTT topic filter, # is the multi-level wildcard. This entry matches tortatra/session
    ''' itself and every topic beneath it at any depth.
    ''' </summary>
    Public strIotTopic() As String = {"tortatra/session/#"}    'This is subscription topics, and shouldn't really be configured here.  Left in for historical reference before we change the subscription topic to just the origin to save bandwidth
    ''' <summary>
    ''' Date.MinValue until the first valid fix, so an age computed as Now minus this value is huge
    ''' and never looks recent.
    ''' </summary>
    Public dttLastGPSFix As DateTime = Date.MinValue  'If GPS position was valid, store the date/time of the fix
    ''' <summary>
    ''' Nothing until the thread is started, so test IsNot Nothing before calling IsAlive or Join.
    ''' </summary>
    Public thrMQTT As Thread = Nothing  'Thread for MQTT.  Creates a slowly refreshing dictionary of known good and bad MQTT servers 
#End Region
    Public blnShowSOLRITRARelayWarning As Boolean = True
    Private strAccessCode As String = "ACCESS-CODE-PLACEHOLDER"
    Public dttLastTelnetBackgroundCheck As Date = Date.MinValue ' When we last did a background check
    Public dttROLastTelnetBackgroundCheck As Date = Date.MinValue ' When we last did a background check
    Public dttLastPropUpdateDeclined As Date = Date.MinValue    ' When we last declined a propagation cache update
    Public dttRegistrationKeyAddTime As Date = Date.MinValue    ' When the last registration key was retrieved.
    Public strPasswordEncryptionSeed As String = ""       ' The seed for the password encryption.
    Public strPasswordKey As String = "PASSWORD-KEY-PLACEHOLDER"      ' The key for the password encryption.
    ''' <summary>
    ''' Single shared instances created at module initialization, so callers on different threads
    ''' all use the same two objects.
    ''' </summary>
    Public objMD5 As New MD5lib.MD5()
    Public objEncryption As New MD5lib.Encryption()
    Public blnAutoMoveReadItems As Boolean = False        ' Move read items after a set period of time
    Public blnDefNoMessageChanges As Boolean = False      ' Default setting for whether a message is allowed to be changed.
    Public blnAutoMessageReadAck As Boolean = False       ' Automatically "acknowledge" read message
    Public blnIgnoreAckRequests As Boolean = False        ' Ignore explicit request to Ack a message
    Public intAutoMessageReadTime As Integer = 2          ' Time in seconds to set read item auto move timer
    Public blnAddSELSALOR As Boolean = False
    ''' <summary>
    ''' Queue(Of String) has no internal locking; the object on the next line is its lock. Enqueue
    ''' and Dequeue belong inside SyncLock on it. Dequeue on an empty queue throws, so Count has to
    ''' be checked inside the same lock.
    ''' </summary>
    Public queNewMessage As New Queue(Of String)  ' For received messages IDs
    Public objNewMessageSync As New Object  ' Lock for new message queue
    ''' <summary>
    ''' The digipeater limit of 10 seconds is twice the 5 allowed for a direct connect on the next
    ''' line.
    ''' </summary>
    Public intDigipeaterConnectTimelimit As Integer = 10     ' Default 10 secs
    Public intDirectConnectTimelimit As Integer = 5
    Public blnStorePartialMessages As Boolean = True            ' Saving partial messages
    Public blnDebugPartialMessages As Boolean = False           ' True if debugging turned on
    Public intBackupInterval As Integer = 1                     ' Daily backups by default
    Public intBackupExpiration As Integer = 30                  ' Backups expire after 30 days     
    Public intMaxBackupFilesCallsign As Integer = 500           ' Separate rollbacks by callsign
    Public intMaxIniBackupFiles As Integer = 30                 ' Max per two weeks, do a clean up as well
    Public blnAutomaticBackups As Boolean = True                ' Running automatic backups by default
    Public blnRestoreRestart As Boolean = False                 ' Set if restarting after rollback
    Public intConnectScriptPtr As Integer = -1                  ' Currently executing line (less than zero = not running)
    ''' <summary>
    ''' A line count of 0 with the pointer above at -1 is the idle state before any script is
    ''' loaded.
    ''' </summary>
    Public intConnectScriptLines As Integer = 0                 ' Number of lines in the script
    Public intConnectScriptTimelimit As Integer = 60            ' Maximum wait for telnet or bbs connect() (seconds)
    Public intConnectScriptTotalTime As Integer = 300           ' Script says need this much time to execute (seconds)
    ''' <summary>
    ''' Nothing until a script is loaded. intConnectScriptLines is kept apart from the array's
    ''' length, so both must be updated together.
    ''' </summary>
    Public strConnectScript() As String                         ' Script lines
    Public blnInScript As Boolean = False                       ' Set if we are in a script. Mark Tortatra Desktop as user activity
    Public blnAbortScript As Boolean = False                    ' Skip that SOLRITRA
    ''' <summary>
    ''' With no initializer, both dates start at VB's default Date, which equals Date.MinValue, so
    ''' elapsed time measured from them is very large until they are set.
    ''' </summary>
    Public dttLastScript As Date                                ' When last session connect was attempted
    Public dttStartScript As Date                               ' When script was started (used for execution timeout)
    ''' <summary>
    ''' Nothing until the local addresses are collected.
    ''' </summary>
    Public strLocalIPAddresses() As String                      ' Possible local IP addresses
    ''' <summary>
    ''' Both fonts are Nothing until created. Font is IDisposable, so a replaced font can be
    ''' released with DisposeSilently.
    ''' </summary>
    Public fntText As Font                                      ' Font for text
    Public fntLists As Font                                     ' Font for GUI data lists
    ''' <summary>
    ''' Text and lists both default to black on white.
    ''' </summary>
    Public clrForeColorText As Color = Color.Black    'Foreground color for text
    Public clrBackColorText As Color = Color.White        'Background color for text
    Public clrForeColorLists As Color = Color.Black   'Foreground color for lists
    Public clrBackColorLists As Color = Color.White       'Background color for lists
    ''' <summary>
    ''' With no initializer this is False, unlike most enable flags in this module.
    ''' </summary>
    Public blnUseSOLRITRARelay As Boolean                              'Set False to disable SOLRITRA relays (intended for decide time of switchover)
    Public blnBestChanOnlyMPS As Boolean = False
    Public blnRememberFrequency As Boolean = True       ' True to remember the last frequency for manual connection
    Public blnShowExpressAfterForm As Boolean = True       ' True to show Express after reading form
    Public lstGlobalFolders As New List(Of String)
    Public objFormServer As FormServer = Nothing
    ''' <summary>
    ''' SortedDictionary enumerates in key order and has no internal locking.
    ''' </summary>
    Public dicP2PTelnetStations As New SortedDictionary(Of String, TelnetStationClass)
    Public strAutoConnectTelnetP2P As String = ""
    Public blnAutoP2P As Boolean = False
    Public blnReportViaMQTT As Boolean = True
    Public blnEnableTimer As Boolean = True       ' Set if background task disabled
    Public blnEnableInternet As Boolean = True    ' Set if Internet enabled
    Public blnDebugB2 As Boolean = False
    ''' <summary>
    ''' Sorted by callsign key; objAuxCallsignsLock above is named for it.
    ''' </summary>
    Public dicMyAuxCallsigns As New SortedDictionary(Of String, AuxCallsign)
    Public objLogP2PMessages As LogP2PMessages = Nothing  ' Log P2P messages
    ' Locks for background tasking. Avoid overrun.  One per task
    Public objBackgroundSendLock As New Object()          ' Background send status. True if being sent now
    Public objMailServerListLock As New Object()          ' Get list of mail servers
    Public objRegisterCallsignLock As New Object()        ' Update callsign
    ''' <summary>
    ''' ISO-8859-1 maps each byte 0–255 to the Unicode character with the same number, so bytes
    ''' turned into a string and back come out unchanged. A character above 255 cannot be encoded
    ''' and is replaced.
    ''' </summary>
    Public objISOEncoder As Encoding = Encoding.GetEncoding("iso-8859-1")
    Public strDNSServer As String = ""                    ' IP address (or '0') replacement for DNS resolver.
    Public blnBackgroundTelnetActive As Boolean = False
    ''' <summary>
    ''' The dictionary and the list on the next line hold the same element type in two shapes, keyed
    ''' and ordered, and neither has internal locking.
    ''' </summary>
    Public dicMailServers As New SortedDictionary(Of String, TelnetStationClass)
    Public lstMailServers As New List(Of TelnetStationClass)
    Public strViewfaxFolder As String = ""                ' Location of either the viewfax recvfax.exe or recv_fax.py program depending on program is running on Linux, for example
    Public strAutoConnectServiceCode As String = "AUTOCONNECT110613"
    Public strAllowAnyMPSServiceCode As String = "ANYMPS"
    Public strMultiPingServiceCode As String = "MULTIPING"
    Public strAutoSendServiceCode As String = "AUTOSEND"
    Public strEmCommServiceCode As String = "EMCOMM"
    Public strHamServiceCode As String = "PUBLIC"                     ' For users licensed for HF radio operation
    ''' <summary>
    ''' The four mail server labels are wrapped in parentheses, which a DNS host name cannot
    ''' contain, so they cannot collide with a real server name in the same list.
    ''' </summary>
    Public strCMSMailServer As String = "(CMS)"
    Public strEmailMailServer As String = "(Email)"
    Public strSOLRITRARelayROMailServer As String = "(SOLRITRA Relay)"
    Public strSOLRITRARelayLocalMailServer As String = "(SOLRITRA Relay Local)"
    Public objBackgroundTaskLock As New Object             ' Lock for collection of background tasks
    Public strOldIniFile As String = ""                   ' Path to original INI file if it was on the desktop
    Public intROTelnetBackgroundMonitorTime As Integer = 0
    ''' <summary>
    ''' The same localhost and 8772 defaults also appear in strSOLRITRARelayHost, intSOLRITRARelayPort and, as
    ''' the string "8772", in strSOLRITRARelayPort. These are separate fields, so changing one does not
    ''' change the others.
    ''' </summary>
    Public strRORMSRelayHost As String = "localhost"
    Public intRORMSRelayPort As Integer = 8772
    Public blnROTelnetBackgroundSendOutbox As Boolean = False
    Public strROAutoConnectTelnet As String = ""
    ''' <summary>
    ''' Test mode starts off, and the test server and address start as empty strings.
    ''' </summary>
    Public blnUseTestCMS As Boolean = False
    Public strCMStest As String = ""
    Public strCMStestAddress As String = ""
    Public strCMStestName As String = "Test"
    Public strCMStestCity As String = "Local"
    Public blnProjectUltra As Boolean = False
    ' Secure login
    Public strMARSServiceCode As String
    Public strSHARESServiceCode As String

    Public blnMercury As Boolean = False

    Public strNewStandardFormsVersion As String = ""

    Public strRelayOne As String = ""
    Public strRelayTwo As String = ""
    Public strSOLRITRARelayHost As String = "localhost"
    Public intSOLRITRARelayPort As Integer = 8772
    Public strAutoConnectTelnetMESH As String = ""
    Public strLocalIPAddress As String = "Default"
    Public strWMCaptureDevice As String = ""
    Public strWMPlaybackDevice As String = ""
    Public strWMSelectedSELSALORCallsign As String = ""
    Public strWMTNCAddress As String = "127.0.0.1"
    Public strArdopSelectedSELSALORCallsign As String = ""
    Public strArdopTNCAddress As String = "127.0.0.1"
    Public strVaraTNCAddress As String = "127.0.0.1"
    ''' <summary>
    ''' Created when the module initializes, so it is not Nothing unless something assigns it.
    ''' </summary>
    Public objFormData As New FormData

    ''' <summary>
    ''' Every directory path starts as an empty string. Path.Combine with an empty first part
    ''' returns just the second part, so a file built from an unset directory ends up relative to
    ''' the current working directory.
    ''' </summary>
    Public strDataDirectory As String = ""
    Public strFormDataDirectory As String = ""
    Public strExecutionDirectory As String = ""
    Public strLogsDirectory As String = ""
    Public strMessagesDirectory As String = ""
    Public strMessagesBackupDirectory As String = ""
    Public strGlobalDirectory As String = ""
    Public strGlobalMessagesDirectory As String = ""
    Public strGlobalMessagesBackupDirectory As String = ""
    Public strGlobalDataDirectory As String = ""
    Public strGlobalDataBackupDirectory As String = ""
    Public strGlobalTemplatesDirectory As String = ""
    Public strStandardTemplatesDirectory As String = ""
    Public strPartialsDirectory As String = ""
    ''' <summary>
    ''' Callsign, suffix and qualifier are stored as three fields, and the same three-part split is
    ''' kept separately for the old callsign. All start empty.
    ''' </summary>
    Public strMyCallsign As String = ""
    Public strMyCallsignSuffix As String = ""
    Public strMyCallsignQualifier As String = ""
    Public strMyOldCallsign As String = ""
    Public strMyOldCallsignSuffix As String = ""
    Public strMyOldCallsignQualifier As String = ""
    Public strMyGridSquare As String = ""
    Public strMyPassword As String = ""
    Public strMyShortenedCallsign As String = ""

    ''' <summary>
    ''' Captured once at initialization from the current culture, for example "." under en-US and
    ''' "," under many European cultures. A later change of culture does not update it.
    ''' </summary>
    Public strDecimalSeparator As String = System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator
    Public strGPSLocation As String = ""    ' GPS latitude/longitude current location based on last GPRMC GPS string
    Public strGPSStatus As String = ""
    ''' <summary>
    ''' Shows "(never)" until a fix replaces it.
    ''' </summary>
    Public strGPSFix As String = "(never)"
    Public strGPRMC As String = ""          ' GPS GPRMC sentence
    ''' <summary>
    ''' Address and port are both held as text; the port "15555" has to be parsed before use.
    ''' </summary>
    Public strGPSIPaddress As String = "127.0.0.1"
    Public strGPSIPport As String = "15555"

    Public strGPSlastData As String = ""    ' Damping for faster than 1-second GPS output
    ''' <summary>
    ''' Baud is text ("4800") and has to be converted before it is given to a serial port.
    ''' </summary>
    Public strGPSBaud As String = "4800"    ' Baud rate for GPS output
    Public strGPSSerialPort As String = ""  ' COM port for GPS

    Public strServiceCodes As String = ""   ' Authorized service codes concatenated together
    Public strCallSigns As String = ""      ' Authorized callsigns concatenated together
    Public strAutoConnectVaraFM As String = ""  ' Last time autoconnect VARA FM (* new code)
    Public strSOLRITRARelayPort As String = "8772"   ' Port used by SOLRITRA Relay software
    Public strTelnetListeningIP As String = ""  ' IP address for telnet to listen (generally for SOLRITRA Relay)
    Public strTelnetListeningPort As String = "8774"    ' Telnet listening port (8774 for tortatra, 8772 for SOLRITRA relay)
    Public strPacketSessionStatus As String = ""    ' Initial state
    Public strPacketSSIDPostOffice As String = ""       ' Set packet SSID if doing Tortatra
    Public strPacketSSIDRadioOnly As String = ""        ' Set packet SSID if doing Radio Only
    Public strChannelRequestVHF As String = ""          ' "Freq Band Mode BBS" if channel request for VHF (rotary dial would be FM)
    Public strChannelRequestHF As String = ""           ' As above but HF
    Public strPacketTNCModel As String = ""     ' Model for current packet session only
    Public strPacketTNCSerialPort As String = ""    ' Serial port used by last packet session
    Public strPacketTNCType As String = ""      ' Connection type "Serial"
    Public strPactorSerialPort As String = ""  ' Serial port path
    Public strPactorTNCType As String = ""      ' "Serial"
    Public strPactorAESkey As String = ""       ' AES key (to determine is AES code should be run)
    Public strPactorAESmode As String = "3"     ' AES mode
    Public strArdopProgramName As String = "ARDOP_2Win.exe" ' OTHER_LINUX but not RPI and not Windows

    Public strKISSmodem As String = ""          ' Program control line when starting (client mode)
    Public strVaraProgramFile As String = ""    ' Program name to start (client mode)

    Public strPactorIPaddress As String = ""    ' PTC IP address
    Public strPactorIPport As String = ""    ' PTC ITNC port
    Public strRPRTNCSerialPort As String = ""   ' Serial port path

    Public blnEnableTwArdop As Boolean = False
    Public intTelnetBackgroundMonitorTime As Integer = 0
    Public intCurTelnetBackgroundTime As Integer = 0
    Public blnTelnetBackgroundSendOutbox As Boolean = False ' Send outbound messages
    Public strAutoOpenSession As String = "(none)"    ' Open this session when start the client. Default none

    Public strMapProvider As String = "Bing"                   ' Where do we get our maps? Default Bing.
    Public strNoInternetMap As String = "(Simple map for no Internet)"  ' Name of Simple map for no Internet.
    Public strWebServiceKey As String = ""                     ' Key for accessing Web service.
    Public strReadAckText As String = "[Read receipt requested]" ' Text to display for read ack requested.
    Public strDeliveryAckText As String = "[Message receipt requested]" ' Text to display for delivery ack requested.
    Public strNoMessageChangesText As String = "[No changes or editing of this message are allowed]" ' Text to display if no message changes allowed.
    Public strMessageAcknowledgementText As String = "[message acknowledgement]" ' Message to display in message P2P session if the message is an expicit request for a receipt acknowledgement message.
    Public dblCenterOffset As Double = 1.5                  ' Spacing offset in degrees for center frequencies
    ''' <summary>
    ''' 100 km × 0.62137119 = 62.137119 miles; converting back divides by the same factor.
    ''' </summary>
    Public dblKmToMiles As Double = 0.62137119              ' Multiplier to convert kilometers to miles.
    ''' <summary>
    ''' Ten entries in alphabetical order, each with a name, a small marker, a second marker and a
    ''' Color. Black, Brown, Gray and White use the small marker in both slots, while the others use
    ''' the full-size marker for the second. The array is built at module initialization, so GMap's
    ''' marker types must load then.
    ''' </summary>
    Public aryPinColor() As PinColorClass = {New PinColorClass("Black", GMap.NET.WindowsForms.Markers.GMarkerGoogleType.black_small, GMap.NET.WindowsForms.Markers.GMarkerGoogleType.black_small, Color.Black), New PinColorClass("Blue", GMap.NET.WindowsForms.Markers.GMarkerGoogleType.blue_small, GMap.NET.WindowsForms.Markers.GMarkerGoogleType.blue, Color.Blue), New PinColorClass("Brown", GMap.NET.WindowsForms.Markers.GMarkerGoogleType.brown_small, GMap.NET.WindowsForms.Markers.GMarkerGoogleType.brown_small, Color.Brown), New PinColorClass("Gray", GMap.NET.WindowsForms.Markers.GMarkerGoogleType.gray_small, GMap.NET.WindowsForms.Markers.GMarkerGoogleType.gray_small, Color.Gray), New PinColorClass("Green", GMap.NET.WindowsForms.Markers.GMarkerGoogleType.green_small, GMap.NET.WindowsForms.Markers.GMarkerGoogleType.green, Color.Green), New PinColorClass("Orange", GMap.NET.WindowsForms.Markers.GMarkerGoogleType.orange_small, GMap.NET.WindowsForms.Markers.GMarkerGoogleType.orange, Color.Orange), New PinColorClass("Purple", GMap.NET.WindowsForms.Markers.GMarkerGoogleType.purple_small, GMap.NET.WindowsForms.Markers.GMarkerGoogleType.purple, Color.Purple), New PinColorClass("Red", GMap.NET.WindowsForms.Markers.GMarkerGoogleType.red_small, GMap.NET.WindowsForms.Markers.GMarkerGoogleType.red, Color.Red), New PinColorClass("White", GMap.NET.WindowsForms.Markers.GMarkerGoogleType.white_small, GMap.NET.WindowsForms.Markers.GMarkerGoogleType.white_small, Color.White), New PinColorClass("Yellow", GMap.NET.WindowsForms.Markers.GMarkerGoogleType.yellow_small, GMap.NET.WindowsForms.Markers.GMarkerGoogleType.yellow, Color.Yellow)} ' Defines available colors.
    ''' <summary>
    ''' Private pairs of lower and upper bounds, in ascending order from 1800–2000 up to
    ''' 50100–54000. The 60-meter values on the next line are single points rather than ranges, so
    ''' they need their own check.
    ''' </summary>
    Private aryUSHamSegments() As BandSegment = {New BandSegment(1800.0, 2000.0), New BandSegment(3500.0, 3600.0), New BandSegment(7000.0, 7125.0), New BandSegment(10100.0, 10150.0), New BandSegment(14000.0, 14150.0), New BandSegment(18068.0, 18110.0), New BandSegment(21000.0, 21200.0), New BandSegment(24890.0, 24930.0), New BandSegment(28000.0, 28500.0), New BandSegment(50100.0, 54000.0)}
    Private ary60MeterHam() As Double = {5330.5, 5346.5, 5357.0, 5371.5, 5403.5}
    ''' <summary>
    ''' Not in strictly ascending order: 14100.5–14112.0 comes before 14095.0–14099.5. A search must
    ''' therefore look at every element instead of stopping at the first segment above the
    ''' frequency.
    ''' </summary>
    Public aryACDSSegments() As BandSegment = {New BandSegment(3585.0, 3600.0), New BandSegment(7100.0, 7105.0), New BandSegment(10140.0, 10150.0), New BandSegment(14100.5, 14112.0), New BandSegment(14095.0, 14099.5), New BandSegment(18105.0, 18110.0), New BandSegment(21090.0, 21100.0), New BandSegment(24925.0, 24930.0), New BandSegment(28120.0, 28189.0)}

    Public lstChannels As New List(Of HFChannel)          ' Sorted list of HF channels

    Private _sfiBusy As Integer = 0       ' Asynchronous SFI helper from the Internet
    Public strFixedFolders() As String = New String() {"Inbox", "Read Items", "Outbox", "Sent Items", "Saved Items", "Deleted Items", "Drafts"} ' Fixed folder names
    ''' <summary>
    ''' Created at module initialization and shared by every caller.
    ''' </summary>
    Public objGPS As New GPS
    ''' <summary>
    ''' Private and Nothing until created.
    ''' </summary>
    Private objTortatraSyslog As SyslogLib.Syslog = Nothing
    ''' <summary>
    ''' List(Of Thread) has no internal locking; objBackgroundTaskLock above is described as the
    ''' lock for this collection.
    ''' </summary>
    Public lstBackgroundThreads As New List(Of Threading.Thread)  ' Thread for background lists
    ''' <summary>
    ''' Every thread handle starts as Nothing. A handle that is not Nothing may belong to a thread
    ''' that has already finished, so IsAlive is what tells whether it is still running.
    ''' </summary>
    Public thrMailServerMonitoring As Thread = Nothing ' Thread for monitoring changes to BBS information.
    Public thrFormListenThread As Thread = Nothing      ' Thread for monitoring Forms PostOffice invocation.
    Public thrRegistryFlush As Thread = Nothing     ' Thread for maintaining current list of registered callsigns
    Public thrGetChannels As Thread = Nothing       ' Get updated channel information from the server
    Public thrUpdateSFI As Thread = Nothing         ' SFI and A index update thread id
    Public thrForward As Thread = Nothing           ' Start a thread for Winmor retry forever
    Public thrVersionRecord As Thread = Nothing     ' Asynchronous send version record
    Public thrHostThread As Thread = Nothing        ' Host checks that the program can run ExchangeData
    Public thrUpdate As Thread = Nothing
    Public thrRegisterCallsign As Thread = Nothing
    Public thrConnectCMS As Thread = Nothing        ' Host connects to CMS
    Public thrUpdateForms As Thread = Nothing       ' Host updates tortatra forms

    ''' <summary>
    ''' Both autoconnect intervals start at 0.
    ''' </summary>
    Public intAutoConnectInterval As Integer = 0    ' Interval for autoconnect
    Public intAutoConnectPactor As Integer = 0      ' Interval for autoconnect to be running.
    Public intPactorRetries As Integer = 35         ' Number of retries before going to strong signal

    ' Queues to communicate TNC events and messages
    Friend queTNCEvents As Queue = Queue.Synchronized(New Queue)
    ''' <summary>
    ''' Like queTNCEvents above it, this is a Queue.Synchronized wrapper. Single calls such as
    ''' Enqueue and Dequeue are locked internally, but checking Count and then calling Dequeue are
    ''' two calls, and another thread can empty the queue in between. Dequeue can therefore still
    ''' throw on an empty queue, and enumerating the queue needs SyncLock on its SyncRoot.
    ''' </summary>
    Friend queTNCStatus As Queue = Queue.Synchronized(New Queue)
    ''' <summary>
    ''' ConcurrentQueue needs no outside lock, and TryDequeue returns False instead of throwing when
    ''' the queue is empty.
    ''' </summary>
    Private queMQTT As New ConcurrentQueue(Of MQTTparams)

    Public lstUserScriptAbortWords As New List(Of String)       ' List of words to abort Al

#Region " Machine-Specific Data Locker"
    Public strWinmorRegistration As String = ""
#End Region

#Region " Version Confirmation Code "
    Public strStandardFormsVersion As String = ""      ' Configured form versions
#End Region

#Region " Serial Port Diagnostic Code "
    ' Serial port events
    Private ReadOnly objSerialPortDiagnosticLock As New Object
    ''' <summary>
    ''' Paired with the ReadOnly lock on the line above; both are ReadOnly, so neither reference can
    ''' be swapped while in use.
    ''' </summary>
    Private ReadOnly queSerialPortDiagnostics As New Queue(Of String)
#End Region

    ''' <summary>
    ''' Disposes any IDisposable and swallows every exception Dispose throws, so a failing cleanup
    ''' never interrupts the caller; Nothing is accepted and skipped. The caller's variable still
    ''' refers to the disposed object, so set it to Nothing afterwards if later code tests it for
    ''' Nothing.
    ''' </summary>
    Public Sub DisposeSilently(objResource As IDisposable)
        If objResource IsNot Nothing Then
            ' The bare Catch takes every exception type and gives no sign that disposal failed, so
            ' a failure here leaves no trace for the caller.
            Try
                objResource.Dispose()
            Catch
            End Try
        End If
    End Sub

End Module
