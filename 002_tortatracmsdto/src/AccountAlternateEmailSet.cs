/*
 * Defines the request and response pair for changing an account's alternate email. The request
 * carries the callsign and the new address, both in the POST body, and the response returns
 * nothing of its own.
 */
using System;
using System.Runtime.Serialization;
using ServiceStack.ServiceHost;

namespace tortatra.cms.dto
{
  [DataContract]
  [Api("Sets the alternate email address for this callsign.")]
  [Route("/account/alternateEmail/set", "POST")]
  public class AccountAlternateEmailSet : WebServiceRequestSecure
  {
    [DataMember(Order = 1)]
    [ApiMember(Name = "Callsign", Description = "Account callsign", ParameterType = "body", DataType = "string", IsRequired = true)]
    public String Callsign { get; set; }

    /// <summary>
    /// Order 2 keeps the address after the callsign in the data contract, so a new member should
    /// take Order 3.
    /// </summary>
    [DataMember(Order = 2)]
    [ApiMember(Name = "AlternateEmail", Description = "Alternate email address to use for forwarding messages", ParameterType = "body", DataType = "string", IsRequired = true)]
    public String AlternateEmail { get; set; }
  }

  /// <summary>
  /// This type has no members of its own, so the reply holds only what WebServiceResponse defines.
  /// </summary>
  [DataContract]
  public class AccountAlternateEmailSetResponse : WebServiceResponse
  {
  }
}
