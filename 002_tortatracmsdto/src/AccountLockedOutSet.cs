/*
 * Sets the locked-out flag for a callsign. Unlike the matching get, this request derives from
 * WebServiceRequestSecure, is routed only for POST, and carries the callsign and the bool flag in
 * the body.
 */
using System;
using System.Runtime.Serialization;
using ServiceStack.ServiceHost;

namespace tortatra.cms.dto
{
  [DataContract]
  [Api("Sets the state of the locked out setting.")]
  [Route("/account/lockedOut/set", "POST")]
  public class AccountLockedOutSet : WebServiceRequestSecure
  {
    [DataMember(Order = 1)]
    [ApiMember(Name = "Callsign", Description = "Account callsign", ParameterType = "body", DataType = "string", IsRequired = true)]
    public String Callsign { get; set; }

    [DataMember(Order = 2)]
    [ApiMember(Name = "LockedOut", Description = "Enable/Disable account", ParameterType = "body", DataType = "string", IsRequired = true)]
    public bool LockedOut { get; set; }
  }

  /// <summary>
  /// Has no members of its own; it serves only as the typed reply for the set call.
  /// </summary>
  [DataContract]
  public class AccountLockedOutSetResponse : WebServiceResponse
  {
  }
}
