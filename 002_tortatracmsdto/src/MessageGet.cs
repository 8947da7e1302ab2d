/*
 * Secured POST request that names a requester Callsign and a MessageId and is bound to two routes;
 * its reply type carries the message as one string.
 */
using System.Runtime.Serialization;
using ServiceStack.ServiceHost;

namespace tortatra.cms.dto;

[Route("/message/get", "POST")]
[Route("/message/read", "POST")]
[Api("Gets a specific email message identified by MessageId. Returns the mime encoded message.")]
[DataContract]
public class MessageGet : WebServiceRequestSecure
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
    
    public MessageGet()
    {
        // A bool would otherwise start false, so this makes a new instance record activity unless
        // the caller sets RecordActivity to false.
        RecordActivity = true;
    }
}
