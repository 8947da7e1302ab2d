/*
 * Defines the request and response pair for reading an account's callsign prefix. The request
 * sends the callsign in a POST body to /account/callsignPrefix/get, and the response returns the
 * prefix as a string.
 */
using System;
using System.Runtime.Serialization;
using ServiceStack.ServiceHost;

namespace tortatra.cms.dto
{
  [DataContract]
  [Api("Gets the callsign prefix for this callsign.")]
  [Route("/account/callsignPrefix/get", "POST")]
  public class AccountCallsignPrefixGet : WebServiceRequestSecure
  {
    [DataMember(Order = 1)]
    [ApiMember(Name = "Callsign", Description = "Account callsign", ParameterType = "body", DataType = "string", IsRequired = true)]
    public String Callsign { get; set; }
  }

  [DataContract]
  public class AccountCallsignPrefixGetResponse : WebServiceResponse
  {
    [DataMember(Order = 1)]
    public String CallsignPrefix { get; set; }
  }
}
