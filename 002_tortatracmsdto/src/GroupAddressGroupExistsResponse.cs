using System.Linq;
using System.Runtime.Serialization;

namespace tortatra.cms.dto
{
  /// <summary>
  /// A response from checking for an existing group address record.
  /// </summary>
  [DataContract]
  public class GroupAddressGroupExistsResponse : WebServiceResponse
  {
    /// <summary>
    /// False means no address record exists for the callsign in the request.
    /// </summary>
    [DataMember(Order = 1)]
    public bool GroupExists { get; set; }
  }
}
