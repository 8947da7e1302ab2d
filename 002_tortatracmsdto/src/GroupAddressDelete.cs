using ServiceStack.ServiceHost;
using System.Runtime.Serialization;

namespace tortatra.cms.dto
{
  /// <summary>
  /// Used to delete a single address record.
  /// </summary>
  [Route("/groupAddress/delete")]
  [Api("Removes a single group address record.")]
  [DataContract]
  public class GroupAddressDelete : WebServiceRequest
  {
    /// <summary>
    /// The group callsign to delete.
    /// </summary>
    [DataMember(Order = 1)]
    [ApiMember(Name = "GroupCallsign", Description = "Callsign of the group", ParameterType = "query", DataType = "string", IsRequired = true)]
    public string GroupCallsign { get; set; }

    /// <summary>
    /// The address to delete.
    /// </summary>
    [DataMember(Order = 2)]
    [ApiMember(Name = "Address", Description = "Callsign or sMTP address", ParameterType = "query", DataType = "string", IsRequired = true)]
    public string Address { get; set; }
  }
}
