/*
 * One whitelist entry, made up of an address or domain and whether it is allowed. It carries no
 * callsign, so it relies on the request that produced it.
 */
using System.Runtime.Serialization;

namespace tortatra.cms.dto
    {
    [DataContract]
    public class WhitelistRecord
        {
        [DataMember(Order = 1)]
        public string Address { get; set; }

        [DataMember(Order = 2)]
        public bool Allow { get; set; }
        }
    }
