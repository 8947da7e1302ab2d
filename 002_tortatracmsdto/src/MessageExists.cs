/*
 * Pairs a secured POST request that carries one MessageId with a reply that holds a single Exists
 * flag; both types are declared in one block-scoped namespace.
 */
using System.Runtime.Serialization;
using ServiceStack.ServiceHost;

namespace tortatra.cms.dto
{
    [Api("Returns a list of all messages pending for this account.")]
    [Route("/message/exists", "POST")]
    [DataContract]
    public class MessageExists : WebServiceRequestSecure
    {
        [DataMember(Order = 1)]
        [ApiMember(Name = "MessageId", Description = "The ID of the message",
            ParameterType = "body", DataType = "string", IsRequired = true)]
        public string MessageId { get; set; }
    }

    [DataContract]
    public class MessageExistsResponse : WebServiceResponse
    {
        /// <summary>
        /// A new response reads false unless this is set.
        /// </summary>
        [DataMember(Order = 1)]
        public bool Exists { get; set; }
    }
}
