/*
 * Defines the query-string request at /groupAddress/group/callsign/list for the list of unique
 * group callsigns.
 */
using System.Runtime.Serialization;
using ServiceStack.ServiceHost;

namespace tortatra.cms.dto
{
  /// <summary>
  /// Returns a list of group callsigns.
  /// </summary>
  [Route("/groupAddress/group/callsign/list")]
  [Api("Returns a list of (unique) group callsigns -- optionally filtered by GroupFilter (starts with).")]
  [DataContract]
  public class GroupAddressGroupCallsignList : WebServiceRequest
  {
    /// <summary>
    /// Optional prefix: per the Api text, only group callsigns that start with these characters are
    /// listed.
    /// </summary>
    [DataMember(Order = 1)]
    [ApiMember(Name = "GroupFilter", Description = "One or more characters", ParameterType = "query", DataType = "string", IsRequired = false)]
    public string GroupFilter { get; set; }
  }
}
