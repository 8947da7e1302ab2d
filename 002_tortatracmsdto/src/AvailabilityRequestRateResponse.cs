/*
 * Reply holding one requests-per-minute figure as a long, stamped with the UTC time at which the
 * response object was constructed.
 */
using System;
using System.Runtime.Serialization;

namespace tortatra.cms.dto;

[DataContract]
public class AvailabilityRequestRateResponse : WebServiceResponse
{
    [DataMember(Order = 1)]
    public long RequestsPerMinute { get; set; }
 
    [DataMember(Order = 2)]
    public DateTime Timestamp { get; set; }
    
    public AvailabilityRequestRateResponse()
    {
        Timestamp = DateTime.UtcNow;
    }
}
