namespace tortatra.cms.dto {
    using System;
    using System.Runtime.Serialization;

    /// <summary>
    /// A response containing the availability status of server and its components
    /// </summary>
    [DataContract]
    public class AvailabilityResponse : WebServiceResponse {

        /// <summary>
        /// The network site name identifying this server
        /// </summary>
        [DataMember(Order = 1)]
        public string SiteName { get; set; }

        /// <summary>
        /// True if the main server component can process client requests
        /// </summary>
        [DataMember(Order = 2)]
        public bool ServerOnline { get; set; }

        /// <summary>
        /// True if database connectivity is available
        /// </summary>
        [DataMember(Order = 3)]
        public bool DatabaseOnline { get; set; }

        /// <summary>
        /// True if telnet connectivity is available
        /// </summary>
        [DataMember(Order = 4)]
        public bool TelentServerOnline { get; set; }

        /// <summary>
        /// Any additional diagnostic data as text
        /// </summary>
        [DataMember(Order = 5)]
        public string AdditionalData { get; set; }

        /// <summary>
        /// The UTC timestamp when the request was proccessed
        /// </summary>
        [DataMember(Order = 6)]
        public DateTime Timestamp { get; set; }

        /// <summary>
        /// The timestamp is set when the object is constructed, so it records when the response was
        /// built on the server in UTC. A deserializer that assigns Timestamp after construction
        /// replaces this value with the one sent, so clients see the server's time rather than
        /// their own.
        /// </summary>
        public AvailabilityResponse() {
            Timestamp = DateTime.UtcNow;
        }
    }
}
