/*
 * Checks whether an account exists and is tactical. The account name goes in the POST body as
 * TacticalAccount, and the response returns one boolean.
 */
using System;
using System.Runtime.Serialization;
using ServiceStack.ServiceHost;

namespace tortatra.cms.dto
{
  [DataContract]
  [Api("Returns true if this account exists and is a tactical account.")]
  [Route("/account/tactical/exists", "POST")]
  public class AccountTacticalExists : WebServiceRequestSecure
  {
    [DataMember(Order = 1)]
    [ApiMember(Name = "TacticalAccount", Description = "Account callsign", ParameterType = "body", DataType = "string", IsRequired = true)]
    public String TacticalAccount { get; set; }
  }

  [DataContract]
  public class AccountTacticalExistsResponse : WebServiceResponse
  {
    /// <summary>
    /// Because the flag defaults to false, a response that never sets it reads the same as "not
    /// tactical".
    /// </summary>
    [DataMember(Order = 1)]
    public bool Tactical { get; set; }
  }
}
