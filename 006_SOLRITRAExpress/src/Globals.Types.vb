Imports System.IO
Imports System.Net.Mail
Imports System.Runtime.InteropServices

Imports TortatraInterop

Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Runtime.Remoting.Contexts
Imports System.Web
Imports Ionic.Zip
Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports System.ServiceModel.Security
Imports TortatraServiceClasses
Imports System.Security.Permissions
Imports System.Threading
Imports System.CodeDom
Imports System.Data.Common

Partial Public Module Globals

    ''' <summary>
    ''' A Structure, so assigning or passing a VHFChannel copies all seven fields, and changing the
    ''' copy leaves the original unchanged; the Dim fields are public, and a new value starts with
    ''' Nothing strings and zero numbers.
    ''' </summary>
    Public Structure VHFChannel
        Dim Callsign As String
        Dim Frequency As Integer
        Dim Mode As String
        Dim Baud As String
        Dim GridSquare As String
        Dim Range As Integer
        Dim Bearing As Integer
    End Structure

    ''' <summary>
    ''' A reference type, unlike VHFChannel, so lists and queue entries that hold the same HFChannel
    ''' all see changes made through any of them.
    ''' </summary>
    Public Class HFChannel
        Public Callsign As String
        Public Frequency As Integer             ' in Hz
        Public Mode As String                   ' Human-readable
        Public ModeCode As Integer
        Public BandWidth As Integer
        Public GridSquare As String
        Public Range As Integer
        Public Bearing As Integer

        ''' <summary>
        ''' These four have no initializer and the constructor sets only two of them, so
        ''' PathReliability and PathQuality start at 0.
        ''' </summary>
        Public PathReliability As Integer
        Public PathQuality As Integer
        Public ChannelIndex As Integer
        Public SortOrder As Integer

        ''' <summary>
        ''' Only Callsign among the strings gets a value here; Mode and GridSquare stay Nothing
        ''' until assigned, so string calls on them need a Nothing check.
        ''' </summary>
        Public Sub New()
            Callsign = ""
            Frequency = 0
            ChannelIndex = 0
            SortOrder = 0
        End Sub

    End Class

    ' Structured argument for background thread that starts a new radio session and connects to CMS
    Private Class ConnectCMSArgs
        Public strCaller As String
        Public strHostAddress As String
        Public intPort As Integer
        Public blnSSL As Boolean
        Public intTimeout As Integer
        Public objCMSConnection As TortatraInterop.Enumerations.CMSconnection
        ''' <summary>
        ''' Starts False for every new argument object.
        ''' </summary>
        Public blnConnectionPending As Boolean = False
    End Class

    ' Specifies a file to be loaded into the FileViewer dialog
    Public Class FileDescriptor
        Public FullPath As String = ""              ' full path to file
        Public Name As String = ""                  ' file name
        Public Type As String = ""                  ' file type
        Public Text As String = ""                  ' text to display in tree
        Public Folder As Boolean = False            ' is a folder

        ''' <summary>
        ''' Created empty for every descriptor, so children can be added without a Nothing check; a
        ''' folder's descriptor holds its children here, and these can hold their own, forming the
        ''' tree.
        ''' </summary>
        Public lstFiles As New List(Of FileDescriptor)
    End Class

    ' Proposed inbound message, pending Y/N response
    Public Class PendingInboundProposal
        Public strRecipient As String
        Public strMessageID As String
        ''' <summary>
        ''' Held as text, so comparing sizes needs a numeric conversion first.
        ''' </summary>
        Public strMessageSize As String
        Public strFrom As String
        Public strSubject As String
        ''' <summary>
        ''' Defaults to "Y", so a proposal that is never answered keeps that response.
        ''' </summary>
        Public strResponse As String = "Y"
    End Class

    ' An autopoll queue entry
    Public Class AutoPollEntry
        Public strCallsign As String
        Public strFrequency As String
        Public blnRadioOnly As Boolean
        Public intInterval As Integer           ' poll frequency in minutes
        Public intNumTries As Integer = 0       ' attempts
        Public intNumConnections As Integer = 0 ' successes
        ''' <summary>
        ''' Date.MinValue, the earliest representable date, stands for no attempt or success yet.
        ''' </summary>
        Public dttLastTry As Date = Date.MinValue
        Public dttLastSuccess As Date = Date.MinValue
        ''' <summary>
        ''' Starts at Date.MaxValue, which sorts after every real time until a retry is scheduled.
        ''' </summary>
        Public dttNextRetry As Date = Date.MaxValue

        Public strCurrentCallsign As String     ' in case different from original
        Public intFrequency As Integer          ' in Hz when connected, -1 otherwise
    End Class

    Public Enum BusyState
        ''' <summary>
        ''' First member, value 0, so a new BusyState field is Unknown.
        ''' </summary>
        Unknown
        Busy
        Free
    End Enum

    Public Enum ChannelSkipState
        ''' <summary>
        ''' Idle has value 0, matching the explicit initializer on AutoConnectEntry.
        ''' </summary>
        Idle
        Waiting
        Checking
    End Enum

    Public Class AutoConnectEntry
        ''' <summary>
        ''' Nothing until a channel is assigned, so it must be checked before use.
        ''' </summary>
        Public objChan As HFChannel = Nothing
        Public blnRadioOnly As Boolean
        Public enmChannelSkipState As ChannelSkipState = ChannelSkipState.Idle
        Public enmLastBusyState As BusyState = BusyState.Unknown
        Public blnChannelBusy As Boolean = False
        ''' <summary>
        ''' No initializer, so this starts at Date.MinValue.
        ''' </summary>
        Public dttChannelSkip As Date               ' scan time
        Public blnConnected As Boolean = False      ' true if connected
    End Class

    ' Channel Statistics, for adaptive frequency sorting
    Public Class ChannelStats
        Public strCallsign As String = ""
        Public intFrequency As Integer = 0

        Public intNumBusy As Integer = 0
        Public intNumFail As Integer = 0
        Public intNumSuccess As Integer = 0
        Public dblConnectionSpeed As Double = 0
        ''' <summary>
        ''' The count and total together give a mean: four readings summing 36 give 9. With a count
        ''' of 0 the Double division yields NaN or infinity rather than an exception, so the count
        ''' is checked first.
        ''' </summary>
        Public intSNRcount As Integer = 0
        Public dblSNRtotal As Double = 0

        Public dttLastCall As Date = Date.MinValue
        Public dttLastSuccess As Date = Date.MinValue
        Public dttFirstFail As Date = Date.MinValue
        Public dttLastFail As Date = Date.MinValue
    End Class

    ' Serialized params to be sent to MQTT
    Public Class MQTTparams
        Public strTopic As String
        Public strJson As String

        ''' <summary>
        ''' Starts at 0 for each new set of parameters.
        ''' </summary>
        Public intRetryCount As Integer = 0
    End Class

    ' Specification for a message to be exported
    Public Class ExportMessage
        Public strMessageId As String
        Public strFolder As String
        Public strFolderType As String
        Public dttDate As Date
    End Class

    ' Used to control message archiving
    Public Class ArchiveControl
        ''' <summary>
        ''' Neither date has an initializer, so both start at Date.MinValue until set.
        ''' </summary>
        Public dttOldDate As Date                           ' earliest date to export
        Public dttNewDate As Date                           ' latest date to export
        Public blnLimitOld As Boolean = False               ' true to limit message export to X days ago or older
        Public blnLimitNew As Boolean = False               ' true to limit message export to X days ago or newer
        Public blnIncludeDeleted As Boolean = False         ' True to export deleted messages
        Public blnDeleteAfterArchive As Boolean = False     ' true to delete after archiving
    End Class

    ' Used to hold parameters of new Find Message search, for "Find again"
    Public Class FindMessageClass
        Public strText As String = ""
        ''' <summary>
        ''' A new search defaults to empty text in the Subject field.
        ''' </summary>
        Public enmFindField As FindMessageField = FindMessageField.FindFieldSubject
    End Class

    Public Enum FindMessageField
        ''' <summary>
        ''' Numbering starts at 1, so MessageID is 2 and Body is 6, and a zero value matches no
        ''' member.
        ''' </summary>
        FindFieldSubject = 1
        FindFieldMessageID
        FindFieldSource
        FindFieldSender
        FindFieldRecipient
        FindFieldBody
    End Enum

    Public Enum SessionType
        ''' <summary>
        ''' Values run CMS 1, P2P 2, RadioOnly 3, PostOffice 4. TelnetStationType gives PostOffice
        ''' 2, so the two enums cannot be converted by number.
        ''' </summary>
        CMS = 1
        P2P
        RadioOnly
        PostOffice
    End Enum

    Public Enum TelnetStationType
        Undefined = 0
        CMS = 1
        PostOffice = 2
        TelnetP2P = 3
        SOLRITRARelay = 4
    End Enum

    Public Enum ServiceType
        ''' <summary>
        ''' Values start at 0, so Amateur is the default.
        ''' </summary>
        Amateur
        MaritimeMobile
        EMCOMM
        MARS
    End Enum

    Public Enum MuxState
        ''' <summary>
        ''' Unknown is 0 and is the default for an unset field.
        ''' </summary>
        Unknown             ' Unknown or error condition
        Aux1                ' AUX #1
        Aux2                ' AUX #2
        InternalUSB         ' Internal USB port (e.g., SignaLink)
        Mic                 ' Microphone
        MicPlusAux1         ' Microphone + AUX1
        MicPlusAux2         ' Microphone + AUX2
        MicPlusUSB          ' Microphone + internal USB port
        LAN                 ' LAN
        Other               ' should not occur
    End Enum

    Public Enum LocationSource
        ''' <summary>
        ''' Starts at 1, so a zero default is not any named member.
        ''' </summary>
        Unspecified = 1
        FormEntry           ' Entered in form
        GPS                 ' From GPS
        Specified           ' from mouse click
        GridSquare          ' From Grid square
        AddressLookup       ' from address lookup
    End Enum

    ' Used to specify color (and where pins are stored)
    Public Class PinColorClass
        Public strColor As String
        Public objSmallPin As GMap.NET.WindowsForms.Markers.GMarkerGoogleType
        Public objLargePin As GMap.NET.WindowsForms.Markers.GMarkerGoogleType
        ''' <summary>
        ''' A System.Drawing.Color structure, despite the enm prefix.
        ''' </summary>
        Public enmColor As System.Drawing.Color

        Public Sub New(strColorArg As String, objSmallPinArg As GMap.NET.WindowsForms.Markers.GMarkerGoogleType, objLargePinArg As GMap.NET.WindowsForms.Markers.GMarkerGoogleType, enmColorArg As System.Drawing.Color)
            strColor = strColorArg
            objSmallPin = objSmallPinArg
            objLargePin = objLargePinArg
            enmColor = enmColorArg
        End Sub
    End Class

    Public Class BandSegment
        Public dblLower As Double
        Public dblUpper As Double
        ''' <summary>
        ''' The constructor stores both bounds as given and does not check that the lower bound is
        ''' below the upper.
        ''' </summary>
        Public Sub New(dblLowerArg As Double, dblUpperArg As Double)
            dblLower = dblLowerArg
            dblUpper = dblUpperArg
        End Sub
    End Class

    Public Enum YesNoUnknown
        ''' <summary>
        ''' Unknown is 0 and is the default.
        ''' </summary>
        Unknown
        Yes
        No
    End Enum

    Public Enum HFAutoPolling
        ''' <summary>
        ''' Each member has an explicit number, so its value stays fixed even if members are
        ''' reordered.
        ''' </summary>
        Disabled = 0
        EnabledAlways = 1
        EnabledIfNoInternet = 2
    End Enum

    Public Enum MsgTransferState
        ''' <summary>
        ''' Idle is 0, so a new field starts Idle.
        ''' </summary>
        Idle = 0
        Receiving
        Sending
    End Enum

End Module
