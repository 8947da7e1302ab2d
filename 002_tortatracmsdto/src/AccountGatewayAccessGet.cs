/*
 * Reads whether a callsign has gateway access. Unlike the POST-only secure requests, this one
 * derives from WebServiceRequest, takes the callsign as a query parameter, and lists no verbs on
 * its route.
 */
using System;
using System.Runtime.Serialization;
using ServiceStack.ServiceHost;

namespace tortatra.cms.dto
{
  [DataContract]
  [Api("Gets the state of the gateway access setting.")]
  [Route("/account/gatewayAccess/get")]
  public class AccountGatewayAccessGet : WebServiceRequest
  {
    [DataMember(Order = 1)]
    [ApiMember(Name = "Callsign", Description = "Account callsign", ParameterType = "query", DataType = "string", IsRequired = true)]
    public String Callsign { get; set; }
  }

  /// <summary>
  /// The flag is a bool, so an unset value serializes as false.
  /// </summary>
  [DataContract]
  public class AccountGatewayAccessGetResponse : WebServiceResponse
  {
    [DataMember(Order = 1)]
    public bool GatewayAccess { get; set; }
  }
}
