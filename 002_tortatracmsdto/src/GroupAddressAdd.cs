/*
 * Defines the query-string request at /groupAddress/add that adds or updates one group address
 * record, pairing a group callsign with a callsign or SMTP address.
 */
using ServiceStack.ServiceHost;
using System.Runtime.Serialization;

namespace tortatra.cms.dto
{
  /// <summary>
  /// Used to add or update an address record.
  /// </summary>
  [Route("/groupAddress/add")]
  [Api("Adds or updates a group address record.")]
  [DataContract]
  public class GroupAddressAdd : WebServiceRequest
  {
    /// <summary>
    /// The group callsign.
    /// </summary>
    [DataMember(Order = 1)]
    [ApiMember(Name = "GroupCallsign", Description = "Callsign of the group", ParameterType = "query", DataType = "string", IsRequired = true)]
    public string GroupCallsign { get; set; }

    /// <summary>
    /// A callsign or SMTP address.
    /// </summary>
    [DataMember(Order = 2)]
    [ApiMember(Name = "Address", Description = "Callsign or SMTP address", ParameterType = "query", DataType = "string", IsRequired = true)]
    public string Address { get; set; }

    /// <summary>
    /// Optional subject filter; when omitted it stays null, since no constructor gives it a
    /// default.
    /// </summary>
    [DataMember(Order = 3)]
    [ApiMember(Name = "SubjectContains", Description = "Text that must appear in the subject", ParameterType = "query", DataType = "string", IsRequired = false)]
    public string SubjectContains { get; set; }

    /// <summary>
    /// EnteredBy is required and records which callsign entered the record, matching the EnteredBy
    /// field of GroupAddressRecord.
    /// </summary>
    [DataMember(Order = 4)]
    [ApiMember(Name = "EnteredBy", Description = "Callsign of the person entering the record", ParameterType = "query", DataType = "string", IsRequired = true)]
    public string EnteredBy { get; set; }
  }
}
