/*
 * Request for reports in which a callsign is either the subject or the reporter; it takes one
 * required Callsign from the query, and two routes bind to it.
 */
using System.Runtime.Serialization;
using ServiceStack.ServiceHost;

namespace tortatra.cms.dto;

[Route("/position/reports/search")]
[Route("/positionReports/search")]
[Api("Returns a list of all position reports for or reported by a specific callsign.")]
[DataContract]
public class PositionReportsSearch : WebServiceRequest
{
    [DataMember(Order = 1)]
    [ApiMember(Name = "Callsign", Description = "Callsign", ParameterType = "query",
        DataType = "string", IsRequired = true)]
    public string Callsign { get; set; }
}
