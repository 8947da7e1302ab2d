/*
 * Defines the request and response contracts for a set of ServiceStack web service operations.
 * Each request class is bound to one or more URL paths by Route attributes, and by name to a
 * matching ...Response class derived from WebServiceResponse. The operations cover program version
 * records, message pickup station (MPS) entries, password hashes, a challenge handshake, activity
 * totals, user details, remote logging and availability checks. ApiMember metadata records whether
 * each field is expected in the query or the body, and DataMember Order values fix the sequence in
 * which fields are serialized. Record classes such as VersionRecord and MessagePickupStationRecord
 * are reused by both the list responses and the combined AboutUserResponse.
 */
namespace tortatra.cms.dto
{
    using System;
    using System.Runtime.Serialization;
    using System.Collections.Generic;
    using ServiceStack.ServiceHost;

    /// <summary>
    /// Response that carries a flat list of SysopChannelsRecord entries; it adds nothing beyond
    /// ChannelList to what WebServiceResponse holds.
    /// </summary>
    [DataContract]
    public class SysopChannelsListResponse
        : WebServiceResponse
    {
        public SysopChannelsListResponse()
        {
            // Creating the list here lets a handler call Add straight away without a null check,
            // and a response with no channels serializes an empty list instead of a missing one.
            this.ChannelList = new List<SysopChannelsRecord>{};
        }

        /// <summary>
        /// Order values fix where each member appears in the serialized output, so renumbering or
        /// inserting a member between existing numbers changes the layout that clients read.
        /// </summary>
        [DataMember(Order=1)]
        public List<SysopChannelsRecord> ChannelList { get; set; }
    }

    /// <summary>
    /// One row per sysop channel, combining the sysop's contact and address details with that
    /// channel's settings in nineteen ordered members.
    /// </summary>
    [DataContract]
    public class SysopChannelsRecord
    {
        public SysopChannelsRecord()
        {
        }

        /// <summary>
        /// No time zone conversion happens in this class, so the DateTime keeps whatever Kind the
        /// code that filled it set.
        /// </summary>
        [DataMember(Order=1)]
        public DateTime Timestamp { get; set; }

        [DataMember(Order=2)]
        public string Callsign { get; set; }

        [DataMember(Order=3)]
        public string BaseCallsign { get; set; }

        [DataMember(Order=4)]
        public string SysopName { get; set; }

        [DataMember(Order=5)]
        public string StreetAddress1 { get; set; }

        [DataMember(Order=6)]
        public string StreetAddress2 { get; set; }

        [DataMember(Order=7)]
        public string City { get; set; }

        [DataMember(Order=8)]
        public string State { get; set; }

        [DataMember(Order=9)]
        public string Country { get; set; }

        [DataMember(Order=10)]
        public string PostalCode { get; set; }

        [DataMember(Order=11)]
        public string EMail { get; set; }

        [DataMember(Order=12)]
        public string WebSite { get; set; }

        [DataMember(Order=13)]
        public string Gridsquare { get; set; }

        /// <summary>
        /// Frequency, Mode and Baud are plain ints with no range or unit enforced here, and each
        /// reads 0 when never set.
        /// </summary>
        [DataMember(Order=14)]
        public int Frequency { get; set; }

        [DataMember(Order=15)]
        public int Mode { get; set; }

        [DataMember(Order=16)]
        public int Baud { get; set; }

        [DataMember(Order=17)]
        public string OperatingHours { get; set; }

        [DataMember(Order=18)]
        public string ServiceCode { get; set; }

        /// <summary>
        /// Reads false unless explicitly set to true.
        /// </summary>
        [DataMember(Order=19)]
        public bool GatewayAuthorized { get; set; }
    }

    /// <summary>
    /// Returns a list of password hashes for use in validating client passwords off-air. Maximum request frequency - 15 minutes.
    /// </summary>
    [DataContract]
    [Route("/passwords/list", "POST")]
    [Api("Returns a list of password hashes for use in validating client passwords off-air. Maximum request frequency - 15 minutes.")]
    public class PasswordsList
        : WebServiceRequestSecure
    {
        /// <summary>
        /// The route accepts only POST, which matches the body ParameterType declared on both
        /// members; the class derives from WebServiceRequestSecure rather than WebServiceRequest.
        /// </summary>
        public PasswordsList()
        {
        }

        // Challenge phrase
        [DataMember(Order=1)]
        [ApiMember(Name="Challenge", Description="Challenge phrase", ParameterType="body", DataType="string", IsRequired=true)]
        public string Challenge { get; set; }

        /// <summary>
        /// The member is still a DataMember at Order 2, so it stays in the serialized shape and
        /// keeps Order 1 and later numbers where they are; the Obsolete attribute flags any code
        /// that reads or sets it, and it reads false when unset.
        /// </summary>
        [DataMember(Order=2)]
        [ApiMember(Name="SecureLogonOnly", Description="This field is obsolete and should no longer be used", ParameterType="body", DataType="boolean", IsRequired=false)]
        [Obsolete("This field is obsolete and should no longer be used.")]
        public bool SecureLogonOnly { get; set; }
    }

    /// <summary>
    /// Response returning one PasswordHashRecord per callsign.
    /// </summary>
    [DataContract]
    public class PasswordsListResponse
        : WebServiceResponse
    {
        public PasswordsListResponse()
        {
            // Starting with an empty list means a response with no hashes still serializes a list,
            // and handlers can append without a null check.
            this.PasswordHash = new List<PasswordHashRecord>{};
        }

        [DataMember(Order=1)]
        public List<PasswordHashRecord> PasswordHash { get; set; }
    }

    /// <summary>
    /// Pairs a callsign with a hash string; this class neither computes nor checks the hash, so its
    /// format is whatever the producer supplies.
    /// </summary>
    [DataContract]
    public class PasswordHashRecord
    {
        public PasswordHashRecord()
        {
        }

        [DataMember(Order=1)]
        public string Callsign { get; set; }

        [DataMember(Order=2)]
        public string PasswordHash { get; set; }
    }

    /// <summary>
    /// Add/update a program version record. Version records should be sent at application startup and then no more often than once every 24
    /// hours. Version records are valid for 30 days.
    /// </summary>
    [DataContract]
    [Route("/status/version/add")]
    [Route("/version/add")]
    [Api("Add/update a program version record. Version records should be sent at application startup and then no more often than once every 24 hours. Version records are valid for 30 days.")]
    public class VersionAdd
        : WebServiceRequest
    {
        /// <summary>
        /// Two routes, /status/version/add and /version/add, map to this same request, and neither
        /// names a verb, so the request is not limited to one HTTP method.
        /// </summary>
        public VersionAdd()
        {
            // Comments is the only optional member, and it starts as an empty string instead of
            // null; Callsign, Program and Version have no default and stay null until assigned.
            this.Comments = "";
        }

        // sysop callsign
        [DataMember(Order=1)]
        [ApiMember(Name="Callsign", Description="Sysop callsign (no SSID)", ParameterType="query", DataType="string", IsRequired=true)]
        public string Callsign { get; set; }

        // name of program
        [DataMember(Order=2)]
        [ApiMember(Name="Program", Description="Name of program (e.g., SOLRITRA Express)", ParameterType="query", DataType="string", IsRequired=true)]
        public string Program { get; set; }

        // x.x.x.x
        [DataMember(Order=3)]
        [ApiMember(Name="Version", Description="Dotted version of the program (e.g., 1.2.3)", ParameterType="query", DataType="string", IsRequired=true)]
        public string Version { get; set; }

        // comments
        [DataMember(Order=4)]
        [ApiMember(Name="Comments", Description="", ParameterType="query", DataType="string", IsRequired=false)]
        public string Comments { get; set; }
    }

    /// <summary>
    /// Declares no members of its own, so anything returned comes from WebServiceResponse.
    /// </summary>
    [DataContract]
    public class VersionAddResponse
        : WebServiceResponse
    {
        public VersionAddResponse()
        {
        }
    }

    /// <summary>
    /// Deletes an existing program version record for a specific callsign.
    /// </summary>
    [DataContract]
    [Route("/status/version/delete")]
    [Route("/version/delete")]
    [Api("Deletes an existing program version record for a specific callsign.")]
    public class VersionDelete
        : WebServiceRequest
    {
        /// <summary>
        /// Like VersionAdd this is reachable under both /status/version/delete and /version/delete;
        /// it has no Version member, so Callsign and Program are the only values that identify the
        /// record to remove.
        /// </summary>
        public VersionDelete()
        {
        }

        // callsign of station
        [DataMember(Order=1)]
        [ApiMember(Name="Callsign", Description="Sysop callsign (no SSID)", ParameterType="query", DataType="string", IsRequired=true)]
        public string Callsign { get; set; }

        // name of program
        [DataMember(Order=2)]
        [ApiMember(Name="Program", Description="Name of program (e.g., SOLRITRA Express)", ParameterType="query", DataType="string", IsRequired=true)]
        public string Program { get; set; }
    }

    /// <summary>
    /// Declares no members of its own.
    /// </summary>
    [DataContract]
    public class VersionDeleteResponse
        : WebServiceResponse
    {
        public VersionDeleteResponse()
        {
        }
    }

    /// <summary>
    /// Returns a list of programs used by clients and their versions. If Program is speciifed the results will be for that particular program
    /// only. Maximum request frequency - 30 minutes.
    /// </summary>
    [DataContract]
    [Route("/version/list")]
    [Api("Returns a list of programs used by clients and their versions. If Program is speciifed the results will be for that particular program only. Maximum request frequency - 30 minutes.")]
    public class VersionList
        : WebServiceRequest
    {
        /// <summary>
        /// Program is the only member and is optional with no default, so it stays null unless the
        /// caller sets it.
        /// </summary>
        public VersionList()
        {
        }

        // name of program
        [DataMember(Order=1)]
        [ApiMember(Name="Program", Description="Name of program (e.g., SOLRITRA Packet)", ParameterType="query", DataType="string", IsRequired=false)]
        public string Program { get; set; }
    }

    [DataContract]
    public class VersionListResponse
        : WebServiceResponse
    {
        public VersionListResponse()
        {
            // The list starts empty so a response with no matching programs still carries a list.
            this.VersionList = new List<VersionRecord>{};
        }

        [DataMember(Order=1)]
        public List<VersionRecord> VersionList { get; set; }
    }

    /// <summary>
    /// Shared by VersionListResponse and AboutUserResponse.VersionList, so a change to its members
    /// changes both responses.
    /// </summary>
    [DataContract]
    public class VersionRecord
    {
        public VersionRecord()
        {
        }

        [DataMember(Order=1)]
        public DateTime Timestamp { get; set; }

        [DataMember(Order=2)]
        public string Callsign { get; set; }

        [DataMember(Order=3)]
        public string Program { get; set; }

        [DataMember(Order=4)]
        public string Version { get; set; }

        [DataMember(Order=5)]
        public string Comments { get; set; }
    }

    /// <summary>
    /// Carries no members; only the /ping route maps to it.
    /// </summary>
    [DataContract]
    [Route("/ping")]
    public class Ping
        : WebServiceRequest
    {
        public Ping()
        {
        }
    }

    [DataContract]
    public class PingResponse
        : WebServiceResponse
    {
        public PingResponse()
        {
        }

        /// <summary>
        /// The only member this response adds to WebServiceResponse.
        /// </summary>
        [DataMember(Order=1)]
        public string SiteName { get; set; }
    }

    /// <summary>
    /// Adds an entry to the MPS table. If the combination of callsign and mpsCallsign already exist only the timestamp is updated.
    /// </summary>
    [DataContract]
    [Route("/mps/add")]
    [Api("Adds an entry to the MPS table. If the combination of callsign and mpsCallsign already exist only the timestamp is updated.")]
    public class MessagePickupStationAdd
        : WebServiceRequestSecure
    {
        /// <summary>
        /// All three members are required body fields; Requester is kept apart from Callsign, so
        /// the caller's identity and the station whose entry is added travel as separate values.
        /// </summary>
        public MessagePickupStationAdd()
        {
        }

        /// <summary>
        /// Callsign of requestor
        /// </summary>
        [DataMember(Order=1)]
        [ApiMember(Name="Requester", Description="Callsign of requestor", ParameterType="body", DataType="string", IsRequired=true)]
        public string Requester { get; set; }

        /// <summary>
        /// Station callsign
        /// </summary>
        [DataMember(Order=2)]
        [ApiMember(Name="Callsign", Description="Station callsign", ParameterType="body", DataType="string", IsRequired=true)]
        public string Callsign { get; set; }

        /// <summary>
        /// MPS callsign
        /// </summary>
        [DataMember(Order=3)]
        [ApiMember(Name="MpsCallsign", Description="MPS callsign", ParameterType="body", DataType="string", IsRequired=true)]
        public string MpsCallsign { get; set; }
    }

    /// <summary>
    /// Declares no members of its own.
    /// </summary>
    [DataContract]
    public class MessagePickupStationAddResponse
        : WebServiceResponse
    {
        public MessagePickupStationAddResponse()
        {
        }
    }

    /// <summary>
    /// Returns all MPS records for this callsign.
    /// </summary>
    [DataContract]
    [Route("/mps/get")]
    [Api("Returns all MPS records for this callsign.")]
    public class MessagePickupStationGet
        : WebServiceRequestSecure
    {
        /// <summary>
        /// Takes the same two body fields as MessagePickupStationDelete, Requester and Callsign,
        /// but returns the matching records instead of removing them.
        /// </summary>
        public MessagePickupStationGet()
        {
        }

        /// <summary>
        /// Callsign of requestor
        /// </summary>
        [DataMember(Order=1)]
        [ApiMember(Name="Requester", Description="Callsign of requestor", ParameterType="body", DataType="string", IsRequired=true)]
        public string Requester { get; set; }

        /// <summary>
        /// Station callsign
        /// </summary>
        [DataMember(Order=2)]
        [ApiMember(Name="Callsign", Description="Station callsign", ParameterType="body", DataType="string", IsRequired=true)]
        public string Callsign { get; set; }
    }

    [DataContract]
    public class MessagePickupStationGetResponse
        : WebServiceResponse
    {
        public MessagePickupStationGetResponse()
        {
            // Starts empty so a callsign with no MPS entries yields an empty list in the response.
            this.MpsList = new List<MessagePickupStationRecord>{};
        }

        [DataMember(Order=1)]
        public List<MessagePickupStationRecord> MpsList { get; set; }
    }

    /// <summary>
    /// Returns all MPS records. Maximum request frequency - 30 minutes.
    /// </summary>
    [DataContract]
    [Route("/mps/list")]
    [Api("Returns all MPS records. Maximum request frequency - 30 minutes.")]
    public class MessagePickupStationList
        : WebServiceRequestSecure
    {
        /// <summary>
        /// Unlike the Get and Delete requests this carries only Requester, since it returns every
        /// record rather than those for one callsign.
        /// </summary>
        public MessagePickupStationList()
        {
        }

        /// <summary>
        /// Callsign of requestor
        /// </summary>
        [DataMember(Order=1)]
        [ApiMember(Name="Requester", Description="Callsign of requestor", ParameterType="body", DataType="string", IsRequired=true)]
        public string Requester { get; set; }
    }

    [DataContract]
    public class MessagePickupStationListResponse
        : WebServiceResponse
    {
        public MessagePickupStationListResponse()
        {
            // Starts empty so a table with no entries still serializes a list.
            this.MpsList = new List<MessagePickupStationRecord>{};
        }

        [DataMember(Order=1)]
        public List<MessagePickupStationRecord> MpsList { get; set; }
    }

    /// <summary>
    /// Deletes all MPS records for this callsign.
    /// </summary>
    [DataContract]
    [Route("/mps/delete")]
    [Api("Deletes all MPS records for this callsign.")]
    public class MessagePickupStationDelete
        : WebServiceRequestSecure
    {
        /// <summary>
        /// Same members as MessagePickupStationGet; all four MPS requests derive from
        /// WebServiceRequestSecure.
        /// </summary>
        public MessagePickupStationDelete()
        {
        }

        /// <summary>
        /// Callsign of requestor
        /// </summary>
        [DataMember(Order=1)]
        [ApiMember(Name="Requester", Description="Callsign of requestor", ParameterType="body", DataType="string", IsRequired=true)]
        public string Requester { get; set; }

        /// <summary>
        /// Station callsign
        /// </summary>
        [DataMember(Order=2)]
        [ApiMember(Name="Callsign", Description="Station callsign", ParameterType="body", DataType="string", IsRequired=true)]
        public string Callsign { get; set; }
    }

    [DataContract]
    public class MessagePickupStationDeleteResponse
        : WebServiceResponse
    {
        /// <summary>
        /// Declares no members of its own.
        /// </summary>
        public MessagePickupStationDeleteResponse()
        {
        }
    }

    /// <summary>
    /// Shared by the Get and List responses and by AboutUserResponse.MpsList; Timestamp is the
    /// field that the Add summary says is refreshed when the callsign and MPS callsign pair already
    /// exists.
    /// </summary>
    [DataContract]
    public class MessagePickupStationRecord
    {
        public MessagePickupStationRecord()
        {
        }

        [DataMember(Order=1)]
        public DateTime Timestamp { get; set; }

        [DataMember(Order=2)]
        public string Callsign { get; set; }

        [DataMember(Order=3)]
        public string MpsCallsign { get; set; }
    }

    /// <summary>
    /// Base for requests that must prove knowledge of a password: a client first calls
    /// ChallengeRequest, then sends a request derived from this class with the challenge answer and
    /// its own callsign.
    /// </summary>
    [DataContract]
    public class WebServiceRequestChallenged
        : WebServiceRequestSecure
    {
        /// <summary>
        /// The two members use Order 98 and 99; the property is spelled Requestor, while the MPS
        /// requests use Requester, and since serialized names follow property names the two
        /// spellings are not interchangeable.
        /// </summary>
        public WebServiceRequestChallenged()
        {
        }

        // Callsign of requestor
        [DataMember(Order=98)]
        [ApiMember(Name="Requestor", Description="Callsign of requestor", ParameterType="body", DataType="string", IsRequired=true)]
        public string Requestor { get; set; }

        // Response to challenge received previously. See /challenge API
        [DataMember(Order=99)]
        [ApiMember(Name="ChallengeResponse", Description="Response to challenge received previously. See /challenge API", ParameterType="body", DataType="string", IsRequired=true)]
        public string ChallengeResponse { get; set; }
    }

    /// <summary>
    /// Returns a challenge code that must be applied to the password belonging to 'callsign' to produce a valid response code. This response
    /// code must be submitted for special web service requests. This challenge is only valid for a short period of time -- usually less than
    /// a minute. The response will include both the challenge code and the server name that future requests using the response to the challenge
    /// must use.
    /// </summary>
    [DataContract]
    [Route("/challengeRequest/get")]
    [Route("/challengeRequest")]
    [Api("Returns a challenge code that must be applied to the password belonging to 'callsign' to produce a valid response code. This response code must be submitted for special web service requests. This challenge is only valid for a short period of time -- usually less than a minute. The response will include both the challenge code and the server name that future requests using the response to the challenge must use.")]
    public class ChallengeRequest
        : WebServiceRequest
    {
        /// <summary>
        /// Derives from plain WebServiceRequest, not the secure base, and takes Callsign from the
        /// query string; the response supplies the challenge that later feeds ChallengeResponse on
        /// WebServiceRequestChallenged.
        /// </summary>
        public ChallengeRequest()
        {
        }

        // Callsign
        [DataMember(Order=1)]
        [ApiMember(Name="Callsign", Description="Callsign", ParameterType="query", DataType="string", IsRequired=true)]
        public string Callsign { get; set; }
    }

    [DataContract]
    public class ChallengeRequestResponse
        : WebServiceResponse
    {
        public ChallengeRequestResponse()
        {
        }

        /// <summary>
        /// The challenge code the client applies to its password; this class only carries the
        /// value, the response computation happens elsewhere.
        /// </summary>
        [DataMember(Order=1)]
        public string Challenge { get; set; }

        /// <summary>
        /// Future requests using this challenge should use this server name.
        /// </summary>
        [DataMember(Order=2)]
        public string CmsName { get; set; }
    }

    /// <summary>
    /// Returns the system activity summary for the specificed period.
    /// </summary>
    [DataContract]
    [Route("/activity/summary")]
    [Route("/activitySummary/get")]
    [Api("Returns the system activity summary for the specificed period.")]
    public class ActivitySummaryGet
        : WebServiceRequest
    {
        /// <summary>
        /// Period is a plain string that this class neither parses nor checks; it stays null unless
        /// set, and the current year and month default is not applied here.
        /// </summary>
        public ActivitySummaryGet()
        {
        }

        /// <summary>
        /// YYYYMM  default: Current year/month
        /// </summary>
        [DataMember(Order=1)]
        [ApiMember(Name="Period", Description="Specific period (YYYYMM)  default: Current year/month", ParameterType="query", DataType="string", IsRequired=false)]
        public string Period { get; set; }
    }

    /// <summary>
    /// Echoes the period and returns counters that are all int, so each total is capped at
    /// 2,147,483,647; the byte totals reach that limit sooner than the message counts.
    /// </summary>
    [DataContract]
    public class ActivitySummaryGetResponse
        : WebServiceResponse
    {
        public ActivitySummaryGetResponse()
        {
        }

        [DataMember(Order=1)]
        public string Period { get; set; }

        /// <summary>
        /// Received and sent totals are split three ways, by packet, APRS and web, each as its own
        /// pair of counters.
        /// </summary>
        [DataMember(Order=2)]
        public int TotalReceivedPacket { get; set; }

        [DataMember(Order=3)]
        public int TotalSentPacket { get; set; }

        [DataMember(Order=4)]
        public int TotalReceivedAprs { get; set; }

        [DataMember(Order=5)]
        public int TotalSentAprs { get; set; }

        [DataMember(Order=6)]
        public int TotalReceivedWeb { get; set; }

        [DataMember(Order=7)]
        public int TotalSentWeb { get; set; }

        /// <summary>
        /// One connection counter per link mode, from the P1 to P4 counters through the Winmor,
        /// robust packet and Ardop bandwidth variants; each reads 0 when not filled.
        /// </summary>
        [DataMember(Order=8)]
        public int P1Connections { get; set; }

        [DataMember(Order=9)]
        public int P2Connections { get; set; }

        [DataMember(Order=10)]
        public int P3Connections { get; set; }

        [DataMember(Order=11)]
        public int P4Connections { get; set; }

        [DataMember(Order=12)]
        public int Winmor500Connections { get; set; }

        [DataMember(Order=13)]
        public int Winmor1600Connections { get; set; }

        [DataMember(Order=14)]
        public int RobustPacketConnections { get; set; }

        [DataMember(Order=15)]
        public int Ardop200Connections { get; set; }

        [DataMember(Order=16)]
        public int Ardop500Connections { get; set; }

        [DataMember(Order=17)]
        public int Ardop1000Connections { get; set; }

        [DataMember(Order=18)]
        public int Ardop2000Connections { get; set; }

        [DataMember(Order=19)]
        public int Ardop2000FMConnections { get; set; }

        /// <summary>
        /// HF totals, split into messages and bytes and then into received and sent.
        /// </summary>
        [DataMember(Order=20)]
        public int HfMessagesReveived { get; set; }

        [DataMember(Order=21)]
        public int HfMessagesSent { get; set; }

        [DataMember(Order=22)]
        public int HfBytesReveived { get; set; }

        [DataMember(Order=23)]
        public int HfBytesSent { get; set; }
    }

    /// <summary>
    /// Returns a collection of information about the user (callsign).
    /// </summary>
    [DataContract]
    [Route("/about/user", "POST")]
    [Api("Returns a collection of information about the user (callsign).")]
    public class AboutUser
        : WebServiceRequestSecure
    {
        /// <summary>
        /// Only POST is routed, and Callsign is declared as a body field.
        /// </summary>
        public AboutUser()
        {
        }

        [DataMember(Order=1)]
        [ApiMember(Name="Callsign", Description="Callsign", ParameterType="body", DataType="string", IsRequired=true)]
        public string Callsign { get; set; }
    }

    [DataContract]
    public class AboutUserResponse
        : WebServiceResponse
    {
        public AboutUserResponse()
        {
            // Each list is created empty here, so a user with no records in a category serializes
            // an empty collection and handlers can append without null checks.
            this.Activity = new List<ActivityRecord>{};
            this.Donations = new List<DonationRecord>{};
            this.EmailAliasList = new List<EmailAliasRecord>{};
            this.GatewayChannels = new List<ChannelRecord>{};
            this.GroupAddresses = new List<GroupAddressRecord>{};
            this.IPAddresses = new List<IPAddressRecord>{};
            this.MpsList = new List<MessagePickupStationRecord>{};
            this.PositionReports = new List<PositionReportRecord>{};
            this.SessionRecords = new List<SessionRecord>{};
            // SysopData starts as a default SysopRecord instead of null, so the response carries
            // an object even for a user with no sysop details.
            this.SysopData = new SysopRecord{};
            this.VersionList = new List<VersionRecord>{};
            this.WhiteList = new List<WhitelistRecord>{};
        }

        [DataMember(Order=1)]
        public string Callsign { get; set; }

        [DataMember(Order=2)]
        public string Password { get; set; }

        [DataMember(Order=3)]
        public string CallsignPrefix { get; set; }

        [DataMember(Order=4)]
        public string CallsignSuffix { get; set; }

        /// <summary>
        /// IsTactical, IsGroupAddress and the later access flags are bools that read false unless
        /// set.
        /// </summary>
        [DataMember(Order=5)]
        public bool IsTactical { get; set; }

        [DataMember(Order=6)]
        public bool IsGroupAddress { get; set; }

        [DataMember(Order=7)]
        public string AlternateEmailAddress { get; set; }

        [DataMember(Order=8)]
        public string PasswordRecoveryAddress { get; set; }

        [DataMember(Order=9)]
        public bool NoPurge { get; set; }

        [DataMember(Order=10)]
        public bool GatewayAccess { get; set; }

        [DataMember(Order=11)]
        public bool SecureLogon { get; set; }

        [DataMember(Order=12)]
        public bool LockedOut { get; set; }

        /// <summary>
        /// Sizes and counts are ints with no unit or range enforced in this class.
        /// </summary>
        [DataMember(Order=13)]
        public int MaxMessageSize { get; set; }

        [DataMember(Order=14)]
        public int PendingMessages { get; set; }

        /// <summary>
        /// Reads DateTime.MinValue when never assigned.
        /// </summary>
        [DataMember(Order=15)]
        public DateTime LastAccess { get; set; }

        [DataMember(Order=16)]
        public List<ActivityRecord> Activity { get; set; }

        [DataMember(Order=17)]
        public List<DonationRecord> Donations { get; set; }

        [DataMember(Order=18)]
        public List<EmailAliasRecord> EmailAliasList { get; set; }

        [DataMember(Order=19)]
        public List<ChannelRecord> GatewayChannels { get; set; }

        [DataMember(Order=20)]
        public List<GroupAddressRecord> GroupAddresses { get; set; }

        [DataMember(Order=21)]
        public List<IPAddressRecord> IPAddresses { get; set; }

        [DataMember(Order=22)]
        public List<MessagePickupStationRecord> MpsList { get; set; }

        [DataMember(Order=23)]
        public List<PositionReportRecord> PositionReports { get; set; }

        [DataMember(Order=24)]
        public List<SessionRecord> SessionRecords { get; set; }

        [DataMember(Order=25)]
        public SysopRecord SysopData { get; set; }

        [DataMember(Order=26)]
        public List<TrafficRecord> TrafficLogs { get; set; }

        [DataMember(Order=27)]
        public List<VersionRecord> VersionList { get; set; }

        [DataMember(Order=28)]
        public List<WhitelistRecord> WhiteList { get; set; }
    }

    /// <summary>
    /// Sends a log entry to the log targets currently configured and active in NLog.Config (at the CMS).
    /// </summary>
    [DataContract]
    [Route("/logProxy")]
    [Api("Sends a log entry to the log targets currently configured and active in NLog.Config (at the CMS).")]
    public class LogProxy
        : WebServiceRequest
    {
        /// <summary>
        /// The route names no verb; the constructor gives both members defaults, so a request that
        /// sets only LogEntry is logged at Info.
        /// </summary>
        public LogProxy()
        {
            this.LogLevel = LogLevel.Info;
            // LogEntry starts as an empty string instead of null.
            this.LogEntry = "";
        }

        // Log level. One of Debug, Info, Warn, Error, or Fatal. Default: Info
        [DataMember(Order=1)]
        [ApiMember(Name="LogLevel", Description="Log level. One of Debug, Info, Warn, Error, or Fatal. Default: Info", ParameterType="query", DataType="LogLevel", IsRequired=false)]
        public LogLevel LogLevel { get; set; }

        // The text to be added to the log.
        [DataMember(Order=2)]
        [ApiMember(Name="LogEntry", Description="The text to be added to the log.", ParameterType="query", DataType="string", IsRequired=true)]
        public string LogEntry { get; set; }
    }

    /// <summary>
    /// Declares no members of its own.
    /// </summary>
    public class LogProxyResponse
        : WebServiceResponse
    {
        public LogProxyResponse()
        {
        }
    }

    /// <summary>
    /// Returns the status of the CMS after checking several critical server components. Any negative response indicates the server should
    /// not be used by clients. An additional benifit from using this API is that if sent to the general server address (instead of a specific server)
    /// a positive response will contain the site name which can then be used in subsequent web service calls or telnet connections. Maximum
    /// request frequency - 1 minute.
    /// </summary>
    [DataContract]
    [Route("/cms/availability/test")]
    [Route("/availability/test")]
    [Api("Returns the status of the CMS after checking several critical server components. Any negative response indicates the server should not be used by clients. An additional benifit from using this API is that if sent to hub.example (instead of a specific server) a positive response will contain the site name which can then be used in subsequent web service calls or telnet connections. Maximum request frequency - 1 minute.")]
    public class AvailabilityTest
        : WebServiceRequest
    {
        /// <summary>
        /// AdditionalData is an optional free-text value that the summary says comes back unchanged
        /// in AvailabilityTestResponse.AdditionalData.
        /// </summary>
        public AvailabilityTest()
        {
        }

        // Additional information from requester (echoed in response)
        [DataMember(Order=1)]
        [ApiMember(Name="AdditionalData", Description="Additional information from requester (echoed in response)", ParameterType="query", DataType="string", IsRequired=false)]
        public string AdditionalData { get; set; }
    }

    [DataContract]
    public class AvailabilityTestResponse
        : WebServiceResponse
    {
        public AvailabilityTestResponse()
        {
            // Set when the response object is created, using UTC with DateTimeKind.Utc, so it
            // records construction time, not the moment the response is sent.
            this.Timestamp = DateTime.UtcNow;
        }

        /// <summary>
        /// Per the summary on AvailabilityTest, this site name is what a client keeps for later
        /// calls after querying the general address.
        /// </summary>
        [DataMember(Order=1)]
        public string SiteName { get; set; }

        /// <summary>
        /// The three status flags are bools that read false until set, so a response that is never
        /// filled in reports every component as offline, which the summary treats as a reason not
        /// to use the server.
        /// </summary>
        [DataMember(Order=2)]
        public bool ServerOnline { get; set; }

        [DataMember(Order=3)]
        public bool DatabaseOnline { get; set; }

        [DataMember(Order=4)]
        public bool TelentServerOnline { get; set; }

        [DataMember(Order=5)]
        public string AdditionalData { get; set; }

        [DataMember(Order=6)]
        public DateTime Timestamp { get; set; }
    }

    /// <summary>
    /// Returns the rate (per minute) that this API is being called.
    /// </summary>
    [DataContract]
    [Route("/cms/availability/request/rate")]
    [Route("/availability/request/rate")]
    [Api("Returns the rate (per minute) that this API is being called.")]
    public class AvailabilityRequestRate
        : WebServiceRequest
    {
        /// <summary>
        /// Carries no members and is reachable under both /cms/availability/request/rate and
        /// /availability/request/rate.
        /// </summary>
        public AvailabilityRequestRate()
        {
        }
    }
}
