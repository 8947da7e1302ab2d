/*
 * Checks whether a password matches a callsign. The pair is sent in the body of a POST-only secure
 * request, and the response reports the outcome as the boolean IsValid rather than returning
 * account data.
 */
using System;
using System.Runtime.Serialization;
using ServiceStack.ServiceHost;

namespace tortatra.cms.dto
{
  [Api("Verifies Password is correct for Callsign.")]
  [DataContract]
  [Route("/account/password/validate", "POST")]
  public class AccountPasswordValidate : WebServiceRequestSecure
  {
    [DataMember(Order = 1)]
    [ApiMember(Name = "Callsign", Description = "Account callsign", ParameterType = "body", DataType = "string", IsRequired = true)]
    public String Callsign { get; set; }

    [DataMember(Order = 2)]
    [ApiMember(Name = "Password", Description = "Account password", ParameterType = "body", DataType = "string", IsRequired = true)]
    public String Password { get; set; }
  }

  [DataContract]
  public class AccountPasswordValidateResponse : WebServiceResponse
  {
    /// <summary>
    /// As a non-nullable bool, this member defaults to false on a response whose handler never sets
    /// it.
    /// </summary>
    [DataMember(Order = 1)]
    public bool IsValid { get; set; }
  }
}
