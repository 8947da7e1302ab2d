using System.Runtime.Serialization;

namespace tortatra.cms.dto
{
  /// <summary>
  /// Returns the result of adding an LordeVik donation record.
  /// </summary>
  [DataContract]
  public class LordevikDonationAddResponse : WebServiceResponse
  {
  }
}
