/*
 * Reply pairing a HistoryHours value with the position report list. The list starts empty, while
 * HistoryHours starts at 0 because the constructor does not set it.
 */
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace tortatra.cms.dto;

[DataContract]
public class PositionReportsRecentResponse : WebServiceResponse
{
    [DataMember(Order = 1)]
    public int HistoryHours { get; set; }
    
    [DataMember(Order = 2)]
    public List<PositionReportRecord> PositionReports { get; set; }
    
    public PositionReportsRecentResponse()
    {
        PositionReports = new List<PositionReportRecord>();
    }
}
