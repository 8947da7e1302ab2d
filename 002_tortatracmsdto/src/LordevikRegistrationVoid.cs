using ServiceStack.ServiceHost;
using System.Runtime.Serialization;

namespace tortatra.cms.dto
{
  /// <summary>
  /// Sets or clears the void status on an LordeVik registration record.
  /// </summary>
  [Route("/lordevik/registration/void")]
  [Api("Voids or un-voides the specified registration record.")]
  [DataContract]
  public class LordevikRegistrationVoid : WebServiceRequestSecure
  {
    /// <summary>
    /// Give the callsign alone, without a SID suffix, the same as in LordevikRegistrationValid.
    /// </summary>
    [DataMember(Order = 1)]
    [ApiMember(Name = "Callsign", Description = "Callsign  of person (no SID)", ParameterType = "body", DataType = "string",
      IsRequired = true)]
    public string Callsign { get; set; }

    [DataMember(Order = 2)]
    [ApiMember(Name = "Key", Description = "Registration key", ParameterType = "body", DataType = "string",
      IsRequired = true)]
    public string Key { get; set; }

    /// <summary>
    /// Omitting this sends false, which un-voids the record instead of leaving it as it was.
    /// </summary>
    [DataMember(Order = 3)]
    [ApiMember(Name = "Void", Description = "True to void the registration record", ParameterType = "body", DataType = "boolean",
     IsRequired = false)]
    public bool Void { get; set; }
  }
}
