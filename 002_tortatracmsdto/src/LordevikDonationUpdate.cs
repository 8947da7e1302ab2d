/*
 * Defines the POST-only request at /lordevik/donation/update that changes one donation record,
 * chosen by TransactionId; per the Api text, omitted parameters leave the stored values unchanged.
 * The constructor sets each text field to an empty string and Void to false, so to a handler an
 * omitted text field looks the same as one sent as empty text.
 */
using System;
using ServiceStack.ServiceHost;
using System.Runtime.Serialization;

namespace tortatra.cms.dto
{
    /// <summary>
    /// Updates a specific LordeVik donation record.
    /// </summary>
    [Route("/lordevik/donation/update", "POST")]
    [DataContract]
    [Api("Updates a LordeVik donation record. Omited parameters are left unchanged")]
    public class LordevikDonationUpdate : WebServiceRequestSecure
    {
        /// <summary>
        /// TransactionId is the only required field and selects the record to change; an omitted
        /// value arrives as 0.
        /// </summary>
        [DataMember(Order = 1)]
        [ApiMember(Name = "TransactionId", Description = "The unique transaction ID", ParameterType = "body", DataType = "integer",
          IsRequired = true)]
        public Int64 TransactionId { get; set; }
        [DataMember(Order = 2)]
        [ApiMember(Name = "Callsign", Description = "Callsign of person making donation", ParameterType = "body", DataType = "string",
          IsRequired = false)]
        public string Callsign { get; set; }

        [DataMember(Order = 3)]
        [ApiMember(Name = "Name", Description = "Name of person making donation", ParameterType = "body", DataType = "string",
          IsRequired = false)]
        public string Name { get; set; }

        [DataMember(Order = 4)]
        [ApiMember(Name = "EmailAddress", Description = "Email address", ParameterType = "body", DataType = "string",
         IsRequired = false)]
        public string EmailAddress { get; set; }

        /// <summary>
        /// Amount is a double with no constructor default, so leaving it out yields 0, the same as
        /// sending 0 explicitly.
        /// </summary>
        [DataMember(Order = 5)]
        [ApiMember(Name = "Amount", Description = "Dollar amount of donation", ParameterType = "body", DataType = "string",
         IsRequired = false)]
        public Double Amount { get; set; }

        [DataMember(Order = 6)]
        [ApiMember(Name = "TransactionType", Description = "Type of transaction (Winmor, V4, Donation, etc.)", ParameterType = "body", DataType = "string",
         IsRequired = false)]
        public string TransactionType { get; set; }

        [DataMember(Order = 7)]
        [ApiMember(Name = "RegistrationKey", Description = "Registration key", ParameterType = "body", DataType = "string",
         IsRequired = false)]
        public string RegistrationKey { get; set; }

        [DataMember(Order = 8)]
        [ApiMember(Name = "Notes", Description = "Notes", ParameterType = "body", DataType = "string",
         IsRequired = false)]
        public string Notes { get; set; }

        /// <summary>
        /// Void here corresponds to Voided in LordevikDonationAdd; a value of false comes both from
        /// omitting the field and from sending an explicit false.
        /// </summary>
        [DataMember(Order = 9)]
        [ApiMember(Name = "Void", Description = "True to void the registration record", ParameterType = "body", DataType = "boolean",
         IsRequired = false)]
        public bool Void { get; set; }

        /// <summary>
        /// Example: a body with TransactionId 42 and Name only produces Callsign, EmailAddress,
        /// TransactionType, RegistrationKey and Notes as empty strings, Amount as 0 and Void as
        /// false.
        /// </summary>
        public LordevikDonationUpdate()
        {
          Callsign = string.Empty;
          Name = string.Empty;
          EmailAddress = string.Empty;
          TransactionType = string.Empty;
          RegistrationKey = string.Empty;
          Notes = string.Empty;
          Void = false;
        }
    }
}
