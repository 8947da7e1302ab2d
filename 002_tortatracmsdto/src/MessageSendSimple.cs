/*
 * Secured POST request for a plain text message to one recipient, built from separate From, To,
 * Subject and Body strings rather than a full email. Every text field is marked required, and
 * unlike the other send requests it takes no MessageId input.
 */
using System.Runtime.Serialization;
using ServiceStack.ServiceHost;

namespace tortatra.cms.dto;

[Route("/message/send/simple", "POST")]
[Api("Sends a plain text message to a single recipient. If successfully posted the message ID is returned in the response.")]
[DataContract]
public class MessageSendSimple : WebServiceRequestSecure
{
    [DataMember(Order = 1)]
    [ApiMember(Name = "From", Description = "Sender's callsign or email address",
        ParameterType = "body", DataType = "string", IsRequired = true)]
    public string From { get; set; }
    
    [DataMember(Order = 2)]
    [ApiMember(Name = "Subject", Description = "Subject of the message",
        ParameterType = "body", DataType = "string", IsRequired = true)]
    public string Subject { get; set; }
    
    /// <summary>
    /// To is a single string, not a list, so one request reaches one recipient, given as an email
    /// address or a callsign.
    /// </summary>
    [DataMember(Order = 3)]
    [ApiMember(Name = "To", Description = "Email address (or callsign) of recipient",
        ParameterType = "body", DataType = "string", IsRequired = true)]
    public string To { get; set; }
    
    [DataMember(Order = 4)]
    [ApiMember(Name = "Body", Description = "Body of message",
        ParameterType = "body", DataType = "string", IsRequired = true)]
    public string Body { get; set; }
    
    [DataMember(Order = 5)]
    [ApiMember(Name = "RecordActivity", Description = "Record message send activity (default - true)",
        ParameterType = "body", DataType = "boolean", IsRequired = false)]
    public bool RecordActivity { get; set; }
    
    public MessageSendSimple()
    {
        // Recording defaults to true on new instances.
        RecordActivity = true;
    }
}
