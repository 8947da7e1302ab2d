/*
 * Request for recent position reports over a window given in hours through the query string.
 * Unlike the get and search requests, it has no callsign filter.
 */
using System.Runtime.Serialization;
using ServiceStack.ServiceHost;

namespace tortatra.cms.dto;

[Route("/position/reports/recent")]
[Route("/positionReports/recent")]
[Api("Returns a list the most recent position reports. Maximum request frequency - 30 minutes.")]
[DataContract]
public class PositionReportsRecent : WebServiceRequest
{
    [DataMember(Order = 1)]
    [ApiMember(Name = "HistoryHours", Description = "Number of hours of history to include (default: 2 weeks)",
        ParameterType = "query", DataType = "integer", IsRequired = false)]
    public int HistoryHours { get; set; }
    
    public PositionReportsRecent()
    {
        // This evaluates to 336 hours on a new instance.
        HistoryHours = 24 * 14;  // 2 weeks
    }
}
