/*
 * Turns gateway access for a callsign on or off. This is a plain WebServiceRequest whose route
 * lists no verbs, and it documents both the callsign and the boolean flag as query parameters.
 */
using System;
using System.Runtime.Serialization;
using ServiceStack.ServiceHost;

namespace tortatra.cms.dto
{
  [DataContract]
  [Api("Sets the state of the gateway access setting.")]
  [Route("/account/gatewayAccess/set")]
  public class AccountGatewayAccessSet : WebServiceRequest
  {
    [DataMember(Order = 1)]
    [ApiMember(Name = "Callsign", Description = "Account callsign", ParameterType = "query", DataType = "string", IsRequired = true)]
    public String Callsign { get; set; }

    /// <summary>
    /// Because the member is a non-nullable bool, an omitted value cannot be told apart from an
    /// explicit false.
    /// </summary>
    [DataMember(Order = 2)]
    [ApiMember(Name = "GatewayAccess", Description = "Controls who can act as a Tortatra gateway", ParameterType = "query", DataType = "boolean", IsRequired = true)]
    public bool GatewayAccess { get; set; }
  }

  [DataContract]
  public class AccountGatewayAccessSetResponse : WebServiceResponse
  {
  }
}
