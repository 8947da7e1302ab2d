using System.Linq;
using System.Runtime.Serialization;

namespace tortatra.cms.dto
{
  /// <summary>
  /// A response from deleting a single address record.
  /// </summary>
  [DataContract]
  public class GroupAddressDeleteResponse : WebServiceResponse
  {
  }
}
