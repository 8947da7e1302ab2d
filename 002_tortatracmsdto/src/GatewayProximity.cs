/*
 * Defines the request for gateways near a grid square, reachable at both /gateway/proximity and
 * /gatewayProximity, with each field read from the query string. Only GridSquare is marked
 * required. The other filters are optional and, when omitted, take their type defaults, because no
 * constructor sets other values.
 */
using System.Linq;
using System.Runtime.Serialization;
using ServiceStack.ServiceHost;

namespace tortatra.cms.dto
{
  /// <summary>
  /// Requests a set of gateways matching the request parameters. If the specified GatewayOperatingMode is not set then
  /// all gateways are returned. If a GridSquare is provided the gateways are sorted by distance.
  /// </summary>
  [Route("/gateway/proximity")]
  [Api("Returns a list of gateways correspanding to the request parameters. The list is sorted by distance from the " +
    "supplied grid square. Maximum request frequency - 30 minutes.")]
  [Route("/gatewayProximity")]
  [DataContract]
  public class GatewayProximity : WebServiceRequest
  {

    [DataMember(Order = 1)]
    [ApiMember(Name = "GridSquare", Description = "Grid location", ParameterType = "query", DataType = "string", IsRequired = true)]
    public string GridSquare { get; set; }

    /// <summary>
    /// ServiceCodes is a single string even though it may hold several codes; this class does not
    /// define how they are separated.
    /// </summary>
    [DataMember(Order = 2)]
    [ApiMember(Name = "ServiceCodes", Description = "One or more service codes (default: PUBLIC)", ParameterType = "query", DataType = "string", IsRequired = false)]
    public string ServiceCodes { get; set; }

    /// <summary>
    /// An omitted HistoryHours arrives as 0, the int default; the default of 6 named in the
    /// description is not set anywhere in this class.
    /// </summary>
    [DataMember(Order = 3)]
    [ApiMember(Name = "HistoryHours", Description = "Number of hours of history to include (default: 6)", ParameterType = "query", DataType = "integer", IsRequired = false)]
    public int HistoryHours { get; set; }

    /// <summary>
    /// 0, the value an omitted int takes, is documented as meaning no distance limit, so leaving
    /// MaxDistance out and sending 0 behave the same.
    /// </summary>
    [DataMember(Order = 4)]
    [ApiMember(Name = "MaxDistance", Description = "Distance in miles to search (default: 0 - all)", ParameterType = "query", DataType = "integer", IsRequired = false)]
    public int MaxDistance { get; set; }

    [DataMember(Order = 5)]
    [ApiMember(Name = "OperatingMode", Description = "One of Packet, Pactor, Winmor, RobustPacket, or AnyAll " +
      "(default: AnyAll)", ParameterType = "query", DataType = "GatewayOperatingMode", IsRequired = false)]
    public GatewayOperatingMode OperatingMode { get; set; }
  }
}
