/*
 * Defines the POST-only request at /lordevik/donation/add that adds a LordeVik donation record,
 * with every field read from the request body. The class derives from WebServiceRequestSecure
 * rather than WebServiceRequest. The constructor gives the optional text fields empty strings,
 * while the required Name, EmailAddress and TransactionType stay null until the caller sets them.
 */
using System;
using ServiceStack.ServiceHost;
using System.Runtime.Serialization;

namespace tortatra.cms.dto
{
    /// <summary>
    /// Adds an LordeVik donation record.
    /// </summary>
    [Api("Adds an LordeVik donation record.")]
    [DataContract]
    [Route("/lordevik/donation/add", "POST")]
    public class LordevikDonationAdd : WebServiceRequestSecure
    {
        [DataMember(Order = 1)]
        [ApiMember(Name = "Callsign", Description = "Callsign of person making donation", ParameterType = "body", DataType = "string",
          IsRequired = false)]
        public string Callsign { get; set; }

        [DataMember(Order = 2)]
        [ApiMember(Name = "Name", Description = "Name of person making donation", ParameterType = "body", DataType = "string",
          IsRequired = true)]
        public string Name { get; set; }

        [DataMember(Order = 3)]
        [ApiMember(Name = "EmailAddress", Description = "Email address", ParameterType = "body", DataType = "string",
         IsRequired = true)]
        public string EmailAddress { get; set; }

        /// <summary>
        /// Amount is a double holding the dollar value; if it is left out of the body it is 0, the
        /// double default.
        /// </summary>
        [DataMember(Order = 4)]
        [ApiMember(Name = "Amount", Description = "Dollar amount of donation", ParameterType = "body", DataType = "string",
         IsRequired = true)]
        public Double Amount { get; set; }

        [DataMember(Order = 5)]
        [ApiMember(Name = "TransactionType", Description = "Type of transaction (Winmor, V4, Donation, etc.)", 
          ParameterType = "body", DataType = "string",
         IsRequired = true)]
        public string TransactionType { get; set; }

        [DataMember(Order = 6)]
        [ApiMember(Name = "RegistrationKey", Description = "Registration key", ParameterType = "body", DataType = "string",
         IsRequired = false)]
        public string RegistrationKey { get; set; }

        /// <summary>
        /// Voided defaults to false, so a donation added without this field is marked as not
        /// voided.
        /// </summary>
        [DataMember(Order = 7)]
        [ApiMember(Name = "Voided", Description = "True if donation has been voided", ParameterType = "body", DataType = "boolean",
         IsRequired = false)]
        public bool Voided { get; set; }

        [DataMember(Order = 8)]
        [ApiMember(Name = "Notes", Description = "Notes", ParameterType = "body", DataType = "string",
         IsRequired = false)]
        public string Notes { get; set; }

        /// <summary>
        /// Optional strings start empty, so they hold empty text rather than null. For example, an
        /// instance made here and given only Name, EmailAddress, Amount and TransactionType has
        /// Callsign, RegistrationKey and Notes all equal to the empty string.
        /// </summary>
        public LordevikDonationAdd()
        {
          Callsign = string.Empty;
          RegistrationKey = string.Empty;
          Notes = string.Empty;
        }
    }
}
