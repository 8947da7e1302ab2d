/*
 * Reply listing message summaries. Each record gives an ID, sender, subject, size and attachment
 * count, but no attachment data.
 */
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace tortatra.cms.dto;

[DataContract]
public class MessageListResponse : WebServiceResponse
{
    [DataMember(Order = 1)]
    public List<MessageListRecord> Messages { get; set; }
    
    public MessageListResponse()
    {
        Messages = new List<MessageListRecord>();
    }
}

[DataContract]
public class MessageListRecord
{
    [DataMember(Order = 1)]
    public string MessageId { get; set; }
    
    [DataMember(Order = 2)]
    public string Sender { get; set; }
    
    [DataMember(Order = 3)]
    public string Subject { get; set; }
    
    [DataMember(Order = 4)]
    public int Size { get; set; }
    
    /// <summary>
    /// Here Attachments is an int count, unlike the list of Attachment objects in the decoded
    /// message reply.
    /// </summary>
    [DataMember(Order = 5)]
    public int Attachments { get; set; }
}
