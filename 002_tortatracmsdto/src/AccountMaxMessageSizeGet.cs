/*
 * Reads an account's maximum message size. The callsign goes in a POST body to
 * /account/maxMessageSize/get, and the response returns the limit as an int.
 */
using System;
using System.Runtime.Serialization;
using ServiceStack.ServiceHost;

namespace tortatra.cms.dto
{
  [DataContract]
  [Api("Gets the maximum message size for this callsign.")]
  [Route("/account/maxMessageSize/get", "POST")]
  public class AccountMaxMessageSizeGet : WebServiceRequestSecure
  {
    [DataMember(Order = 1)]
    [ApiMember(Name = "Callsign", Description = "Account callsign", ParameterType = "body", DataType = "string", IsRequired = true)]
    public String Callsign { get; set; }
  }

  [DataContract]
  public class AccountMaxMessageSizeGetResponse : WebServiceResponse
  {
    [DataMember(Order = 1)]
    public int MaxMessageSize { get; set; }
  }
}
