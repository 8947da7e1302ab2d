/*
 * Reply carrying the ID of the message posted by a simple send.
 */
using System.Runtime.Serialization;

namespace tortatra.cms.dto;

[DataContract]
public class MessageSendSimpleResponse : WebServiceResponse
{
    [DataMember(Order = 1)]
    public string MessageId { get; set; }
}
