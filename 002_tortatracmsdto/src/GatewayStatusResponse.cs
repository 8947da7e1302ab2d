/*
 * Reply for the gateway status request. It holds a list of per-gateway records, and each record
 * carries a location, the hours since the last status, the requested mode and a nested list of
 * channel records.
 */
using System;
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace tortatra.cms.dto;

[DataContract]
public class GatewayStatusResponse : WebServiceResponse
{
    [DataMember(Order = 1)]
    public List<GatewayStatusRecord> Gateways { get; set; }
    
    public GatewayStatusResponse()
    {
        // The list starts empty and non-null, so an empty result gives an empty list rather than
        // null.
        Gateways = new List<GatewayStatusRecord>();
    }
}

[DataContract]
public class GatewayStatusRecord
{
    [DataMember(Order = 1)]
    public DateTime Timestamp { get; set; }
    
    [DataMember(Order = 2)]
    public string Callsign { get; set; }

    [DataMember(Order = 3)]
    public string BaseCallsign { get; set; }
    
    [DataMember(Order = 4)]
    public double Latitude { get; set; }

    [DataMember(Order = 5)]
    public double Longitude { get; set; }

    [DataMember(Order = 6)]
    public int HoursSinceStatus { get; set; }

    [DataMember(Order = 7)]
    public string LastStatus { get; set; }
    
    [DataMember(Order = 8)]
    public string Comments { get; set; }
    
    /// <summary>
    /// This uses the same GatewayOperatingMode enum that the request uses for its Mode filter.
    /// </summary>
    [DataMember(Order = 9)]
    public GatewayOperatingMode RequestedMode { get; set; }

    [DataMember(Order = 10)]
    public List<GatewayChannelRecord> GatewayChannels { get; set; }

    public GatewayStatusRecord()
    {
        // The channel list starts empty, so a gateway with no channels still has a list.
        GatewayChannels = new List<GatewayChannelRecord>();
    }
} 
