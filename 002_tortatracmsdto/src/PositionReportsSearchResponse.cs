/*
 * Reply listing matching position reports; it has the same shape as the get reply and starts with
 * an empty list.
 */
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace tortatra.cms.dto;

[DataContract]
public class PositionReportsSearchResponse : WebServiceResponse
{
    [DataMember(Order = 1)]
    public List<PositionReportRecord> PositionReports { get; set; }
    
    public PositionReportsSearchResponse()
    {
        PositionReports = new List<PositionReportRecord>();
    }
}
