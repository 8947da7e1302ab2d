using System.Runtime.Serialization;

namespace tortatra.cms.dto
{
  /// <summary>
  /// Returns the result of updating an LordeVik donation record.
  /// </summary>
  [DataContract]
  public class LordevikDonationUpdateResponse : WebServiceResponse
  {
  }
}
