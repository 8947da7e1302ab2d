/*
 * Defines the request and response pair for reading an account's callsign suffix. The request
 * sends the callsign in a POST body to /account/callsignSuffix/get, and the response returns the
 * suffix as a string.
 */
using System;
using System.Runtime.Serialization;
using ServiceStack.ServiceHost;

namespace tortatra.cms.dto
{
  [DataContract]
  [Api("Gets the callsign suffix for this callsign.")]
  [Route("/account/callsignSuffix/get", "POST")]
  public class AccountCallsignSuffixGet : WebServiceRequestSecure
  {
    [DataMember(Order = 1)]
    [ApiMember(Name = "Callsign", Description = "Account callsign", ParameterType = "body", DataType = "string", IsRequired = true)]
    public String Callsign { get; set; }
  }

  [DataContract]
  public class AccountCallsignSuffixGetResponse : WebServiceResponse
  {
    [DataMember(Order = 1)]
    public String CallsignSuffix { get; set; }
  }
}
