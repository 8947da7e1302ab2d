/*
 * Secured POST request to delete one position report, identified by the pair of Callsign and
 * Timestamp rather than by an ID.
 */
using System;
using System.Runtime.Serialization;
using ServiceStack.ServiceHost;

namespace tortatra.cms.dto;

[Route("/position/reports/delete", "POST")]
[Route("/positionReports/delete", "POST")]
[Api("Delete an existing position report.")]
[DataContract]
public class PositionReportsDelete : WebServiceRequestSecure
{
    [DataMember(Order = 1)]
    [ApiMember(Name = "Callsign", Description = "Callsign", ParameterType = "body",
        DataType = "string", IsRequired = true)]
    public string Callsign { get; set; }
    
    /// <summary>
    /// No constructor assigns this, so an unset Timestamp stays at the DateTime default,
    /// DateTime.MinValue.
    /// </summary>
    [DataMember(Order = 2)]
    [ApiMember(Name = "Timestamp", Description = "Date and time of the position report", ParameterType = "body",
        DataType = "DateTime", IsRequired = true)]
    public DateTime Timestamp { get; set; }
}
