/*
 * Reply to the availability count request: a list of per-IP call counts and a UTC timestamp set
 * when the response object is built.
 */
using System;
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace tortatra.cms.dto;

[DataContract]
public class AvailabilityRequestCountResponse : WebServiceResponse
{
    [DataMember(Order = 1)]
    public List<AvailabilityCountRecord> RequestCounts { get; set; }
 
    [DataMember(Order = 2)]
    public DateTime Timestamp { get; set; }
    
    public AvailabilityRequestCountResponse()
    {
        // The list starts empty and non-null, so records can be added without a null check.
        RequestCounts = new List<AvailabilityCountRecord>();
        Timestamp = DateTime.UtcNow;
    }
}

[DataContract]
public class AvailabilityCountRecord
{
    [DataMember(Order = 1)]
    public string Ip { get; set; }
    
    [DataMember(Order = 2)]
    public int Count { get; set; }
}
