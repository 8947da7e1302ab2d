/*
 * Defines the request and response pair for reading an account's alternate email. The request
 * names the callsign and is routed only for POST at /account/alternateEmail/get, and the response
 * returns the stored address.
 */
using System;
using System.Runtime.Serialization;
using ServiceStack.ServiceHost;

namespace tortatra.cms.dto
{
  [DataContract]
  [Api("Gets the alternate email associated with this callsign.")]
  [Route("/account/alternateEmail/get", "POST")]
  public class AccountAlternateEmailGet : WebServiceRequestSecure
  {
    [DataMember(Order = 1)]
    [ApiMember(Name = "Callsign", Description = "Account callsign", ParameterType = "body", DataType = "string", IsRequired = true)]
    public String Callsign { get; set; }
  }

  [DataContract]
  public class AccountAlternateEmailGetResponse : WebServiceResponse
  {
    /// <summary>
    /// This is the only payload field; it sits at serialized position 1 after whatever the base
    /// response contributes.
    /// </summary>
    [DataMember(Order = 1)]
    public String AlternateEmail { get; set; }
  }
}
