/*
 * Request reachable at /status/session/add and /session/add that describes one gateway session to
 * be stored. It records which application and version ran it, the CMS, server and client involved,
 * the mode and frequency, kilometers and degrees, message and byte counts, holding seconds and a
 * tag. The constructor gives every field a defined starting value, so a sender only sets what it
 * knows.
 */
using System;
using System.Runtime.Serialization;
using ServiceStack.ServiceHost;

namespace tortatra.cms.dto
    {
    [DataContract]
    [Route("/status/session/add")]
    [Route("/session/add")]
    [Api("Adds a gateway session record to the database.")]
    public class SessionRecordAdd : WebServiceRequest
        {
        [DataMember(Order = 1)]
        public DateTime Timestamp { get; set; }

        [DataMember(Order = 2)]
        public string Application { get; set; }

        [DataMember(Order = 3)]
        public string Version { get; set; }

        [DataMember(Order = 4)]
        public string Cms { get; set; }

        [DataMember(Order = 5)]
        public string Server { get; set; }

        [DataMember(Order = 6)]
        public string Client { get; set; }

        [DataMember(Order = 7)]
        public string Sid { get; set; }

        [DataMember(Order = 8)]
        public string Mode { get; set; }

        /// <summary>
        /// Frequency is an int with no unit stated here, and zero is its default.
        /// </summary>
        [DataMember(Order = 9)]
        public int Frequency { get; set; }

        [DataMember(Order = 10)]
        public int Kilometers { get; set; }

        [DataMember(Order = 11)]
        public int Degrees { get; set; }

        [DataMember(Order = 1)]
        public string LastCommand { get; set; }

        [DataMember(Order = 12)]
        public int MessagesSent { get; set; }

        [DataMember(Order=13)]
        public int MessagesReceived { get; set; }

        [DataMember(Order=14)]
        public int BytesSent { get; set; }

        [DataMember(Order=15)]
        public int BytesReceived { get; set; }

        [DataMember(Order=16)]
        public int HoldingSeconds { get; set; }

        [DataMember(Order=17)]
        public string IdTag { get; set; }

        /// <summary>
        /// Strings start empty and counters start at zero, so no field is null when a partly filled
        /// request is sent.
        /// </summary>
        public SessionRecordAdd()
            {
            // Timestamp defaults to the current UTC time at construction, and a value the caller
            // sets replaces it.
            Timestamp = DateTime.UtcNow;
            Application = String.Empty;
            Version = String.Empty;
            Cms = String.Empty;
            Server = String.Empty;
            Client = String.Empty;
            Sid = String.Empty;
            Mode = String.Empty;
            Frequency = 0;
            // Kilometers and Degrees start at -1 rather than 0, so an unset value stays distinct
            // from a real zero distance or a reading of 0 degrees.
            Kilometers = -1;
            Degrees = -1;
            LastCommand = String.Empty;
            MessagesSent = 0;
            MessagesReceived = 0;
            BytesSent = 0;
            BytesReceived = 0;
            HoldingSeconds = 0;
            IdTag = String.Empty;
            }
        }
    }
