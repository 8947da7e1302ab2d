/*
 * Request for the /blacklist/query route. It carries one IPv4 address in dotted form, and the
 * reply, BlacklistResponse, reports how many DNS blacklists list that address and which ones.
 */
using System.Runtime.Serialization;
using ServiceStack.ServiceHost;

namespace tortatra.cms.dto
    {
    [Api("Returns a number 0-x indicating if the submitted IP address (v4 only) is blacklisted by " +
        "zero, one or more DNSBL services. Also returned are the names of the DNSBL services " +
        "returning a positive result (if any). This service uses a number of popular DNS spam " +
        "blacklist'ing services (currently: Barracuda, Spamcop, and Spamhaus)")]
    [Route("/blacklist/query")]
    [DataContract]
    public class Blacklist: WebServiceRequest
        {
        /// <summary>
        /// The address is a plain string, so this type does no format check on a value such as
        /// 192.0.2.10.
        /// </summary>
        [ApiMember(Name = "IP", Description = "A single version 4 IP address (dotted notation in string format)",
            ParameterType = "query", DataType = "string", IsRequired = true)]
        [DataMember(Order = 1)]
        public string IP { get; set; }

        public Blacklist()
            {
            }
        }
    }
