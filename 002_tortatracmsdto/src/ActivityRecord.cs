/*
 * One activity entry: a timestamp, callsign, source and channel, three integer codes for client,
 * link and protocol, inbound and outbound message and byte counts, and a connect time, serialized
 * in that order.
 */
using System;
using System.Runtime.Serialization;

namespace tortatra.cms.dto
    {
    [DataContract]
    public class ActivityRecord
        {
        [DataMember(Order = 1)]
        public DateTime Timestamp { get; set; }

        [DataMember(Order = 2)]
        public string Callsign { get; set; }

        [DataMember(Order = 3)]
        public string Source { get; set; }

        [DataMember(Order = 4)]
        public string Channel { get; set; }

        /// <summary>
        /// ClientType, LinkType and Protocol travel as plain integers, and their meanings are not
        /// defined in this type.
        /// </summary>
        [DataMember(Order = 5)]
        public int ClientType { get; set; }

        [DataMember(Order = 6)]
        public int LinkType { get; set; }

        [DataMember(Order = 7)]
        public int Protocol { get; set; }

        [DataMember(Order = 8)]
        public int MessagesInbound { get; set; }

        [DataMember(Order = 9)]
        public int MessagesOutbound { get; set; }

        /// <summary>
        /// The byte counts are int, so each holds at most 2,147,483,647.
        /// </summary>
        [DataMember(Order = 10)]
        public int BytesInbound { get; set; }

        [DataMember(Order = 11)]
        public int BytesOutbound { get; set; }

        [DataMember(Order = 12)]
        public int ConnectTime { get; set; }
    
        }
    }
