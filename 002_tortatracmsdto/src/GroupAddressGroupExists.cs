using ServiceStack.ServiceHost;
using System.Runtime.Serialization;

namespace tortatra.cms.dto
{
  /// <summary>
  /// Checks for the existence of a group address record.
  /// </summary>
  [Api("Returns true if the group address group exists.")]
  [DataContract]
  [Route("/groupAddress/group/exists")]
  public class GroupAddressGroupExists : WebServiceRequest
  {
    /// <summary>
    /// The only input is the callsign; the answer comes back in GroupExistsResponse.GroupExists.
    /// </summary>
    [DataMember(Order = 1)]
    [ApiMember(Name = "GroupCallsign", Description = "Callsign of the group", ParameterType = "query", DataType = "string", IsRequired = true)]
    public string GroupCallsign { get; set; }
  }
}
