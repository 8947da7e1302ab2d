/*
 * Secured POST request that sends one complete email message, headers and body, as a single
 * string, with an optional MessageId chosen by the caller.
 */
using System.Runtime.Serialization;
using ServiceStack.ServiceHost;

namespace tortatra.cms.dto;

[Route("/message/send", "POST")]
[Api("Sends a message. If successfully posted the message ID is returned with the response.")]
[DataContract]
public class MessageSend : WebServiceRequestSecure
{
    /// <summary>
    /// This is optional; the reply type MessageSendResponse has its own MessageId field that
    /// carries the ID back.
    /// </summary>
    [DataMember(Order = 1)]
    [ApiMember(Name = "MessageId", Description = "The ID of the message. One will be created if not provided",
        ParameterType = "body", DataType = "string", IsRequired = false)]
    public string MessageId { get; set; }
    
    [DataMember(Order = 2)]
    [ApiMember(Name = "Message", Description = "The full email message (headers and body)",
        ParameterType = "body", DataType = "string", IsRequired = true)]
    public string Message { get; set; }

    [DataMember(Order = 3)]
    [ApiMember(Name = "RecordActivity", Description = "Record message send activity (default - true)",
        ParameterType = "body", DataType = "boolean", IsRequired = false)]
    public bool RecordActivity { get; set; }
    
    public MessageSend()
    {
        // Activity recording is on by default for new instances.
        RecordActivity = true;
    }
}
