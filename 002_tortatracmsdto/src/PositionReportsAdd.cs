/*
 * POST request that submits one position report through any of three route paths. It derives from
 * WebServiceRequest, not the Secure variant that the delete request uses.
 */
using System.Runtime.Serialization;
using ServiceStack.ServiceHost;

namespace tortatra.cms.dto;

[Route("/position/reports/add", "POST")]
[Route("/positionReports/submit", "POST")]
[Route("/positionReports/add", "POST")]
[Api("Submit a new position report.")]
[DataContract]
public class PositionReportsAdd : WebServiceRequest
{
    [DataMember(Order = 1)]
    [ApiMember(Name = "PositionReport", Description = "Position report parameters", ParameterType = "body",
        DataType = "PositionReportRecord", IsRequired = true)]
    public PositionReportRecord PositionReport { get; set; }
    
    public PositionReportsAdd()
    {
        // Starts with a default record, so PositionReport is non-null on a new instance.
        PositionReport = new PositionReportRecord();
    }
}
