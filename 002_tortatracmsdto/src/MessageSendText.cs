/*
 * Secured POST request that sends a text message built from parts: sender, subject, To and Cc
 * address lists, body and attachment records, plus an optional MessageId. It sits between the
 * simple send, which takes one recipient and no attachments, and the full send, which takes a raw
 * email string. The constructor fills all three lists and the body, so a fresh request holds no
 * null collection.
 */
using System.Collections.Generic;
using System.Runtime.Serialization;
using ServiceStack.ServiceHost;

namespace tortatra.cms.dto;

[Route("/message/send/text", "POST")]
[Api("Sends a simple text message (attachments possible). If successfully posted the message ID is returned in the response.")]
[DataContract]
public class MessageSendText : WebServiceRequestSecure
{
    [DataMember(Order = 1)]
    [ApiMember(Name = "MessageId", Description = "The ID of the message. One will be created if not provided",
        ParameterType = "body", DataType = "string", IsRequired = false)]
    public string MessageId { get; set; }

    [DataMember(Order = 2)]
    [ApiMember(Name = "Sender", Description = "Email address of sender",
        ParameterType = "body", DataType = "string", IsRequired = true)]
    public string Sender { get; set; }
    
    [DataMember(Order = 3)]
    [ApiMember(Name = "Subject", Description = "Message subject",
        ParameterType = "body", DataType = "string", IsRequired = true)]
    public string Subject { get; set; }

    /// <summary>
    /// ToAddresses is required but starts empty after construction, so an unfilled request has zero
    /// recipients rather than a null list.
    /// </summary>
    [DataMember(Order = 4)]
    [ApiMember(Name = "ToAddresses", Description = "One or more recipient email addresses",
        ParameterType = "body", DataType = "string list", IsRequired = true)]
    public List<string> ToAddresses { get; set; }
    
    [DataMember(Order = 5)]
    [ApiMember(Name = "CcAddresses", Description = "Zero or more recipient cc email addresses",
        ParameterType = "body", DataType = "string list", IsRequired = false)]
    public List<string> CcAddresses { get; set; }
    
    /// <summary>
    /// Body is optional and defaults to an empty string rather than null.
    /// </summary>
    [DataMember(Order = 6)]
    [ApiMember(Name = "Body", Description = "Body of the message",
        ParameterType = "body", DataType = "string", IsRequired = false)]
    public string Body { get; set; }
    
    /// <summary>
    /// Each Attachment pairs a file name with raw bytes, so file contents travel inside the request
    /// body.
    /// </summary>
    [DataMember(Order = 7)]
    [ApiMember(Name = "Attachments", Description = "Zero of more attachment records",
        ParameterType = "body", DataType = "Attachment", IsRequired = false)]
    public List<Attachment> Attachments { get; set; }
    
    [DataMember(Order = 8)]
    [ApiMember(Name = "RecordActivity", Description = "Record message send activity (default - true)",
        ParameterType = "body", DataType = "boolean", IsRequired = false)]
    public bool RecordActivity { get; set; }
    
    public MessageSendText()
    {
        Attachments = new List<Attachment>();
        ToAddresses = new List<string>();
        CcAddresses = new List<string>();
        Body = string.Empty;
        // Activity recording stays on unless the caller sets it false.
        RecordActivity = true;
    }
}
