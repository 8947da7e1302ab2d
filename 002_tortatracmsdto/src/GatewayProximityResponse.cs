/*
 * Carries the gateways found by a proximity request; the constructor creates an empty list so
 * handlers can append directly, and a result with no matches holds an empty list.
 */
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace tortatra.cms.dto
{
  /// <summary>
  /// A container for returned gateway listings.
  /// </summary>
  [DataContract]
  public class GatewayProximityResponse : WebServiceResponse
  {
    [DataMember(Order = 1)]
    public List<GatewayPositionsRecord> GatewayList { get; set; }

    public GatewayProximityResponse()
    {
      GatewayList = new List<GatewayPositionsRecord>();
    }
  }
}
