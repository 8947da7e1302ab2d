/*
 * Defines the POST-only request at /lordevik/donation/search, whose body fields act as optional
 * search criteria for donation records. The constructor sets each text criterion to an empty
 * string, so a handler sees empty text, not null, for criteria the caller left out. Voided is a
 * plain bool, so a search that omits it asks for records that are not voided.
 */
using System;
using ServiceStack.ServiceHost;
using System.Runtime.Serialization;

namespace tortatra.cms.dto
{
    /// <summary>
    /// Returns a list of zero or more LordeVik donation records (secure).
    /// </summary>
    [Route("/lordevik/donation/search", "POST")]
    [Api("Returns zero or more LordeVik donation records.")]
    [DataContract]
    public class LordevikDonationSearch : WebServiceRequestSecure
    {
        [DataMember(Order = 1)]
        [ApiMember(Name = "Callsign", Description = "Callsign of person making donation", ParameterType = "body", DataType = "string",
          IsRequired = false)]
        public string Callsign { get; set; }

        [DataMember(Order = 2)]
        [ApiMember(Name = "Name", Description = "Name of person making donation", ParameterType = "body", DataType = "string",
          IsRequired = false)]
        public string Name { get; set; }

        [DataMember(Order = 3)]
        [ApiMember(Name = "EmailAddress", Description = "Email address", ParameterType = "body", DataType = "string",
         IsRequired = false)]
        public string EmailAddress { get; set; }

        [DataMember(Order = 4)]
        [ApiMember(Name = "TransactionType", Description = "Type of transaction (Winmor, V4, Donation, etc.)", ParameterType = "body", DataType = "string",
         IsRequired = false)]
        public string TransactionType { get; set; }

        [DataMember(Order = 5)]
        [ApiMember(Name = "RegistrationKey", Description = "Registration key", ParameterType = "body", DataType = "string",
         IsRequired = false)]
        public string RegistrationKey { get; set; }

        /// <summary>
        /// A bool has only two values, so each search selects either voided or non-voided records,
        /// never both at once.
        /// </summary>
        [DataMember(Order = 6)]
        [ApiMember(Name = "Voided", Description = "True to search for voided records (default: false)", ParameterType = "body", DataType = "boolean",
          IsRequired = false)]
        public bool Voided { get; set; }

        /// <summary>
        /// For example, a body giving only Callsign produces Name, EmailAddress, TransactionType
        /// and RegistrationKey as empty strings and Voided as false.
        /// </summary>
        public LordevikDonationSearch()
        {
          Callsign = string.Empty;
          Name = string.Empty;
          RegistrationKey = string.Empty;
          EmailAddress = string.Empty;
          TransactionType = string.Empty;
          RegistrationKey = string.Empty;
        }
    }
}
