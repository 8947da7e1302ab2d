/*
 * Reply to a blacklist query: BlacklistCount holds how many services list the address, and
 * BlacklistSources names them in one string.
 */
using System.Runtime.Serialization;

namespace tortatra.cms.dto
    {
    public class BlacklistResponse : WebServiceResponse
        {
        [DataMember(Order = 1)]
        public int BlacklistCount { get; set; }

        [DataMember(Order = 2)]
        public string BlacklistSources { get; set; }

        public BlacklistResponse()
            {
            }
        }
    }
