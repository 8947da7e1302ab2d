/*
 * Reply carrying the message ID and the whole message as one string.
 */
using System.Runtime.Serialization;

namespace tortatra.cms.dto;

[DataContract]
public class MessageGetResponse : WebServiceResponse
{
    [DataMember(Order = 1)]
    public string MessageId { get; set; }
    
    [DataMember(Order = 2)]
    public string Message { get; set; }
}
