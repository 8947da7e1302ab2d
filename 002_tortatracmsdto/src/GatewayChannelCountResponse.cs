/*
 * Reply carrying the gateway channel count as one integer.
 */
using System.Runtime.Serialization;

namespace tortatra.cms.dto;

[DataContract]
public class GatewayChannelCountResponse : WebServiceResponse
{
    [DataMember(Order = 1)]
    public int GatewayCount { get; set; }
}
