/*
 * Request for gateway status records, bound to two routes and filtered by a history window, a
 * service code string and an operating mode. All three parameters are optional query values, and
 * the constructor sets their defaults.
 */
using System.Runtime.Serialization;
using ServiceStack.ServiceHost;

namespace tortatra.cms.dto;

[Route("/gateway/status")]
[Route("/gatewayStatus")]
[Api("Returns an array of data structures showing the status of Tortatra gateways.")]
[DataContract]
public class GatewayStatus : WebServiceRequest
{
    [DataMember(Order = 1)]
    [ApiMember(Name = "HistoryHours", Description = "Number of hours of history to include (default: 6, maximun: 48)",
        ParameterType = "query", DataType = "integer", IsRequired = false)]
    public int HistoryHours { get; set; }
    
    /// <summary>
    /// This is a single string that may name several codes; this type does not split it.
    /// </summary>
    [DataMember(Order = 2)]
    [ApiMember(Name = "ServiceCodes", Description = "One or more service codes (default: PUBLIC)",
        ParameterType = "query", DataType = "string", IsRequired = false)]
    public string ServiceCodes { get; set; }
    
    [DataMember(Order = 3)]
    [ApiMember(Name = "Mode", Description = "One of Packet, Pactor, Winmor, RobustPacket, AllHf, or AnyAll (default: AnyAll)",
        ParameterType = "query", DataType = "GatewayOperatingMode", IsRequired = false)]
    public GatewayOperatingMode Mode { get; set; }
    
    public GatewayStatus()
    {
        // Together these give 6 hours of history, the AnyAll mode and the PUBLIC code, matching
        // the defaults in the ApiMember descriptions.
        HistoryHours = 6;
        Mode = GatewayOperatingMode.AnyAll;
        ServiceCodes = "PUBLIC";
    }
}
