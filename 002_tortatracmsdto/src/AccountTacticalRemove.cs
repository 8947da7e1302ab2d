/*
 * Removes a tactical account. The POST body names it in TacticalAccount, and the response defines
 * no members.
 */
using System;
using System.Runtime.Serialization;
using ServiceStack.ServiceHost;

namespace tortatra.cms.dto
{
  [DataContract]
  [Api("Removes an exitisitng tactical account and all references to it.")]
  [Route("/account/tactical/remove", "POST")]
  public class AccountTacticalRemove : WebServiceRequestSecure
  {
    [DataMember(Order = 1)]
    [ApiMember(Name = "TacticalAccount", Description = "Tactical account name", ParameterType = "body", DataType = "string", IsRequired = true)]
    public String TacticalAccount { get; set; }
  }

  /// <summary>
  /// Like the add response, this class carries no DataContract attribute and no members.
  /// </summary>
  public class AccountTacticalRemoveResponse : WebServiceResponse
  {
  }
}
