/*
 * Reply holding the message ID for a send request.
 */
using System.Runtime.Serialization;

namespace tortatra.cms.dto;

[DataContract]
public class MessageSendResponse : WebServiceResponse
{
    [DataMember(Order = 1)]
    public string MessageId { get; set; }
}
