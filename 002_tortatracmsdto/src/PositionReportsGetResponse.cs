/*
 * Reply listing the position reports for one callsign; the list starts empty and non-null on
 * construction.
 */
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace tortatra.cms.dto;

[DataContract]
public class PositionReportsGetResponse : WebServiceResponse
{
    [DataMember(Order = 1)]
    public List<PositionReportRecord> PositionReports { get; set; }
    
    public PositionReportsGetResponse()
    {
        PositionReports = new List<PositionReportRecord>();
    }
}
