/*
 * Has the same fields as the encoded message request, but it is bound to its own route, and its
 * reply splits the message into header, addresses, body and attachments.
 */
using System.Runtime.Serialization;
using ServiceStack.ServiceHost;

namespace tortatra.cms.dto;

[Route("/message/get/decoded", "POST")]
[Api("Gets a specific email message identified by MessageId. Returns the decoded message.")]
[DataContract]
public class MessageGetDecoded : WebServiceRequestSecure
{
    [DataMember(Order = 1)]
    [ApiMember(Name = "Callsign", Description = "Callsign of the requester",
        ParameterType = "body", DataType = "string", IsRequired = true)]
    public string Callsign { get; set; }
    
    [DataMember(Order = 2)]
    [ApiMember(Name = "MessageId", Description = "The ID of the message",
        ParameterType = "body", DataType = "string", IsRequired = true)]
    public string MessageId { get; set; }
    
    [DataMember(Order = 3)]
    [ApiMember(Name = "RecordActivity", Description = "Record message read activity (default - true)",
        ParameterType = "body", DataType = "boolean", IsRequired = false)]
    public bool RecordActivity { get; set; }
    
    public MessageGetDecoded()
    {
        // Without this assignment the flag would start false; setting it true makes recording the
        // default unless a caller clears it.
        RecordActivity = true;
    }
}
