using System.Collections.Generic;
using System.Runtime.Serialization;

namespace tortatra.cms.dto
{
  /// <summary>
  /// A response listing group address records.
  /// </summary>
  [DataContract]
  public class GroupAddressListResponse : WebServiceResponse
  {
    /// <summary>
    /// A list of group address records.
    /// </summary>
    [DataMember(Order = 1)]
    public List<GroupAddressRecord> AddressList { get; set; }

    /// <summary>
    /// Start with an empty list so a result with no records serializes as an empty list, not a null
    /// one.
    /// </summary>
    public GroupAddressListResponse()
    {
      AddressList = new List<GroupAddressRecord>();
    }
  }
}
