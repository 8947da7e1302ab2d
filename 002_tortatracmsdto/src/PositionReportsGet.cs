/*
 * Request for every position report of one station; it takes a required Callsign from the query
 * string, and two routes bind to it.
 */
using System.Runtime.Serialization;
using ServiceStack.ServiceHost;

namespace tortatra.cms.dto;

[Route("/position/reports/get")]
[Route("/positionReports/get")]
[Api("Returns a list of all position reports for a specific callsign. Maximum request frequency - 30 minutes.")]
[DataContract]
public class PositionReportsGet : WebServiceRequest
{
    [DataMember(Order = 1)]
    [ApiMember(Name = "Callsign", Description = "Station callsign",
        ParameterType = "query", DataType = "string", IsRequired = true)]
    public string Callsign { get; set; }
}
