/*
 * Defines the request at /lordevik/registration/valid that asks whether a callsign and
 * registration key pair exists and is not voided. It derives from WebServiceRequest, not from the
 * secure base class used by the donation requests.
 */
using ServiceStack.ServiceHost;
using System.Runtime.Serialization;

namespace tortatra.cms.dto
{
  /// <summary>
  /// Checks for the existance of and for voided registration records.
  /// </summary>
  [Route("/lordevik/registration/valid")]
  [DataContract]
  [Api("Returns true if the specified registration exists and has not been voided.")]
  public class LordevikRegistrationValid : WebServiceRequest
  {
    /// <summary>
    /// Give the bare callsign here, without a SID suffix.
    /// </summary>
    [DataMember(Order = 1)]
    [ApiMember(Name = "Callsign", Description = "Callsign of person (no SID)", ParameterType = "param", DataType = "string",
      IsRequired = true)]
    public string Callsign { get; set; }

    [DataMember(Order = 2)]
    [ApiMember(Name = "Key", Description = "Registration key", ParameterType = "param", DataType = "string",
      IsRequired = true)]
    public string Key { get; set; }
  }
}
