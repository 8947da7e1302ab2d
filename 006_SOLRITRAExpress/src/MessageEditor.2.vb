Option Compare Text

Imports System.IO
Imports XMLlib
Imports NetSpell.SpellChecker

''' <summary>
''' One editor per message. The setup methods NewMessage, EditMessage, ForwardMessage, ReplyToAll,
''' ReplyToSender and AcknowledgeReceipt fill fields and flags first and then show the form, so Load
''' sees the mode already set.
''' </summary>
Public Class MessageEditor
    Private SpellChecker As New Spelling
    Private strToAddressTokens() As String
    Private strCcAddressTokens() As String
    Private lstAttachments As New List(Of Attachment)
    ''' <summary>
    ''' Set only by EditMessage: the ID of the draft being edited.
    ''' </summary>
    Private strOriginalMessageId As String
    Private blnPeerToPeerMessage As Boolean
    Private blnRadioOnly As Boolean = False
    Private strFolderName As String
    ''' <summary>
    ''' Set only for acknowledgements. It disables the receipt request in Load and is attached by
    ''' PostMessage to the first message posted.
    ''' </summary>
    Private strAcknowledgeID As String
    Private strPostedMessageID As String
    Private blnAbortMessage As Boolean = False
    ''' <summary>
    ''' Sender taken from a draft in EditMessage. SetUpSenders uses it when strOriginalID is empty.
    ''' </summary>
    Private strSender As String = ""
    ''' <summary>
    ''' ID of the message being replied to. SetUpSenders derives the reply sender from it and
    ''' templates receive it.
    ''' </summary>
    Private strOriginalID As String = ""
    Private strOriginalSubject As String = ""
    Private strOriginalSender As String = ""
    Private strOriginalDate As String = ""
    Private strOriginalDTG As String = ""
    Private strOriginalUtcDate As String = ""
    Private strOriginalUtcTime As String = ""
    Private strOriginalLocalDate As String = ""
    Private strOriginalLocalTime As String = ""
    Private strOriginalSize As String = ""
    Private strOriginalAttachmentCount As String = ""
    Private strOriginalBody As String = ""
    Private strOriginalXML As String = ""
    Private strReplyTemplate As String = ""
    Private strInitialTemplate As String = ""
    Private blnIsReply As Boolean = False
    Private blnIsReplyAll As Boolean = False
    Private blnIsForward As Boolean = False
    Private blnIsAcknowledgement As Boolean = False
    Private blnIsEdit As Boolean = False
    ''' <summary>
    ''' Only EditMessage and ForwardMessage (from its argument) assign this outright. Elsewhere it
    ''' is only OR-ed or set True, so a locked message stays locked.
    ''' </summary>
    Private blnNoChangeAllowed As Boolean = False
    Private blnEnableDefaultTemplate As Boolean = False
    Private strDefaultTemplate As String = ""
    Private strRoutingFlag As String = ""
    ''' <summary>
    ''' Flash state for lblEditStatus: -1 idle, 0 started, then counted up by Timer1_Tick.
    ''' </summary>
    Private intLblStatus As Integer = -1
    ''' <summary>
    ''' One message is posted per server key. These hold that message's To and Cc recipients.
    ''' </summary>
    Private Class ServerMessageLists
        Public lstToAddresses As New List(Of String)
        Public lstCcAddresses As New List(Of String)
    End Class
    ''' <summary>
    ''' Keyed by server name: a contact's post office server, "(none)" for CMS, strEmailMailServer,
    ''' or "P2P:&lt;address&gt;". It exists only while NewPost runs.
    ''' </summary>
    Private dicServers As Dictionary(Of String, ServerMessageLists)

    ''' <summary>
    ''' Addresses that never receive the default CC, the no-change text or the receipt-request text.
    ''' MergeDefaultCC matches them by substring over the whole To field; SystemMessage matches
    ''' whole addresses.
    ''' </summary>
    Private aryNoCC() As String = {"QTH", "SYSTEM", "INQUIRY", "TEST"}
    ''' <summary>
    ''' Max values ask the user to confirm; the matching Stop values refuse the post.
    ''' </summary>
    Private intMaxRecipTotal As Integer = 300
    Private intMaxRecipReceipt As Integer = 50
    Private intMaxRecipRadioOnly As Integer = 20
    Private intMaxRecipROReceipt As Integer = 10
    Private intStopRecipTotal As Integer = 500
    Private intStopRecipReceipt As Integer = 100
    Private intStopRecipRadioOnly As Integer = 40
    Private intStopRecipROReceipt As Integer = 20

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        blnPeerToPeerMessage = False
        ' Paired with the decrement in MessageEditor_FormClosing. When the count returns to 0 the
        ' main form is brought forward.
        intMessageEditOpen += 1
    End Sub

#Region "Attachments"

    Private Sub Attachments()
        Dim objAttachments As New AttachmentsList

        objAttachments.View(strOriginalMessageId, lstAttachments, AllowAddAttachments(strOriginalMessageId), Not blnNoChangeAllowed)
        txtAttachments.Clear()
        For Each stcAttachment As Attachment In lstAttachments
            txtAttachments.AppendText(stcAttachment.FileName & "; ")
        Next
    End Sub


    Private Function AllowAddAttachments(strMessageId As String) As Boolean

        ' If the user isn't allowed to add attachments to an existing message, don't enable the Add button
        If blnNoChangeAllowed = False Then
            Return True
        ElseIf blnIsForward Or blnIsReply Or blnIsReplyAll Then
            Return False    ' Don't allow adding attachments to a message created by forwarding or replying
        Else

            ' Only allow the Add button to be enabled if the original sender matches the current callsign
            Dim objMessage As New Message

            objMessage.Mime = objExpressDatabase.GetMime(strMessageId)
            objMessage.DecodeMime()
            If objMessage.Sender = "" Or objMessage.Sender = strMyCallsign Then     ' If no sender -- then we sent the message
                Return True
            End If
            For Each objAuxCall As KeyValuePair(Of String, AuxCallsign) In dicMyAuxCallsigns
                If objAuxCall.Value.strCallsign = objMessage.Sender Then    ' If this is our auxiliary call that sent the message
                    Return True                                             ' we can add attachments
                End If
            Next
        End If
        Return False        ' In all other cases, don't allow adding attachments
    End Function
#End Region

#Region "Form initialization"

    ''' <summary>
    ''' Runs on the first Show or ShowDialog, after a setup method has filled the fields.
    ''' </summary>
    Private Sub MessageEditor_Load(sender As Object, e As System.EventArgs) Handles Me.Load
        Me.Top = objINIFile.GetInteger("Message Editor", "Top", 100)
        Me.Left = objINIFile.GetInteger("Message Editor", "Left", 100)
        Me.Width = objINIFile.GetInteger("Message Editor", "Width", 600)
        Me.Height = objINIFile.GetInteger("Message Editor", "Height", 600)

        ' The Senders menu appears only for replies, forwards and acknowledgements, whose body
        ' holds a received message to pick senders from.
        mnuSenders.Visible = blnIsAcknowledgement Or blnIsForward Or blnIsReply Or blnIsReplyAll

        txtMessageBody.ReadOnly = blnNoChangeAllowed
        txtSubject.ReadOnly = blnNoChangeAllowed
        If blnNoChangeAllowed Then
            lblEditStatus.Text = "(No changes or editing of this message are allowed)"
            intLblStatus = 0
            Timer1.Start()
        End If
        ' Set by AcknowledgeReceipt. An acknowledgement never requests a receipt.
        If strAcknowledgeID <> "" Then
            chkRequestReadAck.Checked = False
            chkRequestReadAck.Enabled = False
        End If

        SetTextFontAndColors(txtMessageBody, True)
        SetTextFontAndColors(txtToAddresses, True)
        SetTextFontAndColors(txtCcAddresses, True)
        SetTextFontAndColors(txtSubject, True)
        SetTextFontAndColors(txtAttachments, False)
        ' Only new messages take the configured default route. Replies, forwards and edits keep
        ' the route their setup method took from the original.
        If Not blnIsReply And Not blnIsReplyAll And Not blnIsForward And Not blnIsEdit Then
            ' If this is a reply or an edit, the route type dropdown defaults to the way it was sent.
            ' if it's a new message, we might override it with the default route type from the settings

            If blnPeerToPeerMessage Then
                ' Assigning Text selects the matching item. When the selection changes this raises
                ' SelectedIndexChanged and runs CheckRouteType, so the flags follow the combo box.
                cmbRouteType.Text = "Peer-to-Peer Message"
            ElseIf Not blnIsReply And Not blnIsReplyAll And Not blnIsAcknowledgement Then
                ' "R" means radio-only and "P" peer-to-peer. Anything else, including the default
                ' "C", means Tortatra.
                Dim strDefaultRouteType As String = objINIFile.GetString(CallsignAndQualifier(), "Default message route type", "C")
                If strDefaultRouteType = "R" Then
                    cmbRouteType.Text = "Radio-Only Message"
                ElseIf strDefaultRouteType = "P" Then
                    cmbRouteType.Text = "Peer-to-Peer Message"
                Else
                    cmbRouteType.Text = "Tortatra Message"
                End If
            End If
            ' This may close the form when radio-only is chosen and the user declines to go on
            ' without MPS.
            SetRouteType()  ' This takes care of (a) disabling things like CC for Peer-to-Peer,
            '               or (b) verifying that we have registered MPS for radio-only messages
        End If

        SetUpSenders()

        ' Handlers are added here once, since Load runs once per form.
        AddHandler SpellChecker.DeletedWord, AddressOf SpellChecker_DeletedWord
        AddHandler SpellChecker.DoubledWord, AddressOf SpellChecker_DoubledWord
        AddHandler SpellChecker.MisspelledWord, AddressOf SpellChecker_MisspelledWord
        AddHandler SpellChecker.ReplacedWord, AddressOf SpellChecker_ReplacedWord
        AddHandler SpellChecker.EndOfText, AddressOf SpellChecker_EndOfText

        ' Read here and written back in MessageEditor_FormClosing, so changes to these properties
        ' persist.
        SpellChecker.IgnoreWordsWithDigits = objINIFile.GetBoolean("Spell", "IgnoreWordsWithDigits", True)
        SpellChecker.IgnoreAllCapsWords = objINIFile.GetBoolean("Spell", "IgnoreAllCapsWords", True)
        SpellChecker.IgnoreHtml = objINIFile.GetBoolean("Spell", "IgnoreHtml", True)
        SpellChecker.MaxSuggestions = objINIFile.GetInteger("Spell", "MaxSuggestions", 25)

        ' A caret at 0 puts the typed reply above the "----- Message from" header.
        If blnIsReply Then      ' For replies put the cursor at the start of the body, so the user can type 
            '                   ' material for Ctrl+R insertion
            txtMessageBody.Select()
            txtMessageBody.Focus()
            txtMessageBody.Select(0, 0)
        Else
            txtToAddresses.Focus()
        End If
        ' The default CC is merged only for Tortatra route messages, after route type and addresses
        ' are settled.
        If cmbRouteType.Text = "Tortatra Message" Then
            MergeDefaultCC()
        End If
        ' The template is applied last, so its To, Cc, subject and body override what the setup
        ' method placed. A template that cannot be read closes the editor.
        If blnEnableDefaultTemplate And strDefaultTemplate <> "" Then
            SetupTemplate(strDefaultTemplate)
        End If
    End Sub

    ''' <summary>
    ''' Appends the semicolon-separated "Default CC" entries to Cc, unless To names a system address
    ''' or the entry is already in To or Cc.
    ''' </summary>
    Private Sub MergeDefaultCC()
        Dim strDefaultCC As String = objINIFile.GetString(CallsignAndQualifier(), "Default CC", "")

        If strDefaultCC = "" Then Return

        ' String.Contains is ordinal and ignores Option Compare Text, so both sides are
        ' upper-cased.
        Dim strToNoSpaces As String = txtToAddresses.Text.Trim.ToUpper.Replace(",", ";")
        ' This is a substring match, so any To text containing one of these words, even inside a
        ' longer address, suppresses the default CC.
        For Each strVal As String In aryNoCC
            If strToNoSpaces.Contains(strVal) Then Exit Sub
        Next
        For Each strCCItem As String In strDefaultCC.Split(";"c)
            ' Recomputed each pass so entries added earlier in this loop count as present. An
            ' entry repeated in the setting is added once.
            Dim strCcNoSpaces As String = txtCcAddresses.Text.Trim.ToUpper.Replace(",", ";")
            ' An empty entry, e.g. from a trailing ';', is always found by Contains and never
            ' appended. Matching is by substring, so "W1AW" is skipped when Cc already holds
            ' "W1AWX".
            If Not strToNoSpaces.Contains(strCCItem.ToUpper) And Not strCcNoSpaces.Contains(strCCItem.ToUpper) Then
                If txtCcAddresses.Text <> "" And Not txtCcAddresses.Text.EndsWith(";") Then
                    txtCcAddresses.Text = txtCcAddresses.Text & ";"
                End If
                ' Callsign entries are upper-cased; e-mail entries keep their case.
                If Not strCCItem.Contains("@") Then
                    strCCItem = strCCItem.ToUpper
                End If
                txtCcAddresses.Text = txtCcAddresses.Text & strCCItem
            End If
        Next
    End Sub
    ''' <summary>
    ''' Whole-address match; = compares case-insensitively under Option Compare Text. A Nothing list
    ''' returns False.
    ''' </summary>
    Private Function SystemMessage(lstToAddresses As List(Of String)) As Boolean
        If lstToAddresses Is Nothing Then Return False

        For Each strAddress As String In lstToAddresses
            For Each strSystem As String In aryNoCC
                If strAddress.ToUpper = strSystem Then Return True
            Next
        Next
        Return False
    End Function

    ''' <summary>
    ''' Sets the combo box from the flags, in priority order: peer-to-peer, then radio-only
    ''' (blnRadioOnly or routing flag "R"), then Tortatra. A changed selection runs CheckRouteType,
    ''' which rewrites the flags from the chosen item.
    ''' </summary>
    Private Sub SetRouteType()

        If blnPeerToPeerMessage Then
            cmbRouteType.Text = "Peer-to-Peer Message"
        ElseIf blnRadioOnly Or (strRoutingFlag = "R") Then
            cmbRouteType.Text = "Radio-Only Message"
        Else
            cmbRouteType.Text = "Tortatra Message"
        End If

        ' If we are in radio-only mode (maybe due to "Force for Spook" or due to
        ' a sent message that was radio-only), we must have MPS registered to
        ' send radio-only messages
        If cmbRouteType.Text = "Radio-Only Message" Then
            ' Closing here during setup or Load raises MessageEditor_FormClosing with whatever
            ' fields are already filled.
            If RadioOnlySelected() = False Then Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' The reverse of SetRouteType: flags from the combo box. The routing flag is "R" only for
    ''' radio-only; peer-to-peer and Tortatra both use "C".
    ''' </summary>
    Private Sub CheckRouteType()

        ' Called when the user checks a button in the "Route type" radio button group or cmbRouteType selection changed
        blnPeerToPeerMessage = False
        If cmbRouteType.Text = "Peer-to-Peer Message" Then
            ' Peer-to-peer messages are sent direct to the other radio station -- never to
            ' CMS or Internet.
            blnPeerToPeerMessage = True
            blnRadioOnly = False
            strRoutingFlag = "C"
            ' Cc is emptied and locked. Choosing another route enables it again but does not bring
            ' back the cleared addresses.
            txtCcAddresses.Clear()  ' Peer to peer messages have no CC recipients
            btnCc.Enabled = False
            txtCcAddresses.Enabled = False

        ElseIf cmbRouteType.Text = "Radio-Only Message" Then
            ' Radio-only messages restrict the recipients to local face-to-face Tortatra
            ' stations (tortatra.org) -- no Internet email is delivered to these recipients, 
            ' and outside email cannot be received.
            strRoutingFlag = "R"
            blnPeerToPeerMessage = False
            blnRadioOnly = True
            btnCc.Enabled = True
            txtCcAddresses.Enabled = True
        Else
            ' Otherwise, at this point the route type is "Tortatra Message"
            strRoutingFlag = "C"
            blnPeerToPeerMessage = False
            blnRadioOnly = False
            btnCc.Enabled = True
            txtCcAddresses.Enabled = True
        End If

        ' If a radio-only message is selected, we must have MPS registered to be able to
        ' send this message.
        If cmbRouteType.Text = "Radio-Only Message" Then
            If RadioOnlySelected() = False Then Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' Returns False only when MPS cannot be confirmed and the user answers No. blnGaveNoMPSWarning
    ''' is set before asking, so later calls skip the MPS check entirely.
    ''' </summary>
    Private Function RadioOnlySelected() As Boolean

        ' Radio-only messages are only accepted if they have registered MPS (message pickup stations).
        ' However, it's conceivable that the user has lost contact with the Internet after having
        ' sent and received some radio-only messages, as part of an emergency exercise.  In that case,
        ' GetListOfMPS might return an empty list.  To allow composing and sending new messages in such
        ' a situation, we check the MPS registration again here as well just to make sure.

        If blnGaveNoMPSWarning = False Then
            If CheckRegisteredMPS() = False Then
                blnGaveNoMPSWarning = True
                If MsgBox("You are sending a radio-only message, but you haven't registered any Message Pickup" &
                      " Stations (MPS) for callsign " & GetBaseCallsign(strMyCallsign) & ".  Without registered MPS, you" &
                      " cannot receive replies to radio-only messages." & vbCr & vbCr &
                      "You should register one or two MPS on the Settings/Hybrid Network Parameters screen before" &
                      " sending a radio-only message.  It takes 24 hours for all SOLRITRA to become aware of" &
                      " MPS registrations." & vbCrLf & vbCrLf &
                      "Do you want to continue posting this message even though you can't receive radio-only replies?", MsgBoxStyle.YesNo Or MsgBoxStyle.Information) = MsgBoxResult.No Then Return False
            End If
        End If

        ' It's possible that the MPS are still not registered -- maybe we lost internet
        ' connectivity due to a disaster or local power outage.  We want to avoid asking too many times.
        ' Therefore, we will check the "Last radio-only warning" time and not warn too often.  We will warn the 
        ' user only once per day.

        Dim dteLastRadioOnlyWarningTime As DateTime = objINIFile.GetDateTime(CallsignAndQualifier(),
            "Last radio-only warning", #1/1/1990#)
        ' The 1/1/1990 default makes the first call always warn. Example: a warning 23 hours ago
        ' shows nothing; 24 hours or more shows it again.
        Dim sinceLastWarn As TimeSpan = DateTime.UtcNow - dteLastRadioOnlyWarningTime
        If sinceLastWarn.TotalHours >= 24 Then
            ' The time is stored before the dialog appears, so the 24-hour window starts even if
            ' the dialog is dismissed at once.
            objINIFile.WriteDateTime(CallsignAndQualifier(), "Last radio-only warning", DateTime.UtcNow)

            ' Display the warning message
            RadioOnlyWarning()

        End If

        Return True
    End Function

    Private Sub RadioOnlyWarning()
        MessageBox.Show("""Radio-Only"" Tortatra operation is intended to be used only for the" &
            " emergency situation where the entire national Internet infrastructure is down," &
            " and it is impossible to connect to a CMS through any SOLRITRA.  Conventional Tortatra" &
            " should be used for normal conditions.  " & vbCr & vbCr &
            "If you are in an area that does not have Internet, you should make an" &
            " HF radio connection to an SOLRITRA outside the affected area and use conventional" &
            " Tortatra." & vbCr & vbCr &
            "Radio-only Tortatra has several disadvantages compared to conventional Tortatra:" & vbCr & vbCr &
            "1. Messages can be delivered only to people who have registered Message Pickup" &
            " Stations (MPS)." &
            vbCr & "2. You cannot send external (Internet) e-mail messages." &
            vbCr & "3. Message delivery is much slower and less reliable than conventional Tortatra." &
            vbCr & "4. Because of multiple forwarding hops, it puts a greater burden on the" &
            " Tortatra system.",
            "Radio-Only Tortatra", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    ''' <summary>
    ''' True when an MPS list is present. With an Internet connection the registration is refreshed
    ''' once and checked again; without one, an empty list gives False.
    ''' </summary>
    Private Function CheckRegisteredMPS() As Boolean
        ' This routine is called when the user tries to send a radio-only message.
        ' We need to verify that the MPS list contains registered MPS.
        ' If the list is empty, we try to update it here.
        If GetListOfMPS().Count > 0 Then Return True

        If objSELSALORInterop.HaveInternetConnection(
            "Check for registered MPS", False) = True Then
            SetupMPSForCallsign(GetBaseCallsign(strMyCallsign))  ' Did we lose our MPS registration?
            If GetListOfMPS().Count > 0 Then Return True
        End If

        Return False    ' Reject the radio-only message and close the form
    End Function

    ''' <summary>
    ''' The list holds the own callsign first, then enabled auxiliary callsigns. Selection order:
    ''' the reply sender for strOriginalID, then strSender, then the "Default Sender" setting, then
    ''' the own callsign.
    ''' </summary>
    Private Sub SetUpSenders()
        cmbSender.Items.Clear()
        cmbSender.Items.Add(strMyCallsign)
        For Each objAuxCall As KeyValuePair(Of String, AuxCallsign) In dicMyAuxCallsigns
            Dim stcAuxCallsign As AuxCallsign = objAuxCall.Value
            If stcAuxCallsign.blnEnabled Then
                cmbSender.Items.Add(stcAuxCallsign.strCallsign)
            End If
        Next

        ' Select either the user's real callsign, an auxiliary callsign, or the tactical callsign
        If strOriginalID <> "" Then
            ' Reply as the recipient of the original message
            Dim objMessage As New Message
            objMessage.Mime = objExpressDatabase.GetMime(strOriginalID)
            objMessage.DecodeMime()
            cmbSender.Text = objMessage.GetSenderForReply()
        ElseIf Not strSender = "" Then
            ' If we are composing from "Connect and send" or "Check In", then use the selected callsign
            cmbSender.Text = strSender
        Else
            ' Otherwise use the default (if configured), or the user's
            ' true callsign if nothing configured.
            cmbSender.Text = objINIFile.GetString(CallsignAndQualifier(), "Default Sender", strMyCallsign)
            ' Covers a "Default Sender" setting that exists but is empty.
            If cmbSender.Text = "" Then cmbSender.Text = strMyCallsign
        End If
    End Sub

    ''' <summary>
    ''' This also runs on programmatic Text assignments in Load, SetRouteType and ParseTemplate.
    ''' </summary>
    Private Sub cmbRouteType_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbRouteType.SelectedIndexChanged

        ' Force a close of the files server if this is currently open.
        AbortFormServer()
        CheckRouteType()

    End Sub

    ''' <summary>
    ''' An explicit template always becomes the default template. Otherwise the configured default
    ''' template is read only for new messages.
    ''' </summary>
    Private Sub InitializeMessageBody(strNewBody As String, strTemplate As String)

        ' The normal path here is strReplyTemplate
        If strTemplate <> "" Then
            strDefaultTemplate = strTemplate
            blnEnableDefaultTemplate = True
        ElseIf strReplyTemplate = "" And blnIsReply = False And blnIsReplyAll = False And blnIsForward = False _
            And blnIsEdit = False Then
            ' We could use strReplyTemplate here, but since the user is asking for a pulldown selection of the new
            ' message template, let the user decide.
            strDefaultTemplate = objINIFile.GetString(CallsignAndQualifier(), "Default template", "")
            blnEnableDefaultTemplate = objINIFile.GetBoolean(CallsignAndQualifier(), "Enable default template", False)
        End If
        txtMessageBody.Text = strNewBody
        ' The new body is scanned for the markers NoChangeAllowed knows. The lock is only OR-ed
        ' here and never cleared.
        blnNoChangeAllowed = blnNoChangeAllowed Or NoChangeAllowed(txtMessageBody.Text)
        txtMessageBody.ReadOnly = blnNoChangeAllowed
        txtSubject.ReadOnly = blnNoChangeAllowed

    End Sub

    Private Sub MessageEditor_Resize(sender As Object, e As EventArgs) Handles Me.Resize


        ' The boxes start at x = 73, so subtracting 96 leaves a 23-pixel margin on the right; a
        ' client width of 838 gives 742.
        txtToAddresses.Width = Me.ClientSize.Width - 96
        txtCcAddresses.Width = Me.ClientSize.Width - 96
        txtSubject.Width = Me.ClientSize.Width - 96
        txtAttachments.Width = Me.ClientSize.Width - 96

    End Sub

    Private Sub btnAttachments_Click(sender As Object, e As EventArgs) Handles btnAttachments.Click

        ' Force a close of the files server if this is currently open.
        AbortFormServer()
        Attachments()

    End Sub

    Private Sub btnCc_Click(sender As Object, e As EventArgs) Handles btnCc.Click

        ' Force a close of the files server if this is currently open.
        AbortFormServer()
        Dim srcDestinations As New DestinationSelector
        srcDestinations.Add(Me, True, blnPeerToPeerMessage)
        txtCcAddresses.Focus()

    End Sub

    Private Sub btnTo_Click(sender As Object, e As EventArgs) Handles btnTo.Click

        ' Force a close of the files server if this is currently open.
        AbortFormServer()
        ' Peer-to-peer allows a single To callsign, so the selector opens only while To is empty.
        If blnPeerToPeerMessage = False Or txtToAddresses.Text.Trim = "" Then

            Dim srcDestinations As New DestinationSelector
            srcDestinations.Add(Me, False, blnPeerToPeerMessage)
            txtToAddresses.Focus()
        Else
            MsgBox("Only one callsign destination can be entered in peer-to-peer mode.", MsgBoxStyle.Information)

        End If
    End Sub

#End Region
#Region "Message Setup"

    Public Sub EditMessage(strMessageId As String, Optional strFolderName As String = "")
        ' strStep names the stage reported when an exception occurs.
        Dim strStep As String = "Get message"

        Try

            ' MessageEditor_FormClosing reads this too. Outbox or Drafts there makes the editor
            ' save into that folder on close instead of asking whether to discard.
            Me.strFolderName = strFolderName      ' Folder name is used only if the body isn't changed.
            blnIsEdit = True
            Me.Text = "   Edit a draft message entered by " & strMyCallsign
            strOriginalMessageId = strMessageId
            blnPeerToPeerMessage = objExpressDatabase.GetPeerToPeer(strMessageId)
            strRoutingFlag = objExpressDatabase.GetRoutingFlag(strMessageId)
            Dim objMessage = New Message
            objMessage.Mime = objExpressDatabase.GetMime(strMessageId)
            strStep = "DecodeMime"
            objMessage.DecodeMime()

            ' Only drafts whose Source is the own callsign can be edited. Leaving here keeps the
            ' draft stored and the form unshown.
            If objMessage.Source <> strMyCallsign Then
                MsgBox("You may only edit messages from your callsign (" & strMyCallsign & ")", MsgBoxStyle.Information)
                Exit Sub
            End If
            strStep = "Get info from message"
            ' Kept because SetUpSenders in Load refills the sender list and reselects the sender
            ' from strSender.
            strSender = objMessage.Sender
            cmbSender.Text = objMessage.Sender
            ' The draft is deleted from the database as soon as editing starts. It is stored again
            ' only because MessageEditor_FormClosing calls NewPost(strFolderName) for Outbox or
            ' Drafts when To, Cc or body is non-empty. A draft closed with all three empty is not
            ' saved again, and the subject alone does not count.
            objExpressDatabase.RemoveMessage(strMessageId, False)   ' Remove the original draft from storage

            Dim lstToAddresses As List(Of String) = objMessage.ToAddresses

            txtToAddresses.Text = ""
            For Each strAddress As String In lstToAddresses
                txtToAddresses.Text &= strAddress & ";"
            Next
            strStep = "ProcessToAddresses"
            ProcessToAddresses()
            Dim lstCcAddresses As List(Of String) = objMessage.CcAddresses
            txtCcAddresses.Text = ""
            For Each strAddress As String In lstCcAddresses
                txtCcAddresses.Text &= strAddress & ";"
            Next
            strStep = "Set text and flags"
            txtSubject.Text = objMessage.Subject.Trim
            txtMessageBody.Text = objMessage.Body
            ' Assigned rather than OR-ed: the lock comes solely from this draft's body.
            blnNoChangeAllowed = NoChangeAllowed(objMessage)
            txtMessageBody.ReadOnly = blnNoChangeAllowed
            txtSubject.ReadOnly = blnNoChangeAllowed

            strStep = "Add attachments"
            For Each stcAttachment As Attachment In objMessage.Attachments
                lstAttachments.Add(stcAttachment)
                txtAttachments.AppendText(stcAttachment.FileName & ";")
            Next
            strStep = "SetRouteType"
            SetRouteType()
            ' ShowDialog returns only after the editor closes; Show returns at once.
            If blnModalEdit Then
                ShowDialog()
            Else
                Me.Show()
            End If
            txtMessageBody.Focus()
        Catch ex As Exception
            Exceptions("MessageEditor.EditMessage (" & strStep & ") exception: " & Err.Description, True)
            MessageBox.Show("Error while editing message: " & Err.Description,
                              "Edit error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Function NoChangeAllowed(objMessge As Message) As Boolean
        Return NoChangeAllowed(objMessge.Body)
    End Function

    ''' <summary>
    ''' There are two markers. One is the "forwarded without change" header that ForwardMessage
    ''' writes; both substrings must appear, so the plain "was forwarded by" header does not count.
    ''' The other is strNoMessageChangesText anywhere in the body. Contains is ordinal and
    ''' case-sensitive whatever Option Compare Text says.
    ''' </summary>
    Private Function NoChangeAllowed(strBody As String) As Boolean
        ' Determine whether this is a forwarded message with change disallowed.
        Dim blnNoChangeAllowed As Boolean
        If strBody.Contains("----- Message from ") And strBody.Contains(" was forwarded without change by ") Then
            blnNoChangeAllowed = True
        ElseIf strBody.Contains(strNoMessageChangesText) Then
            blnNoChangeAllowed = True
        Else
            blnNoChangeAllowed = False
        End If
        Return blnNoChangeAllowed
    End Function

    ''' <summary>
    ''' Contact aliases are resolved first, then the group list is split on single spaces. Empty
    ''' pieces from repeated spaces and duplicates are dropped.
    ''' </summary>
    Private Function ExpandGroupAddress(strAddress As String) As List(Of String)
        Dim lstExpanded As New List(Of String)

        strAddress = objExpressDatabase.GetContactAddress(strAddress)
        Dim strExpanded() As String = objExpressDatabase.GetGroupAddresses(strAddress).Split(" "c)
        For Each strAddress1 As String In strExpanded
            If strAddress1 <> "" AndAlso Not lstExpanded.Contains(strAddress1) Then lstExpanded.Add(strAddress1)
        Next
        Return lstExpanded
    End Function

    Public Sub ForwardMessage(strMessageId As String, blnNoChange As Boolean)

        ' blnNoChange comes from the caller and is OR-ed below with the original's own lock, so a
        ' locked original is always forwarded locked.
        blnIsForward = True
        blnNoChangeAllowed = blnNoChange
        Try
            ' The original is flagged before any post, so closing without posting still leaves it
            ' marked forwarded.
            objExpressDatabase.SetMessageForwarded(strMessageId, True)
            Me.Text = "   Forward this message from " & strMyCallsign
            SetFavoriteTemplates()
            Dim objMessage As New Message
            objMessage.Mime = objExpressDatabase.GetMime(strMessageId)
            ' Leaving here, or after a decode failure, keeps the form unshown. Other exceptions
            ' are caught and the form is still shown.
            If objMessage.Mime Is Nothing Then
                Exceptions("MessageEditor.ForwardMessage couldn't get MIME for " & strMessageId, True)
                MessageBox.Show("Unable to load MIME file for message " & strMessageId,
                              "No MIME", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            End If
            objMessage.DecodeMime()
            If objMessage.Subject Is Nothing Then
                Exceptions("MessageEditor.ForwardMessage couldn't decode MIME for " & strMessageId, True)
                MessageBox.Show("Unable to decode MIME file for message " & strMessageId,
                              "Bad MIME", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            End If
            strOriginalSubject = objMessage.Subject
            ' Always True here, since blnIsForward was just set.
            Dim blnBodyPartiallyFormatted As Boolean = blnIsReply Or blnIsReplyAll Or blnIsAcknowledgement Or blnIsForward
            strOriginalBody = objMessage.DisplayFormat(False, blnBodyPartiallyFormatted)
            strOriginalXML = FindXMLfile(objMessage)
            blnPeerToPeerMessage = objMessage.PeerToPeer
            strRoutingFlag = objMessage.RoutingFlag
            SetRouteType()
            blnNoChangeAllowed = blnNoChangeAllowed Or NoChangeAllowed(objMessage)
            If blnNoChangeAllowed Then
                ' This header wording is what NoChangeAllowed recognizes when the forwarded
                ' message is opened again.
                InitializeMessageBody(vbCrLf & "----- Message from " & objMessage.Sender & " was forwarded without change by " & strMyCallsign & " at " & FormatDateDash(DateTime.UtcNow, False) & " UTC -----" & vbCrLf & vbCrLf, "")
            Else
                InitializeMessageBody(vbCrLf & "----- Message from " & objMessage.Sender & " was forwarded by " & strMyCallsign & " at " & FormatDateDash(DateTime.UtcNow, False) & " UTC -----" & vbCrLf & vbCrLf, "")
            End If
            ' Contains rather than StartsWith, so "FW: " anywhere in the subject suppresses the
            ' prefix.
            If Not objMessage.Subject.ToUpper.Contains("FW: ") Then
                txtSubject.Text = "FW: " & objMessage.Subject
            Else
                txtSubject.Text = objMessage.Subject.Trim
            End If
            txtMessageBody.AppendText(objMessage.DisplayFormat(False, blnBodyPartiallyFormatted))

            txtMessageBody.ReadOnly = blnNoChangeAllowed
            txtSubject.ReadOnly = blnNoChangeAllowed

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
        txtToAddresses.Focus()
        If blnModalEdit Then
            ShowDialog()
        Else
            Me.Show()
        End If
    End Sub

    Private Sub MessageEditor_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing

        ' Force a close of the files server if this is currently open.
        AbortFormServer()


        ' Written even when the close is cancelled below.
        objINIFile.WriteString(CallsignAndQualifier(), "Last Sender", cmbSender.Text)
        If strFolderName = "Outbox" Or strFolderName = "Drafts" Then
            ' The subject is not checked, so a draft holding only a subject is not saved again.
            If txtToAddresses.Text.Length <> 0 Or txtCcAddresses.Text.Length <> 0 Or txtMessageBody.Text.Length <> 0 Then
                If Not NewPost(strFolderName) Then
                    e.Cancel = True
                    Exit Sub
                End If
            End If
        ElseIf txtToAddresses.Text.Length <> 0 Or txtCcAddresses.Text.Length <> 0 Or txtMessageBody.Text.Length <> 0 Then
            If MsgBox("This message has not been posted. Close anyway?",
                    MsgBoxStyle.Question Or MsgBoxStyle.YesNo) <> MsgBoxResult.Yes Then
                ' Cancelling leaves before the geometry save and the counter decrement, which fits
                ' a form that stays open.
                e.Cancel = True
                Exit Sub
            End If
        End If
        ' Geometry is stored only in the Normal state, so a minimized or maximized size is never
        ' kept.
        If WindowState = FormWindowState.Normal Then
            objINIFile.WriteInteger("Message Editor", "Top", Top)
            objINIFile.WriteInteger("Message Editor", "Left", Left)
            objINIFile.WriteInteger("Message Editor", "Height", Height)
            objINIFile.WriteInteger("Message Editor", "Width", Width)
        End If
        objINIFile.WriteBoolean("Message Editor", "Peer to Peer", blnPeerToPeerMessage)

        objINIFile.WriteBoolean("Spell", "IgnoreWordsWithDigits", SpellChecker.IgnoreWordsWithDigits)
        objINIFile.WriteBoolean("Spell", "IgnoreHtml", SpellChecker.IgnoreHtml)
        objINIFile.WriteBoolean("Spell", "IgnoreAllCapsWords", SpellChecker.IgnoreAllCapsWords)
        objINIFile.WriteInteger("Spell", "MaxSuggestions", SpellChecker.MaxSuggestions)

        objINIFile.Flush()

        ' Guarded so a count already at 0 does not go negative.
        If intMessageEditOpen > 0 Then intMessageEditOpen -= 1
        If intMessageEditOpen = 0 Then MainForeground()
    End Sub

    Private Sub mnuAttachments_Click(sender As Object, e As EventArgs) Handles mnuAttachments.Click

        ' Force a close of the files server if this is currently open.
        AbortFormServer()
        Attachments()

    End Sub

    Private Sub mnuClose_Click(sender As Object, e As EventArgs) Handles mnuClose.Click

        ' Force a close of the files server if this is currently open.
        AbortFormServer()
        Me.Close()

    End Sub

    Private Sub mnuDrafts_Click(sender As Object, e As EventArgs) Handles mnuDrafts.Click

        ' Force a close of the files server if this is currently open.
        AbortFormServer()
        ' On success NewPost has emptied the fields, so this Close passes
        ' MessageEditor_FormClosing without a prompt or a second save.
        If NewPost("Drafts") Then Me.Close()

    End Sub

    Private Sub mnuPost_Click(sender As Object, e As EventArgs) Handles mnuPost.Click

        ' Force a close of the files server if this is currently open.
        AbortFormServer()
        ' An empty subject is asked about once. OK continues, and NewPost then posts "<No
        ' subject>".
        If txtSubject.Text.Trim <> "" OrElse MsgBox("You did not specify a subject for the message." &
                        vbCrLf & "Do you want to send it without a subject?", MsgBoxStyle.OkCancel, "No subject") <> MsgBoxResult.Cancel Then
            ' If no MPS warning has been given yet, a missing MPS list stops the post here without
            ' a message.
            If blnRadioOnly And Not blnGaveNoMPSWarning Then
                If CheckRegisteredMPS() = False Then Exit Sub
            End If
            If NewPost("Outbox") Then Me.Close()
        End If
    End Sub

    Public Sub NewMessage(Optional ByVal strDestination As String = "")
        ' Public routine to set up a blank message with either the configured template
        ' or no template.

        ' Force a close of the files server if this is currently open.
        AbortFormServer()
        strOriginalSubject = ""
        strOriginalBody = ""
        strOriginalXML = ""
        SetFavoriteTemplates()
        Me.Text = "   Enter a new message"
        InitializeMessageBody("", "")
        txtToAddresses.Focus()
        ' The trailing ';' matches the form ProcessToAddresses writes.
        If strDestination <> "" Then txtToAddresses.Text = strDestination & ";"
        txtToAddresses.Focus()
        If blnModalEdit Then
            ShowDialog()
        Else
            Show()
        End If
    End Sub

    ''' <summary>
    ''' A slot appears only when both its name and its file are set. Nothing here hides a slot; they
    ''' start hidden.
    ''' </summary>
    Public Sub SetFavoriteTemplates()
        Dim strFavoriteTemplateName As String = objINIFile.GetString(CallsignAndQualifier(),
            "Favorite template name 1", "")
        Dim strFavoriteTemplateFile As String = objINIFile.GetString(CallsignAndQualifier(),
            "Favorite template file 1", "")
        If strFavoriteTemplateName <> "" And strFavoriteTemplateFile <> "" Then
            mnuFavoriteTemplate1.Text = strFavoriteTemplateName
            mnuFavoriteTemplate1.Visible = True
        End If

        strFavoriteTemplateName = objINIFile.GetString(CallsignAndQualifier(),
            "Favorite template name 2", "")
        strFavoriteTemplateFile = objINIFile.GetString(CallsignAndQualifier(),
            "Favorite template file 2", "")
        If strFavoriteTemplateName <> "" And strFavoriteTemplateFile <> "" Then
            mnuFavoriteTemplate2.Text = strFavoriteTemplateName
            mnuFavoriteTemplate2.Visible = True
        End If

        strFavoriteTemplateName = objINIFile.GetString(CallsignAndQualifier(),
            "Favorite template name 3", "")
        strFavoriteTemplateFile = objINIFile.GetString(CallsignAndQualifier(),
            "Favorite template file 3", "")
        If strFavoriteTemplateName <> "" And strFavoriteTemplateFile <> "" Then
            mnuFavoriteTemplate3.Text = strFavoriteTemplateName
            mnuFavoriteTemplate3.Visible = True
        End If

        strFavoriteTemplateName = objINIFile.GetString(CallsignAndQualifier(),
            "Favorite template name 4", "")
        strFavoriteTemplateFile = objINIFile.GetString(CallsignAndQualifier(),
            "Favorite template file 4", "")
        If strFavoriteTemplateName <> "" And strFavoriteTemplateFile <> "" Then
            mnuFavoriteTemplate4.Text = strFavoriteTemplateName
            mnuFavoriteTemplate4.Visible = True
        End If
    End Sub
    ''' <summary>
    ''' ';' counts as a terminator. "K1ABC;" gives True; "K1ABC", "K1ABC;W2XYZ;" and any text
    ''' containing '@' give False.
    ''' </summary>
    Private Function IsSingleRadioAddress() As Boolean
        ' Returns true if this message is addressed to a single RADIO address -- possibly
        ' with a relay address -- i.e. contains exactly one ; delimiter and no @ 

        Dim intColon As Integer
        For Each c As Char In txtToAddresses.Text.ToCharArray
            If c = ";" Then intColon += 1
            If c = "@" Then Return False
            If intColon > 1 Then Return False
        Next
        If intColon <> 1 Then Return False
        Return True
    End Function

    Public Function NewPost(ByVal strFolder As String) As Boolean
        Dim strAddress As String

        ' Upper-casing applies to internet e-mail addresses as well. Both boxes are rewritten
        ' before any check runs.
        txtToAddresses.Text = txtToAddresses.Text.Trim.ToUpper.Replace(",", ";")
        txtCcAddresses.Text = txtCcAddresses.Text.Trim.ToUpper.Replace(",", ";")

        ' ProcessAddressList validates, strips @tortatra.org, expands groups and removes
        ' duplicates, so this list can hold more entries than the user typed.
        Dim lstToAddresses As List(Of String) = ProcessAddressList(txtToAddresses.Text)
        ' ProcessAddressList returns Nothing after reporting an invalid token.
        If lstToAddresses Is Nothing Then
            txtToAddresses.Focus()
            Return False
        End If
        If lstToAddresses.Count = 0 Then
            MessageBox.Show("You must specify at least one recipient.")
            txtToAddresses.Focus()
            Return False
        End If
        Dim lstCcAddresses As List(Of String) = ProcessAddressList(txtCcAddresses.Text)
        If lstCcAddresses Is Nothing Then
            txtCcAddresses.Focus()
            Return False
        End If

        ' Now check the message for various P2P, radio-only checks and set "Message Server" value

        Dim blnHaveInternetEmail As Boolean = False
        Dim strToAddresses As String = ""
        Dim strCcAddresses As String = ""
        For Each strAddress In lstToAddresses
            If strAddress.EndsWith(";") Then strAddress = strAddress.Substring(0, strAddress.Length - 1)
            ' The suffix test runs on the expanded list, so a group with such a member is refused
            ' too.
            If strAddress.EndsWith("-T") Or strAddress.EndsWith("-R") Or strAddress.EndsWith("-X") Then
                MsgBox("You may not send a message to an address ending with '-T', '-R', or '-X': " & strAddress,
                       MsgBoxStyle.Exclamation)
                Return False
            End If
            If strToAddresses <> "" Then strToAddresses &= ";"
            strToAddresses &= strAddress
            ' @tortatra.org was already stripped, so any '@' left here marks an internet address.
            If strAddress.Contains("@") Then
                ' An internet (non-tortatra.org) email address
                If blnPeerToPeerMessage Then
                    MsgBox("You may not specify an Internet e-mail address in a peer-to-peer message: " & strAddress,
                           MsgBoxStyle.Exclamation)
                    Return False
                End If

                If blnRadioOnly Then
                    MsgBox("You may not specify an Internet e-mail address in a radio-only message: " & strAddress,
                           MsgBoxStyle.Exclamation)
                    Return False

                End If
                blnHaveInternetEmail = True
            End If
        Next
        For Each strAddress In lstCcAddresses
            If strAddress.EndsWith(";") Then strAddress = strAddress.Substring(0, strAddress.Length - 1)
            If strAddress.EndsWith("-T") Or strAddress.EndsWith("-R") Or strAddress.EndsWith("-X") Then
                MsgBox("You may not send a message to an address ending with '-T', '-R', or '-X': " & strAddress,
                       MsgBoxStyle.Exclamation)
                Return False
            End If
            If strCcAddresses <> "" Then strCcAddresses &= ";"
            strCcAddresses &= strAddress

            If strAddress.Contains("@") Then
                ' An internet (non-tortatra.org) email address
                If blnPeerToPeerMessage Then
                    MsgBox("You may not specify an Internet e-mail address in a peer-to-peer message: " & strAddress,
                           MsgBoxStyle.Exclamation)
                    Return False
                End If
                If blnRadioOnly Then
                    MsgBox("You may not specify an Internet e-mail address in a radio-only message: " & strAddress,
                           MsgBoxStyle.Exclamation)
                    Return False

                End If
                blnHaveInternetEmail = True
            End If

        Next


        ' The boxes now show the expanded, de-duplicated list. They keep it even when a later
        ' check returns False.
        txtToAddresses.Text = strToAddresses
        txtCcAddresses.Text = strCcAddresses

        ' Don't allow sending TO QTH except as a conventional message
        ' and only from the real callsign
        If txtToAddresses.Text.ToUpper = "QTH" Then
            If blnRadioOnly Then
                MsgBox("You must send messages to QTH as conventional messages -- not radio-only")
                Return False
            End If
            If blnPeerToPeerMessage Then
                MsgBox("You must send messages to QTH as conventional messages -- not peer-to-peer")
                Return False
            End If

            If objSELSALORInterop.IsTacticalAddress(cmbSender.Text) Then
                MsgBox("You must use your real callsign when sending messages to QTH -- not a tactical address")
                cmbSender.Focus()
                Return False

            End If
        End If

        ' If subject contains ping, check the following:
        '   Only one SOLRITRA address (A few SOLRITRA are capable of responding to multiple addresses within one ping
        '   Ping message can only go to SOLRITRA
        '   Ping message must be sent radio-only

        If txtSubject.Text.ToUpper.Contains("/PING/") Or txtSubject.Text.ToUpper.Contains("/IPING/") Then
            ' Cc addresses count toward the single-address limit too. lstToAddresses(0) below
            ' always exists, since an empty To list already returned False.
            If lstToAddresses.Count + lstCcAddresses.Count > 1 And Not AllowMultiPing() Then
                MsgBox("Only a single SOLRITRA address may be specified as the TO address for a Ping message")
                txtToAddresses.Focus()
                Return False
            ElseIf objExpressDatabase.IsGroupAddress(lstToAddresses(0)) Then
                MsgBox("You may not use group addresses for a Ping message")
                txtToAddresses.Focus()
                Return False
            ElseIf blnHaveInternetEmail Then
                MsgBox("Only SOLRITRA callsigns may be the recienent of Ping messages")
                txtToAddresses.Focus()
                Return False
            ElseIf Not blnRadioOnly Then
                MsgBox("/ping/ messages must be sent radio-only")
                cmbRouteType.Focus()
                Return False
            End If
        End If

        ' Check that we aren't sending to too many recipients
        If Not CheckNumRecipients(lstToAddresses.Count + lstCcAddresses.Count) Then Return False

        ' Write the outgoing message to the database

        Me.Cursor = Cursors.WaitCursor

        ' Subjects of up to 82 characters are kept whole. Longer ones are trimmed and cut to 80,
        ' e.g. a 90-character subject keeps its first 80.
        If txtSubject.Text.Length > 82 Then txtSubject.Text = txtSubject.Text.Trim.Substring(0, 80)

        ' The placeholder is set after truncation and is what gets saved and posted.
        If txtSubject.Text = "" Then txtSubject.Text = "<No subject>"   ' If no subject, provide a default subject line

        Dim blnAdditionalOutgoingXmlAttachment As Boolean = False
        ' When neither condition holds there is no split, and internet and radio recipients share
        ' one message per server.
        If blnAttachFormXMLSMTP = False Or blnSendFormsAsPdf Then
            ' If we are attaching Form XML attachments to internet messages, check if there is a form attachment to convert to PDF.
            ' Also check if we are generating a PDF from the Form XML attachment in order to check if we need a pro forma XML attachment
            ' for SMS
            blnAdditionalOutgoingXmlAttachment = HasXmlFormAttachment(lstAttachments)
        End If

        ' Rebuilt for every post. SplitAddresses fills it and the loop below reads it.
        dicServers = New Dictionary(Of String, ServerMessageLists)
        ' If this message is going to multiple server routes, we need to assemble the appropriate
        ' Destination lists for each server.
        SplitAddresses(lstToAddresses, False, blnAdditionalOutgoingXmlAttachment)
        ' To is split before Cc, so each server's lists keep the typed order.
        SplitAddresses(lstCcAddresses, True, blnAdditionalOutgoingXmlAttachment)

        For Each server As KeyValuePair(Of String, ServerMessageLists) In dicServers
            strAddress = server.Key  ' Server name
            ' "(none)" and every "P2P:<address>" key post with a blank server. P2P keys are made
            ' one per address, so a peer-to-peer message to two callsigns becomes two separate
            ' messages.
            If strAddress = "(none)" Or strAddress.StartsWith("P2P:") Then strAddress = ""
            ' CMS is indicated by an empty Server address
            Dim lstServerTo As List(Of String) = server.Value.lstToAddresses
            Dim lstServerCc As List(Of String) = server.Value.lstCcAddresses
            ' A server reached only through Cc still gets a message. Its Cc list becomes To and Cc
            ' is passed as Nothing, which both AddMessageRecipients and AllInternetEmail accept.
            If lstServerTo.Count = 0 Then
                ' No TO addresses for this server -- promote the CC addresses to TO
                lstServerTo = lstServerCc
                lstServerCc = Nothing
            End If
            ' Messages already saved for earlier servers in this loop stay saved when a later one
            ' fails. The form fields are left as they are and NewPost returns False.
            If Not PostMessage(strFolder, lstServerTo, lstServerCc, strAddress) Then
                Me.Cursor = Cursors.Default
                Return False
            End If
        Next
        dicServers = Nothing

        If txtSubject.Text.ToUpper.Contains("/PING/") Or txtSubject.Text.ToUpper.Contains("/IPING/") Then
            ' Increment the count of total ping messges sent, if this is a Ping message
            intTotalPingMessages += 1
        End If

        ' Delete the original message if this is a reply, reply-all, forward, 
        ' or acknowledgement.
        If strOriginalMessageId <> "" Then
            ' strOriginalMessageId is set only in EditMessage, so this removes the ID of the draft
            ' being edited. Replies, forwards and acknowledgements keep their source message.
            objExpressDatabase.RemoveMessage(strOriginalMessageId, False)
        End If

        ' Clear the edit fields and flag the original message replied, forwarded,
        ' or acknowledged as appropriate
        txtToAddresses.Clear()
        txtCcAddresses.Clear()
        ' Emptying To, Cc and body here lets the Close that follows a successful post pass through
        ' MessageEditor_FormClosing without the "not posted" prompt and without saving an edited
        ' draft again.
        txtMessageBody.Clear()
        ' These calls also use strOriginalMessageId. The reply, forward and acknowledgement entry
        ' points already flag their source message by its own ID when the editor opens.
        If blnIsReply Or blnIsReplyAll Then
            objExpressDatabase.SetMessageReplied(strOriginalMessageId, True)
        ElseIf blnIsForward Then
            objExpressDatabase.SetMessageForwarded(strOriginalMessageId, True)
        ElseIf blnIsAcknowledgement Then
            objExpressDatabase.SetMessageSentAck(strOriginalMessageId, True)
        End If

        ' Refresh the display of the main form
        objMain.RefreshFixedFolders()
        objMain.DisplayTargetFolder()

        ' Refresh the contact list if the new message might have been
        ' automatically added to the contact list.
        If blnAutoAddContact Then objMain.DisplayContacts()
        Me.Cursor = Cursors.Default
        Return True
    End Function

    ''' <summary>
    ''' Each category has two tiers. Stop limits refuse outright and are skipped when
    ''' strServiceCodes is a SHARES code. Max limits ask for confirmation and always apply. Example:
    ''' 400 radio-only recipients with receipts are refused without SHARES (400 &gt; 100); with
    ''' SHARES the user is asked once (400 &gt; 300).
    ''' </summary>
    Private Function CheckNumRecipients(intNumRecipients As Integer) As Boolean
        ' The exemption depends on strServiceCodes, not on the recipients of this message.
        If objSELSALORInterop.IsSHARESServiceCode(strServiceCodes) = False Then
            ' If this isn't a SHARES recipient, check if we are sending to an excessive number of recipients
            If intNumRecipients > intStopRecipTotal Then
                MessageBox.Show("You are sending this message to " & intNumRecipients.ToString & " recipients.  That would place " &
                                "a very heavy burden on the Tortatra radio system." &
                                vbCr & vbCr & "The maximum number of recipients allowed for Tortatra" &
                                " messages is " & intStopRecipTotal.ToString & ".",
                                "Excessive number of recipients",
                                MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            ElseIf chkRequestReadAck.Checked() And intNumRecipients > intStopRecipReceipt Then
                MessageBox.Show("You are sending this message to " & intNumRecipients.ToString & " recipients," &
                                " and you have requested that all of them send return receipts." &
                                "  This would put " &
                                "a heavy load on the Tortatra system." &
                                vbCr & vbCr & "The maximum number of recipients allowed for Tortatra" &
                                " messages is " & intStopRecipReceipt.ToString & ".",
                                "Excessive number of message receipts",
                                MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            ElseIf cmbRouteType.Text = "Radio-Only Message" Then

                ' Radio-only is read from cmbRouteType.Text here, not from blnRadioOnly.
                If intNumRecipients > intStopRecipRadioOnly Then

                    MessageBox.Show("You are sending this message via radio-only forwarding to " &
                                    intNumRecipients.ToString & " recipients. This would put a heavy load " &
                                    "on the Tortatra system." &
                                    vbCr & vbCr & "The maximum number of recipients allowed for radio-only messages is " &
                                    intStopRecipRadioOnly.ToString & ".",
                                    "Excessive number of message receipts",
                                    MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return False

                ElseIf chkRequestReadAck.Checked() And intNumRecipients > intStopRecipROReceipt Then

                    MessageBox.Show("You are sending this message via radio-only forwarding to " & intNumRecipients.ToString &
                                    " recipients, and you have requested that all of them send return receipts. " &
                                    " This would put a heavy load on the Tortatra system." &
                                    vbCr & vbCr & "The maximum number of recipients allowed for radio-only messages requesting" &
                                    " return receipts is " & intStopRecipROReceipt.ToString & ".",
                                    "Excessive number of message receipts",
                                    MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return False
                End If
            End If
        End If


        ' The first soft limit exceeded decides the result. Answering Yes returns True without
        ' testing the receipt or radio-only limits below it.
        If intNumRecipients > intMaxRecipTotal Then
            If MessageBox.Show("You are sending this message to " & intNumRecipients.ToString &
                       " recipients." &
                       vbCr & "That will place a very heavy burden on the Tortatra radio system." &
                       vbCr & "Are you sure you need to send your message to this many people?",
                       "Excessive number of recipients",
                       MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.No Then
                Return False
            Else
                Return True
            End If
        ElseIf chkRequestReadAck.Checked() And intNumRecipients > intMaxRecipReceipt Then
            If MessageBox.Show("You are sending this message to " & intNumRecipients.ToString &
                               " recipients, and you have requested that all of them send return receipts." &
                               "  This will put a heavy load on the Tortatra system." &
                               vbCr & "Are you sure you need to request receipts from this many people?",
                               "Excessive number of message receipts",
                               MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.No Then
                Return False
            Else
                Return True
            End If
        ElseIf cmbRouteType.Text = "Radio-Only Message" Then

            If intNumRecipients > intMaxRecipRadioOnly Then

                If MessageBox.Show("You are sending this message via radio-only forwarding to " & intNumRecipients.ToString &
                                   " recipients." &
                                   " This will put a heavy load on the Tortatra system." &
                                   vbCr & "Are you sure you need to send this message to so many people?",
                                   "Excessive number of message receipts",
                                   MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.No Then
                    Return False
                Else
                    Return True
                End If

            ElseIf chkRequestReadAck.Checked() And intNumRecipients > intMaxRecipROReceipt Then

                If MessageBox.Show("Please note that you are about to send this message to " & intNumRecipients.ToString &
                                   " recipients by radio-only forwarding, and you have also requested delivery receipts from" &
                                   " them. This will put a significant strain on the Tortatra system and affect its performance." &
                                   " " & vbCr & vbCr &
                                   "Are you sure you need to request delivery receipts from this many people?",
                                   "Excessive number of message receipts",
                                   MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.No Then
                    Return False
                Else
                    Return True
                End If
            End If
        End If
        Return True
    End Function

    Private Function AllInternetEmail(lstAddresses As List(Of String)) As Boolean
        ' Nothing counts as all-internet, so a server message with no Cc list is judged by its To
        ' list alone.
        If lstAddresses Is Nothing Then Return True

        For Each strAddress As String In lstAddresses
            If Not strAddress.Contains("@") OrElse strAddress.ToUpper.Contains("@TORTATRA.ORG") Then Return False
        Next
        Return True
    End Function

    Private Sub SplitAddresses(lstAddresses As List(Of String), blnCc As Boolean, blnSplitInternetEmail As Boolean)
        ' Compile a list of servers with the messages for each, processing aliases

        For Each strAddress As String In lstAddresses
            Dim strServer As String
            Dim objContact = objExpressDatabase.FindContact(strAddress)       ' Find the contact entry for this contact
            Dim strDestinationCallsign As String
            If objContact IsNot Nothing Then
                ' Found in the contact table -- use its address and post office server
                strDestinationCallsign = objContact.strContact
                ' A contact's post office server takes precedence over both peer-to-peer and CMS
                ' routing.
                If objContact.strPostOfficeServer <> "" Then
                    strServer = objContact.strPostOfficeServer
                ElseIf blnPeerToPeerMessage Then
                    ' Peer-to-peer messages are never sent to any post office.
                    ' We treat them as P2P with the "null" PO_BOX field for sorting purposes.
                    strServer = "P2P:" & strAddress
                Else
                    strServer = "(none)"
                End If
            Else
                strDestinationCallsign = strAddress
                If blnPeerToPeerMessage Then
                    strServer = "P2P:" & strAddress
                Else
                    strServer = "(none)"
                End If
            End If

            If blnSplitInternetEmail And (strServer = "(none)" Or strServer = strCMSMailServer) Then
                ' Addresses not resolved by a Contact, or routed to strCMSMailServer, are
                ' checked here.  We don't want any P2P: addresses to be changed to a common 
                ' strEmailMailServer.
                If strAddress.Contains("@") = False OrElse strAddress.ToUpper.Contains("@TORTATRA.ORG") Then
                    ' Radio and tortatra.org addresses are routed to strEmailMailServer when
                    ' blnSplitInternetEmail is set, so internet addresses end up in their own messages.

                    strServer = strEmailMailServer
                End If
            End If

            ' Addresses for the same server share one entry and end up in one message.
            If Not dicServers.ContainsKey(strServer) Then
                ' Add only if it doesn't yet exist to avoid duplicates
                dicServers.Add(strServer, New ServerMessageLists)
            End If
            If blnCc Then
                dicServers(strServer).lstCcAddresses.Add(strDestinationCallsign)
            Else
                dicServers(strServer).lstToAddresses.Add(strDestinationCallsign)
            End If

        Next

        ' Now the dictionary has a list of unique post-office servers to which the
        ' message must be sent, each with a (possibly empty) list of destination addresses
        ' for that server.  Since the message is the same for processing purposes for 
        ' each server, I won't really put it into the dictionary -- I would just
        ' clone a copy of the message for each server and then set the destination addresses
        ' for this server in the Destination properties collection.
    End Sub

    ' Send one message to a single server for an array of TO and CC addresses.
    ' Called for each server in the calling routine
    Private Function PostMessage(strFolder As String, lstToAddresses As List(Of String), lstCcAddresses As List(Of String),
                                 strMessageServer As String) As Boolean

        ' SplitAddresses sends radio and tortatra.org recipients to strEmailMailServer only to keep
        ' them in a message apart from internet recipients. Mapped back to blank here, both
        ' messages route to CMS.
        If strMessageServer = strEmailMailServer Then strMessageServer = ""     ' The distinction between Internet and Tortatra.org
        '                                                                   ' is made by address suffix, not server.  A blank server value 
        '                                                                   ' routes to CMS.


        Dim objCloneMessage As New Message
        With objCloneMessage
            .MessageDate = DateTime.UtcNow
            ' Outgoing messages always expire 21 days after they are created.
            .ExpirationDate = DateTime.UtcNow.AddDays(21)
            .Location = MyLocation(blnAddLocationType)
            .Sender = cmbSender.Text
            .ReplyTo = cmbSender.Text
            ' Source is always the station's own callsign. Sender and ReplyTo follow the selected
            ' sender, which may be an auxiliary callsign.
            .Source = strMyCallsign
            .MessageServer = strMessageServer
            .PeerToPeer = blnPeerToPeerMessage
            .RoutingFlag = strRoutingFlag
        End With

        ' Only the first server message built by one NewPost carries the acknowledgement ID,
        ' because the field is cleared right after. When recipients split across several servers,
        ' the later messages go without it.
        objCloneMessage.AcknowledgeID = strAcknowledgeID
        strAcknowledgeID = ""

        ' Add recipients
        ' -----------------------
        If Not lstToAddresses Is Nothing Then
            ' Add recipients from To: or Bcc: fields
            AddMessageRecipients(objCloneMessage, lstToAddresses, False)
        End If
        If Not lstCcAddresses Is Nothing Then
            ' Add recipients from Cc: or Bcc: fields
            AddMessageRecipients(objCloneMessage, lstCcAddresses, True)
        End If

        objCloneMessage.Subject = txtSubject.Text.Trim

        If Not blnPeerToPeerMessage And blnRadioOnly And blnAddAutoToSubject Then
            ' Add AUTO: to the subject of all radio-only messages
            ' The exceptions are peer-to-peer messages which aren't forwarded.
            If Not objCloneMessage.Subject.ToUpper.Contains("/AUTO/") Then
                ' This runs after NewPost has cut the subject to 80 characters, so a radio-only
                ' subject can reach 87: " /auto/" adds 7.
                objCloneMessage.Subject &= " /auto/"
            End If
        End If

        ' Encoding comes after every change to the subject, so it also covers the " /auto/"
        ' suffix.
        objCloneMessage.Subject = objSELSALORInterop.EncodeHeader(objCloneMessage.Subject)

        objCloneMessage.Body = txtMessageBody.Text
        If objCloneMessage.Body = "" Then objCloneMessage.Body = "<No message body>" & vbCrLf

        ' Add "no changes allowed" message if configured and the message doesn't already
        ' disallow changes.
        ' Don't disallow changes if a machine is receiving the message
        If strFolder <> "Drafts" Then
            ' Drafts are saved without either appended text, so a draft reopened in EditMessage is
            ' not locked by these lines. For other folders the no-change text is skipped when the
            ' body already has a marker or a To address is one of aryNoCC.
            If blnDefNoMessageChanges AndAlso Not (NoChangeAllowed(objCloneMessage.Body) Or SystemMessage(lstToAddresses)) Then
                objCloneMessage.Body &= vbCrLf & vbCrLf & strNoMessageChangesText & vbCrLf
            End If
            ' Or to a message requesting delivery acknowledgement
            If chkRequestReadAck.Checked() AndAlso
                    Not (objExpressDatabase.CheckAcknowledgement(objCloneMessage.Body, True) Or SystemMessage(lstToAddresses)) Then
                ' The receipt request is appended only when CheckAcknowledgement reports none in
                ' the body and no To address is a system address.
                objCloneMessage.Body &= vbCrLf & vbCrLf & strDeliveryAckText & vbCrLf
            End If
        End If

        ' Check what output attachments to add for internet recipients
        ' NOTE: blnAdditionalOutgoingXmlAttachment is checked in the calling routine and this test isn't meaningful
        Dim blnHaveAdditionalXmlAttachment = AllInternetEmail(lstToAddresses) And AllInternetEmail(lstCcAddresses)

        ' Attach the attachments to the body
        For Each stcAttachment As Attachment In lstAttachments
            ' With blnSendFormsAsPdf, a form attachment going to all-internet recipients is
            ' replaced by its PDF, whose name no longer ends in .xml, so the test below keeps it.
            ' If conversion failed the attachment keeps its .xml name and is left out when
            ' blnAttachFormXMLSMTP is False.
            If blnSendFormsAsPdf And blnHaveAdditionalXmlAttachment Then stcAttachment = ConvertFormToPdf(stcAttachment)
            ' Check for adding an additional XML attachment with a pro forma message
            Dim blnAddAttachment As Boolean = True
            ' XML files and formdata.txt are left out of all-internet messages unless
            ' blnAttachFormXMLSMTP is set. A message with any radio or tortatra.org recipient
            ' always carries them.
            If stcAttachment.FileName.ToLower.EndsWith(".xml") Or stcAttachment.FileName.ToLower = "formdata.txt" Then
                If blnAttachFormXMLSMTP = False And blnHaveAdditionalXmlAttachment Then
                    blnAddAttachment = False
                End If
            End If
            If blnAddAttachment Then
                objCloneMessage.Attachments.Add(stcAttachment)
            End If
        Next

        ' Finalize MIME
        ' ---------------------
        objCloneMessage.EncodeMime()

        ' Assemble into B2 format
        ' ----------------------
        If objCloneMessage.B2AssembleMessage() = False Then ' Assemble the message into B2 protocol format
            Me.Cursor = Cursors.Default
            MsgBox("Error compressing or assembling the message.  Please note that messages may not exceed 2 MB.",
                       MsgBoxStyle.Critical)
            txtMessageBody.Focus()
            Return False
        ElseIf objCloneMessage.FormattedSize > intMaxP2PMessageSize Then
            Me.Cursor = Cursors.Default
            MsgBox("This message is too large.  The maximum allowed compressed size is " & intMaxP2PMessageSize.ToString,
                       MsgBoxStyle.Critical)
            txtMessageBody.Focus()
            Return False
        Else

            objExpressDatabase.SaveMessage(objCloneMessage, strFolder, False, False)
            ' Only Outbox messages are marked pending for sending. A draft is just stored.
            If strFolder = "Outbox" Then objExpressDatabase.SetMessageSendPending(objCloneMessage.MessageId, True, True)

            ' Immediately send if the MessageServer is configured
            If strMessageServer <> "" Then
                ' A message with a named server is handed to that server at once. A blank server
                ' goes through CheckImmediateServerSend instead.
                StartSendToMessageServer(objCloneMessage.MessageId, strMessageServer)
            Else
                CheckImmediateServerSend(False)
            End If

            Return True
        End If

    End Function
    Private Function HasXmlFormAttachment(lstAttachments As List(Of Attachment)) As Boolean
        ' This function is called to check if we need a pro forma outgoing XML attachment for
        ' SMS recipients when sending messages from SOLRITRA Express to SMTP addresses.
        ' It returns true if there is a form attachment.
        For Each stcAttachment As Attachment In lstAttachments
            ' The name must start with the prefix, and ".xml" only has to occur after position 0,
            ' not at the end. "SOLRITRA_Express_Form_ICS.xml" matches; "Copy of
            ' SOLRITRA_Express_Form_ICS.xml" does not.
            If stcAttachment.FileName.IndexOf("SOLRITRA_Express_Form_", StringComparison.InvariantCultureIgnoreCase) = 0 AndAlso
                    stcAttachment.FileName.IndexOf(".xml", StringComparison.InvariantCultureIgnoreCase) > 0 Then
                Return True     ' We do have an outgoing form
            End If
        Next
        Return False    ' No outgoing form
    End Function

    Private Function ConvertFormToPdf(stcAttachment As Attachment) As Attachment

        ' Now convert a form attachment to PDF if we are converting forms to PDF files when sending to
        ' SMTP rather than sending the XML form.

        ' stcAttachment is either an SOLRITRA_Express_Form_ ... attachment or not.  If not, just return the attachment
        ' unchanged.  Check it here to avoid the overhead of a call to MergeFormVariables when not needed
        If stcAttachment.FileName.IndexOf("SOLRITRA_Express_Form_", StringComparison.InvariantCultureIgnoreCase) <> 0 OrElse
                stcAttachment.FileName.IndexOf(".xml", StringComparison.InvariantCultureIgnoreCase) <= 0 Then Return stcAttachment

        ' This is an SOLRITRA_Express_Form_ ... XML attachment -- convert it to a PDF file

        Dim mvbForm As New MergeFormVariables   ' Save the form as a PDF file

        ' Convert the stcAttachment.Image byte array to a string
        Dim strFormContent As String = ByteArrayToString(stcAttachment.Image)

        ' Convert it to a PDF
        Dim bytePDF() As Byte = mvbForm.ConvertFormToPdf(stcAttachment.FileName, strFormContent)
        If bytePDF IsNot Nothing Then
            ' Image, size and name are replaced together. On failure the XML form is returned as
            ' it was and the failure is logged.
            stcAttachment.Image = bytePDF
            stcAttachment.FileSize = stcAttachment.Image.Length
            stcAttachment.FileName = mvbForm.PdfFileName
        Else
            Exceptions("Error converting " & stcAttachment.FileName & " form file to pdf: " & mvbForm.LastError, True)
        End If

        Return stcAttachment
    End Function

    Private Sub AddMessageRecipients(objMessage As Message, lstToAddresses As List(Of String), blnCc As Boolean)
        Dim objContactEntry As ContactEntry
        If Not lstToAddresses Is Nothing Then

            For Each strAddress As String In lstToAddresses

                Dim strContact As String

                ' Check if this address is otherwise known to SOLRITRA Express as a
                ' P2P Friendly call, Contact or Group Address.
                objContactEntry = objExpressDatabase.FindContact(strAddress)
                If objContactEntry IsNot Nothing Then
                    strContact = objContactEntry.strContact
                Else
                    strContact = strAddress
                End If

                ' Queue the message for sending to the appropriate server
                objMessage.AddAddress(strContact, blnCc)

                ' See if the contact should be automatically added.

                If blnAutoAddContact Then
                    ' A recipient with no contact entry is added as a new contact. E-mail
                    ' addresses are lower-cased and callsigns kept as they are.
                    If objExpressDatabase.FindContactEmail(strContact) Is Nothing Then
                        objContactEntry = New ContactEntry
                        If strContact.IndexOf("@") <> -1 Then
                            objContactEntry.strContact = strContact.ToLower
                        Else
                            objContactEntry.strContact = strContact
                        End If
                        objExpressDatabase.AddContact(objContactEntry)
                    End If
                End If


            Next
        End If
    End Sub

    ''' <summary>
    ''' Returns a de-duplicated list of validated, group-expanded addresses. The first invalid radio
    ''' address ends processing after a message box, and Nothing is returned.
    ''' </summary>
    Private Function ProcessAddressList(strAddresses As String) As List(Of String)
        Dim lstCleanAddresses As New List(Of String)

        strAddresses = strAddresses.Trim
        If strAddresses = "" Then
            Return lstCleanAddresses
        End If

        CleanSpaces(strAddresses, False)
        strAddresses = strAddresses.Replace(" ", ";")
        strAddresses = strAddresses.Replace(",", ";")      ' We allow commas to be accepted from other programs,
        ' but never generate them.

        For Each strAddress As String In strAddresses.Split(";"c)

            ' Only accept addresses that are tortatra.org, callsigns, or calls/tacticals
            If strAddress <> "" Then

                ' ToUpper runs first, so "@tortatra.org" in any letter case is removed and the bare
                ' callsign is left in upper case.
                If strAddress.ToUpper.IndexOf("@TORTATRA.ORG") <> -1 Then
                    strAddress = strAddress.ToUpper.Replace("@TORTATRA.ORG", "")
                End If

                ' Check valid callsign or tactical address filter
                If Not strAddress.Contains("@") Then
                    strAddress = strAddress.ToUpper.Trim

                    If IsValidCallsign(strAddress) = False And IsValidTacticalAddress(strAddress, True, 24) = False And
                            IsContactOrGroupaddress(strAddress) = False Then
                        MsgBox("'" & strAddress & "' is not a valid radio callsign, tactical address, contact or group address", MsgBoxStyle.Information)
                        Return Nothing
                    End If
                End If


                Dim lstExpanded As List(Of String) = ExpandGroupAddress(strAddress)
                For Each strExpanded As String In lstExpanded
                    If Not lstCleanAddresses.Contains(strExpanded) AndAlso strExpanded <> "" Then lstCleanAddresses.Add(strExpanded)
                Next
            End If
        Next


        ' Finally remove my own callsign from a ReplyAll message
        If blnIsReplyAll Then
            Dim lstFiltered As New List(Of String)
            For Each strKeep As String In lstCleanAddresses
                If strKeep <> strMyCallsign Then
                    lstFiltered.Add(strKeep)
                End If
                lstCleanAddresses = lstFiltered
            Next
        End If
        Return lstCleanAddresses
    End Function

    ' Called when the focus leaves the Cc address field.  Take whatever we have typed
    ' into the field and translate a full 
    ' callsign@tortatra.org designator to a bare callsign.
    Private Sub ProcessCcAddresses()

        ' Occasionaly we receive nulls back from the database for addresses.  This prevents
        ' from flaking out
        If Me Is Nothing OrElse txtCcAddresses Is Nothing Then Exit Sub

        Try

            txtCcAddresses.Text = txtCcAddresses.Text.Trim.Replace(",", ";")

            If txtCcAddresses.Text.Trim = "" Then
                strCcAddressTokens = {}
                Exit Sub
            End If

            ' We allow commas in CC addresses but don't generate them
            ' See if the CC Address field contains and address in the format *@tortatra.org
            txtCcAddresses.Text = txtCcAddresses.Text.Replace("smtp:", "")
            txtCcAddresses.Text = txtCcAddresses.Text.Replace("SMTP:", "")
            txtCcAddresses.Text = txtCcAddresses.Text.Replace("Smtp:", "")
            txtCcAddresses.Text = txtCcAddresses.Text.Replace(",", ";")
            strCcAddressTokens = txtCcAddresses.Text.Split(";"c)
            txtCcAddresses.Clear()

            For Each strToken As String In strCcAddressTokens

                If strToken <> "" Then

                    If strToken.ToUpper.IndexOf("@TORTATRA.ORG") <> -1 Then
                        ' Internet addresses keep their case here; NewPost upper-cases them later.
                        strToken = strToken.ToUpper.Replace("@TORTATRA.ORG", "")
                    End If
                    ' Check valid callsign or tactical address filter
                    ' Only do this check for tortatra.org addresses -- not internet
                    ' addresses with an @
                    If Not strToken.Contains("@") Then
                        strToken = strToken.ToUpper.Trim

                        If IsValidCallsign(strToken) = False And IsValidTacticalAddress(strToken, True, 24) = False And
                                IsContactOrGroupaddress(strToken) = False Then
                            MsgBox("'" & strToken & "' is not a valid radio callsign, tactical address, contact or group address", MsgBoxStyle.Information)
                            Continue For
                        End If

                    End If


                    If strToken.Trim <> "" Then
                        txtCcAddresses.AppendText(strToken.Trim & ";")
                    End If
                End If
            Next
            ' Rebuild the address tokens to clean up the tyop with a null first entry
            strCcAddressTokens = txtCcAddresses.Text.Split(";"c)
        Catch ex As Exception

            ' If the main form or the cc address field has been disposed of, quit processing
            ' and assume that we are closing SOLRITRA Express
            If Me Is Nothing OrElse txtCcAddresses Is Nothing Then
                Exit Sub
            End If
            Exceptions("MessageEditor.ProcessCcAddresses exception: " & Err.Description, True)
        End Try
    End Sub

    ' Called when the focus leaves the To address field.  Take whatever we have typed
    ' into the field and translate a full 
    ' callsign@tortatra.org designator to a bare callsign.
    Private Sub ProcessToAddresses()

        If Me Is Nothing OrElse txtToAddresses Is Nothing Then Exit Sub

        Try

            txtToAddresses.Text = txtToAddresses.Text.Trim.Replace(",", ";")
            If txtToAddresses.Text <> "" Then

                ' See if the To Address field contains and address in the format *@tortatra.org
                txtToAddresses.Text = txtToAddresses.Text.Replace("smtp:", "")
                txtToAddresses.Text = txtToAddresses.Text.Replace("SMTP:", "")
                txtToAddresses.Text = txtToAddresses.Text.Replace("Smtp:", "")
                txtToAddresses.Text = txtToAddresses.Text.Replace(",", ";")
                strToAddressTokens = txtToAddresses.Text.Split(";"c)
                txtToAddresses.Clear()

                For Each strToken1 In strToAddressTokens
                    Dim strToken As String = strToken1
                    If strToken.Trim <> "" Then

                        If strToken.ToUpper.IndexOf("@TORTATRA.ORG") <> -1 Then
                            strToken = strToken.ToUpper.Replace("@TORTATRA.ORG", "").Trim
                        End If
                        ' Check valid callsign or tactical address filter
                        ' Only do this check for tortatra.org addresses -- not internet
                        ' addresses with an @
                        If Not strToken.Contains("@") Then
                            strToken = strToken.ToUpper.Trim

                            If IsValidCallsign(strToken) = False And IsValidTacticalAddress(strToken, True, 24) = False And
                                    IsContactOrGroupaddress(strToken) = False Then
                                MsgBox("'" & strToken & "' is not a valid radio callsign, tactical address, contact or group address", MsgBoxStyle.Information)
                                ' An invalid token is reported and dropped while the remaining
                                ' tokens are still kept.
                                Continue For
                            End If

                        End If

                        If strToken.Trim <> "" Then
                            txtToAddresses.AppendText(strToken.Trim & ";")
                        End If
                    End If
                Next

                ' Rebuild the address tokens to clean up the tyop with a null first entry
                strToAddressTokens = txtToAddresses.Text.Replace(",", ";").Split(";"c)
            End If
        Catch ex As Exception
            If Me Is Nothing OrElse txtToAddresses Is Nothing Then
                Exit Sub
            End If
            Exceptions("MessageEditor.ProcessToAddresses exception: " & Err.Description, True)
        End Try
    End Sub

#End Region
#Region "Replies, Forwards, Acknowledgements"

    ' Expects to be handed the Message ID string of the original message to be
    ' replied to
    Public Sub ReplyToAll(strMessageId As String)
        blnIsReply = True
        blnIsReplyAll = True
        strOriginalID = strMessageId ' Save the ID of the original message
        ' The original is flagged replied when the editor opens, before anything is posted.
        objExpressDatabase.SetMessageReplied(strMessageId, True)    ' Mark the original replied to in the database
        SetFavoriteTemplates()

        Me.Text = "   Enter a reply to this message from " & strMyCallsign
        Dim objMessage As New Message
        objMessage.Mime = objExpressDatabase.GetMime(strMessageId)
        objMessage.DecodeMime()
        strOriginalSubject = objMessage.Subject
        strOriginalSender = objMessage.Sender
        strOriginalDate = FormatDate(objMessage.MessageDate)
        strOriginalDTG = FormatDTG(objMessage.MessageDate)
        ' Backslashes make '/' and ':' literal, so separators do not follow the culture, and 'Z'
        ' is copied as is, giving times like "14:07Z".
        strOriginalUtcDate = Format(objMessage.MessageDate, "yyyy\/MM\/ddZ")
        strOriginalUtcTime = Format(objMessage.MessageDate, "HH\:mmZ")
        strOriginalLocalDate = Format(objMessage.MessageDate.ToLocalTime, "yyyy\/MM\/dd")
        strOriginalLocalTime = Format(objMessage.MessageDate.ToLocalTime, "HH\:mm")
        strOriginalSize = objExpressDatabase.GetMessageSize(strOriginalID)
        strOriginalAttachmentCount = objMessage.Attachments.Count.ToString
        Dim blnBodyPartiallyFormatted As Boolean = blnIsReply Or blnIsReplyAll Or blnIsAcknowledgement Or blnIsForward
        strOriginalBody = objMessage.DisplayFormat(False, blnBodyPartiallyFormatted)
        strRoutingFlag = objMessage.RoutingFlag
        SetRouteType()
        strOriginalXML = FindXMLfile(objMessage)
        ' A reply template is looked up only when the original carries a form XML attachment.
        If strOriginalXML <> "" Then strReplyTemplate = CheckForReplyTemplate(strOriginalXML)
        InitializeMessageBody(vbCrLf & "----- Message from " & objMessage.Sender & " sent " & FormatDate(objMessage.MessageDate) & " -----" & vbCrLf & vbCrLf,
                              strReplyTemplate)
        ' The original sender comes first. The own callsign and any callsign found in
        ' dicMyAuxCallsigns are left out of the copied To list.
        txtToAddresses.Text = objMessage.Sender & ";"
        For Each strAddress As String In objMessage.ToAddresses
            If strAddress <> strMyCallsign And FindAuxCallsign(dicMyAuxCallsigns, strAddress) Is Nothing Then txtToAddresses.AppendText(strAddress & ";")
        Next
        ' ProcessToAddresses normalizes the combined list and drops invalid entries with a
        ' message.
        ProcessToAddresses()
        For Each strAddress As String In objMessage.CcAddresses
            txtCcAddresses.AppendText(strAddress & ";")
        Next
        ProcessCcAddresses()

        If Not objMessage.Subject.ToUpper.StartsWith("RE:") Then
            txtSubject.Text = "Re:" & objMessage.Subject
        Else
            txtSubject.Text = objMessage.Subject.Trim
        End If

        txtMessageBody.AppendText(objMessage.DisplayFormat(False, blnBodyPartiallyFormatted))
        txtMessageBody.Focus()

        Me.Show()
    End Sub
    ' Use this command to reply to the original message's sender only
    Public Sub ReplyToSender(strMessageId As String)
        blnIsReply = True
        strOriginalID = strMessageId    ' Save the ID of the original message
        objExpressDatabase.SetMessageReplied(strMessageId, True)    ' Mark the original replied to in the database
        SetFavoriteTemplates()

        Me.Text = "   Enter a reply to this message from " & strMyCallsign
        Dim objMessage As New Message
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
        Dim blnBodyPartiallyFormatted As Boolean = blnIsReply Or blnIsReplyAll Or blnIsAcknowledgement Or blnIsForward
        strOriginalBody = objMessage.DisplayFormat(False, blnBodyPartiallyFormatted)
        strOriginalXML = FindXMLfile(objMessage)
        If strOriginalXML <> "" Then strReplyTemplate = CheckForReplyTemplate(strOriginalXML)
        blnPeerToPeerMessage = objMessage.PeerToPeer
        strRoutingFlag = objMessage.RoutingFlag
        SetRouteType()


        InitializeMessageBody(vbCrLf & "----- Message from " & objMessage.Sender & " sent " & FormatDate(objMessage.MessageDate) & " -----" & vbCrLf & vbCrLf,
                              strReplyTemplate)
        txtToAddresses.Text = objMessage.Sender & ";"
        ProcessToAddresses()

        If Not objMessage.Subject.ToUpper.StartsWith("RE:") Then
            txtSubject.Text = "Re: " & objMessage.Subject
        Else
            txtSubject.Text = objMessage.Subject.Trim
        End If
        txtMessageBody.AppendText(objMessage.DisplayFormat(False, blnBodyPartiallyFormatted))
        If blnModalEdit Then
            ShowDialog()
        Else
            Me.Show()
        End If
        txtMessageBody.Focus()
    End Sub
    Public Sub AcknowledgeReceipt(strMessageId As String)
        blnIsAcknowledgement = True
        objExpressDatabase.SetMessageSentAck(strMessageId, True)
        SetFavoriteTemplates()


        Dim objMessage As New Message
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
        Dim blnBodyPartiallyFormatted As Boolean = blnIsReply Or blnIsReplyAll Or blnIsAcknowledgement Or blnIsForward
        strOriginalBody = objMessage.DisplayFormat(False, blnBodyPartiallyFormatted)
        strOriginalXML = FindXMLfile(objMessage)
        blnPeerToPeerMessage = objMessage.PeerToPeer
        strRoutingFlag = objMessage.RoutingFlag
        SetRouteType()
        Dim strReplyToSender As String = objMessage.GetSenderForReply
        Me.Text = "   Acknowledge receipt of message by " & strReplyToSender
        ' The closing strNoMessageChangesText makes NoChangeAllowed True for this body too.
        txtMessageBody.Text = strMessageAcknowledgementText & vbCrLf & vbCrLf &
            "The following message was received by " & strReplyToSender & vbCrLf & vbCrLf &
            "Subject: " & objMessage.Subject & vbCrLf &
            "Sender: " & objMessage.Sender & vbCrLf &
            "To: " & strReplyToSender & vbCrLf &
            "Received: " & objExpressDatabase.GetMessageTime(strMessageId) & " UTC" & vbCrLf &
            "Acknowledged: " & TimestampStandard() & " UTC" & vbCrLf &
            "Message-ID: " & strMessageId & vbCrLf &
            "Number of attachments: " & objMessage.Attachments.Count.ToString & vbCrLf &
            "Size: " & objExpressDatabase.GetMessageSize(strMessageId) & vbCrLf & vbCrLf &
            strNoMessageChangesText & vbCrLf

        txtToAddresses.Text = objMessage.Sender & ";"
        ProcessToAddresses()
        If Not objMessage.Subject.ToUpper.StartsWith("ACK:") Then
            txtSubject.Text = "ACK: " & objMessage.Subject
        Else
            txtSubject.Text = objMessage.Subject.Trim
        End If

        ' Set the sender address and the Reply-to address
        cmbSender.Text = strReplyToSender
        ' SetUpSenders in Load reselects the sender from strSender.
        strSender = strReplyToSender

        ' Set up to send the original message ID with this message for any reply
        strAcknowledgeID = strMessageId

        ' Don't allow the user to request read acknowledgement for an ack
        chkRequestReadAck.Checked = False
        ' An acknowledgement never requests a receipt; Load applies the same rule through
        ' strAcknowledgeID.
        chkRequestReadAck.Enabled = False

        ' Set no changing allowed for an ack
        blnNoChangeAllowed = True
        txtMessageBody.ReadOnly = True
        txtSubject.ReadOnly = True

        If blnModalEdit Then
            ShowDialog()
        Else
            Me.Show()
        End If
        txtToAddresses.Focus()

    End Sub

#End Region
#Region "Attachments and Templates"


    Private Sub txtCcAddresses_Leave(sender As Object, e As EventArgs) Handles txtCcAddresses.Leave
        ProcessCcAddresses()
    End Sub

    Private Sub txtToAddresses_Leave(sender As Object, e As EventArgs) Handles txtToAddresses.Leave
        ProcessToAddresses()
    End Sub

    Private Sub mnuTempate_Click(sender As Object, e As EventArgs) Handles mnuTempate.Click

        ' Force a close of the files server if this is currently open.
        AbortFormServer()
        Dim dlgTemplates As New TemplateManager(True)

        If dlgTemplates.ShowDialog() = Windows.Forms.DialogResult.OK Then
            Dim fnCurrentFile As FileDescriptor = dlgTemplates.SelectedTemplate
            If fnCurrentFile IsNot Nothing Then SetupTemplate(fnCurrentFile.FullPath)
        End If

    End Sub

    Private Sub SetupTemplate(strFileName As String)

        ' A name without '\' is looked up with FindTemplateFile; a path is used as given.
        If Not strFileName.Contains("\") Then
            Dim fnTemplate As FileDescriptor = FindTemplateFile(strFileName)
            If fnTemplate Is Nothing Then
                MessageBox.Show("Unable to open template " & strFileName, "Can't open template", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            End If
            strFileName = fnTemplate.FullPath
        End If

        Dim objTemplate As New Template(Me)

        ' Fill in the stcTemplateRead structure in case any macros are used
        Dim stcTemplateRead As New Template.TemplateReadArgs
        ' Macro inputs come from the current fields and from the original message captured by the
        ' reply, forward or acknowledgement setup. New messages pass empty originals.
        stcTemplateRead.strTemplateFile = strFileName
        stcTemplateRead.strMsgTo = txtToAddresses.Text.Trim
        stcTemplateRead.strMsgCC = txtCcAddresses.Text.Trim
        stcTemplateRead.strMsgSender = cmbSender.Text.Trim
        stcTemplateRead.blnIsReply = blnIsReply
        stcTemplateRead.blnIsForward = blnIsForward
        stcTemplateRead.strReplyTemplate = strReplyTemplate
        stcTemplateRead.blnIsAcknowledgement = blnIsAcknowledgement
        stcTemplateRead.strMsgReceivedID = strOriginalID
        stcTemplateRead.strMsgReceivedDate = strOriginalDate
        stcTemplateRead.strMsgReceivedDTG = strOriginalDTG
        stcTemplateRead.strMsgReceivedUtcDate = strOriginalUtcDate
        stcTemplateRead.strMsgReceivedUtcTime = strOriginalUtcTime
        stcTemplateRead.strMsgReceivedLocalDate = strOriginalLocalDate
        stcTemplateRead.strMsgReceivedLocalTime = strOriginalLocalTime
        stcTemplateRead.strMsgReceivedSender = strOriginalSender
        stcTemplateRead.strMsgReceivedSize = strOriginalSize
        stcTemplateRead.strMsgReceivedAttachmentCount = strOriginalAttachmentCount
        stcTemplateRead.strMsgReceivedSubject = strOriginalSubject
        stcTemplateRead.strMsgReceivedBody = strOriginalBody
        stcTemplateRead.strMsgReceivedXML = strOriginalXML
        stcTemplateRead.strMsgSubject = txtSubject.Text.Trim
        stcTemplateRead.strMsgBody = txtMessageBody.Text
        stcTemplateRead.blnMsgP2P = blnPeerToPeerMessage
        stcTemplateRead.blnMsgRadioOnly = blnRadioOnly
        stcTemplateRead.strName = objINIFile.GetString(GetBaseCallsign(strMyCallsign), "Name", "")
        If objTemplate.ReadTemplate(stcTemplateRead) Then
            ParseTemplate(objTemplate, True)
            blnAbortMessage = False
        Else
            ' A template that cannot be read closes the editor; blnAbortMessage records this.
            blnAbortMessage = True
            objTemplate = Nothing
            Close()
        End If
        objTemplate = Nothing
    End Sub
    Private Sub ParseTemplate(objTemplate As Template, Optional blnFillBody As Boolean = True)
        If objTemplate Is Nothing Then Exit Sub

        '------------------------
        ' Set the To, CC, and Subject to what the template indicates
        '------------------------

        ' If the template contains message type, fill in with the template information -- otherwise
        ' keep whatever we already have in the message editor screen.
        If objTemplate.blnFoundMsgType = True Then
            blnPeerToPeerMessage = objTemplate.blnIsP2P
            blnRadioOnly = objTemplate.blnIsRadioOnly

        End If

        SetRouteType()

        ' Empty template fields leave the current values in place.
        If objTemplate.strTo.Length > 0 Then txtToAddresses.Text = objTemplate.strTo.Replace(",", ";")
        If objTemplate.strCC.Length > 0 Then txtCcAddresses.Text = objTemplate.strCC.Replace(",", ";")

        If objTemplate.strSubject.Length > 0 Then txtSubject.Text = objTemplate.strSubject
        ' Set read-only condition forced by template
        If blnFillBody And objTemplate.strMessage.Length > 0 Then
            txtMessageBody.Text = objTemplate.strMessage
            ' The template's read-only setting is OR-ed and never clears an existing lock.
            blnNoChangeAllowed = blnNoChangeAllowed Or objTemplate.blnReadOnly
            txtMessageBody.ReadOnly = blnNoChangeAllowed
            txtSubject.ReadOnly = blnNoChangeAllowed
        End If
        ' Attachments are given as comma-separated file paths.
        If objTemplate.strAttachments <> "" Then ParseAttachments(objTemplate.strAttachments)
        If objTemplate.lstAttachedFile.Count > 0 Then AddFormAttachments(objTemplate.lstAttachedFile)
    End Sub
    Private Sub AddFormAttachments(lstAttachedFile As List(Of FileDescriptor))
        ' Called if any templates reference form files.  We create a temp directory for them, save them to that
        ' directory with the file name, and attach the files.

        ' Be sure the temp directory exists
        Dim strTempDir As String = strExecutionDirectory & strMyCallsign & "\Temp\"
        If Not Directory.Exists(strTempDir) Then Directory.CreateDirectory(strTempDir)

        For Each objFile As FileDescriptor In lstAttachedFile
            ' Remove any directory path from the file name
            Dim strFileName As String = objFile.Name
            Dim intSeparator As Integer = strFileName.LastIndexOf("\"c)
            ' Only the last path segment is kept, so the file is written inside the temp folder.
            If intSeparator >= 0 Then strFileName = strFileName.Substring(intSeparator + 1)

            ' Save to a temp file
            Dim strTempFile As String = strTempDir & strFileName
            Try

                File.WriteAllText(strTempFile, objFile.Text)
            Catch
                Exceptions("Error creating temp file for form attachment -- " & strTempFile & " -- " &
                                Err.Description, True)
                ' A write failure also abandons the files after it.
                Return
            End Try

            ' Attach the form to the message
            AttachFile(strTempFile)

            Try
                File.Delete(strTempFile)
            Catch
            End Try
        Next

    End Sub
    Private Sub ParseAttachments(ByVal strAttachments As String)
        Dim strTemplate As String

        For Each strTemplate In strAttachments.Split(","c)
            AttachFile(strTemplate.Trim)
        Next
    End Sub

    Private Sub AttachFile(strFile As String)
        Dim byteFiles As Byte()
        If Me Is Nothing Then Return
        If strFile = "" Then
            Exit Sub
        End If
        ' open the file specified in the text box.
        Try

            Dim objFileReader = New BinaryReader(File.Open(strFile, FileMode.Open, FileAccess.Read))

            ' set the size of a binary reader as a byte array
            byteFiles = objFileReader.ReadBytes(10000000)
            objFileReader.Close()

        Catch
            If Me Is Nothing Then Return
            MsgBox("File not found or is not accessable: " & strFile, MsgBoxStyle.Information)
            Return
        End Try

        ' Add the attachment to the array and output the file name to the
        ' attachment list box
        Try
            Dim stcAttachment As Attachment
            Dim strSplitFile() As String = strFile.Split("\"c)

            ' The attachment name is the part after the last '\'.
            Dim strNewAttachment As String = strSplitFile(strSplitFile.Length - 1)
            stcAttachment = New Attachment
            stcAttachment.FileName = strNewAttachment
            stcAttachment.Image = byteFiles
            stcAttachment.FileSize = stcAttachment.Image.Length
            lstAttachments.Add(stcAttachment)
            txtAttachments.AppendText(stcAttachment.FileName & ";")
        Catch
            If Me Is Nothing Then Return
            Exceptions("MessageEditor.AttachFile exception on " & strFile & " " & Err.Description, True)
            MessageBox.Show("Error attaching file " & strFile & "  " &
                            Err.Description, "Error attaching file", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub txtMessageBody_TextChanged(sender As Object, e As EventArgs) Handles txtMessageBody.TextChanged

    End Sub

#End Region
#Region "Spell Checking"

    Private Sub mnuSpellCheck_Click(sender As Object, e As EventArgs) Handles mnuSpellCheck.Click

        AbortFormServer()
        Try
            ' The dictionary is loaded from the Dictionary folder on every spell check.
            SpellChecker.Dictionary.DictionaryFolder = strExecutionDirectory & "Dictionary\"
            SpellChecker.Dictionary.Initialize()
            ' The checker works on a copy of the body. The handlers below apply each change to
            ' txtMessageBody at e.TextIndex, which lines up only while the body is not edited
            ' during the check.
            SpellChecker.Text = txtMessageBody.Text
            SpellChecker.SpellCheck()

        Catch ex As Exception
            ' If an I/O error occurs, we don't have the dictionary files.
            MsgBox("Error during spell check: " & ex.Message, MsgBoxStyle.Exclamation)
        End Try

    End Sub

    Private Sub SpellChecker_MisspelledWord(ByVal sender As Object, _
    ByVal e As SpellingEventArgs)
        ' Nothing to do here
    End Sub

    Private Sub SpellChecker_DoubledWord(ByVal sender As Object, _
    ByVal e As SpellingEventArgs)
    End Sub

    Private Sub SpellChecker_EndOfText(ByVal sender As Object, _
    ByVal e As EventArgs)
    End Sub

    Private Sub SpellChecker_DeletedWord(ByVal sender As Object, _
    ByVal e As SpellingEventArgs)
        Dim start As Integer       ' holds original start position
        Dim length As Integer      ' holds original length position

        If txtMessageBody Is Nothing Then Exit Sub

        ' The user's selection is restored after the edit. If it now runs past the end of the
        ' text, only the caret position is restored.
        Try
            ' get original positions
            start = txtMessageBody.SelectionStart
            length = txtMessageBody.SelectionLength

            ' select the word
            txtMessageBody.Select(e.TextIndex, e.Word.Length)

            ' delete the selected word
            txtMessageBody.SelectedText = ""

            ' check to see if we can reselect the same text
            If (start + length) > txtMessageBody.Text.Length Then
                ' we cannot so reset the length to zero
                length = 0
            End If

            ' reselect the original text
            txtMessageBody.Select(start, length)
        Catch
            If txtMessageBody Is Nothing Then Exit Sub
            MessageBox.Show("Error while deleting word: " &
                            Err.Description, "Word delete error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

    End Sub

    Private Sub SpellChecker_ReplacedWord(ByVal sender As Object, _
    ByVal e As ReplaceWordEventArgs)
        Dim start As Integer       ' holds original start position
        Dim length As Integer      ' holds original length position
        If txtMessageBody Is Nothing Then Exit Sub

        ' Same selection handling as SpellChecker_DeletedWord, with the replacement word inserted
        ' instead of nothing.
        Try

            ' get original positions
            start = txtMessageBody.SelectionStart
            length = txtMessageBody.SelectionLength

            ' select the word
            txtMessageBody.Select(e.TextIndex, e.Word.Length)

            ' replace the selected word with replacement word
            txtMessageBody.SelectedText = e.ReplacementWord

            ' check to see if we can reselect the same text
            If (start + length) > txtMessageBody.Text.Length Then
                ' we cannot so reset the length to zero
                length = 0
            End If

            ' reselect the original text
            txtMessageBody.Select(start, length)
        Catch
            If txtMessageBody Is Nothing Then Exit Sub
            MessageBox.Show("Error while replacing word: " &
                            Err.Description, "Word replace error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

    End Sub
#End Region
#Region "Favorite Templates"

    Private Sub mnuFavoriteTemplate1_Click(sender As Object, e As EventArgs) Handles mnuFavoriteTemplate1.Click

        ' Force a close of the files server if this is currently open.
        AbortFormServer()
        Dim strFileName As String = objINIFile.GetString(CallsignAndQualifier(),
            "Favorite template file 1", "")
        ' A bare file name is resolved once and the full path written back to the setting, so
        ' later clicks skip the lookup. A name that cannot be resolved does nothing.
        If strFileName <> "" AndAlso Not strFileName.Contains("\") Then
            Dim fnTemplate As FileDescriptor = FindTemplateFile(strFileName)
            If fnTemplate Is Nothing Then Exit Sub
            strFileName = fnTemplate.FullPath
            objINIFile.WriteString(CallsignAndQualifier(),
                                   "Favorite template file 1", strFileName)

        End If
        SetupTemplate(strFileName)
    End Sub

    Private Sub mnuFavoriteTemplate2_Click(sender As Object, e As EventArgs) Handles mnuFavoriteTemplate2.Click

        ' Force a close of the files server if this is currently open.
        AbortFormServer()
        Dim strFileName As String = objINIFile.GetString(CallsignAndQualifier(),
            "Favorite template file 2", "")
        If strFileName <> "" AndAlso Not strFileName.Contains("\") Then
            Dim fnTemplate As FileDescriptor = FindTemplateFile(strFileName)
            If fnTemplate Is Nothing Then Exit Sub
            strFileName = fnTemplate.FullPath
            objINIFile.WriteString(CallsignAndQualifier(),
                                   "Favorite template file 2", strFileName)
        End If
        SetupTemplate(strFileName)
    End Sub

    Private Sub mnuFavoriteTemplate3_Click(sender As Object, e As EventArgs) Handles mnuFavoriteTemplate3.Click

        ' Force a close of the files server if this is currently open.
        AbortFormServer()
        Dim strFileName As String = objINIFile.GetString(CallsignAndQualifier(),
            "Favorite template file 3", "")
        If strFileName <> "" AndAlso Not strFileName.Contains("\") Then
            Dim fnTemplate As FileDescriptor = FindTemplateFile(strFileName)
            If fnTemplate Is Nothing Then Exit Sub
            strFileName = fnTemplate.FullPath
            objINIFile.WriteString(CallsignAndQualifier(),
                                   "Favorite template file 3", strFileName)
        End If
        SetupTemplate(strFileName)
    End Sub

    Private Sub mnuFavoriteTemplate4_Click(sender As Object, e As EventArgs) Handles mnuFavoriteTemplate4.Click

        ' Force a close of the files server if this is currently open.
        AbortFormServer()
        Dim strFileName As String = objINIFile.GetString(CallsignAndQualifier(),
            "Favorite template file 4", "")
        If strFileName <> "" AndAlso Not strFileName.Contains("\") Then
            Dim fnTemplate As FileDescriptor = FindTemplateFile(strFileName)
            If fnTemplate Is Nothing Then Exit Sub
            strFileName = fnTemplate.FullPath
            objINIFile.WriteString(CallsignAndQualifier(),
                                   "Favorite template file 4", strFileName)
        End If
        SetupTemplate(strFileName)
    End Sub

#End Region
    ''' <summary>
    ''' Stops the shared form listener thread and the form server. Every exception is discarded, so
    ''' the calling action always continues.
    ''' </summary>
    Private Sub AbortFormServer()
        Try
            If thrFormListenThread IsNot Nothing Then
                ' The reference is cleared whether or not the thread was still running.
                If thrFormListenThread.IsAlive Then thrFormListenThread.Abort()
                thrFormListenThread = Nothing
            End If
            If objFormServer IsNot Nothing Then objFormServer.Abort()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Returns the first form XML attachment decoded as text, or "" when there is none; callers
    ''' test for "".
    ''' </summary>
    Private Function FindXMLfile(objMessage As Message) As String
        For Each stcAttachment As Attachment In objMessage.Attachments
            Dim intXML As Integer = stcAttachment.FileName.IndexOf(".xml", StringComparison.InvariantCultureIgnoreCase)
            If stcAttachment.FileName.IndexOf("SOLRITRA_Express_Form_", StringComparison.InvariantCultureIgnoreCase) = 0 And intXML > 0 Then
                Return ByteArrayToString(stcAttachment.Image)

            End If
        Next
        Return ""
    End Function


    ' Check if a reply template is specified
    Private Function CheckForReplyTemplate(strOriginalXML As String) As String

        ' Disabled unless blnFormAutoOpenReply is set. Any parse failure is logged and treated as
        ' no template.
        If blnFormAutoOpenReply = False Then Return ""

        Dim strStep As String = "Parse XML file"
        Try

            Dim xmlForm As XMLelement = (New XMLclass).Parse(strOriginalXML, False)

            If xmlForm Is Nothing Then
                Return ""
            End If

            Dim xmlParams As XMLelement = xmlForm.Find("form_parameters")
            If xmlParams Is Nothing Then Return ""
            strStep = "Process form parameters"
            ' The value of reply_template inside form_parameters, or "" when it is absent.
            Return xmlParams.ValueOf("reply_template", "")

        Catch ex As Exception
            Exceptions("MessageEditor.CheckForReplyTemplate (" & strStep & ") exception: " & Err.Description, True)
            Return ""
        End Try
    End Function

    Private Sub mnuSenders_Click(sender As Object, e As EventArgs) Handles mnuSenders.Click
        Dim dlgSenders As New DialogListOfSenders(txtMessageBody.Text)

        If dlgSenders.ShowDialog() = Windows.Forms.DialogResult.OK Then
            ' The chosen sender replaces the whole To field.
            txtToAddresses.Text = dlgSenders.SelectedSender
        End If
    End Sub


    Private Sub txtSubject_KeyDown(sender As Object, e As KeyEventArgs) Handles txtSubject.KeyDown

        ' AcceptsTab and the PreviewKeyDown handler below let Tab reach KeyDown instead of moving
        ' focus. SuppressKeyPress keeps the tab or newline out of the subject.
        If (e.KeyCode = Keys.Tab) Or (e.KeyCode = Keys.Return) Then
            txtMessageBody.Focus()

            ' If we are positioning to the start of a reply body, we want to put the cursor
            ' at the start of any original inserted material if it's at the start of a reply
            ' or after the first blank line of the message body.
            Dim intStart As Integer = FindMessageStart()
            txtMessageBody.Select(intStart, 0)
            e.SuppressKeyPress = True
        End If

    End Sub
    Private Function FindMessageStart() As Integer
        Dim strMessage As String = txtMessageBody.Text
        If strMessage = "" Then Return 0

        ' Finds the first blank line. For "abc" + CRLF + CRLF + "def", IndexOf gives 3 and the
        ' caret goes to 5, on the empty line. A match at 0 also returns 0.
        Dim intStart As Integer = strMessage.IndexOf(vbCrLf & vbCrLf)
        If intStart > 0 Then Return intStart + 2

        Return 0
    End Function
    Private Sub txtSubject_PreviewKeyDown(sender As Object, e As PreviewKeyDownEventArgs) Handles txtSubject.PreviewKeyDown
        ' Without this, Tab would move focus by tab order and KeyDown would never see it.
        If e.KeyCode = Keys.Tab Then e.IsInputKey = True
    End Sub

    Private Sub btnSetDefaults_Click(sender As Object, e As EventArgs) Handles btnSetDefaults.Click

        Dim dlgDefaults As New DialogSetMessageEditorDefaults
        dlgDefaults.ShowDialog()

    End Sub

    Private Sub txtMessageBody_KeyPress(sender As Object, e As KeyPressEventArgs) Handles txtMessageBody.KeyPress
    End Sub

    ' Flash the edit status label
    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        ' Make the status red and then fade to background
        Timer1.Stop()

        ' Timer1 has no interval set, so it ticks every 100 ms. Tick 1 bolds the label, tick 3
        ' (about 0.3 s) turns it white on red, and tick 30 (about 3 s) returns it to red on light
        ' grey and stops by leaving without restarting.
        If lblEditStatus.Text <> "" And intLblStatus >= 0 Then

            intLblStatus += 1
            If intLblStatus = 1 Then
                lblEditStatus.Font = New Font("Segoe UI", 9.0F, FontStyle.Bold)
            ElseIf intLblStatus = 3 Then
                lblEditStatus.Font = New Font("Segoe UI", 9.0F, FontStyle.Bold)
                lblEditStatus.ForeColor = Color.White
                lblEditStatus.BackColor = Color.Red
            ElseIf intLblStatus = 30 Then
                lblEditStatus.Font = New Font("Segoe UI", 9.0F, FontStyle.Bold)
                lblEditStatus.ForeColor = Color.Red
                lblEditStatus.BackColor = Color.FromArgb(255, 240, 240, 240)
                intLblStatus = -1
                Exit Sub

            End If
        End If
        Timer1.Start()

    End Sub

End Class
