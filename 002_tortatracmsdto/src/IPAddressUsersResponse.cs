/*
 * Reply holding the callsigns found for one IP address, stored as plain strings.
 */
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace tortatra.cms.dto
    {
    [DataContract]
    public class IPAddressUsersResponse : WebServiceResponse
        {
        [DataMember(Order = 1)]
        public List<string> Callsigns { get; set; }

        public IPAddressUsersResponse()
            {
            // Empty by default, so a reply with no matches carries an empty list rather than null.
            Callsigns = new List<string>();
            }
        }
    }
