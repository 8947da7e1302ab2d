/*
 * Sets the password-recovery email for a callsign. Both values travel in the body of a POST-only
 * secure request, and the response carries nothing beyond its base type.
 */
using System;
using System.Runtime.Serialization;
using ServiceStack.ServiceHost;

namespace tortatra.cms.dto
{
  [DataContract]
  [Api("Sets the recovery email address.")]
  [Route("/account/password/recovery/email/set", "POST")]
  public class AccountPasswordRecoveryEmailSet : WebServiceRequestSecure
  {
    [DataMember(Order = 1)]
    [ApiMember(Name = "Callsign", Description = "Account callsign", ParameterType = "body", DataType = "string", IsRequired = true)]
    public String Callsign { get; set; }

    /// <summary>
    /// Order 2 places the recovery address after the callsign in the serialized contract.
    /// </summary>
    [DataMember(Order = 2)]
    [ApiMember(Name = "RecoveryEmail", Description = "Email address to use for password recovery", ParameterType = "body", DataType = "string", IsRequired = true)]
    public String RecoveryEmail { get; set; }
  }

  [DataContract]
  public class AccountPasswordRecoveryEmailSetResponse : WebServiceResponse
  {
  }
}
