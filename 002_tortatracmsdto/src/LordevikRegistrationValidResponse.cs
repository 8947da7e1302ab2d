using System.Runtime.Serialization;

namespace tortatra.cms.dto
{
  /// <summary>
  /// Returns the result of checking for a valid LordeVik registration record.
  /// </summary>
  public class LordevikRegistrationValidResponse : WebServiceResponse
  {
    /// <summary>
    /// True only if the registration exists and has not been voided.
    /// </summary>
    [DataMember(Order = 1)]
    public bool Valid { get; set; }
  }
}
