/*
 * Secured POST request for the pending message list of one account, named by AccountName, which
 * may be a callsign or a tactical name.
 */
using System.Runtime.Serialization;
using ServiceStack.ServiceHost;

namespace tortatra.cms.dto;

[Route("/message/list", "POST")]
[Api("Returns a list of all messages pending for this account.")]
[DataContract]
public class MessageList : WebServiceRequestSecure
{
    [DataMember(Order = 1)]
    [ApiMember(Name = "AccountName", Description = "The account name. Usually a callsign or tactical account name.",
        ParameterType = "body", DataType = "string", IsRequired = true)]
    public string AccountName { get; set; }
}
