using System.Linq;
using System.Runtime.Serialization;

namespace tortatra.cms.dto
{
  /// <summary>
  /// A response from adding or updating an address record.
  /// </summary>
  [DataContract]
  public class GroupAddressAddResponse : WebServiceResponse
  {
  }
}
