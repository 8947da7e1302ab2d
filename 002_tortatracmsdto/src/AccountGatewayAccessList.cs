/*
 * Fetches every gateway-authorized callsign. The request has no fields, and the response returns
 * the callsigns as a list of strings.
 */
using System;
using System.Collections.Generic;
using System.Runtime.Serialization;
using ServiceStack.ServiceHost;

namespace tortatra.cms.dto
{
  [DataContract]
  [Api("Gets a list of all gateway authorized callsigns. Maximum request frequency - 5 minutes.")]
  [Route("/account/gatewayAccess/list")]
  public class AccountGatewayAccessList : WebServiceRequest
  {
  }

  [DataContract]
  public class AccountGatewayAccessListResponse : WebServiceResponse
  {
    [DataMember(Order = 1)]
    public List<String> GatewayAuthorized { get; set; }

    /// <summary>
    /// Starting with an empty list means a response built in code never holds a null list, even
    /// when it contains no callsigns.
    /// </summary>
    public AccountGatewayAccessListResponse()
    {
      this.GatewayAuthorized = new List<string>();
    }
  }
}
