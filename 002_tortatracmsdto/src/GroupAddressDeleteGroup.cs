using System.Runtime.Serialization;
using ServiceStack.ServiceHost;

namespace tortatra.cms.dto
{
  /// <summary>
  /// Used to delete all address records associated with a group callsign.
  /// </summary>
  [Api("Removes a all group address records for the specified group callsign.")]
  [DataContract]
  [Route("/groupAddress/delete/group")]
  public class GroupAddressDeleteGroup : WebServiceRequest
  {
    /// <summary>
    /// The group callsign to delete.
    /// </summary>
    [DataMember(Order = 1)]
    [ApiMember(Name = "GroupCallsign", Description = "Callsign of the group", ParameterType = "query", DataType = "string", IsRequired = true)]
    public string GroupCallsign { get; set; }
  }
}
