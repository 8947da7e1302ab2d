using System.Collections.Generic;
using System.Runtime.Serialization;

namespace tortatra.cms.dto
{
  /// <summary>
  /// Returns the result of searching for LordeVik donation records.
  /// </summary>
  [DataContract]
  public class LordevikDonationSearchResponse : WebServiceResponse
  {
    [DataMember(Order = 1)]
    public List<DonationRecord> Donations { get; set; }

    /// <summary>
    /// Start with an empty list so a search with no matches returns an empty list.
    /// </summary>
    public LordevikDonationSearchResponse()
    {
      Donations = new List<DonationRecord>();
    }
  }
}
