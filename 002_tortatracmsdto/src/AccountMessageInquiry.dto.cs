using System;
using System.Collections.Generic;
using System.Runtime.Serialization;
using ServiceStack.ServiceHost;

namespace tortatra.cms.dto
{
    /// <summary>
    /// Query if login for callsign can be bypassed.
    /// </summary>
    [DataContract]
    [ApiAttribute("Gets the state of the bypass logon setting.")]
    [Route("/account/loginBypass/get")]
    public class AccountLoginBypassGet : WebServiceRequest
    {
        /// <summary>
        /// Account callsign string
        /// </summary>
        [ApiMemberAttribute(Name = "Callsign", Description = "Account callsign", ParameterType = "query", DataType = "string", IsRequired = true)]
        [DataMember(Order = 1)]
        public string Callsign { get; set; }
    }

    /// <summary>
    /// Bypass login response.
    /// </summary>
    [DataContract]
    public class AccountLoginBypassGetResponse : WebServiceResponse
    {
        /// <summary>
        /// If true login is bypassed otherwise login is not bypassed and login requires password.
        /// </summary>
        [DataMember(Order = 1)]
        public bool LoginBypass { get; set; }
    }

    /// <summary>
    /// Set bypass login.
    /// </summary>
    [ApiAttribute("Sets the state of the bypass login setting for a callsign account. This setting is intended as a support tool only.")]
    [DataContract]
    [Route("/account/loginBypass/set", "POST")]
    public class AccountLoginBypassSet : WebServiceRequestSecure
    {
        /// <summary>
        /// Account callsign (without SID)
        /// </summary>
        [ApiMemberAttribute(Name = "Callsign", Description = "Account callsign", ParameterType = "body", DataType = "string", IsRequired = true)]
        [DataMember(Order = 1)]
        public string Callsign { get; set; }
        /// <summary>
        /// Login bypass true or false.
        /// </summary>
        [ApiMemberAttribute(Name = "LoginBypass", Description = "Controls if a password is required for logon", ParameterType = "body", DataType = "string", IsRequired = true)]
        [DataMember(Order = 2)]
        public bool LoginBypass { get; set; }
    }

    /// <summary>
    /// Login bypass set response.
    /// </summary>
    [DataContract]
    public class AccountLogonBypassSetResponse : WebServiceResponse
    {
    }

    /// <summary>
    /// Account callsign search for a match to the search text
    /// </summary>
    [Route("/account/callsign/search", "POST")]
    [ApiAttribute("Searches for matching callsign. All callsigns containing the search text are returned.")]
    [DataContract]
    public class AccountCallsignSearch : WebServiceRequestSecure
    {
        /// <summary>
        /// Search text, matches all containing text
        /// </summary>
        [DataMember(Order = 1)]
        [ApiMemberAttribute(Name = "SearchText", Description = "SearchText", ParameterType = "body", DataType = "string", IsRequired = true)]
        public string SearchText {get;set;}
    }

    /// <summary>
    /// Callsign Search Response
    /// </summary>
    [DataContract]
    public class AccountCallsignSearchResponse : WebServiceResponse
    {
        /// <summary>
        /// Returns list of callsigns containing the search text.
        /// </summary>
        [DataMember(Order = 1)]
        public List<string> Callsigns { get; set; }

        /// <summary>
        /// Constructor
        /// </summary>
        public AccountCallsignSearchResponse()
        {
            // Starts empty, so a search with no matches returns an empty Callsigns list rather
            // than null, and the handler can add matches without a null check.
            Callsigns = new List<string>();
        }
    }

    /// <summary>
    /// Returns the messages and delivery status of each message based on the query parameters
    /// </summary>
    [ApiAttribute("Returns a list of messages and message details based on the query parameters (Default: Messages seen in the last 24 hours)")]
    [Route("/message/list/query")]
    [DataContract]
    public class MessageListQuery : WebServiceRequestSecure
    {
        /// <summary>
        /// Defines how a message is to be queried
        /// </summary>
        [DataMember]
        [ApiMemberAttribute(Description = "Type of query (one of: Action,Addressee,Cms,Gateway,MessageId,Sender,Source,Subject)")]
        public MessageQueryType QueryType { get; set; }

        /// <summary>
        /// Search string or regular expression
        /// </summary>
        [DataMember]
        [ApiMemberAttribute(Description = "Parameter value for selected query type (required when query type specified)")]
        public string QueryArgument { get; set; }

        /// <summary>
        /// Number of hours of history data to include in the query
        /// </summary>
        [ApiMemberAttribute(Description = "Number of hours of history to include (default: 24)")]
        [DataMember]
        public int HistoryHours { get; set; }

        /// <summary>
        /// Maximum number of records to include in response.
        /// </summary>
        /// <remarks>Default to a thousand in case someone doesn't specify a reasonable record limit.</remarks>
        [DataMember]
        [ApiMemberAttribute(Description = "Limit number of records returned (default: 1000)")]
        public int RecordLimit { get; set; }

        /// <summary>
        /// These defaults cover only fields the request leaves out. A field sent explicitly, even
        /// as 0, replaces them. DataContractSerializer does not run constructors when it
        /// deserializes, so under it an omitted HistoryHours and RecordLimit would arrive as 0
        /// rather than 24 and 1000.
        /// </summary>
        public MessageListQuery()
        {
            // None is the first member of MessageQueryType, so its value is 0. An omitted
            // QueryType therefore reads as None even when the constructor is skipped. With None,
            // no query type is selected and QueryArgument is not required, which leaves the
            // default listing of messages seen in the last 24 hours.
            QueryType = MessageQueryType.None;
            // Keep this in step with "(default: 24)" in the API description of HistoryHours.
            // Changing one without the other misleads callers reading the generated documentation.
            HistoryHours = 24;
            // Caps the size of the result when a caller gives no limit. Keep it matching
            // "(default: 1000)" in the API description of RecordLimit.
            RecordLimit = 1000;
        }
    }


    /// <summary>
    /// Query result from <see cref="MessageListQuery"/>
    /// </summary>
    [DataContract]
    public class MessageListQueryResponse : WebServiceResponse
    {
        /// <summary>
        /// Records containing message data.
        /// </summary>
        [DataMember]
        public List<MessageListQueryRecord> MessageList { get; set; }

        public MessageListQueryResponse()
        {
            // Starts empty, so a query that finds no messages returns an empty MessageList rather
            // than null, and records can be added without a null check.
            this.MessageList = new List<MessageListQueryRecord>();
            }
        }

    /// <summary>
    /// Defines message list query record returned from a <see cref="MessageListQuery"/> request.
    /// </summary>
    [DataContract]
    public class MessageListQueryRecord
    {
        /// <summary>
        /// Timestamp of initial receipt of message.
        /// </summary>
        [DataMember] 
        public DateTime Timestamp { get; set; }

        /// <summary>
        /// Tortatra message identifier
        /// </summary>
        [DataMember]
        public string MessageId { get; set; }

        /// <summary>
        /// Payload size of message after compression (bytes).
        /// </summary>
        [DataMember]
        public int Size { get; set; }

        /// <summary>
        /// Number of attachments in the message.
        /// </summary>
        [DataMember]
        public int Attachments { get; set; }

        [DataMember]
        public string Action { get; set; }

        /// <summary>
        /// Sending system identifier
        /// </summary>
        [DataMember]
        public string Source { get; set; }

        /// <summary>
        /// Processing system identifier
        /// </summary>
        [DataMember]
        public string Cms { get; set; }

        /// <summary>
        /// Tortatra gateway that sent or received the message.
        /// </summary>
        [DataMember]
        public string Gateway { get; set; }

        /// <summary>
        /// Originating address in the message
        /// </summary>
        [DataMember]
        public string Sender { get; set; }

        /// <summary>
        /// Message subject
        /// </summary>
        [DataMember]
        public string Subject { get; set; }
    }

    /// <summary>
    /// Query message delivery status of each addressee.
    /// </summary>
    [ApiAttribute("Returns a list of addressees for this message and their delivery status")]
    [Route("/message/delivery/list")]
    [DataContract]
    public class MessageDeliveryList : WebServiceRequestSecure
    {
        /// <summary>
        /// The Tortatra identifier for the message to retrieve addressee statuses.
        /// </summary>
        [ApiMemberAttribute(Name = "MessageId", Description = "The ID of the message", IsRequired = true)]
        [DataMember]
        public string MessageId { get; set; }
    }

    /// <summary>
    /// Response from <see cref="MessageDeliveryList"/>
    /// </summary>
    [DataContract]
    public class MessageDeliveryListResponse : WebServiceResponse
    {
        /// <summary>
        /// Message delivery status records.
        /// </summary>
        [DataMember]
        public List<DeliveryListRecord> DeliveryList { get; set; }

        public MessageDeliveryListResponse()
        {
            // Starts empty, so a message with no addressee records returns an empty DeliveryList
            // rather than null, and records can be added without a null check.
            DeliveryList = new List<DeliveryListRecord>();
        }
    }

    /// <summary>
    /// Message delivery status record 
    /// </summary>
    [DataContract]
    public class DeliveryListRecord
    {
        /// <summary>
        /// Addressee in the message
        /// </summary>
        [DataMember] public string Address { get; set; }

        /// <summary>
        /// Has the message been delivered?
        /// </summary>
        [DataMember] public bool Forwarded { get; set; }
    }

    /// <summary>
    /// Reprocess a message
    /// </summary>
    [ApiAttribute("Reprocesses the specified message. This may cause duplicates.")]
    [DataContract]
    [Route("/message/reprocess")]
    public class MessageReprocess : WebServiceRequestSecure
    {
        /// <summary>
        /// Mime encoded message to reprocess.
        /// </summary>
        [ApiMemberAttribute(Name = "Mime", Description = "The mime encoded message to reprocess", IsRequired = true)]
        [DataMember]
        public string Mime { get; set; }
    }

    /// <summary>
    /// Response from <see cref="MessageReprocess"/>
    /// </summary>
    [DataContract]
    public class MessageReprocessResponse : WebServiceResponse
    {
    }

    /// <summary>
    /// For specified callsign group send user notice message
    /// </summary>
    [ApiAttribute("Sends a user notice message to each callsign in the specified callsign group.")]
    [DataContract]
    [Route("/message/user/notice")]
    public class MessageUserNotice : WebServiceRequestSecure
    {
        /// <summary>
        /// Default message subject line
        /// </summary>
        public static string UserNoticeSubject = @"//SELSALOR User Notice";

        /// <summary>
        /// Sends user notice message to callsign accounts in the specified group. Group qualifiers may be applied in addition to group selection.
        /// </summary>
        [ApiMemberAttribute ( Description = "Group to receive this user notice.", IsRequired = true )]
        [DataMember]
        public UserNoticeGroup Group { get; set; }

        /// <summary>
        /// Each callsign must have been active within the last <see cref="ActiveDays"/> days of sending the notice.
        /// </summary>
        [ApiMemberAttribute ( Description = "Each callsign must have been active within this number of days. (Default: 21)", IsRequired = false )]
        [DataMember]
        public int ActiveDays { get; set; }

        /// <summary>
        /// User notice message body.
        /// </summary>
        [ApiMemberAttribute ( Description = "Text of the user notice (the message body).", IsRequired = true )]
        [DataMember]
        public string UserNotice { get; set; }

        /// <summary>
        /// When set directs notice to the specific callsign and not to the selecte callsign group.
        /// </summary>
        [ApiMemberAttribute ( Description = "If not empty causes user notice (plus selected callsign list) to be sent to this callsign account only.", IsRequired = false )]
        [DataMember]
        public string TestCallsign { get; set; }

        /// <summary>
        /// As with MessageListQuery, these defaults apply only to fields the request leaves out.
        /// Under a serializer that skips constructors, ActiveDays would arrive as 0 and the strings
        /// as null.
        /// </summary>
        public MessageUserNotice()
            {
            // None has value 0 and selects no group. A request that omits the required Group stays
            // at None and does not fall through to All, which has value 1.
            Group = UserNoticeGroup.None;
            // Matches "(Default: 21)" in the API description. Unless the request sets another
            // value, the notice reaches only callsigns active within the last 21 days.
            ActiveDays = 21;
            // Empty rather than null, so the notice body is not null when the client leaves it out
            // of the request.
            UserNotice = string.Empty;
            // Empty means there is no test callsign. Per the API description, only a non-empty
            // value redirects the notice (plus the selected callsign list) to that one account, so
            // the default sends to the selected group.
            TestCallsign = string.Empty;
            }
    }

    /// <summary>
    /// Response from <see cref="MessageUserNotice"/>
    /// </summary>
    [DataContract]
    public class MessageUserNoticeResponse : WebServiceResponse
    {
    }

    /// <summary>
    /// LORDEVIK Registration List. Returns all valid LORDEVIK registrations for the specified callsign.
    /// </summary>
    [ApiAttribute("Returns a list of valid registration records for the specified callsign.")]
    [Route("/lordevik/registration/list")]
    [DataContract]
    public class LordevikRegistrationList : WebServiceRequestSecure
    {
        /// <summary>
        /// Callsign only of person
        /// </summary>
        [ApiMemberAttribute(Name = "Callsign", Description = "Callsign  of person (no SID)", ParameterType = "body", DataType = "string", IsRequired = true)]
        [DataMember(Order = 1)]
        public string Callsign { get; set; }
    }

    /// <summary>
    /// Response from <see cref="LordevikRegistrationList"/>
    /// </summary>
    [DataContract]
    public class LordevikRegistrationListResponse : WebServiceResponse
    {

        /// <summary>
        /// Returned valid registration records.
        /// </summary>
        [DataMember(Order = 1)]
        public List<RegistrationRecord> Registrations { get; set; }

        /// <summary>
        /// Constructor
        /// </summary>
        public LordevikRegistrationListResponse()
        {
            // Starts empty, so a callsign with no valid registrations returns an empty
            // Registrations list rather than null, and records can be added without a null check.
            Registrations = new List<RegistrationRecord>();
        }
    }

    /// <summary>
    /// Defines an LORDEVIK registration record.
    /// </summary>
    [Serializable]
    [DataContract]
    public class RegistrationRecord
    {
        /// <summary>
        /// Type of registration
        /// </summary>
        [DataMember(Order = 0)]
        public string RegistrationType { get; set; }

        /// <summary>
        /// Registration key code
        /// </summary>
        [DataMember(Order = 1)]
        public string RegistrationKey { get; set; }
    }

    /// <summary>
    /// Add or update the specified inquiry.
    /// </summary>
    [ApiAttribute("Adds or updates an inquiry returns.")]
    [DataContract]
    [Route("/inquiry/add")]
    [Route("/inquiry/update")]
    public class InquiryAddUpdate : WebServiceRequest
    {
        /// <summary>
        /// Identifier of the inquiry. Must be unique for each inquiry any subsequent <see cref="InquiryAddUpdate"/> or <see cref="InquiryDelete"/> will fail unless correct identifier is supplied.
        /// </summary>
        [ApiMemberAttribute(Description = "The ID of the inquiry record", IsRequired = true)]
        [DataMember]
        public string InquiryId { get; set; }

        /// <summary>
        /// Inquiry category. May be any name as desired applied by inquiry author. Intended to aid client users in selecting inquiry.
        /// </summary>
        [DataMember]
        public string Category { get; set; }

        /// <summary>
        /// Subject line supplied to client users to aid them in selecting appropriate inquiry.
        /// </summary>
        [DataMember]
        public string Subject { get; set; }

        /// <summary>
        /// Process the inquiry to create the response message body. See Processor page.
        /// </summary>
        [DataMember]
        public string Process { get; set; }

        /// <summary>
        /// Url to be processed to create the inquiry response. See Processor Page.
        /// </summary>
        [DataMember]
        public string Url { get; set; }

        /// <summary>
        /// Number of hours that this inquiry is valid, from time of order. Will be removed from the inquiry response system automatically.
        /// </summary>
        [DataMember]
        public int Lifetime { get; set; }

        /// <summary>
        /// Number os bytes estimated for this inquiry response.
        /// </summary>
        [DataMember]
        public int SizeEstimate { get; set; }

        /// <summary>
        /// True if this inquiry is enabled.
        /// </summary>
        [DataMember]
        public bool Enabled { get; set; }

        /// <summary>
        /// Constructor
        /// </summary>
        public InquiryAddUpdate()
        {
            // The inquiry is valid for 24 hours from the time of order unless the request sets
            // Lifetime. This matches the hour unit stated on the property.
            Lifetime = 24;
            // New inquiries are enabled by default. The same request type serves both /inquiry/add
            // and /inquiry/update, so an update that omits Enabled arrives with it set to true,
            // not with the stored value.
            Enabled = true;
        }
    }

    /// <summary>
    /// Response from <see cref="InquiryAddUpdate"/>
    /// </summary>
    [DataContract]
    public class InquiryAddUpdateResponse : WebServiceResponse
    {
    }

    /// <summary>
    /// Update the date of an existing inquiry
    /// </summary>
    [ApiAttribute("Updates the record timestamp to the current date")]
    [Route("/inquiry/touch")]
    [DataContract]
    public class InquiryTouch : WebServiceRequest
    {
        /// <summary>
        /// Identifier of the inquiry to be updated.
        /// </summary>
        [ApiMemberAttribute(Description = "The ID of the inquiry record", IsRequired = true)]
        [DataMember]
        public string InquiryId { get; set; }
    }

    /// <summary>
    /// <see cref="InquiryTouch"/> response
    /// </summary>
    [DataContract]
    public class InquiryTouchResponse : WebServiceResponse
    {
    }

    /// <summary>
    /// Delete an existing inquiry
    /// </summary>
    [ApiAttribute("Deletes the specified inquiry record")]
    [Route("/inquiry/delete")]
    [DataContract]
    public class InquiryDelete : WebServiceRequest
    {
        /// <summary>
        /// Identifier of the inquiry to be deleted.
        /// </summary>
        [ApiMemberAttribute(Description = "The ID of the inquiry record", IsRequired = true)]
        [DataMember]
        public string InquiryId { get; set; }
    }

    /// <summary>
    /// <see cref="InquiryDelete"/> response
    /// </summary>
    [DataContract]
    public class InquiryDeleteResponse : WebServiceResponse
    {
    }

    /// <summary>
    /// Defines ways a message can be queried
    /// </summary>
    [DataContract] 
    public enum MessageQueryType
        {
        /// <summary>
        /// No message query type specified
        /// </summary>
        [EnumMember]
        None,

        /// <summary>
        /// Action string
        /// </summary>
        [EnumMember]
        Action,

        /// <summary>
        /// Addressee string matching a user message destination
        /// </summary>
        [EnumMember]
        Addressee,

        /// <summary>
        /// Name of the Cms system processing the message
        /// </summary>
        [EnumMember]
        Cms,

        /// <summary>
        /// Name of the gateway transferring the message.
        /// </summary>
        [EnumMember]
        Gateway,

        /// <summary>
        /// Tortatra message identifier
        /// </summary>
        [EnumMember]
        MessageId,

        /// <summary>
        /// Message originating address
        /// </summary>
        [EnumMember]
        Sender,

        /// <summary>
        /// Name of the system originating the message
        /// </summary>
        [EnumMember]
        Source,

        /// <summary>
        /// Message Subject
        /// </summary>
        [EnumMember]
        Subject,

        /// <summary>
        /// Notice messages sent to SELSALOR user notice addressees.
        /// </summary>
        [EnumMember]
        UserNotices
        };

    /// <summary>
    /// Defines selectable callsign groups
    /// </summary>
    [DataContract] 
    public enum UserNoticeGroup
        {
        /// <summary>
        /// No group selected
        /// </summary>
        [EnumMember]
        None,

        /// <summary>
        /// Select all registered callsigns
        /// </summary>
        [EnumMember]
        All,

        /// <summary>
        /// Select registered Army and Air Force MARS callsigns
        /// </summary>
        [EnumMember]
        ArmyAirForce,

        /// <summary>
        /// Select registered Tortatra Civil Air Patrol cadets
        /// </summary>
        [EnumMember]
        CadetForces,

        /// <summary>
        /// Select registered Tortatra gateways
        /// </summary>
        [EnumMember]
        GatewayAuthorized,

        /// <summary>
        /// Select registered Navy and Marine MARS callsigns
        /// </summary>
        [EnumMember]
        NavyMarine,

        /// <summary>
        /// Registered non gateway callsigns
        /// </summary>
        [EnumMember]
        NonGatewayAuthorized,

        /// <summary>
        /// Select registered non US callsigns
        /// </summary>
        [EnumMember]
        NonUSAmateur,

        /// <summary>
        /// Select registered US licensed amateur callsigns
        /// </summary>
        [EnumMember]
        USAmateur
        };
    }
