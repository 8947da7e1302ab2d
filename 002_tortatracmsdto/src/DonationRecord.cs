/*
 * One donation transaction, holding its id, time, donor callsign, name and email, amount,
 * transaction type, registration key, notes and a Void flag. LordevikDonationListResponse returns
 * a list of these.
 */
using System;
using System.Runtime.Serialization;

namespace tortatra.cms.dto
    {
    /// <summary>
    /// Marked Serializable as well as DataContract, so serializers that use either attribute can
    /// handle it.
    /// </summary>
    [Serializable]
    [DataContract]
    public class DonationRecord
        {
        /// <summary>
        /// Order 0 puts TransactionId ahead of every other member.
        /// </summary>
        [DataMember(Order = 0)]
        public Int64 TransactionId { get; set; }

        [DataMember(Order = 1)]
        public DateTime Timestamp { get; set; }

        [DataMember(Order = 2)]
        public string Callsign { get; set; }

        [DataMember(Order = 3)]
        public string Name { get; set; }

        [DataMember(Order = 4)]
        public string EmailAddress { get; set; }

        [DataMember(Order = 5)]
        public double Amount { get; set; }

        [DataMember(Order = 6)]
        public string TransactionType { get; set; }

        [DataMember(Order = 7)]
        public string RegistrationKey { get; set; }

        [DataMember(Order = 8)]
        public bool Void { get; set; }

        [DataMember(Order = 9)]
        public string Notes { get; set; }
        }
    }
