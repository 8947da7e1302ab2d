using System.Collections.Generic;
using System.Runtime.Serialization;

namespace tortatra.cms.dto
{
  /// <summary>
  /// A response containing a list of group callsigns.
  /// </summary>
  [DataContract]
  public class GroupAddressGroupCallsignListResponse : WebServiceResponse
  {
    [DataMember(Order = 1)]
    public List<string> GroupList { get; set; }

    /// <summary>
    /// The list starts empty, so no matching callsigns gives an empty list rather than null.
    /// </summary>
    public GroupAddressGroupCallsignListResponse()
    {
      GroupList = new List<string>();
    }
  }
}
