using System.Runtime.Serialization;
using ServiceStack.ServiceHost;

namespace tortatra.cms.dto
{
  /// <summary>
  /// Requests a list of group address records.
  /// </summary>
  [Route("/groupAddress/list")]
  [Api("Returns the complete list of group address records or a filtered set if GroupCallsign is set.")]
  [DataContract]
  public class GroupAddressList : WebServiceRequest
  {
    /// <summary>
    /// Optional. If set, then only the specified group will be returned.
    /// </summary>
    [DataMember(Order = 1)]
    [ApiMember(Name = "GroupCallsign", Description = "Callsign of the group", ParameterType = "query", DataType = "string", IsRequired = false)]
    public string GroupCallsign { get; set; }
  }
}
