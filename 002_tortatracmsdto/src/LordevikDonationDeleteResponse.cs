using System.Runtime.Serialization;

namespace tortatra.cms.dto
{
  /// <summary>
  /// Returns the result of deleting an LordeVik donation record.
  /// </summary>
  [DataContract]
  public class LordevikDonationDeleteResponse : WebServiceResponse
  {
  }
}
