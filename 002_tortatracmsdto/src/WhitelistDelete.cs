/*
 * Request at /whitelist/delete that removes the entry for one Callsign and Address pair, the same
 * pair WhitelistAdd writes. It needs no Allow flag, because the entry is removed whichever way it
 * was set. Both fields are body parameters.
 */
using ServiceStack.ServiceHost;
using System.Runtime.Serialization;

namespace tortatra.cms.dto
    {
    [Route("/whitelist/delete")]
    [Api("Deletes a whitelist entry.")]
    [DataContract]
    public class WhitelistDelete : WebServiceRequest
        {
        [ApiMember(Name = "Callsign", Description = "Account callsign",
            ParameterType = "body", DataType = "string", IsRequired = true)]
        [DataMember(Order = 1)]
        public string Callsign { get; set; }

        [ApiMember(Name = "Address", Description = "Email address or domain to delete",
            ParameterType = "body", DataType = "string", IsRequired = true)]
        [DataMember(Order = 2)]
        public string Address { get; set; }

        public WhitelistDelete()
            {
            }
        }
    }
