using System.Linq;
using System.Runtime.Serialization;

namespace tortatra.cms.dto
{
  /// <summary>
  /// A response from deleting all address records of a group.
  /// </summary>
  [DataContract]
  public class GroupAddressDeleteGroupResponse : WebServiceResponse
  {
  }
}
