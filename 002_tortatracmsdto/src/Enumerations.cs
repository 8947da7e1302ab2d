using System.Runtime.Serialization;

namespace tortatra.cms.dto
{
    /// <summary>
    /// Serialized by member name, so renaming a member breaks clients that send or expect the old
    /// name.
    /// </summary>
    [DataContract]
    public enum ActivityReportType
    {
        [EnumMember]SystemSummary,
        [EnumMember]GatewaySummary,
        [EnumMember]SystemActivity,
        [EnumMember]GatewayActivity,
        [EnumMember]GatewayFrequency,
        [EnumMember]UserActivity
    }

    /// <summary>
    /// Selects which kind of gateway records a listing returns.
    /// </summary>
    [DataContract]
    public enum GatewayListingType
    {
        /// <summary>
        /// packet gateway records
        /// </summary>
        [EnumMember]Packet,
        /// <summary>
        /// pactor gateway records
        /// </summary>
        [EnumMember]Pactor,
        /// <summary>
        /// winmor gateway records
        /// </summary>
        [EnumMember]Winmor,
        /// <summary>
        /// robust packet gateway records
        /// </summary>
        [EnumMember]RobustPacket,
        /// <summary>
        /// airmail gateway records
        /// </summary>
        [EnumMember]Airmail
    }

    /// <summary>
    /// Unlike GatewayListingType, this includes AnyAll and AllHf; AllHf covers every HF mode and
    /// leaves out Packet.
    /// </summary>
    [DataContract]
    public enum GatewayOperatingMode
    {
        /// <summary>
        /// send any/all messages
        /// </summary>
        [EnumMember]AnyAll,
        /// <summary>
        /// packet only messages
        /// </summary>
        [EnumMember]Packet,
        /// <summary>
        /// pactor only messages
        /// </summary>
        [EnumMember]Pactor,
        /// <summary>
        /// winmor only messages
        /// </summary>
        [EnumMember]Winmor,
        /// <summary>
        /// robust packet only messages
        /// </summary>
        [EnumMember]RobustPacket,
        /// <summary>
        /// any messages queue for hf - not including packet
        /// </summary>
        [EnumMember]AllHf
    }

    /// <summary>
    /// Members are ordered from least to most severe, so the underlying values run Debug 0 to Fatal
    /// 4.
    /// </summary>
    [DataContract]
    public enum LogLevel
    {
        [EnumMember]Debug,
        [EnumMember]Info,
        [EnumMember]Warn,
        [EnumMember]Error,
        [EnumMember]Fatal
    }

    /// <summary>
    /// AnyAll is first and so is the default value of 0 when no user kind is set.
    /// </summary>
    [DataContract]
    public enum UserType
    {
        /// <summary>
        /// find client and sysop records
        /// </summary>
        [EnumMember]AnyAll,
        /// <summary>
        /// client records only
        /// </summary>
        [EnumMember]Client,
        /// <summary>
        /// sysop records only
        /// </summary>
        [EnumMember]Sysop
    }
}
