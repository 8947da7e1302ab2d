/*
 * Secured POST request that names one message by MessageId for deletion; two route paths bind to
 * this type.
 */
using System.Runtime.Serialization;
using ServiceStack.ServiceHost;

namespace tortatra.cms.dto;

[Route("/message/delete", "POST")]
[Route("/message/kill", "POST")]
[Api("Deletes (marks as forwarded) a specific email message identified be MessageId.")]
[DataContract]
public class MessageDelete : WebServiceRequestSecure
{
    [DataMember(Order = 1)]
    [ApiMember(Name = "MessageId", Description = "The ID of the message",
        ParameterType = "body", DataType = "string", IsRequired = true)]
    public string MessageId { get; set; }
}
