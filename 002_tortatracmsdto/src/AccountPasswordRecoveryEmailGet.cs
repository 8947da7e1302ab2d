/*
 * Reads the password-recovery email for a callsign. The callsign goes in a POST body, and the
 * response returns the recovery address as a string.
 */
using System;
using System.Runtime.Serialization;
using ServiceStack.ServiceHost;

namespace tortatra.cms.dto
{
  [DataContract]
  [Api("Gets the recovery email address.")]
  [Route("/account/password/recovery/email/get", "POST")]
  public class AccountPasswordRecoveryEmailGet : WebServiceRequestSecure
  {
    [ApiMember(Name = "Callsign", Description = "Account callsign", ParameterType = "body", DataType = "string", IsRequired = true)]
    [DataMember(Order = 1)]
    public String Callsign { get; set; }
  }

  [DataContract]
  public class AccountPasswordRecoveryEmailGetResponse : WebServiceResponse
  {
    [DataMember(Order = 1)]
    public String RecoveryEmail { get; set; }
  }
}
