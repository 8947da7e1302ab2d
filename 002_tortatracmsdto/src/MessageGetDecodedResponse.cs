/*
 * Reply for the decoded message request: the message split into header, sender, subject, recipient
 * lists, body, attachments and a forwarded flag.
 */
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace tortatra.cms.dto;

[DataContract]
public class MessageGetDecodedResponse : WebServiceResponse
{
    [DataMember(Order = 1)]
    public string MessageId { get; set; }
    
    [DataMember(Order = 2)]
    public string Header { get; set; }
    
    [DataMember(Order = 3)]
    public string Sender { get; set; }

    [DataMember(Order = 4)]
    public string Subject { get; set; }

    [DataMember(Order = 5)]
    public List<string> ToAddresses { get; set; }
    
    [DataMember(Order = 6)]
    public List<string> CcAddresses { get; set; }
    
    [DataMember(Order = 7)]
    public string Body { get; set; }
    
    [DataMember(Order = 8)]
    public List<Attachment> Attachments { get; set; }
    
    [DataMember(Order = 9)]
    public bool Forwarded { get; set; }
    
    public MessageGetDecodedResponse()
    {
        // All three lists start empty and Body starts as an empty string, so on a fresh reply only
        // MessageId, Header, Sender and Subject can be null.
        Attachments = new List<Attachment>();
        ToAddresses = new List<string>();
        CcAddresses = new List<string>();
        Body = string.Empty;
    } 
}
