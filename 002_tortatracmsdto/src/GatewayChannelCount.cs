/*
 * Request for the count of active gateway channels, with an optional HistoryHours query value.
 */
using System.Runtime.Serialization;
using ServiceStack.ServiceHost;

namespace tortatra.cms.dto;

[Route("/gateway/channel/count")]
[Api("Returns the number of active gateway channels for the specified period.")]
[DataContract]
public class GatewayChannelCount : WebServiceRequest
{
    [DataMember(Order = 1)]
    [ApiMember(Name = "HistoryHours", Description = "Number of hours of history to include (default: 6)",
        ParameterType = "query", DataType = "integer", IsRequired = false)]
    public int HistoryHours { get; set; }
    
    public GatewayChannelCount()
    {
        // A fresh instance starts at 6 hours, which matches the default stated in the ApiMember
        // description.
        HistoryHours = 6;
    }
}
