/*
 * Creates a tactical account. The POST body names the account in TacticalAccount rather than
 * Callsign, and the response defines no members.
 */
using System;
using System.Runtime.Serialization;
using ServiceStack.ServiceHost;

namespace tortatra.cms.dto
{
  [DataContract]
  [Api("Adds a new tactical account.")]
  [Route("/account/tactical/add", "POST")]
  public class AccountTacticalAdd : WebServiceRequestSecure
  {
    [DataMember(Order = 1)]
    [ApiMember(Name = "TacticalAccount", Description = "Account callsign", ParameterType = "body", DataType = "string", IsRequired = true)]
    public String TacticalAccount { get; set; }
  }

  /// <summary>
  /// This class has no DataContract attribute and no members, so it contributes nothing beyond its
  /// base type.
  /// </summary>
  public class AccountTacticalAddResponse : WebServiceResponse
  {
  }
}
