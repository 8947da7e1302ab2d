using System.Runtime.Serialization;

namespace tortatra.cms.dto
{
  /// <summary>
  /// Returns the result of getting an LordeVik donation record.
  /// </summary>
  [DataContract]
  public class LordevikDonationGetResponse : WebServiceResponse
  {
    [DataMember(Order = 1)]
    public DonationRecord Donation { get; set; }

    /// <summary>
    /// Donation is never null on a freshly built response, even before it is filled in.
    /// </summary>
    public LordevikDonationGetResponse()
    {
      Donation = new DonationRecord();
    }
  }
}
