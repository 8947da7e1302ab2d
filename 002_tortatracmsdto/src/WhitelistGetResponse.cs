/*
 * Reply listing a callsign's whitelist entries as WhitelistRecord items.
 */
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace tortatra.cms.dto
    {
    [DataContract]
    public class WhitelistGetResponse : WebServiceResponse
        {
        [DataMember(Order = 1)]
        public List<WhitelistRecord> AccessList { get; set; }

        public WhitelistGetResponse()
            {
            // Starts empty, so a callsign with no entries gets an empty list rather than null.
            AccessList = new List<WhitelistRecord>();
            }
        }
    }
