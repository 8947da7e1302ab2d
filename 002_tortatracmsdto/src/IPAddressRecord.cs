/*
 * Pairs a callsign with an IP address and the time of that record, with the three members
 * serialized in that order.
 */
using System;
using System.Runtime.Serialization;

namespace tortatra.cms.dto
    {
    [DataContract]
    public class IPAddressRecord
        {
        [DataMember(Order = 1)]
        public DateTime Timestamp { get; set; }

        [DataMember(Order = 2)]
        public string Callsign { get; set; }

        [DataMember(Order = 3)]
        public string IPAddress { get; set; }
        }
    }
