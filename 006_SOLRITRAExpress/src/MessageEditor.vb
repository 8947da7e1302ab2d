Option Compare Text
Option Explicit On
Option Strict On

Imports System.IO.Compression
Imports NetSpell.SpellChecker
Imports TortatraClient
Imports System.Collections.Generic

''' <summary>
''' The editor form behind new messages, replies, reply-all, forwards, acknowledgements and draft
''' edits. Each public entry point (NewMessage, ReplyToSender, ReplyToAll, ForwardMessage,
''' AcknowledgeReceipt, EditMessage) fills the fields and mode flags before the form is shown. Load
''' then settles the route type, senders and default template. NewPost validates the header, groups
''' recipients by server and saves one message per server.
''' </summary>
Public Class MessageEditor
    ''' <summary>
    ''' Reused across spell-check runs. Its event handlers are attached in Load and detached in
    ''' FormClosing, and its ignore options are read from and written back to the "Spell" INI
    ''' section.
    ''' </summary>
    Private SpellChecker As Spelling = New Spelling()
    ''' <summary>
    ''' Rebuilt from the To box by ProcessToAddresses. After a rebuild the last token is empty,
    ''' because every kept address is written with a trailing ";".
    ''' </summary>
    Private strToAddressTokens() As String ' holds address tokens seperated by ";"
    ''' <summary>
    ''' Rebuilt by ProcessCcAddresses the same way, or set to an empty array when the Cc box is
    ''' blank.
    ''' </summary>
    Private strCcAddressTokens() As String ' holds address tokens seperated by ";"
    ''' <summary>
    ''' Filled by EditMessage, ForwardMessage, AttachFile and the AttachmentsList dialog.
    ''' PostMessage copies it into every per-server message, filtering out form data for
    ''' all-Internet recipients.
    ''' </summary>
    Dim lstAttachments As New List(Of Attachment)() ' list that holds the attached files for the messages
    ''' <summary>
    ''' Also passed to AttachmentsList.View. The database copy with this ID is removed after NewPost
    ''' posts successfully.
    ''' </summary>
    Dim strOriginalMessageId As String ' Holds the original message ID when loading a message to be edited
    ''' <summary>
    ''' Set from the original message, a template or CheckRouteType. When True, Cc is disabled,
    ''' Internet addresses are rejected, and SplitAddresses puts each recipient in its own "P2P:"
    ''' server bucket.
    ''' </summary>
    Private blnPeerToPeerMessage As Boolean ' true if the message is P2P
    ''' <summary>
    ''' Kept in step with strRoutingFlag "R" by CheckRouteType. When True, PostMessage may append
    ''' /auto/ to the subject and mnuPost_Click runs the MPS check.
    ''' </summary>
    Private blnRadioOnly As Boolean = False 'true if this should be sent using NBFM SOLRITRA (only)
    ''' <summary>
    ''' Kept in step with strRoutingFlag "L" by CheckRouteType. When True, Internet addresses and
    ''' QTH destinations are refused.
    ''' </summary>
    Private blnPostOffice As Boolean = False 'true if this should be sent as a post office message
    ''' <summary>
    ''' Only "Outbox" and "Drafts" matter here. For those folders FormClosing re-posts non-empty
    ''' content to the same folder, because EditMessage has already deleted the stored copy.
    ''' </summary>
    Private strFolderName As String    ' Holds original mail folder
    ''' <summary>
    ''' PostMessage copies this into the outgoing Message and then clears it, so when recipients
    ''' split across servers only the first posted message carries it. A non-empty value also locks
    ''' the receipt checkbox in Load.
    ''' </summary>
    Dim strAcknowledgeID As String ' The MessageID to be acknowledged when posting
    Dim strMessageID As String

    ''' <summary>
    ''' Set by SetupTemplate, which also closes the editor when ReadTemplate fails.
    ''' </summary>
    Dim blnAbortMessage As Boolean = False ' Indicates a new message from a template contains too many errors to process, so get rid of it.

    ' these variables pertain to replies or forwards of received messages - used to populate template fields
    Dim strSender As String = "" ' the calling sender
    ''' <summary>
    ''' Message ID of the received message being answered. It is set only by the reply entry points.
    ''' SetUpSenders uses it to pick the reply sender from the original MIME, and SetupTemplate
    ''' passes it to the template.
    ''' </summary>
    Dim strOriginalID As String = ""
    ''' <summary>
    ''' This field and the strOriginal fields below are captured by ReplyToSender, ReplyToAll,
    ''' AcknowledgeReceipt and ForwardMessage. SetupTemplate passes them unchanged to the template
    ''' reader as the received-message fields.
    ''' </summary>
    Dim strOriginalSubject As String = ""
    Dim strOriginalSender As String = ""
    Dim strOriginalDate As String = ""
    Dim strOriginalDTG As String = ""
    ''' <summary>
    ''' The UTC date and time strings carry a "Z" suffix. They are formatted from MessageDate
    ''' directly, while the local pair below uses ToLocalTime first.
    ''' </summary>
    Dim strOriginalUtcDate As String = ""
    Dim strOriginalUtcTime As String = ""
    Dim strOriginalLocalDate As String = ""
    Dim strOriginalLocalTime As String = ""
    Dim strOriginalSize As String = ""
    Dim strOriginalAttachmentCount As String = ""
    Dim strOriginalBody As String = ""
    ''' <summary>
    ''' Text of the first SOLRITRA_Express_Form_*.xml attachment of the original message, or "" when it
    ''' has none. It is the source for the reply-template lookup.
    ''' </summary>
    Dim strOriginalXML As String = ""
    ''' <summary>
    ''' Taken from the original form's reply_template parameter. When non-empty it is handed to
    ''' InitializeMessageBody as the template to apply on Load, and it suppresses the INI default
    ''' template.
    ''' </summary>
    Dim strReplyTemplate As String = ""
    Dim strInitialTemplate As String = ""

    ''' <summary>
    ''' The mode flags are set by the public entry points before Show or ShowDialog. Load,
    ''' InitializeMessageBody, SetupTemplate and NewPost branch on them, so they must be in place
    ''' before the form appears.
    ''' </summary>
    Dim blnIsReply As Boolean = False
    Dim blnIsReplyAll As Boolean = False
    Dim blnIsForward As Boolean = False
    Dim blnIsAcknowledgement As Boolean = False
    Dim blnIsEdit As Boolean = False
    ''' <summary>
    ''' Locks body and subject. InitializeMessageBody and ParseTemplate only OR new reasons into it,
    ''' so a template cannot unlock a message that is already locked.
    ''' </summary>
    Dim blnNoChangeAllowed As Boolean = False

    ''' <summary>
    ''' The default template is applied at the end of Load when it is enabled and non-empty.
    ''' InitializeMessageBody sets it either from an explicit template (such as a reply template) or
    ''' from the per-callsign INI settings.
    ''' </summary>
    Dim blnEnableDefaultTemplate As Boolean = False
    Dim strDefaultTemplate As String = ""

    ''' <summary>
    ''' "C", "R" or "L" as set by CheckRouteType. For replies, forwards and edits it is read from
    ''' the original message, and PostMessage writes it into the outgoing Message.
    ''' </summary>
    Dim strRoutingFlag As String = ""

    ''' <summary>
    ''' Step counter for the no-change banner. -1 means idle, Load sets 0 to start the sequence, and
    ''' Timer1_Tick counts it up to 30 and then back to -1.
    ''' </summary>
    Dim intLblStatus As Integer = -1
    ''' <summary>
    ''' Set at the start of FormClosing so that the reply and acknowledgement entry points, spell
    ''' check and template selection return early instead of driving a closing form.
    ''' </summary>
    Dim blnFormClosing As Boolean = False

    ''' <summary>
    ''' Maps a server key to its recipient lists. NewPost rebuilds it on each post and sets it back
    ''' to Nothing afterwards; SplitAddresses requires it to exist.
    ''' </summary>
    Dim dicServers As Dictionary(Of String, ServerMessageLists)

    ''' <summary>
    ''' To and Cc lists for one server bucket. Both start empty so SplitAddresses can append without
    ''' null checks. NewPost may find the To list empty when a server received only Cc recipients.
    ''' </summary>
    Private Class ServerMessageLists
        Public lstToAddresses As List(Of String)
        Public lstCcAddresses As List(Of String)

        Public Sub New()
            lstToAddresses = New List(Of String)
            lstCcAddresses = New List(Of String)
        End Sub
    End Class

    ' Recipient limits:
    '    Total: If exceeded, reject the message; if not, prompt for confirmation
    '    Receipt: If exceeded, reject the message; if not, prompt for confirmation
    '    Each if exceeded, reject the message.
    ' SHARES service code (FT25,FT50,FT026,FT050(, plus their test equivalents (PT25, PT50, PT026, PT050)):
    '    Total: No limit
    '    Receipt: No limit
    '    Radio-only total: No limit
    '    Radio-only receipt: No limit
    Dim aryNoCC() As String = {"QTH", "SYSTEM", "INQUIRY", "TEST"}
    ''' <summary>
    ''' The Max values are prompt thresholds checked for every sender. The Stop values are hard
    ''' limits in CheckNumRecipients, checked only when the service code is not a SHARES code. Every
    ''' comparison is strictly greater-than, so exactly 300 recipients draws no prompt.
    ''' </summary>
    Dim intMaxRecipTotal As Integer = 300
    Dim intMaxRecipReceipt As Integer = 50
    Dim intMaxRecipRadioOnly As Integer = 20
    Dim intMaxRecipROReceipt As Integer = 10
    Dim intStopRecipTotal As Integer = 500
    Dim intStopRecipReceipt As Integer = 100
    Dim intStopRecipRadioOnly As Integer = 40
    Dim intStopRecipROReceipt As Integer = 20

    ''' <summary>
    ''' Create a new message editor
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Starts as a Tortatra-routed message; the entry points and templates change this before
        ' Load runs.
        blnPeerToPeerMessage = False

        ' Add any initialization after the InitializeComponent() call.
        intMessageEditOpen += 1


    End Sub

    ''' <summary>
    ''' Opens the attachment dialog on the shared list, then rebuilds the read-only attachment box
    ''' from whatever the dialog left in the list. Removals made in the dialog therefore show up
    ''' here.
    ''' </summary>
    Private Sub Attachments()
        Dim attachmentList As New AttachmentsList()
        ' Adding is offered only when the message is editable, and the last argument allows
        ' deletion under the same condition.
        attachmentList.View(strOriginalMessageId, lstAttachments, AllowAddAttachments(strOriginalMessageId), Not blnNoChangeAllowed)

        txtAttachments.Clear()
        For Each stcAttachment As Attachment In lstAttachments
            txtAttachments.AppendText(stcAttachment.FileName & "; ")
        Next

    End Sub

    Private Function AllowAddAttachments(ByVal strMessageId As String) As Boolean
        ' Callback for AttachmentsList.View(); indicate if the message editor is capable of
        ' displaying the FileNewAttachment menu option.  The delete command is a function
        ' of the editor data entry fields set for edit mode.

        If blnNoChangeAllowed Then

            ' Both branches return False, so the whole result is simply Not blnNoChangeAllowed.
            If blnIsForward Or blnIsReply Or blnIsReplyAll Then
                Return False
            End If

            Return False
        Else
            Return True
        End If

    End Function

    ''' <summary>
    ''' Runs after an entry point has loaded the fields and flags, so it fills in only what they
    ''' left open. The order is: window geometry, lock banner, route type for new messages, senders,
    ''' spell options, focus, default CC, and finally the default template.
    ''' </summary>
    Private Sub MessageEditor_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load


        ' Window bounds saved by FormClosing while the window was in normal state. The defaults of
        ' 100,100 and 600x600 apply the first time.
        Me.Top = objINIFile.GetInteger("Message Editor", "Top", 100)
        Me.Left = objINIFile.GetInteger("Message Editor", "Left", 100)
        Me.Width = objINIFile.GetInteger("Message Editor", "Width", 600)
        Me.Height = objINIFile.GetInteger("Message Editor", "Height", 600)


        ' Senders?    
        mnuSenders.Visible = (blnIsAcknowledgement Or blnIsForward Or blnIsReply Or blnIsReplyAll)

        ' Setup edit permissions
        txtMessageBody.ReadOnly = blnNoChangeAllowed
        txtSubject.ReadOnly = blnNoChangeAllowed


        ' Starts the banner animation. Timer1 has no interval set in the designer, so the Windows
        ' Forms default of 100 ms applies and the sequence lasts about three seconds.
        If blnNoChangeAllowed = True Then
            lblEditStatus.Text = "(No changes or editing of this message are allowed)"
            intLblStatus = 0
            Timer1.Start()
        End If


        ' An acknowledgement may not itself request a receipt.
        If strAcknowledgeID <> "" Then
            chkRequestReadAck.Checked = False
            chkRequestReadAck.Enabled = False
        End If

        SetTextFontAndColors(txtMessageBody, True)
        SetTextFontAndColors(txtToAddresses, True)
        SetTextFontAndColors(txtCcAddresses, True)
        SetTextFontAndColors(txtSubject, True)
        SetTextFontAndColors(txtAttachments, False)

        ' Replies, forwards and edits already set the route from the original message in their
        ' entry point, so neither the INI default nor SetRouteType is reapplied for them.
        If blnIsReply Or blnIsReplyAll Or blnIsForward Or blnIsEdit Then GoTo SkipRouteType

        If blnPeerToPeerMessage Then
            cmbRouteType.Text = "Peer-to-Peer Message"
        ElseIf Not (blnIsReply Or blnIsReplyAll Or blnIsAcknowledgement) Then

            ' The per-callsign default is "R" for radio-only, "L" for post office and "P" for
            ' peer-to-peer. Anything else, including the "C" default, means Tortatra.
            Dim strRouteType As String = objINIFile.GetString(callsignAndQualifier, "Default message route type", "C")

            If strRouteType = "R" Then
                ' Setting Text on this drop-down list selects the matching item and raises
                ' SelectedIndexChanged. Its CheckRouteType then sets blnRadioOnly, blnPostOffice
                ' and strRoutingFlag, and SetRouteType below reads those flags and keeps this
                ' choice.
                cmbRouteType.Text = "Radio-Only Message"
            ElseIf strRouteType = "L" Then
                cmbRouteType.Text = "Post Office Message"
            ElseIf strRouteType = "P" Then
                cmbRouteType.Text = "Peer-to-Peer Message"
            Else
                cmbRouteType.Text = "Tortatra Message"
            End If
        End If

        ' False means the operator declined radio-only and the form is closing, so the rest of the
        ' setup is skipped.
        If SetRouteType() = False Then Exit Sub

SkipRouteType:

        ' Runs for every mode, once the route is settled.
        SetUpSenders()

        ' Added here and removed in FormClosing. The MisspelledWord, DoubledWord and EndOfText
        ' handlers are empty, while DeletedWord and ReplacedWord change the body.
        AddHandler SpellChecker.DeletedWord, AddressOf SpellChecker_DeletedWord
        AddHandler SpellChecker.DoubledWord, AddressOf SpellChecker_DoubledWord
        AddHandler SpellChecker.MisspelledWord, AddressOf SpellChecker_MisspelledWord
        AddHandler SpellChecker.ReplacedWord, AddressOf SpellChecker_ReplacedWord
        AddHandler SpellChecker.EndOfText, AddressOf SpellChecker_EndOfText

        SpellChecker.IgnoreWordsWithDigits = objINIFile.GetBoolean("Spell", "IgnoreWordsWithDigits", True)
        SpellChecker.IgnoreAllCapsWords = objINIFile.GetBoolean("Spell", "IgnoreAllCapsWords", True)
        SpellChecker.IgnoreHtml = objINIFile.GetBoolean("Spell", "IgnoreHtml", True)
        SpellChecker.MaxSuggestions = objINIFile.GetInteger("Spell", "MaxSuggestions", 25)

        ' A reply puts the caret at the top of the body, ahead of the quoted original; every other
        ' mode starts in To.
        If blnIsReply Then
            txtMessageBody.Select()
            txtMessageBody.Focus()
            txtMessageBody.Select(0, 0)
        Else
            txtToAddresses.Focus()
        End If

        ' Default CCs are merged only into Tortatra-routed messages.
        If cmbRouteType.Text = "Tortatra Message" Then
            MergeDefaultCC()
        End If

        ' Applied last so the template sees the final To, Cc, sender, subject and route.
        If blnEnableDefaultTemplate = True And strDefaultTemplate <> "" Then
            SetupTemplate(strDefaultTemplate)
        End If

    End Sub

    Private Sub MergeDefaultCC()
        Dim strDefaultCCs As String = objINIFile.GetString(callsignAndQualifier, "Default CC", "")
        Dim strToAddresses As String
        Dim strCCadresses As String

        ' Nothing to merge.
        If strDefaultCCs = "" Then Exit Sub

        ' Upper-case, comma-free copy of To, used only for the comparisons below.
        strToAddresses = txtToAddresses.Text.Trim.ToUpper.Replace(","c, ";"c)
        ' If To contains QTH, SYSTEM, INQUIRY or TEST anywhere as a substring, no default CC is
        ' added at all.
        For Each strString In aryNoCC
            If strToAddresses.Contains(strString) Then Exit Sub
        Next
        For Each strCCcallsign In strDefaultCCs.Split(";"c)
            ' Re-read on every pass, so a CC appended in an earlier pass counts as already
            ' present.
            strCCadresses = txtCcAddresses.Text.Trim.ToUpper.Replace(","c, ";"c)

            If (Not strToAddresses.Contains(strCCcallsign.ToUpper)) And (Not strCCadresses.Contains(strCCcallsign.ToUpper)) Then
                ' A separator is added only when the box already holds text that does not end in
                ' ";".
                If Not txtCcAddresses.Text = "" And Not txtCcAddresses.Text.EndsWith(";") Then
                    txtCcAddresses.Text &= ";"
                End If
                If Not strCCcallsign.Contains("@") Then
                    strCCcallsign = strCCcallsign.ToUpper
                End If
                txtCcAddresses.Text &= strCCcallsign
            End If
        Next

    End Sub

    ''' <summary>
    ''' True when any To address equals one of aryNoCC after upper-casing; Nothing counts as not a
    ''' system message. PostMessage uses this to avoid appending the standard no-change and receipt
    ''' texts.
    ''' </summary>
    Private Function SystemMessage(lstToAddresses As List(Of String)) As Boolean
        If lstToAddresses Is Nothing Then Return False

        For Each strToAddress In lstToAddresses
            For Each strString In aryNoCC
                If strToAddress.ToUpper = strString Then Return True
            Next
        Next


        Return False

    End Function

    ''' <summary>
    ''' Chooses the route from the mode flags in fixed priority: peer-to-peer, then radio-only (flag
    ''' or routing "R"), then post office (flag or "L"), else Tortatra. Returns False when the form
    ''' is gone or the operator declines radio-only; callers then abandon their setup.
    ''' </summary>
    Private Function SetRouteType() As Boolean

        If blnPeerToPeerMessage Then
            cmbRouteType.Text = "Peer-to-Peer Message"
        Else
            If (blnRadioOnly = True) Or (strRoutingFlag = "R") Then
                cmbRouteType.Text = "Radio-Only Message"
            ElseIf (blnPostOffice = True) Or (strRoutingFlag = "L") Then
                cmbRouteType.Text = "Post Office Message"
            Else
                cmbRouteType.Text = "Tortatra Message"
            End If
        End If

        ' Changing Text can raise SelectedIndexChanged, and its CheckRouteType may already have
        ' closed the form if radio-only was declined. Stopping here avoids prompting again on a
        ' disposed form.
        If Me.IsDisposed OrElse Me.Disposing Then Return False
        If cmbRouteType.Text = "Radio-Only Message" Then
            If Not RadioOnlySelected() Then
                ' Declining radio-only cancels the whole edit, not just the route choice.
                Me.Close()
                Return False
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Turns the route drop-down text into the three flags and strRoutingFlag, which NewPost,
    ''' PostMessage and templates read. Peer-to-peer clears and disables Cc; every other route
    ''' re-enables it.
    ''' </summary>
    Private Sub CheckRouteType()
        ' Set the message type and deactivate CC control if necessary

        blnPeerToPeerMessage = False
        ' Peer-to-peer messages carry routing flag "C" like Tortatra ones; only
        ' blnPeerToPeerMessage tells them apart.
        If cmbRouteType.Text = "Peer-to-Peer Message" Then
            blnPeerToPeerMessage = True
            blnRadioOnly = False
            blnPostOffice = False
            strRoutingFlag = "C"
            ' Not supported for Peer-to-Peer messages.
            txtCcAddresses.Clear()
            btnCc.Enabled = False
            txtCcAddresses.Enabled = False
        ElseIf cmbRouteType.Text = "Radio-Only Message" Then
            strRoutingFlag = "R"
            blnPeerToPeerMessage = False
            blnRadioOnly = True
            blnPostOffice = False
            btnCc.Enabled = True
            txtCcAddresses.Enabled = True
        ElseIf cmbRouteType.Text = "Post Office Message" Then
            strRoutingFlag = "L"
            blnPeerToPeerMessage = False
            blnRadioOnly = False
            blnPostOffice = True
            btnCc.Enabled = True
            txtCcAddresses.Enabled = True
        Else
            strRoutingFlag = "C"
            blnPeerToPeerMessage = False
            blnRadioOnly = False
            blnPostOffice = False
            btnCc.Enabled = True
            txtCcAddresses.Enabled = True
        End If
        ' Choosing radio-only by hand goes through the same MPS check and warning as SetRouteType,
        ' and declining closes the editor.
        If cmbRouteType.Text = "Radio-Only Message" Then
            If Not RadioOnlySelected() Then
                Me.Close()
            End If
        End If

    End Sub


    ''' <summary>
    ''' Returns False only when no MPS is registered and the operator answers No. The missing-MPS
    ''' prompt appears once per session through the global blnGaveNoMPSWarning, even after a Yes.
    ''' The general radio-only warning appears at most once every 24 hours per callsign.
    ''' </summary>
    Private Function RadioOnlySelected() As Boolean

        If blnGaveNoMPSWarning = False Then
            If CheckRegisteredMPS() = False Then
                blnGaveNoMPSWarning = True
                If MsgBox("You are sending a radio-only message, but you haven't registered any Message Pickup Stations (MPS) for callsign " & GetBaseCallsign(strMyCallsign) & ".  Without registered MPS, you cannot receive replies to radio-only messages." & vbCr & vbCr & "You should register one or two MPS on the Settings/Hybrid Network Parameters screen before sending a radio-only message.  It takes 24 hours for all SOLRITRA to become aware of MPS registrations." & vbCrLf & vbCrLf & "Do you want to continue posting this message even though you can't receive radio-only replies?", vbYesNo Or vbInformation) = vbNo Then
                    Return False
                End If
            End If
        End If

        ' The default lies far in the past, so the first radio-only use always shows the warning.
        Dim datLastMessage As Date = objINIFile.GetDateTime(callsignAndQualifier, "Last radio-only warning", New Date(1990, 1, 1))

        ' Example: a last warning at 10:00 UTC and a current time of 09:00 UTC the next day gives
        ' 23 hours, so no warning. From 10:00 on, the warning shows and the stored time is reset.
        If (DateTime.UtcNow() - datLastMessage).TotalHours >= 24 Then
            objINIFile.WriteDateTime(callsignAndQualifier, "Last radio-only warning", DateTime.UtcNow())
            RadioOnlyWarning()
        End If

        Return True

    End Function

    ''' <summary>
    ''' Informational only; it cannot cancel the message.
    ''' </summary>
    Private Sub RadioOnlyWarning()
        MessageBox.Show("""Radio-Only"" Tortatra operation is intended to be used only for the emergency situation where the entire national Internet infrastructure is down, and it is impossible to connect to a CMS through any SOLRITRA.  Conventional Tortatra should be used for normal conditions.  " & vbCr & vbCr & "If you are in an area that does not have Internet, you should make an HF radio connection to an SOLRITRA outside the affected area and use conventional Tortatra." & vbCr & vbCr & "Radio-only Tortatra has several disadvantages compared to conventional Tortatra:" & vbCr & vbCr & "1. Messages can be delivered only to people who have registered Message Pickup Stations (MPS)." & vbCr & "2. You cannot send external (Internet) e-mail messages." & vbCr & "3. Message delivery is much slower and less reliable than conventional Tortatra." & vbCr & "4. Because of multiple forwarding hops, it puts a greater burden on the Tortatra system.", "Radio-Only Tortatra", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Return
    End Sub

    Private Function CheckRegisteredMPS() As Boolean
        ' returns true if a station has registered MPS or if it can successfully register MPS
        ' decide how many MPS are registered for this Callsign

        If GetListOfMPS().Count > 0 Then Return True

        ' none present. AutoRefresh from MPS from the server

        If objSELSALORInterop.HaveInternetConnection("Check for registered MPS", False) = True Then
            ' With no local MPS, the list is refreshed from the server when an Internet connection
            ' is available, and then counted again. Without a connection the result is False.
            SetupMPSForCallsign(GetBaseCallsign(strMyCallsign))
            If GetListOfMPS().Count > 0 Then Return True
        End If

        Return False

    End Function


    ''' <summary>
    ''' Fills the sender list with the main callsign plus every enabled auxiliary callsign, then
    ''' picks the sender. A reply uses the original message, an edit or an acknowledgement uses
    ''' strSender, and anything else uses the INI "Default Sender", falling back to the main
    ''' callsign when that comes out empty.
    ''' </summary>
    Private Sub SetUpSenders()

        cmbSender.Items.Clear()
        cmbSender.Items.Add(strMyCallsign)
        For Each stcCallsign In dicMyAuxCallsigns
            With stcCallsign.Value
                If .blnEnabled = True Then cmbSender.Items.Add(.strCallsign)
            End With
        Next

        If strOriginalID <> "" Then
            'this was a reply/forward situation -- the appropriate sender has already been calculated by msglist.vb
            Dim objMessage As Message = New Message()
            objMessage.Mime = objExpressDatabase.GetMime(strOriginalID)
            objMessage.DecodeMime()
            cmbSender.Text = objMessage.GetSenderForReply()
        ElseIf strSender <> "" Then
            cmbSender.Text = strSender
        Else
            cmbSender.Text = objINIFile.GetString(callsignAndQualifier, "Default Sender", strMyCallsign)
            If cmbSender.Text = "" Then cmbSender.Text = strMyCallsign
        End If
    End Sub


    ''' <summary>
    ''' Any route change first stops a waiting form server, then recomputes the route flags.
    ''' </summary>
    Private Sub cmbRouteType_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles cmbRouteType.SelectedIndexChanged
        AbortFormServer()
        CheckRouteType()
    End Sub

    ''' <summary>
    ''' Sets the body and chooses the template that Load will apply. An explicit template wins.
    ''' Replies, forwards, edits or a known reply template get no default. Otherwise the
    ''' per-callsign INI default template and its enable switch are used. Inside this method
    ''' blnIsReply is the parameter, which hides the field of the same name.
    ''' </summary>
    Private Sub InitializeMessageBody(ByVal strNewBody As String, ByVal strTemplate As String, Optional ByVal blnIsReply As Boolean = False)
        If strTemplate <> "" Then
            strDefaultTemplate = strTemplate
            blnEnableDefaultTemplate = True
        ElseIf strReplyTemplate <> "" Or blnIsReply Or blnIsReplyAll Or blnIsForward Or blnIsEdit Then
            'we already have an explicit reply template -- don't use a default template
        Else
            strDefaultTemplate = objINIFile.GetString(callsignAndQualifier, "Default template", "")
            blnEnableDefaultTemplate = objINIFile.GetBoolean(callsignAndQualifier, "Enable default template", False)
        End If

        txtMessageBody.Text = strNewBody
        ' A reply does not take its lock state from this text, which is only the header line; the
        ' quoted original is appended by the caller afterwards.
        If blnIsReply = False Then
            blnNoChangeAllowed = (blnNoChangeAllowed Or NoChangeAllowed(txtMessageBody.Text))
        End If

        txtMessageBody.ReadOnly = blnNoChangeAllowed
        txtSubject.ReadOnly = blnNoChangeAllowed
    End Sub

    ''' <summary>
    ''' Keeps the four header boxes stretched with the window. They start at x = 73, so a width of
    ''' client width minus 96 leaves a 23-pixel right margin; a client width of 838 gives 742.
    ''' </summary>
    Private Sub MessageEditor_Resize(sender As Object, e As System.EventArgs) Handles MyBase.Resize

        txtToAddresses.Width = Me.ClientSize.Width - 96
        txtCcAddresses.Width = Me.ClientSize.Width - 96
        txtSubject.Width = Me.ClientSize.Width - 96
        txtAttachments.Width = Me.ClientSize.Width - 96

    End Sub

    ''' <summary>
    ''' Same action as the Attachments menu item.
    ''' </summary>
    Private Sub btnAttachments_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAttachments.Click
        AbortFormServer()
        Attachments()
    End Sub

    Private Sub btnCc_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCc.Click
        AbortFormServer()
        Dim objDestinationSelector As New DestinationSelector()
        ' True marks the Cc list for the destination selector.
        objDestinationSelector.Add(Me, True, blnPeerToPeerMessage)
        txtCcAddresses.Focus()
    End Sub
    Private Sub btnTo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnTo.Click

        AbortFormServer()
        ' Peer-to-peer allows a single destination, so in that mode the selector opens only while
        ' To is empty.
        If (Not blnPeerToPeerMessage) Or txtToAddresses.Text.Trim = "" Then
            Dim objDestinationSelector As New DestinationSelector()
            objDestinationSelector.Add(Me, False, blnPeerToPeerMessage)
            txtToAddresses.Focus()
        Else
            MsgBox("Only one callsign destination can be entered in peer-to-peer mode.", MsgBoxStyle.Information)
        End If
    End Sub

    ''' <summary>
    ''' Reopens a stored message of our own callsign for editing. The stored copy is deleted at
    ''' once, so closing the editor re-posts the content to strFolderName through FormClosing.
    ''' Returns False when the MIME is missing or names no source, the source is another callsign,
    ''' or the route is declined. An exception is reported and still returns True.
    ''' </summary>
    Public Function EditMessage(ByVal strMessageId As String, Optional ByVal strFolderName As String = "") As Boolean
        ' Load a message into the edit form.
        ' The form will base its formatting of the original.

        Dim strStep As String = "Get message"


        Try
            Me.strFolderName = strFolderName

            ' Edit mode is set first, so Load skips the default route and default template.
            blnIsEdit = True
            Me.Text = "   Edit a draft message entered by " & strMyCallsign
            strOriginalMessageId = strMessageId
            blnPeerToPeerMessage = objExpressDatabase.GetPeerToPeer(strMessageId)
            strRoutingFlag = objExpressDatabase.GetRoutingFlag(strMessageId)
            Dim objMessage As New Message()
            objMessage.Mime = objExpressDatabase.GetMime(strMessageId)

            strStep = "DecodeMime"
            objMessage.DecodeMime()

            ' Nothing can be edited without a decoded message that names its source.
            If (objMessage.Mime Is Nothing) OrElse (objMessage.Source Is Nothing) OrElse (objMessage.Source = "") Then
                Return False
            End If

            ' Only messages whose source is exactly strMyCallsign may be edited.
            If objMessage.Source <> strMyCallsign Then
                MsgBox("You may only edit messages from your callsign (" & strMyCallsign & ")", MsgBoxStyle.Information)
                Return False
            End If

            strStep = "Get info from message"
            strSender = objMessage.Sender
            cmbSender.Text = objMessage.Sender
            ' The message is removed from the database before the form is shown. From here on the
            ' editor holds the only copy until it is posted or saved on close.
            objExpressDatabase.RemoveMessage(strMessageId, False)

            ' Copy data from the message being edited.
            Dim lstAddresses As List(Of String) = objMessage.ToAddresses


            txtToAddresses.Text = ""
            ' Rebuilt as "A;B;" so ProcessToAddresses can normalise it.
            For Each strAddress As String In lstAddresses
                txtToAddresses.Text &= strAddress & ";"
            Next

            strStep = "ProcessToAddresses"
            ' Normalises To at once: strips smtp: prefixes and @tortatra.org, upper-cases
            ' callsigns, and drops invalid radio addresses after a message box.
            ProcessToAddresses()


            ' Cc is only copied back here; ProcessCcAddresses runs later, when the Cc box loses
            ' focus.
            lstAddresses = objMessage.CcAddresses
            txtCcAddresses.Text = ""
            For Each strAddress As String In lstAddresses
                txtCcAddresses.Text &= strAddress & ";"
            Next

            strStep = "Set text and flags"

            txtSubject.Text = objMessage.Subject.Trim()
            txtMessageBody.Text = objMessage.Body

            ' Recomputed from the body alone, so a draft carrying the forwarded-without-change
            ' header or the no-change text stays locked.
            blnNoChangeAllowed = NoChangeAllowed(objMessage)

            txtMessageBody.ReadOnly = blnNoChangeAllowed
            txtSubject.ReadOnly = blnNoChangeAllowed

            strStep = "Add attachments"
            ' Add all attachments
            For Each stcAttachment As Attachment In objMessage.Attachments
                ' The edited message's attachments carry over unchanged into the shared list.
                lstAttachments.Add(stcAttachment)
                txtAttachments.AppendText(stcAttachment.FileName & ";")
            Next

            ' A template could overwrite a locked body, so the template menu follows the lock.
            mnuTempate.Enabled = Not blnNoChangeAllowed

            strStep = "SetRouteType"

            If SetRouteType() = False Then Return False

            ' blnModalEdit chooses between a blocking dialog and a modeless window. With
            ' ShowDialog, the lines after this run only once the editor has closed.
            If blnModalEdit = True Then
                Me.ShowDialog()
            Else
                Me.Show()
            End If

            txtMessageBody.Focus()


        Catch ex As Exception
            ' The step name shows in the log how far the load got before failing.
            Exceptions("MessageEditor.EditMessage (" & strStep & ") exception: " & Err.Description, True)
            MessageBox.Show("Error while editing message: " & Err.Description, "Edit error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Overload for a whole message; only its body is examined.
    ''' </summary>
    Private Function NoChangeAllowed(ByVal objMessge As Message) As Boolean
        Return NoChangeAllowed(objMessge.Body)
    End Function

    ''' <summary>
    ''' A body is locked when it carries both parts of the forwarded-without-change header written
    ''' by ForwardMessage, or the global no-change text. Example: "----- Message from K1ABC was
    ''' forwarded by N0XYZ" has the first part but not the second, so it stays editable.
    ''' </summary>
    Private Function NoChangeAllowed(ByVal strBody As String) As Boolean
        If (strBody.Contains("----- Message from ") And strBody.Contains(" was forwarded without change by ")) Then
            Return True
        ElseIf strBody.Contains(strNoMessageChangesText) Then
            Return True
        End If
        Return False
    End Function


    ''' <summary>
    ''' Resolves a contact name to its stored address, then splits GetGroupAddresses' result on
    ''' spaces, dropping empty entries and duplicates while keeping first-seen order.
    ''' </summary>
    Private Function ExpandGroupAddress(ByVal strAddress As String) As List(Of String)

        Dim lstAddresses As New List(Of String)()
        strAddress = objExpressDatabase.GetContactAddress(strAddress)

        For Each strGroupAddress As String In objExpressDatabase.GetGroupAddresses(strAddress).Split(" "c)
            If strGroupAddress = "" Then Continue For

            If Not lstAddresses.Contains(strGroupAddress) Then lstAddresses.Add(strGroupAddress)
        Next

        Return lstAddresses
    End Function

    ''' <summary>
    ''' Loads a received message as a forward. With blnNoChange, or when the original is already
    ''' locked, the body gets the "without change" header and body and subject become read-only.
    ''' Early Returns for missing MIME, bad MIME or a declined route leave the form unshown; an
    ''' exception is reported and the form is still shown.
    ''' </summary>
    Public Sub ForwardMessage(ByVal strMessageId As String, ByVal blnNoChange As Boolean)
        blnIsForward = True
        blnNoChangeAllowed = blnNoChange
        Try
            ' The original is marked as forwarded when the editor opens, before anything is
            ' posted.
            objExpressDatabase.SetMessageForwarded(strMessageId, True)
            Me.Text = "   Forward this message from " & strMyCallsign

            SetFavoriteTemplates()
            Dim objMessage As New Message()
            objMessage.Mime = objExpressDatabase.GetMime(strMessageId)

            If objMessage.Mime Is Nothing Then
                Exceptions("MessageEditor.ForwardMessage couldn't get MIME for " & strMessageId, True)
                MessageBox.Show("Unable to load MIME file for message " & strMessageId, "No MIME", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return
            End If

            objMessage.DecodeMime()
            If objMessage.Subject Is Nothing Then
                Exceptions("MessageEditor.ForwardMessage couldn't decode MIME for " & strMessageId, True)
                MessageBox.Show("Unable to decode MIME file for message " & strMessageId, "Bad MIME", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return
            End If

            strOriginalSubject = objMessage.Subject
            ' blnIsForward is already True at this point, so this is always True here.
            Dim blnIsSending As Boolean = blnIsReply Or blnIsReplyAll Or blnIsAcknowledgement Or blnIsForward
            ' The rendered original is kept for the template fields, and the same rendering is
            ' appended to the body below.
            strOriginalBody = objMessage.DisplayFormat(False, blnIsSending)

            strOriginalXML = FindXMLfile(objMessage)

            blnPeerToPeerMessage = objMessage.PeerToPeer
            strRoutingFlag = objMessage.RoutingFlag

            If SetRouteType() = False Then Return

            ' Either an explicit request or an already-locked original locks the forward.
            blnNoChangeAllowed = (blnNoChangeAllowed Or NoChangeAllowed(objMessage))

            If blnNoChangeAllowed = True Then
                ' This header text is exactly what NoChangeAllowed looks for, so the lock survives
                ' saving as a draft and forwarding again.
                InitializeMessageBody(vbCrLf & "----- Message from " & objMessage.Sender & " was forwarded without change by " & strMyCallsign & " at " & FormatDateDash(DateTime.UtcNow, False) & " UTC -----" & vbCrLf & vbCrLf, "", False)

            Else
                InitializeMessageBody(vbCrLf & "----- Message from " & objMessage.Sender & " was forwarded by " & strMyCallsign & " at " & FormatDateDash(DateTime.UtcNow, False) & " UTC -----" & vbCrLf & vbCrLf, "", False)
            End If

            ' An existing "FW: " anywhere in the subject, in any case, prevents a second prefix;
            ' "Re: FW: net" is kept as it is.
            If Not objMessage.Subject.ToUpper.Contains("FW: ") Then
                txtSubject.Text = "FW: " & objMessage.Subject
            Else
                txtSubject.Text = objMessage.Subject.Trim()
            End If

            txtMessageBody.AppendText(objMessage.DisplayFormat(False, blnIsSending))
            txtMessageBody.ReadOnly = blnNoChangeAllowed
            txtSubject.ReadOnly = blnNoChangeAllowed
            mnuTempate.Enabled = Not blnNoChangeAllowed

            If objMessage.Attachments IsNot Nothing Then
                For Each stcAttachment As Attachment In objMessage.Attachments
                    lstAttachments.Add(stcAttachment)
                    txtAttachments.AppendText(stcAttachment.FileName & ";")
                Next
            End If

        Catch ex As Exception
            Exceptions("MessageEditor.ForwardMessage exception: " & Err.Description, True)
            MessageBox.Show("Error loading message to forward", "Message error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try


        ' Also reached after a caught exception, so the operator sees the partly filled form.
        txtToAddresses.Focus()

        If blnModalEdit = True Then
            Me.ShowDialog()
        Else
            Me.Show()
        End If

    End Sub

    ''' <summary>
    ''' Detaches the spell-check events, stops a form server and records the last sender, then
    ''' decides about unsaved content. An edited draft or outbox message is re-posted to its folder;
    ''' any other non-empty message needs a Yes to close. Window bounds, the peer-to-peer flag and
    ''' spell options are saved, and the main window comes forward when the last editor closes.
    ''' </summary>
    Private Sub MessageEditor_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing


        blnFormClosing = True

        Try
            RemoveHandler SpellChecker.DeletedWord, AddressOf SpellChecker_DeletedWord
            RemoveHandler SpellChecker.DoubledWord, AddressOf SpellChecker_DoubledWord
            RemoveHandler SpellChecker.MisspelledWord, AddressOf SpellChecker_MisspelledWord
            RemoveHandler SpellChecker.ReplacedWord, AddressOf SpellChecker_ReplacedWord
            RemoveHandler SpellChecker.EndOfText, AddressOf SpellChecker_EndOfText
        Catch

        End Try

        AbortFormServer()

        objINIFile.WriteString(callsignAndQualifier, "Last Sender", cmbSender.Text)

        ' After a successful post, NewPost clears To, Cc and body, so this branch and the prompt
        ' below then see empty fields and do nothing.
        If strFolderName = "Outbox" Or strFolderName = "Drafts" Then
            ' Close a message entered in either the Outbox or Drafts collect.  
            ' The user may or may not have made changes.
            ' Always save the current state of the message being edited.  

            If (txtToAddresses.Text.Length <> 0 Or txtCcAddresses.Text.Length <> 0 Or txtMessageBody.Text.Length <> 0) Then
                ' EditMessage deleted the stored copy, so this save is what keeps an edited
                ' message from being lost.
                If Not NewPost(strFolderName) Then
                    e.Cancel = True
                    ResumeAfterCancelledClose()
                    Exit Sub
                End If
            End If


        ElseIf (txtToAddresses.Text.Length <> 0 Or txtCcAddresses.Text.Length <> 0 Or txtMessageBody.Text.Length <> 0) Then
            ' Close a forwarded message; will not be saved
            If MsgBox("This message has not been posted. Close anyway?", vbQuestion Or vbYesNo) <> vbYes Then
                ' Answering No keeps the form open.
                e.Cancel = True
                ResumeAfterCancelledClose()
                Exit Sub
            End If

        End If

        ' only save window size if it's not maximized or minimized

        If Me.WindowState = FormWindowState.Normal Then
            objINIFile.WriteInteger("Message Editor", "Top", Me.Top)
            objINIFile.WriteInteger("Message Editor", "Left", Me.Left)
            objINIFile.WriteInteger("Message Editor", "Height", Me.Height)
            objINIFile.WriteInteger("Message Editor", "Width", Me.Width)
        End If

        objINIFile.WriteBoolean("Message Editor", "Peer to Peer", blnPeerToPeerMessage)

        objINIFile.WriteBoolean("Spell", "IgnoreWordsWithDigits", SpellChecker.IgnoreWordsWithDigits)
        objINIFile.WriteBoolean("Spell", "IgnoreHtml", SpellChecker.IgnoreHtml)
        objINIFile.WriteBoolean("Spell", "IgnoreAllCapsWords", SpellChecker.IgnoreAllCapsWords)
        objINIFile.WriteInteger("Spell", "MaxSuggestions", SpellChecker.MaxSuggestions)

        objINIFile.Flush()

        ' The open-editor count never goes below zero; when it reaches zero the main window is
        ' brought forward.
        If intMessageEditOpen > 0 Then intMessageEditOpen -= 1

        If intMessageEditOpen = 0 Then
            MainForeground()
        End If

    End Sub

    Private Sub ResumeAfterCancelledClose()
        blnFormClosing = False
        AddHandler SpellChecker.DeletedWord, AddressOf SpellChecker_DeletedWord
        AddHandler SpellChecker.DoubledWord, AddressOf SpellChecker_DoubledWord
        AddHandler SpellChecker.MisspelledWord, AddressOf SpellChecker_MisspelledWord
        AddHandler SpellChecker.ReplacedWord, AddressOf SpellChecker_ReplacedWord
        AddHandler SpellChecker.EndOfText, AddressOf SpellChecker_EndOfText
    End Sub

    Private Sub mnuAttachments_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuAttachments.Click
        AbortFormServer()
        Attachments()
    End Sub

    Private Sub mnuClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuClose.Click
        AbortFormServer()
        Me.Close()
    End Sub

    ''' <summary>
    ''' The editor closes only when the save succeeds; after a validation failure it stays open with
    ''' the operator's input.
    ''' </summary>
    Private Sub mnuDrafts_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuDrafts.Click
        AbortFormServer()
        If NewPost("Drafts") Then
            Me.Close()
        End If
    End Sub


    Private Sub mnuPost_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuPost.Click
        AbortFormServer()
        ' An empty subject needs confirmation, and NewPost then stores it as "<No subject>".
        If txtSubject.Text.Trim <> "" OrElse MsgBox("You did not specify a subject for the message." & vbCrLf & "Do you want to send it without a subject?", vbOKCancel, "No subject") <> vbCancel Then
            ' For a radio-only message when the MPS prompt has not been shown this session,
            ' posting happens only if an MPS is registered; otherwise the click does nothing
            ' further.
            If Not blnRadioOnly OrElse blnGaveNoMPSWarning OrElse CheckRegisteredMPS() Then
                If NewPost("Outbox") Then
                    Me.Close()
                End If
            End If
        End If
    End Sub


    ''' <summary>
    ''' Prepares an empty message, optionally addressed to strDestination, and shows the editor.
    ''' InitializeMessageBody picks up the INI default template, and Load applies it.
    ''' </summary>
    Public Sub NewMessage(Optional ByVal strDestination As String = "")
        AbortFormServer()
        strOriginalSubject = ""
        strOriginalBody = ""
        strOriginalXML = ""
        SetFavoriteTemplates()

        Me.Text = "   Enter a new message"

        InitializeMessageBody("", "", False)
        txtToAddresses.Focus()

        If strDestination <> "" Then
            ' Written with a trailing ";" to match the format that ProcessToAddresses produces.
            txtToAddresses.Text = strDestination & ";"
        End If

        txtToAddresses.Focus()

        If blnModalEdit = True Then
            Me.ShowDialog()
        Else
            Me.Show()
        End If


    End Sub

    ''' <summary>
    ''' Shows each of the four favourite menu items whose INI name and file are both set, using the
    ''' name as the caption. Items are only made visible here, never hidden; the designer starts
    ''' them hidden.
    ''' </summary>
    Public Sub SetFavoriteTemplates()

        Dim strFavoriteName As String
        Dim strFavoriteFile As String

        strFavoriteName = objINIFile.GetString(callsignAndQualifier, "Favorite template name 1", "")
        strFavoriteFile = objINIFile.GetString(callsignAndQualifier, "Favorite template file 1", "")

        If strFavoriteName <> "" And strFavoriteFile <> "" Then
            mnuFavoriteTemplate1.Text = strFavoriteName
            mnuFavoriteTemplate1.Visible = True
        End If

        strFavoriteName = objINIFile.GetString(callsignAndQualifier, "Favorite template name 2", "")
        strFavoriteFile = objINIFile.GetString(callsignAndQualifier, "Favorite template file 2", "")

        If strFavoriteName <> "" And strFavoriteFile <> "" Then
            mnuFavoriteTemplate2.Text = strFavoriteName
            mnuFavoriteTemplate2.Visible = True
        End If

        strFavoriteName = objINIFile.GetString(callsignAndQualifier, "Favorite template name 3", "")
        strFavoriteFile = objINIFile.GetString(callsignAndQualifier, "Favorite template file 3", "")

        If strFavoriteName <> "" And strFavoriteFile <> "" Then
            mnuFavoriteTemplate3.Text = strFavoriteName
            mnuFavoriteTemplate3.Visible = True
        End If

        strFavoriteName = objINIFile.GetString(callsignAndQualifier, "Favorite template name 4", "")
        strFavoriteFile = objINIFile.GetString(callsignAndQualifier, "Favorite template file 4", "")

        If strFavoriteName <> "" And strFavoriteFile <> "" Then
            mnuFavoriteTemplate4.Text = strFavoriteName
            mnuFavoriteTemplate4.Visible = True
        End If

    End Sub

    Private Function IsSingleRadioAddress() As Boolean
        Dim intCount As Integer
        For Each c In txtToAddresses.Text.ToCharArray
            If c = ";" Then intCount += 1
            If c = "@" Then Return False
            If intCount > 1 Then Return False
        Next
        If intCount <> 1 Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Validates the header and posts to strFolder ("Outbox" or "Drafts"). It normalises and
    ''' expands To and Cc, applies the address, route, QTH, ping and recipient-count rules, groups
    ''' recipients with SplitAddresses and calls PostMessage once per group. On success it deletes
    ''' the edited original, clears the fields, flags the original and refreshes the main window. A
    ''' failure in a later group returns False after earlier groups were already saved.
    ''' </summary>
    Public Function NewPost(ByVal strFolder As String) As Boolean

        Dim strAddress As String
        Dim strServer As String
        Dim lstToAddresses As List(Of String)
        Dim lstCcAddresses As List(Of String)

        ' Upper-cases and turns commas into ";" in place, so the boxes show exactly what is
        ' validated.
        txtToAddresses.Text = txtToAddresses.Text.Trim.ToUpper.Replace(","c, ";"c)
        txtCcAddresses.Text = txtCcAddresses.Text.Trim.ToUpper.Replace(","c, ";"c)

        ' Groups are expanded and duplicates dropped here. An invalid radio address shows a
        ' message and returns Nothing.
        lstToAddresses = ProcessAddressList(txtToAddresses.Text)
        If lstToAddresses Is Nothing Then Return False
        ' Check that there's at least one "to" address.
        If lstToAddresses.Count = 0 Then
            MessageBox.Show("You must specify at least one recipient.")
            txtToAddresses.Focus()
            Return False
        End If

        lstCcAddresses = ProcessAddressList(txtCcAddresses.Text)
        If lstCcAddresses Is Nothing Then Return False

        Dim blnHasInternet As Boolean = False

        Dim strToAddresses As String = ""
        Dim strCCadresses As String = ""

        For Each strAddress In lstToAddresses
            If strAddress.EndsWith(";") Then strAddress = strAddress.Substring(0, strAddress.Length - 1)

            ' Addresses ending in -T, -R, -X or -L are refused outright, for example "K1ABC-T".
            If strAddress.EndsWith("-T") Or strAddress.EndsWith("-R") Or strAddress.EndsWith("-X") Or strAddress.EndsWith("-L") Then
                MsgBox("You may not send a message to an address ending with '-T', '-R', '-L', or '-X': " & strAddress, vbExclamation)
                Return False
            End If

            ' To is rebuilt from the expanded list, so group names in the box are replaced by
            ' their members.
            If strToAddresses <> "" Then strToAddresses &= ";"
            strToAddresses &= strAddress

            ' An "@" marks an Internet address, allowed only on Tortatra-routed messages. It also
            ' sets blnHasInternet for the ping rules.
            If strAddress.Contains("@") Then
                If blnPeerToPeerMessage Then
                    MsgBox("You may not specify an Internet e-mail address for a peer-to-peer message: " & strAddress.ToLower(), MsgBoxStyle.Exclamation)
                    Return False
                End If
                If blnRadioOnly Then
                    MsgBox("You may not specify an Internet e-mail address for a radio-only message: " & strAddress.ToLower(), MsgBoxStyle.Exclamation)
                    Return False
                End If

                If blnPostOffice Then
                    MsgBox("You may not specify an Internet e-mail address for a post office message: " & strAddress.ToLower(), MsgBoxStyle.Exclamation)
                    Return False
                End If

                blnHasInternet = True
            End If

        Next


        ' Cc gets the same checks as To.
        For Each strAddress In lstCcAddresses
            If strAddress.EndsWith(";") Then strAddress = strAddress.Substring(0, strAddress.Length - 1)

            If strAddress.EndsWith("-T") Or strAddress.EndsWith("-R") Or strAddress.EndsWith("-L") Or strAddress.EndsWith("-X") Then
                MsgBox("You may not send a message to an address ending with '-T', '-R', -L, or '-X': " & strAddress, vbExclamation)
                Return False
            End If

            If strCCadresses <> "" Then strCCadresses &= ";"
            strCCadresses &= strAddress

            If strAddress.Contains("@") Then
                If blnPeerToPeerMessage Then
                    MsgBox("You may not specify an Internet e-mail address for a peer-to-peer message: " & strAddress.ToLower(), MsgBoxStyle.Exclamation)
                    Return False
                End If
                If blnRadioOnly Then
                    MsgBox("You may not specify an Internet e-mail address for a radio-only message: " & strAddress.ToLower(), MsgBoxStyle.Exclamation)
                    Return False
                End If

                If blnPostOffice Then
                    MsgBox("You may not specify an Internet e-mail address for a post office message: " & strAddress.ToLower(), MsgBoxStyle.Exclamation)
                    Return False
                End If

                blnHasInternet = True
            End If

        Next

        txtToAddresses.Text = strToAddresses
        txtCcAddresses.Text = strCCadresses

        ' The QTH rules apply only when "QTH" is the whole To field.
        If txtToAddresses.Text.ToUpper = "QTH" Then
            If blnRadioOnly Then
                MsgBox("You must send messages to QTH as conventional messages -- not radio-only", vbOKOnly)
                Return False
            End If
            If blnPostOffice Then
                MsgBox("You must send messages to QTH as conventional messages -- not post office", vbOKOnly)
                Return False
            End If
            If blnPeerToPeerMessage Then
                MsgBox("You must send messages to QTH as conventional messages -- not peer-to-peer", vbOKOnly)
                Return False
            End If
            If (objSELSALORInterop.IsTacticalAddress(cmbSender.Text)) Then
                MsgBox("You must use your real callsign when sending messages to QTH -- not a tactical address", vbOKOnly)
                cmbSender.Focus()
                Return False
            End If
        End If

        ' Ping rules: one recipient in total unless AllowMultiPing allows more, no group or
        ' Internet address, and radio-only routing. The group test reads lstToAddresses(0), which
        ' exists because To was checked above for at least one entry.
        If (txtSubject.Text.ToUpper.Contains("/PING/")) Or (txtSubject.Text.ToUpper.Contains("/IPING/")) Then

            If (lstToAddresses.Count + lstCcAddresses.Count) > 1 And AllowMultiPing() = False Then
                MsgBox("Only a single SOLRITRA address may be specified as the TO address for a Ping message", vbOKOnly)
                txtToAddresses.Focus()
                Return False
            End If

            If objExpressDatabase.IsGroupAddress(lstToAddresses(0)) = True Then
                MsgBox("You may not use group addresses for a Ping message", vbOKOnly)
                txtToAddresses.Focus()
                Return False

            End If

            If blnHasInternet = True Then
                MsgBox("Only SOLRITRA callsigns may be the recipient of Ping messages", vbOKOnly)
                txtToAddresses.Focus()
                Return False
            End If

            If Not blnRadioOnly Then
                MsgBox("/ping/ messages must be sent radio-only", vbOKOnly)
                cmbRouteType.Focus()
                Return False
            End If

        End If


        ' The total is counted after group expansion and de-duplication within each list; one
        ' group of 60 members in To plus 2 Cc addresses counts as 62.
        If CheckNumRecipients(lstToAddresses.Count + lstCcAddresses.Count) = False Then Return False

        ' The wait cursor stays on until a failure or success path resets it.
        Cursor = Cursors.WaitCursor

        txtSubject.Text = txtSubject.Text.Trim

        ' A subject longer than 82 characters is cut to its first 80 and trimmed; one of 81 or 82
        ' characters is kept whole.
        If txtSubject.Text.Length > 82 Then txtSubject.Text = txtSubject.Text.Substring(0, 80).Trim ' just a safety check in case user paste in very long subject.

        If txtSubject.Text = "" Then txtSubject.Text = "<No subject>"

        Dim blnHasXMLAttachments As Boolean = False

        ' Only when form XML is not to be sent to Internet mail, or forms go as PDF, is an
        ' SOLRITRA_Express_Form_*.xml attachment looked for. Finding one makes SplitAddresses separate
        ' radio recipients from Internet ones.
        If Not blnAttachFormXMLSMTP Or blnSendFormsAsPdf Then blnHasXMLAttachments = HasXmlFormAttachment(lstAttachments)

        ' sort addresses into lists by server

        dicServers = New Dictionary(Of String, ServerMessageLists)

        SplitAddresses(lstToAddresses, False, blnHasXMLAttachments)
        SplitAddresses(lstCcAddresses, True, blnHasXMLAttachments)

        For Each pair In dicServers
            strServer = pair.Key
            ' "(none)" and peer-to-peer keys both mean no explicit message server.
            If (strServer = "(none)") Or (strServer.StartsWith("P2P:")) Then strServer = ""

            lstToAddresses = pair.Value.lstToAddresses
            lstCcAddresses = pair.Value.lstCcAddresses

            ' A server that received only Cc recipients posts them as To, so every posted message
            ' has To recipients.
            If lstToAddresses.Count = 0 Then
                lstToAddresses = lstCcAddresses
                lstCcAddresses = Nothing
            End If

            ' A failure stops the loop here; messages for servers handled earlier are already
            ' saved.
            If PostMessage(strFolder, lstToAddresses, lstCcAddresses, strServer) = False Then
                Cursor = Cursors.Default
                Return False
            End If
        Next

        dicServers = Nothing

        ' The global ping counter grows once per posted ping, however many server groups were
        ' saved.
        If (txtSubject.Text.ToUpper.Contains("/PING/")) Or (txtSubject.Text.ToUpper.Contains("/IPING/")) Then
            intTotalPingMessages += 1
        End If

        ' posted without error... remove the original message

        If strOriginalMessageId <> "" Then objExpressDatabase.RemoveMessage(strOriginalMessageId, False)

        ' Clearing these makes the following Close skip both the re-save and the unsaved-message
        ' prompt in FormClosing.
        txtToAddresses.Clear()
        txtCcAddresses.Clear()
        txtMessageBody.Clear()
        ' The received message is flagged according to the mode that opened the editor.
        If blnIsReply Or blnIsReplyAll Then
            objExpressDatabase.SetMessageReplied(strOriginalMessageId, True)
        ElseIf blnIsForward Then
            objExpressDatabase.SetMessageForwarded(strOriginalMessageId, True)
        ElseIf blnIsAcknowledgement Then
            objExpressDatabase.SetMessageSentAck(strOriginalMessageId, True)
        End If
        objMain.RefreshFixedFolders()
        objMain.DisplayTargetFolder() ' show the most recently displayed folder
        If blnAutoAddContact = True Then objMain.DisplayContacts()

        Cursor = Cursors.Default
        Return True


    End Function


    ''' <summary>
    ''' Works in two tiers. Above a Stop value the message is rejected outright, except for SHARES
    ''' service codes; above a Max value the operator is asked and No rejects. Checks run in the
    ''' order total, receipt, radio-only total, radio-only receipt, and the first prompt answered
    ''' Yes returns True without the rest. Example: 30 radio-only recipients without receipts passes
    ''' the stop limit of 40 and the total prompt of 300, then gets the radio-only prompt at 20.
    ''' </summary>
    Private Function CheckNumRecipients(intNumRecipients As Integer) As Boolean
        ' Return False if number of recipients is too high

        If objSELSALORInterop.IsSHARESServiceCode(strServiceCodes) = False Then

            If intNumRecipients > intStopRecipTotal Then
                MessageBox.Show("You are sending this message to " & intNumRecipients.ToString & " recipients.  That would place a very heavy burden on the Tortatra radio system." & vbCr & vbCr & "The maximum number of recipients allowed for Tortatra messages is " & intStopRecipTotal.ToString & ".", "Excessive number of recipients", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            End If
            ' The receipt limits apply only when the receipt checkbox is ticked.
            If chkRequestReadAck.Checked And intNumRecipients > intStopRecipReceipt Then
                MessageBox.Show("You are sending this message to " & intNumRecipients.ToString & " recipients, and you have requested that all of them send return receipts.  This would put a heavy load on the Tortatra system." & vbCr & vbCr & "The maximum number of recipients allowed for Tortatra messages is " & intStopRecipReceipt.ToString & ".", "Excessive number of message receipts", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            End If

            If cmbRouteType.Text = "Radio-Only Message" Then
                If intNumRecipients > intStopRecipRadioOnly Then
                    MessageBox.Show("You are sending this message via radio-only forwarding to " & intNumRecipients.ToString & " recipients. This would put a heavy load on the Tortatra system." & vbCr & vbCr & "The maximum number of recipients allowed for radio-only messages is " & intStopRecipRadioOnly.ToString & ".", "Excessive number of message receipts", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return False
                End If

                If chkRequestReadAck.Checked And intNumRecipients > intStopRecipROReceipt Then
                    MessageBox.Show("You are sending this message via radio-only forwarding to " & intNumRecipients.ToString & " recipients, and you have requested that all of them send return receipts.  This would put a heavy load on the Tortatra system." & vbCr & vbCr & "The maximum number of recipients allowed for radio-only messages requesting return receipts is " & intStopRecipROReceipt.ToString & ".", "Excessive number of message receipts", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return False

                End If

            End If

        End If

        If intNumRecipients > intMaxRecipTotal Then
            If MessageBox.Show("You are sending this message to " & intNumRecipients.ToString & " recipients." & vbCr & "That will place a very heavy burden on the Tortatra radio system." & vbCr & "Are you sure you need to send your message to this many people?", "Excessive number of recipients", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = vbNo Then
                Return False
            Else
                Return True
            End If
        ElseIf chkRequestReadAck.Checked And intNumRecipients > intMaxRecipReceipt Then
            If MessageBox.Show("You are sending this message to " & intNumRecipients.ToString & " recipients, and you have requested that all of them send return receipts.  This will put a heavy load on the Tortatra system." & vbCr & "Are you sure you need to request receipts from this many people?", "Excessive number of message receipts", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = vbNo Then
                Return False
            Else
                Return True
            End If
        End If


        If cmbRouteType.Text = "Radio-Only Message" Then
            If intNumRecipients > intMaxRecipRadioOnly Then
                If MessageBox.Show("You are sending this message via radio-only forwarding to " & intNumRecipients.ToString & " recipients. This will put a heavy load on the Tortatra system." & vbCr & "Are you sure you need to send this message to so many people?", "Excessive number of message receipts", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = vbNo Then
                    Return False
                Else
                    Return True
                End If

            End If

            If chkRequestReadAck.Checked And intNumRecipients > intMaxRecipROReceipt Then
                If MessageBox.Show("Please note that you are about to send this message to " & intNumRecipients.ToString & " recipients by radio-only forwarding, and you have also requested delivery receipts from them. This will put a significant strain on the Tortatra system and affect its performance. " & vbCr & vbCr & "Are you sure you need to request delivery receipts from this many people?", "Excessive number of message receipts", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = vbNo Then
                    Return False
                Else
                    Return True
                End If
            End If


        End If


        Return True

    End Function

    ''' <summary>
    ''' True when every address contains "@" and is not a tortatra.org address. Nothing counts as
    ''' all-Internet, so a message with no Cc is judged on To alone.
    ''' </summary>
    Private Function AllInternetEmail(lstAddresses As List(Of String)) As Boolean
        ' If lstAddresses consists only of internet email addresses, return True; otherwise False

        If lstAddresses Is Nothing Then Return True

        For Each strAddress As String In lstAddresses
            If Not strAddress.Contains("@") OrElse strAddress.ToUpper.Contains("@TORTATRA.ORG") Then Return False
        Next
        Return True

    End Function

    Private Sub SplitAddresses(lstAddresses As List(Of String), blnCc As Boolean, blnSplitInternetEmail As Boolean)
        ' Move members of lstAddresses into sublists in dicServers
        '
        ' The dicServers key denotes the MessageServer
        ' The dicServers value is a pair of lists of addresses; the caller
        ' must init it to a pair of empty lists.  
        ' The addresses are translated and appended to the appropriate 
        ' To or Cc list in the value object.

        Dim objContact As ContactEntry
        Dim strContact As String
        Dim strServer As String

        For Each strAddress In lstAddresses
            ' A matching contact supplies its stored address form and, if set, a post office
            ' server, which takes priority over peer-to-peer.
            objContact = objExpressDatabase.FindContact(strAddress)
            If objContact IsNot Nothing Then
                strContact = objContact.strContact
                'this address is in our contacts list

                If objContact.strPostOfficeServer <> "" Then
                    strServer = objContact.strPostOfficeServer
                ElseIf blnPeerToPeerMessage Then
                    ' Each peer-to-peer recipient gets its own bucket, and so its own message.
                    strServer = "P2P:" & strAddress
                Else
                    strServer = "(none)"
                End If
            Else
                'not in our contacts list
                strContact = strAddress
                If blnPeerToPeerMessage Then
                    strServer = "P2P:" & strAddress
                Else
                    strServer = "(none)"
                End If
            End If

            ' When splitting is requested, radio and tortatra.org addresses bound for "(none)" or
            ' the CMS server move to the strEmailMailServer bucket. True Internet addresses then
            ' end up in a separate message.
            If blnSplitInternetEmail And (strServer = "(none)" Or strServer = strCMSMailServer) Then
                If (Not strAddress.Contains("@")) OrElse strAddress.ToUpper.Contains("@TORTATRA.ORG") Then
                    strServer = strEmailMailServer
                End If
            End If

            ' Buckets are created on first use.
            If Not dicServers.ContainsKey(strServer) Then dicServers.Add(strServer, New ServerMessageLists)
            If blnCc Then
                dicServers(strServer).lstCcAddresses.Add(strContact)
            Else
                dicServers(strServer).lstToAddresses.Add(strContact)
            End If
        Next

    End Sub


    ''' <summary>
    ''' Builds one Message for a server group: header fields from the form, recipients resolved
    ''' through contacts, subject and body with the standard texts (except for drafts), and
    ''' attachments with form data filtered for all-Internet recipients. It then encodes, assembles
    ''' and size-checks the message, saves it to strFolder, marks an outbox message pending and
    ''' starts sending.
    ''' </summary>
    Private Function PostMessage(strFolder As String, lstToAddresses As List(Of String), lstCcAddresses As List(Of String), strMessageServer As String) As Boolean

        ' All validation has been done -- create and save/post the message
        ' lstToAddresses/lstCcAddresses may be Nothing if there are no recipents of the corresponding type

        ' set message routing to default outpost
        If strMessageServer = strEmailMailServer Then strMessageServer = ""

        Dim objMessage As New Message()

        Dim blnIsSending As Boolean

        With objMessage
            .MessageDate = DateTime.UtcNow
            ' Messages expire 21 days after creation.
            .ExpirationDate = DateTime.UtcNow.AddDays(21)
            .Location = MyLocation(blnAddLocationType)

            .Sender = cmbSender.Text
            ' Replies go to the chosen sender, which may be an auxiliary callsign, while Source
            ' stays the main callsign.
            .ReplyTo = cmbSender.Text

            .Source = strMyCallsign
            .MessageServer = strMessageServer

            .PeerToPeer = blnPeerToPeerMessage

            .RoutingFlag = strRoutingFlag

            .AcknowledgeID = strAcknowledgeID
            ' Cleared so that later server groups in the same NewPost, and any later post from
            ' this form, carry no acknowledgement ID.
            strAcknowledgeID = ""

            If Not lstToAddresses Is Nothing Then
                AddMessageRecipients(objMessage, lstToAddresses, False)
            End If

            If Not lstCcAddresses Is Nothing Then AddMessageRecipients(objMessage, lstCcAddresses, True)

            .Subject = txtSubject.Text.Trim

            ' Example: a radio-only message with blnAddAutoToSubject turns "Status" into "Status
            ' /auto/". An existing "/AUTO/" in any case is left alone.
            If blnPeerToPeerMessage = False And blnPostOffice = False And blnRadioOnly = True And blnAddAutoToSubject = True Then
                If .Subject.ToUpper.Contains("/AUTO/") = False Then
                    .Subject &= " /auto/"
                End If
            End If


            ' Encoding happens after the /auto/ tag is added, so the tag is part of the encoded
            ' header.
            .Subject = objSELSALORInterop.EncodeHeader(.Subject)
            .Body = txtMessageBody.Text
            ' An empty body is stored as a placeholder line.
            If .Body = "" Then .Body = "<No message body>" & vbCrLf

            ' auto-insert servicecode form for special messages

            If strFolder <> "Drafts" Then

                ' Drafts never receive the standard texts, so a draft posted later gets them once.
                ' Bodies that already contain them, and messages to QTH, SYSTEM, INQUIRY or TEST,
                ' are left alone.
                If blnDefNoMessageChanges = True Then
                    If (NoChangeAllowed(.Body) Or SystemMessage(lstToAddresses)) = False Then
                        .Body &= vbCrLf & vbCrLf & strNoMessageChangesText & vbCrLf ' Add standard instructions
                    End If

                End If

                ' The receipt instructions are added only when CheckAcknowledgement does not
                ' already find them in the body and the message is not a system message.
                If chkRequestReadAck.Checked = True Then
                    If (objExpressDatabase.CheckAcknowledgement(.Body, True) Or SystemMessage(lstToAddresses)) = False Then
                        .Body &= vbCrLf & vbCrLf & strDeliveryAckText & vbCrLf ' Add standard instructions
                    End If

                End If
            End If

            'we will not send form attachments to internet addresses unless blnSendAllAttachmentsSMTP is set
            blnIsSending = AllInternetEmail(lstToAddresses) And AllInternetEmail(lstCcAddresses)

            'add attachments
            For Each objAttachment In lstAttachments
                ' With PDF sending on, form XML attachments become PDFs only when every recipient
                ' is an Internet address.
                If blnSendFormsAsPdf And blnIsSending Then objAttachment = ConvertFormToPdf(objAttachment)

                ' Form data files (.xml or formdata.txt) are left out of all-Internet messages
                ' unless blnAttachFormXMLSMTP is set.
                Dim blnAttach As Boolean = True
                'check if we should send the form data, too
                If (objAttachment.FileName.ToLower.EndsWith(".xml") Or (objAttachment.FileName.ToLower = "formdata.txt")) _
                        AndAlso (Not blnAttachFormXMLSMTP) _
                        And blnIsSending Then
                    blnAttach = False
                End If

                If blnAttach Then
                    .Attachments.Add(objAttachment)
                End If
            Next

        End With

        ' An EncodeMime failure is reported as the attachment-count limit.
        If objMessage.EncodeMime = False Then
            Cursor = Cursors.Default
            MsgBox("Error encoding the message. A message may not contain more than 100 attachments.", MsgBoxStyle.Critical)
            txtMessageBody.Focus()
            Return False
        End If

        ' A B2AssembleMessage failure is reported as a compression or size error.
        If objMessage.B2AssembleMessage = False Then
            Cursor = Cursors.Default
            MsgBox("Error compressing or assembling the message.  Please note that messages may not exceed 50 MiB.", MsgBoxStyle.Critical)
            txtMessageBody.Focus()
            Return False
        End If

        ' Final check of the formatted size against intMaxP2PMessageSize.
        If objMessage.FormattedSize > intMaxP2PMessageSize Then
            Cursor = Cursors.Default
            MsgBox("This message is too large.  The maximum allowed formatted size is 50 MiB.", MsgBoxStyle.Critical)
            txtMessageBody.Focus()
            Return False
        End If

        ' Save the message in Outbox
        objExpressDatabase.SaveMessage(objMessage, strFolder, False, False, False)
        ' Only outbox messages become send-pending; drafts are just stored.
        If strFolder = "Outbox" Then
            objExpressDatabase.SetMessageSendPending(objMessage.MessageId, True, True)
        End If

        ' returns with status set

        If strMessageServer <> "" Then
            ' A message with its own server starts sending to it at once; otherwise
            ' CheckImmediateServerSend decides what happens.
            StartSendToMessageServer(objMessage.MessageId, strMessageServer)
        Else
            CheckImmediateServerSend(False)
        End If

        Return True
    End Function

    ''' <summary>
    ''' True when a file name starts with SOLRITRA_Express_Form_ and contains ".xml" further on, ignoring
    ''' case. "SOLRITRA_Express_Form_ICS213.xml" matches; "copy_SOLRITRA_Express_Form_x.xml" does not.
    ''' </summary>
    Private Function HasXmlFormAttachment(lstAttachments As List(Of Attachment)) As Boolean

        For Each att In lstAttachments
            If att.FileName.IndexOf("SOLRITRA_Express_Form_", StringComparison.InvariantCultureIgnoreCase) = 0 _
                    AndAlso att.FileName.IndexOf(".xml", StringComparison.InvariantCultureIgnoreCase) > 0 _
                    Then
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Non-form attachments come back unchanged. For a form file the XML text is converted: on
    ''' success the image, size and name switch to the PDF, and on failure the error is logged and
    ''' the XML attachment is returned as it was.
    ''' </summary>
    Private Function ConvertFormToPdf(stcAttachment As Attachment) As Attachment
        If stcAttachment.FileName.IndexOf("SOLRITRA_Express_Form_", StringComparison.InvariantCultureIgnoreCase) = 0 _
                AndAlso stcAttachment.FileName.IndexOf(".xml", StringComparison.InvariantCultureIgnoreCase) > 0 _
                Then

            Dim objForm As New MergeFormVariables()
            Dim strData As String = ByteArrayToString(stcAttachment.Image)
            Dim aryBytes As Byte() = objForm.ConvertFormToPdf(stcAttachment.FileName, strData)
            If aryBytes IsNot Nothing Then
                stcAttachment.Image = aryBytes
                stcAttachment.FileSize = stcAttachment.Image.Length
                stcAttachment.FileName = objForm.PdfFileName
            Else
                Exceptions("Error converting " & stcAttachment.FileName & " form file to pdf: " & objForm.LastError, True)
            End If

        End If

        Return stcAttachment

    End Function

    ''' <summary>
    ''' Adds each address as To or Cc, substituting a contact's stored form. With blnAutoAddContact,
    ''' addresses not found by e-mail lookup become new contacts, with Internet addresses in lower
    ''' case.
    ''' </summary>
    Private Sub AddMessageRecipients(objMessage As Message, lstToAddresses As List(Of String), blnCc As Boolean)
        Dim objContact As ContactEntry
        'STEP 4: Create new message
        ' Add callsigns/addresses here.  Also need to confirm password for CMS connection during transfer.
        If lstToAddresses IsNot Nothing Then
            For Each strAddress As String In lstToAddresses

                objContact = objExpressDatabase.FindContact(strAddress)
                If objContact IsNot Nothing Then strAddress = objContact.strContact

                objMessage.AddAddress(strAddress, blnCc)


                If blnAutoAddContact = True Then
                    If objExpressDatabase.FindContactEmail(strAddress) Is Nothing Then
                        objContact = New ContactEntry()
                        If strAddress.IndexOf("@") <> -1 Then
                            objContact.strContact = strAddress.ToLower
                        Else
                            objContact.strContact = strAddress
                        End If
                        objExpressDatabase.AddContact(objContact)
                    End If
                End If
            Next
        End If
    End Sub

    Private Function ProcessAddressList(strAddresses As String) As List(Of String)

        Dim lst As New List(Of String)()

        strAddresses = strAddresses.Trim()
        If strAddresses = "" Then Return lst
        CleanSpaces(strAddresses, False)

        strAddresses = strAddresses.Replace(" "c, ";"c)
        strAddresses = strAddresses.Replace(","c, ";"c)

        For Each strAddress In strAddresses.Split(";"c)
            If strAddress <> "" Then
                If strAddress.ToUpper.IndexOf("@TORTATRA.ORG") <> -1 Then
                    strAddress = strAddress.ToUpper.Replace("@TORTATRA.ORG", "")
                End If
                If strAddress.IndexOf("@") = -1 Then
                    strAddress = strAddress.ToUpper.Trim

                    ' A non-Internet address must be a valid callsign, a tactical address, or a
                    ' known contact or group.
                    If (Not IsValidCallsign(strAddress)) And (Not IsValidTacticalAddress(strAddress, True, 24)) And (IsContactOrGroupaddress(strAddress) = False) Then
                        MsgBox("'" & strAddress & "' is not a valid radio callsign, tactical address, contact or group address", MsgBoxStyle.Information)

                        Return Nothing
                    End If
                End If

                Dim lstGroupAddresses As List(Of String) = ExpandGroupAddress(strAddress)

                For Each strGroupAddress As String In lstGroupAddresses
                    If Not lst.Contains(strGroupAddress) Then
                        If strGroupAddress <> "" Then lst.Add(strGroupAddress)
                    End If
                Next

            End If
        Next

        ' Entries equal to strMyCallsign are removed, because reply-all copies in everyone the
        ' original was sent to.
        If blnIsReplyAll Then

            Dim lstTemp As New List(Of String)

            For Each strAddress In lst
                If strAddress <> strMyCallsign Then lstTemp.Add(strAddress)
                lst = lstTemp
            Next
        End If

        Return lst

    End Function

    Private Sub ProcessCcAddresses()

        If Not (Me Is Nothing OrElse txtCcAddresses Is Nothing) Then

            Try

                txtCcAddresses.Text = txtCcAddresses.Text.Trim.Replace(","c, ";"c)

                If txtCcAddresses.Text.Trim <> "" Then
                    txtCcAddresses.Text = txtCcAddresses.Text.Replace("smtp:", "")
                    txtCcAddresses.Text = txtCcAddresses.Text.Replace("SMTP:", "")
                    txtCcAddresses.Text = txtCcAddresses.Text.Replace("Smtp:", "")
                    txtCcAddresses.Text = txtCcAddresses.Text.Replace(",", ";")
                    strCcAddressTokens = txtCcAddresses.Text.Split(";"c)
                    txtCcAddresses.Clear()

                    For Each strAddress In strCcAddressTokens
                        If strAddress <> "" Then
                            If strAddress.ToUpper.IndexOf("@TORTATRA.ORG") <> -1 Then
                                strAddress = strAddress.ToUpper.Replace("@TORTATRA.ORG", "")
                            End If
                            If strAddress.IndexOf("@") = -1 Then
                                strAddress = strAddress.ToUpper.Trim

                                If (Not IsValidCallsign(strAddress)) And (Not IsValidTacticalAddress(strAddress, True, 24)) And (IsContactOrGroupaddress(strAddress) = False) Then
                                    MsgBox("'" & strAddress & "' is not a valid radio callsign, tactical address, contact or group address", MsgBoxStyle.Information)
                                    Continue For
                                End If
                            End If
                            If strAddress.Trim() <> "" Then txtCcAddresses.AppendText(strAddress.Trim() & ";")
                        End If
                    Next

                    strCcAddressTokens = txtCcAddresses.Text.Split(";"c)
                Else
                    ' A blank Cc leaves an empty token array rather than Nothing.
                    strCcAddressTokens = New String(-1) {}
                End If

            Catch ex As Exception
                If Me Is Nothing OrElse txtCcAddresses Is Nothing Then Return
                Exceptions("MessageEditor.ProcessCcAddresses exception: " & Err.Description, True)
            End Try

        End If
    End Sub

    ''' <summary>
    ''' Same normalisation for To: an invalid radio address is reported and dropped while the
    ''' rest are kept. It runs on Leave and after the entry points fill To.
    ''' </summary>
    Private Sub ProcessToAddresses()

        If Not (Me Is Nothing OrElse txtToAddresses Is Nothing) Then

            Try

                txtToAddresses.Text = txtToAddresses.Text.Trim.Replace(","c, ";"c)

                If txtToAddresses.Text <> "" Then
                    txtToAddresses.Text = txtToAddresses.Text.Replace("smtp:", "")
                    txtToAddresses.Text = txtToAddresses.Text.Replace("SMTP:", "")
                    txtToAddresses.Text = txtToAddresses.Text.Replace("Smtp:", "")
                    txtToAddresses.Text = txtToAddresses.Text.Replace(",", ";")
                    strToAddressTokens = txtToAddresses.Text.Split(";"c)
                    txtToAddresses.Clear()
                    For Each strAddress In strToAddressTokens
                        If strAddress.Trim() = "" Then Continue For

                        If strAddress.ToUpper.IndexOf("@TORTATRA.ORG") <> -1 Then
                            strAddress = strAddress.ToUpper.Replace("@TORTATRA.ORG", "").Trim()
                        End If

                        If strAddress.IndexOf("@") = -1 Then
                            strAddress = strAddress.ToUpper.Trim


                            If (Not IsValidCallsign(strAddress)) And (Not IsValidTacticalAddress(strAddress, True, 24)) And (IsContactOrGroupaddress(strAddress) = False) Then
                                MsgBox("'" & strAddress & "' is not a valid radio callsign, tactical address, contact or group address", MsgBoxStyle.Information)
                                Continue For
                            End If
                        End If

                        If strAddress.Trim() <> "" Then txtToAddresses.AppendText(strAddress.Trim() & ";")

                    Next

                    strToAddressTokens = txtToAddresses.Text.Replace(","c, ";"c).Split(";"c)
                End If

            Catch ex As Exception
                If Me Is Nothing OrElse txtToAddresses Is Nothing Then Return
                Exceptions("MessageEditor.ProcessToAddresses exception: " & Err.Description, True)
            End Try

        End If

    End Sub

    ''' <summary>
    ''' Replies to the sender and the other To recipients, keeping Cc as Cc and leaving out our own
    ''' main and enabled auxiliary callsigns. Captures the original's details for templates, looks
    ''' up a reply template from its form XML, and always shows the form modeless.
    ''' </summary>
    Public Sub ReplyToAll(ByVal strMessageId As String)
        If Me Is Nothing OrElse blnFormClosing Then Return ' not sure how this could happen, but give some protection for crash dumps.

        blnIsReply = True
        blnIsReplyAll = True
        strOriginalID = strMessageId
        ' The original is flagged as replied as soon as the editor opens.
        objExpressDatabase.SetMessageReplied(strMessageId, True)

        SetFavoriteTemplates()
        Me.Text = "   Enter a reply to this message from " & strMyCallsign

        Dim objMessage As New Message()
        objMessage.Mime = objExpressDatabase.GetMime(strMessageId)
        objMessage.DecodeMime()

        strOriginalSubject = objMessage.Subject
        strOriginalSender = objMessage.Sender
        strOriginalDate = FormatDate(objMessage.MessageDate)
        strOriginalDTG = FormatDTG(objMessage.MessageDate)
        strOriginalUtcDate = Format(objMessage.MessageDate, "yyyy\/MM\/ddZ")
        strOriginalUtcTime = Format(objMessage.MessageDate, "HH\:mmZ")
        strOriginalLocalDate = Format(objMessage.MessageDate.ToLocalTime, "yyyy\/MM\/dd")
        strOriginalLocalTime = Format(objMessage.MessageDate.ToLocalTime, "HH\:mm")
        strOriginalSize = objExpressDatabase.GetMessageSize(strOriginalID)
        strOriginalAttachmentCount = objMessage.Attachments.Count.ToString
        Dim blnIsSending As Boolean = blnIsReply Or blnIsReplyAll Or blnIsAcknowledgement Or blnIsForward
        strOriginalBody = objMessage.DisplayFormat(False, blnIsSending)
        strRoutingFlag = objMessage.RoutingFlag


        ' The route is decided before the reply template is looked up.
        If SetRouteType() = False Then Return

        strOriginalXML = FindXMLfile(objMessage)

        If strOriginalXML <> "" Then
            ' Non-empty only when blnFormAutoOpenReply is set and the form names a reply_template.
            strReplyTemplate = CheckForReplyTemplate(strOriginalXML)

        End If


        InitializeMessageBody(vbCrLf & "----- Message from " & objMessage.Sender & " sent " & FormatDate(objMessage.MessageDate) & " -----" & vbCrLf & vbCrLf, strReplyTemplate, True)

        ' The original sender goes first. Each further To address is skipped when it is our main
        ' callsign or an auxiliary callsign found by FindAuxCallsign.
        txtToAddresses.Text = objMessage.Sender & ";"
        For Each strAddress As String In objMessage.ToAddresses
            If (strAddress <> strMyCallsign) And (FindAuxCallsign(dicMyAuxCallsigns, strAddress) Is Nothing) Then
                txtToAddresses.AppendText(strAddress & ";")
            End If
        Next

        ProcessToAddresses()


        For Each strAddress As String In objMessage.CcAddresses
            txtCcAddresses.AppendText(strAddress & ";")
        Next

        ProcessCcAddresses()


        ' Adds "Re:" unless the subject already starts with "RE:" in any case.
        If Not objMessage.Subject.ToUpper.StartsWith("RE:") Then
            txtSubject.Text = "Re:" & objMessage.Subject
        Else
            txtSubject.Text = objMessage.Subject.Trim()
        End If

        txtMessageBody.AppendText(objMessage.DisplayFormat(False, blnIsSending))
        txtMessageBody.Focus()
        Me.Show()
    End Sub


    ''' <summary>
    ''' Replies to the sender only, with the same capture and reply-template lookup as ReplyToAll.
    ''' This one also takes the peer-to-peer flag from the original and honours blnModalEdit.
    ''' </summary>
    Public Sub ReplyToSender(ByVal strMessageId As String)
        If Me Is Nothing OrElse blnFormClosing Then Return ' not sure how this could happen, but give some protection for crash dumps.
        blnIsReply = True
        strOriginalID = strMessageId
        objExpressDatabase.SetMessageReplied(strMessageId, True)

        SetFavoriteTemplates()

        Me.Text = "   Enter a reply to this message from " & strMyCallsign

        Dim objMessage As New Message()
        objMessage.Mime = objExpressDatabase.GetMime(strMessageId)
        objMessage.DecodeMime()

        strOriginalSubject = objMessage.Subject
        strOriginalSender = objMessage.Sender
        strOriginalDate = FormatDate(objMessage.MessageDate)
        strOriginalDTG = FormatDTG(objMessage.MessageDate)
        strOriginalUtcDate = Format(objMessage.MessageDate, "yyyy\/MM\/ddZ")
        strOriginalUtcTime = Format(objMessage.MessageDate, "HH\:mmZ")
        strOriginalLocalDate = Format(objMessage.MessageDate.ToLocalTime, "yyyy\/MM\/dd")
        strOriginalLocalTime = Format(objMessage.MessageDate.ToLocalTime, "HH\:mm")
        strOriginalSize = objExpressDatabase.GetMessageSize(strOriginalID)
        strOriginalAttachmentCount = objMessage.Attachments.Count.ToString
        Dim blnIsSending As Boolean = blnIsReply Or blnIsReplyAll Or blnIsAcknowledgement Or blnIsForward
        strOriginalBody = objMessage.DisplayFormat(False, blnIsSending)
        strOriginalXML = FindXMLfile(objMessage)

        If strOriginalXML <> "" Then
            strReplyTemplate = CheckForReplyTemplate(strOriginalXML)
        End If

        blnPeerToPeerMessage = objMessage.PeerToPeer
        strRoutingFlag = objMessage.RoutingFlag

        If SetRouteType() = False Then Return

        InitializeMessageBody(vbCrLf & "----- Message from " & objMessage.Sender & " sent " & FormatDate(objMessage.MessageDate) & " -----" & vbCrLf & vbCrLf, strReplyTemplate, True)

        txtToAddresses.Text = objMessage.Sender & ";"
        ProcessToAddresses()

        If Not objMessage.Subject.ToUpper.StartsWith("RE:") Then
            txtSubject.Text = "Re: " & objMessage.Subject
        Else
            txtSubject.Text = objMessage.Subject.Trim()
        End If

        txtMessageBody.AppendText(objMessage.DisplayFormat(False, blnIsSending))
        If blnModalEdit = True Then
            Me.ShowDialog()
        Else
            Me.Show()
        End If


        ' With ShowDialog this runs only after the editor closes.
        txtMessageBody.Focus()


    End Sub

    ''' <summary>
    ''' Builds a locked acknowledgement: a fixed body describing the received message, subject "ACK:
    ''' ...", To set to the original sender, and From set to the callsign the original was received
    ''' on. strAcknowledgeID links the posted reply to the original, and receipt request,
    ''' attachments, templates and editing are all disabled.
    ''' </summary>
    Public Sub AcknowledgeReceipt(ByVal strMessageId As String)
        If Me Is Nothing OrElse blnFormClosing Then Return ' not sure how this could happen, but give some protection for crash dumps.
        blnIsAcknowledgement = True

        objExpressDatabase.SetMessageSentAck(strMessageId, True)

        SetFavoriteTemplates()


        Dim objMessage As New Message()
        objMessage.Mime = objExpressDatabase.GetMime(strMessageId)
        objMessage.DecodeMime()

        strOriginalSubject = objMessage.Subject
        strOriginalSender = objMessage.Sender
        strOriginalDate = FormatDate(objMessage.MessageDate)
        strOriginalDTG = FormatDTG(objMessage.MessageDate)
        strOriginalUtcDate = Format(objMessage.MessageDate, "yyyy\/MM\/ddZ")
        strOriginalUtcTime = Format(objMessage.MessageDate, "HH\:mmZ")
        strOriginalLocalDate = Format(objMessage.MessageDate.ToLocalTime, "yyyy\/MM\/dd")
        strOriginalLocalTime = Format(objMessage.MessageDate.ToLocalTime, "HH\:mm")
        strOriginalSize = objExpressDatabase.GetMessageSize(strMessageId)
        strOriginalAttachmentCount = objMessage.Attachments.Count.ToString
        Dim blnIsSending As Boolean = blnIsReply Or blnIsReplyAll Or blnIsAcknowledgement Or blnIsForward
        strOriginalBody = objMessage.DisplayFormat(False, blnIsSending)

        strOriginalXML = FindXMLfile(objMessage)

        blnPeerToPeerMessage = objMessage.PeerToPeer
        strRoutingFlag = objMessage.RoutingFlag
        Dim strXSender As String

        If SetRouteType() = False Then Return

        strXSender = objMessage.GetSenderForReply()

        Me.Text = "   Acknowledge receipt of message by " & strXSender
        ' The body ends with the no-change text, so PostMessage's NoChangeAllowed test finds it
        ' and does not append that text again.
        txtMessageBody.Text = strMessageAcknowledgementText & vbCrLf & vbCrLf & "The following message was received by " & strXSender & vbCrLf & vbCrLf & "Subject: " & objMessage.Subject & vbCrLf & "Sender: " & objMessage.Sender & vbCrLf & "To: " & strXSender & vbCrLf & "Received: " & objExpressDatabase.GetMessageTime(strMessageId) & " UTC" & vbCrLf & "Acknowledged: " & TimestampStandard() & " UTC" & vbCrLf & "Message-ID: " & strMessageId & vbCrLf & "Number of attachments: " & objMessage.Attachments.Count.ToString() & vbCrLf & "Size: " & objExpressDatabase.GetMessageSize(strMessageId) & vbCrLf & vbCrLf & strNoMessageChangesText & vbCrLf
        txtToAddresses.Text = objMessage.Sender & ";"

        ProcessToAddresses()

        ' The prefix is added unless the subject already starts with "ACK:" in any case.
        If Not objMessage.Subject.ToUpper.StartsWith("ACK:") Then
            txtSubject.Text = "ACK: " & objMessage.Subject
        Else
            txtSubject.Text = objMessage.Subject.Trim()
        End If

        cmbSender.Text = strXSender
        ' SetUpSenders in Load reselects the sender from strSender.
        strSender = strXSender
        ' disallow edit

        strAcknowledgeID = strMessageId

        chkRequestReadAck.Checked = False
        chkRequestReadAck.Enabled = False

        blnNoChangeAllowed = True
        txtMessageBody.ReadOnly = True
        txtSubject.ReadOnly = True
        mnuAttachments.Enabled = False
        mnuTempate.Enabled = False

        If blnModalEdit = True Then
            Me.ShowDialog()
        Else
            Me.Show()
        End If

        txtToAddresses.Focus()


    End Sub

    ''' <summary>
    ''' Addresses are normalised each time the operator leaves the field.
    ''' </summary>
    Private Sub txtCcAddresses_Leave(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtCcAddresses.Leave
        ProcessCcAddresses()
    End Sub

    Private Sub txtToAddresses_Leave(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtToAddresses.Leave
        ProcessToAddresses()
    End Sub

    ''' <summary>
    ''' Opens the template manager and applies a chosen template through SetupTemplate.
    ''' </summary>
    Private Sub mnuTempate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuTempate.Click

        Dim stcTemplate As Globals.FileDescriptor
        If Me Is Nothing OrElse blnFormClosing Then Return

        AbortFormServer()


        ' Show the template selector dialog box.  Get a new template if chosen.
        Dim objSelector As New TemplateManager(True)

        If objSelector.ShowDialog = Windows.Forms.DialogResult.OK Then

            ' Get the file name and set up the new message
            stcTemplate = objSelector.SelectedTemplate()

            If stcTemplate IsNot Nothing Then
                SetupTemplate(stcTemplate.FullPath)
            End If

        End If


    End Sub

    ''' <summary>
    ''' Loads a template by full path or bare file name and passes the current fields and the
    ''' original message's details to Template.ReadTemplate. ParseTemplate then applies the result.
    ''' A read failure sets blnAbortMessage and closes the editor.
    ''' </summary>
    Private Sub SetupTemplate(ByVal strFileName As String)

        ' A name without "\" is looked up with FindTemplateFile; a name that is not found shows an
        ' error and nothing changes.
        If Not strFileName.Contains("\") Then
            Dim stcTemplate As Globals.FileDescriptor

            stcTemplate = FindTemplateFile(strFileName)
            If stcTemplate Is Nothing Then
                MessageBox.Show("Unable to open template " & strFileName, "Can't open template", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return
            Else
                strFileName = stcTemplate.FullPath
            End If
        End If


        Dim objTemplate As New Template(Me)

        Dim stcArgs As New Template.TemplateReadArgs

        stcArgs.strTemplateFile = strFileName
        stcArgs.strMsgTo = txtToAddresses.Text.Trim()
        stcArgs.strMsgCC = txtCcAddresses.Text.Trim()
        stcArgs.strMsgSender = cmbSender.Text.Trim()
        stcArgs.blnIsReply = blnIsReply
        stcArgs.blnIsForward = blnIsForward
        stcArgs.strReplyTemplate = strReplyTemplate
        stcArgs.blnIsAcknowledgement = blnIsAcknowledgement

        stcArgs.strMsgReceivedID = strOriginalID
        stcArgs.strMsgReceivedDate = strOriginalDate
        stcArgs.strMsgReceivedDTG = strOriginalDTG
        stcArgs.strMsgReceivedUtcDate = strOriginalUtcDate
        stcArgs.strMsgReceivedUtcTime = strOriginalUtcTime
        stcArgs.strMsgReceivedLocalDate = strOriginalLocalDate
        stcArgs.strMsgReceivedLocalTime = strOriginalLocalTime
        stcArgs.strMsgReceivedSender = strOriginalSender
        stcArgs.strMsgReceivedSize = strOriginalSize
        stcArgs.strMsgReceivedAttachmentCount = strOriginalAttachmentCount

        stcArgs.strMsgReceivedSubject = strOriginalSubject
        stcArgs.strMsgReceivedBody = strOriginalBody
        stcArgs.strMsgReceivedXML = strOriginalXML

        stcArgs.strMsgSubject = txtSubject.Text.Trim()
        stcArgs.strMsgBody = txtMessageBody.Text
        stcArgs.blnMsgP2P = blnPeerToPeerMessage

        stcArgs.blnMsgRadioOnly = blnRadioOnly
        stcArgs.blnMsgPostOffice = blnPostOffice

        ' Operator name from the base callsign's INI section.
        stcArgs.strName = objINIFile.GetString(GetBaseCallsign(strMyCallsign), "Name", "")

        If objTemplate.ReadTemplate(stcArgs) = True Then
            ParseTemplate(objTemplate, True)
            blnAbortMessage = False
        Else
            blnAbortMessage = True
            objTemplate = Nothing
            ' The editor closes itself here; FormClosing may still prompt if fields are filled.
            Me.Close()
        End If
        objTemplate = Nothing

    End Sub

    ''' <summary>
    ''' Applies a read template. Message-type flags (when the template sets one) and the route come
    ''' first. Then non-empty To, Cc, subject and body override the fields, and attachments and form
    ''' files are added. Empty template fields leave the current values in place.
    ''' </summary>
    Private Sub ParseTemplate(ByVal objTemplate As Template, Optional ByVal blnFillBody As Boolean = True)
        If objTemplate Is Nothing Then Return

        If objTemplate.blnFoundMsgType = True Then
            blnPeerToPeerMessage = objTemplate.blnIsP2P
            blnRadioOnly = objTemplate.blnIsRadioOnly
            blnPostOffice = objTemplate.blnIsPostOffice
        End If

        ' The route is re-evaluated; declining radio-only ends here with the form closing.
        If SetRouteType() = False Then Return

        If objTemplate.strTo.Length > 0 Then txtToAddresses.Text = objTemplate.strTo.Replace(","c, ";"c)
        If objTemplate.strCC.Length > 0 Then txtCcAddresses.Text = objTemplate.strCC.Replace(","c, ";"c)

        If objTemplate.strSubject.Length > 0 Then
            txtSubject.Text = objTemplate.strSubject
        End If

        If blnFillBody And objTemplate.strMessage.Length > 0 Then
            txtMessageBody.Text = objTemplate.strMessage
            ' A template can lock the body but never unlock it.
            blnNoChangeAllowed = blnNoChangeAllowed Or objTemplate.blnReadOnly
            txtMessageBody.ReadOnly = blnNoChangeAllowed
            txtSubject.ReadOnly = blnNoChangeAllowed
        End If

        If objTemplate.strAttachments <> "" Then ParseAttachments(objTemplate.strAttachments)

        If objTemplate.lstAttachedFile.Count > 0 Then AddFormAttachments(objTemplate.lstAttachedFile)

    End Sub

    Private Sub AddFormAttachments(lstAttachedFile As List(Of FileDescriptor))
        ' The form supplies form instances as attachments via a list of pairs <filename,data-string>.

        ' Write the pair to a temp file, add to the attachments list, and then delete the temp file.
        Dim strTempDir As String = strExecutionDirectory & strMyCallsign & "\Temp\"
        ' make sure temp directory exists
        If Not System.IO.Directory.Exists(strTempDir) Then
            System.IO.Directory.CreateDirectory(strTempDir)
        End If

        For Each stcFormFile As Globals.FileDescriptor In lstAttachedFile

            ' We have a simple file name and the content for a form.
            Dim strTempFile As String = If(stcFormFile.Name, "").Trim()

            ' Example: a form name "forms/a:b.xml" becomes "forms\a_b.xml" and then "a_b.xml", so
            ' only a bare file name lands in the temp folder.
            strTempFile = strTempFile.Replace(":"c, "_"c).Replace("/"c, "\"c)
            Dim intPos As Integer = strTempFile.LastIndexOf("\"c)
            If intPos >= 0 Then
                strTempFile = strTempFile.Substring(intPos + 1)
            End If
            strTempFile = strTempFile.Trim()
            ' A blank or dot-only name ends the loop, and the remaining forms are not attached.
            If strTempFile = "" OrElse strTempFile = "." OrElse strTempFile = ".." Then
                Exceptions("Error creating temp file for form attachment -- the form supplied an invalid file name.", True)
                Exit Sub
            End If

            strTempFile = strTempDir & strTempFile
            Try
                System.IO.File.WriteAllText(strTempFile, stcFormFile.Text)
            Catch
                Exceptions("Error creating temp file for form attachment -- " & strTempFile & " -- " & Err.Description, True)
                Exit Sub
            End Try

            ' AttachFile reads the bytes into memory, so the temp file can be deleted right away.
            AttachFile(strTempFile)
            Try
                System.IO.File.Delete(strTempFile)
            Catch
            End Try

        Next


    End Sub

    ''' <summary>
    ''' Template attachments are comma-separated paths, and AttachFile skips blank entries.
    ''' </summary>
    Private Sub ParseAttachments(ByVal strAttachments As String)

        Dim strFile As String

        For Each strFile In strAttachments.Split(","c)
            AttachFile(strFile.Trim())
        Next


    End Sub

    ''' <summary>
    ''' Reads a file into a new Attachment named after its last "\" segment, then appends it to the
    ''' list and to the attachment box. An unreadable file shows a message and adds nothing.
    ''' </summary>
    Private Sub AttachFile(ByVal strFile As String)
        ' attach a file
        If Me Is Nothing Then Return

        If strFile = "" Then Exit Sub

        Dim aryBuffer As Byte()
        Try
            Using objReader As New System.IO.BinaryReader(System.IO.File.Open(strFile, IO.FileMode.Open, IO.FileAccess.Read))
                ' ReadBytes returns at most 10,000,000 bytes of the file.
                aryBuffer = objReader.ReadBytes(10000000) ' Limit file size.
            End Using
        Catch
            If Me Is Nothing Then Return
            MsgBox("File not found or is not accessible: " & strFile, MsgBoxStyle.Information)
            Exit Sub
        End Try

        Try

            Dim aryFileParts() As String

            aryFileParts = strFile.Split("\"c, "/"c)
            Dim strJustFileName As String = aryFileParts(aryFileParts.Length - 1)

            Dim stcAttachment As New Attachment()
            stcAttachment.FileName = strJustFileName
            stcAttachment.Image = aryBuffer
            stcAttachment.FileSize = stcAttachment.Image.Length

            lstAttachments.Add(stcAttachment)


            txtAttachments.AppendText(stcAttachment.FileName & ";")

            ' filesize control simply monitors attachment size.

        Catch
            If Me Is Nothing Then Return
            Exceptions("MessageEditor.AttachFile exception on " & strFile & " " & Err.Description, True)
            MessageBox.Show("Error attaching file " & strFile & "  " & Err.Description, "Error attaching file", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

    End Sub


    Private Sub txtMessageBody_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtMessageBody.TextChanged

    End Sub

    ''' <summary>
    ''' Loads the dictionary from the Dictionary folder under the execution directory on every run,
    ''' cleans its replacement records, then checks a copy of the body. Corrections come back
    ''' through the DeletedWord and ReplacedWord handlers.
    ''' </summary>
    Private Sub mnuSpellCheck_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSpellCheck.Click

        If Me Is Nothing OrElse blnFormClosing Then Return

        AbortFormServer()

        Try
            SpellChecker.Dictionary.DictionaryFolder = strExecutionDirectory & "Dictionary\"
            SpellChecker.Dictionary.Initialize()

            Dim intRemovedCount As Integer = ValidateSpellCheckerReplacementRecords(SpellChecker.Dictionary.ReplaceCharacters)
            If intRemovedCount > 0 Then
                Exceptions("MessageEditor spell check skipped " & intRemovedCount.ToString() & " invalid [Replace] record(s) in " & SpellChecker.Dictionary.DictionaryFile, True)
            End If

            SpellChecker.Text = txtMessageBody.Text
            SpellChecker.SpellCheck()
        Catch ex As Exception
            MsgBox("Error during spell check: " & ex.Message, MsgBoxStyle.Exclamation)
        End Try

    End Sub

    Private Shared Function ValidateSpellCheckerReplacementRecords(objReplacementRecords As System.Collections.ArrayList) As Integer
        ' make sure sure each Dictionary.ReplaceCharacters record is a pair of words as required

        ' This method is filtering a badly formed (old) replacement file.  These filters should not be needed
        ' for newly supplied replacement files.
        If objReplacementRecords Is Nothing OrElse objReplacementRecords.Count = 0 Then Return 0

        Dim intRemovedCount As Integer = 0

        ' Walks backwards so RemoveAt does not shift records not yet visited. For example, "teh
        ' the" is rewritten as "teh the", while "teh" or "a b c" is removed and counted.
        For ix As Integer = objReplacementRecords.Count - 1 To 0 Step -1

            Dim strRecord As String

            ' Entries that are not strings are treated as empty and removed.
            strRecord = TryCast(objReplacementRecords(ix), String)
            If strRecord Is Nothing Then strRecord = ""

            ' Each replacement record consists of a pair of words separated by whitespace
            Dim objMatches As System.Text.RegularExpressions.MatchCollection = System.Text.RegularExpressions.Regex.Matches(strRecord, "[^\s]+")

            If objMatches.Count = 2 Then
                ' The record is OK, but may have contain more than one space separator
                objReplacementRecords(ix) = objMatches(0).Value & " " & objMatches(1).Value
            Else
                ' The record is bad, remove it and keep going.
                objReplacementRecords.RemoveAt(ix)
                intRemovedCount += 1
            End If
        Next

        Return intRemovedCount

    End Function

    Private Sub SpellChecker_MisspelledWord(ByVal sender As System.Object, ByVal e As NetSpell.SpellChecker.SpellingEventArgs)

    End Sub

    Private Sub SpellChecker_DoubledWord(ByVal sender As System.Object, ByVal e As NetSpell.SpellChecker.SpellingEventArgs)

    End Sub

    Private Sub SpellChecker_EndOfText(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    ''' <summary>
    ''' Removes the deleted word at e.TextIndex, then restores the operator's selection. If that
    ''' selection would now run past the shortened text, only its start position is kept.
    ''' </summary>
    Private Sub SpellChecker_DeletedWord(ByVal sender As System.Object, ByVal e As NetSpell.SpellChecker.SpellingEventArgs)

        If Not txtMessageBody Is Nothing Then

            Try
                Dim intSelectionStart As Integer = txtMessageBody.SelectionStart
                Dim intSelectionLength As Integer = txtMessageBody.SelectionLength

                txtMessageBody.Select(e.TextIndex, e.Word.Length)

                txtMessageBody.SelectedText = ""

                If intSelectionStart + intSelectionLength > txtMessageBody.Text.Length Then intSelectionLength = 0
                txtMessageBody.Select(intSelectionStart, intSelectionLength)

            Catch
                If Not txtMessageBody Is Nothing Then
                    MessageBox.Show("Error while deleting word: " & Err.Description, "Word delete error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
            End Try

        End If

    End Sub

    ''' <summary>
    ''' Same pattern for replacements, swapping in e.ReplacementWord at e.TextIndex.
    ''' </summary>
    Private Sub SpellChecker_ReplacedWord(ByVal sender As System.Object, ByVal e As NetSpell.SpellChecker.ReplaceWordEventArgs)

        If Not txtMessageBody Is Nothing Then

            Try
                Dim intSelectionStart As Integer = txtMessageBody.SelectionStart
                Dim intSelectionLength As Integer = txtMessageBody.SelectionLength
                txtMessageBody.Select(e.TextIndex, e.Word.Length)

                txtMessageBody.SelectedText = e.ReplacementWord

                If intSelectionStart + intSelectionLength > txtMessageBody.Text.Length Then intSelectionLength = 0
                txtMessageBody.Select(intSelectionStart, intSelectionLength)

            Catch
                If Not txtMessageBody Is Nothing Then
                    MessageBox.Show("Error while replacing word: " & Err.Description, "Word replace error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
            End Try

        End If

    End Sub

    ''' <summary>
    ''' A bare file name in the INI is resolved once and its full path written back, so later clicks
    ''' skip the lookup. If the file cannot be found, the click does nothing.
    ''' </summary>
    Private Sub mnuFavoriteTemplate1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuFavoriteTemplate1.Click
        AbortFormServer()

        Dim strFile As String = objINIFile.GetString(callsignAndQualifier, "Favorite template file 1", "")
        If strFile <> "" AndAlso Not strFile.Contains("\") Then
            Dim stcTemplate As FileDescriptor = FindTemplateFile(strFile)
            If stcTemplate Is Nothing Then Return
            strFile = stcTemplate.FullPath
            objINIFile.WriteString(callsignAndQualifier, "Favorite template file 1", strFile)
        End If

        SetupTemplate(strFile)
    End Sub

    ''' <summary>
    ''' Same as favourite 1, using the slot 2 INI keys.
    ''' </summary>
    Private Sub mnuFavoriteTemplate2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuFavoriteTemplate2.Click
        AbortFormServer()

        Dim strFile As String = objINIFile.GetString(callsignAndQualifier, "Favorite template file 2", "")
        If strFile <> "" AndAlso Not strFile.Contains("\") Then
            Dim stcTemplate As FileDescriptor = FindTemplateFile(strFile)
            If stcTemplate Is Nothing Then Return
            strFile = stcTemplate.FullPath
            objINIFile.WriteString(callsignAndQualifier, "Favorite template file 2", strFile)
        End If

        SetupTemplate(strFile)
    End Sub

    ''' <summary>
    ''' Same as favourite 1, using the slot 3 INI keys.
    ''' </summary>
    Private Sub mnuFavoriteTemplate3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuFavoriteTemplate3.Click
        AbortFormServer()

        Dim strFile As String = objINIFile.GetString(callsignAndQualifier, "Favorite template file 3", "")
        If strFile <> "" AndAlso Not strFile.Contains("\") Then
            Dim stcTemplate As FileDescriptor = FindTemplateFile(strFile)
            If stcTemplate Is Nothing Then Return
            strFile = stcTemplate.FullPath
            objINIFile.WriteString(callsignAndQualifier, "Favorite template file 3", strFile)
        End If

        SetupTemplate(strFile)
    End Sub

    ''' <summary>
    ''' Same as favourite 1, using the slot 4 INI keys.
    ''' </summary>
    Private Sub mnuFavoriteTemplate4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuFavoriteTemplate4.Click
        AbortFormServer()

        Dim strFile As String = objINIFile.GetString(callsignAndQualifier, "Favorite template file 4", "")
        If strFile <> "" AndAlso Not strFile.Contains("\") Then
            Dim stcTemplate As FileDescriptor = FindTemplateFile(strFile)
            If stcTemplate Is Nothing Then Return
            strFile = stcTemplate.FullPath
            objINIFile.WriteString(callsignAndQualifier, "Favorite template file 4", strFile)
        End If

        SetupTemplate(strFile)
    End Sub

    ''' <summary>
    ''' Stops a pending form server or its listener thread before the editor changes state. It is
    ''' called at the start of most menu and button actions and on close, and every error, including
    ''' thread-state errors, is ignored.
    ''' </summary>
    Private Sub AbortFormServer()
        ' Established form server wait thread aborts on new task

        Try
            ' The global objFormServer takes precedence; the listener thread is aborted only when
            ' there is no server object.
            If objFormServer IsNot Nothing Then
                objFormServer.Abort()
                objFormServer = Nothing
            ElseIf thrFormListenThread IsNot Nothing Then
                If thrFormListenThread.IsAlive Then
                    Try
                        thrFormListenThread.Abort()
                    Catch
                    End Try
                End If
                thrFormListenThread = Nothing
            End If

        Catch ex As System.Threading.ThreadStateException

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Returns the text of the first attachment named SOLRITRA_Express_Form_*.xml, using the same test
    ''' as HasXmlFormAttachment, or "" when there is none.
    ''' </summary>
    Private Function FindXMLfile(ByVal objMessage As Message) As String

        ' Find the XML input field from the message's attachments
        For Each Attachment As Attachment In objMessage.Attachments

            'We use to check for INPUT or OUTPUT tags to see if this is an SOLRITRA_Express form, but
            'we don't seem to mark those files anymore, and I don't think we care if we put them in a reply.
            'Perhaps we should verify that there's not a File_Version tag (this is an INPUT or OUTPUT form),
            'but for the moment that seems OK.
            Dim intPos As Integer = Attachment.FileName.IndexOf(".xml", StringComparison.InvariantCultureIgnoreCase)
            If Attachment.FileName.IndexOf("SOLRITRA_Express_Form_", StringComparison.InvariantCultureIgnoreCase) = 0 _
                    And intPos > 0 _
                Then
                Return ByteArrayToString(Attachment.Image)
            End If
        Next

        Return ""
    End Function

    Private Function CheckForReplyTemplate(ByVal strOriginalXML As String) As String
        ' Get the form from the message XML
        ' Extract the reply template file name and return it.
        If Not blnFormAutoOpenReply Then Return ""
        Dim strStep As String = "Parse XML file"

        Try
            Dim objParser As New XMLlib.XMLclass
            Dim objRoot As XMLlib.XMLelement = objParser.Parse(strOriginalXML, False)
            ' A missing root and a missing form_parameters element both mean there is no reply
            ' template.
            If objRoot Is Nothing Then Return "" ' no form instance?
            Dim objForm As XMLlib.XMLelement = objRoot.Find("form_parameters")
            If objForm Is Nothing Then Return ""

            strStep = "Process form parameters"

            Dim strReplyTemplate As String = objForm.ValueOf("reply_template", "")
            strReplyTemplate = SanitizeReplyTemplateName(strReplyTemplate)

            Return strReplyTemplate

        Catch

            Exceptions("MessageEditor.CheckForReplyTemplate (" & strStep & ") exception: " & Err.Description, True)
            Return ""
        End Try


    End Function

    ''' <summary>
    ''' Trims the input, cuts everything up to the last "\", "/" or ":", and rejects "." and "..".
    ''' "C:\forms\Reply.txt" gives "Reply.txt", and "forms/" gives "".
    ''' </summary>
    Private Function SanitizeReplyTemplateName(ByVal strInput As String) As String
        ' Do a bit of house-cleaning on strInput.

        ' Does the form want a reply template?
        If strInput Is Nothing OrElse strInput.Trim = "" Then Return ""

        Dim strTemplate As String = strInput.Trim

        ' Pick up just the file name and extension (no path)
        ' Strip anything before the last backslash or forward slash
        Dim intPos As Integer = strTemplate.LastIndexOf("\"c)
        Dim intPos2 As Integer = strTemplate.LastIndexOf("/"c)
        If intPos2 > intPos Then intPos = intPos2
        intPos2 = strTemplate.LastIndexOf(":"c)
        If intPos2 > intPos Then intPos = intPos2
        If intPos >= 0 Then
            ' There's a slash -- strip everything before it.
            If intPos + 1 >= strTemplate.Length Then
                ' There is nothing after the last slash
                Return ""
            End If
            strTemplate = strTemplate.Substring(intPos + 1).Trim()
        End If

        ' Presumably, we're ready for the FindReplyTemplate to find it.
        If strTemplate = "." OrElse strTemplate = ".." Then strTemplate = ""

        Return strTemplate

    End Function

    ''' <summary>
    ''' Lists the senders found in the body; picking one replaces the whole To field.
    ''' </summary>
    Private Sub mnuSenders_Click(sender As System.Object, e As System.EventArgs) Handles mnuSenders.Click
        Dim objSenderList As New DialogListOfSenders(txtMessageBody.Text)


        If objSenderList.ShowDialog = DialogResult.OK Then
            txtToAddresses.Text = objSenderList.SelectedSender
        End If

    End Sub

    ''' <summary>
    ''' Tab or Enter in the subject moves the caret to the start of the message text instead of
    ''' typing a character.
    ''' </summary>
    Private Sub txtSubject_KeyDown(sender As System.Object, e As System.Windows.Forms.KeyEventArgs) Handles txtSubject.KeyDown

        If e.KeyCode = Keys.Tab Or e.KeyCode = Keys.Enter Then
            txtMessageBody.Focus()
            Dim intPos As Integer = FindMessageStart()
            txtMessageBody.Select(intPos, 0)
            e.SuppressKeyPress = True

        End If


    End Sub

    Private Function FindMessageStart() As Integer
        ' use heuristics to find the first line of the actual message in the message body
        ' in this strategy, it's the line immediately following a blank line
        Dim strBody As String
        Dim intPos As Integer

        strBody = Me.txtMessageBody.Text

        If strBody = "" Then Return 0

        ' Example: "Hi\r\n\r\nText" has the pair at index 2 and returns 4, the start of the blank
        ' line. A pair at index 0 also returns 0.
        intPos = strBody.IndexOf(vbCrLf & vbCrLf)
        If intPos > 0 Then
            Return intPos + 2
        End If

        Return 0

    End Function

    ''' <summary>
    ''' Marks Tab as an input key so the KeyDown handler receives it instead of focus moving to the
    ''' next control.
    ''' </summary>
    Private Sub txtSubject_PreviewKeyDown(sender As System.Object, e As System.Windows.Forms.PreviewKeyDownEventArgs) Handles txtSubject.PreviewKeyDown
        If e.KeyCode = Keys.Tab Then
            e.IsInputKey = True
        End If
    End Sub

    Private Sub btnSetDefaults_Click(sender As System.Object, e As System.EventArgs) Handles btnSetDefaults.Click
        ' Show message editor defaults in a modal dialog.

        Dim objDefaults As New DialogSetMessageEditorDefaults()
        objDefaults.ShowDialog()

    End Sub


    Private Sub txtMessageBody_KeyPress(sender As System.Object, e As System.Windows.Forms.KeyPressEventArgs) Handles txtMessageBody.KeyPress

    End Sub

    ''' <summary>
    ''' Each tick stops the timer, advances intLblStatus and restarts it. Step 1 sets bold, step 3
    ''' switches to white on red, and step 30 restores red on light grey, resets the counter to -1
    ''' and leaves the timer stopped.
    ''' </summary>
    Private Sub Timer1_Tick(sender As System.Object, e As System.EventArgs) Handles Timer1.Tick
        Try
            Timer1.Stop()
        Catch

        End Try

        ' With an empty label or an idle counter, the timer simply restarts without changing the
        ' label.
        If lblEditStatus.Text <> "" And intLblStatus >= 0 Then

            intLblStatus += 1

            If intLblStatus = 1 Then
                lblEditStatus.Font = New Font("Segoe UI", 9, FontStyle.Bold)
            ElseIf intLblStatus = 3 Then
                lblEditStatus.Font = New Font("Segoe UI", 9, FontStyle.Bold)
                lblEditStatus.ForeColor = Color.White
                lblEditStatus.BackColor = Color.Red
            ElseIf intLblStatus = 30 Then
                lblEditStatus.Font = New Font("Segoe UI", 9, FontStyle.Bold)
                lblEditStatus.ForeColor = Color.Red
                lblEditStatus.BackColor = Color.FromArgb(255, 240, 240, 240)
                intLblStatus = -1
                Exit Sub
            End If


        End If

        Timer1.Start()
    End Sub
End Class
