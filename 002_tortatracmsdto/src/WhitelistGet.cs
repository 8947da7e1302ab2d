/*
 * Request for the allowed and disallowed addresses of one callsign, reachable at /whitelist/get
 * and /whitelist/list, with WhitelistGetResponse as its reply. The 30 minute limit is stated only
 * in the Api text and is not enforced by this type.
 */
using ServiceStack.ServiceHost;
using System.Runtime.Serialization;

namespace tortatra.cms.dto
    {
    [Api("Returns a list of allowed and disallowed addresses for the specified " +
        "callsign. Maximum request frequency - 30 minutes.")]
    [Route("/whitelist/get")]
    [Route("/whitelist/list")]
    [DataContract]
    public class WhitelistGet : WebServiceRequest
        {
        [ApiMember(Name = "Callsign", Description = "Account callsign",
            ParameterType = "body", DataType = "string", IsRequired = true)]
        [DataMember(Order = 1)]
        public string Callsign { get; set; }

        public WhitelistGet()
            {
            }
        }
    }
