/*
 * Defines the POST-only body request at /lordevik/donation/delete that names one donation record
 * to remove by its transaction ID.
 */
using System;
using ServiceStack.ServiceHost;
using System.Runtime.Serialization;

namespace tortatra.cms.dto
{
    /// <summary>
    /// Deletes a specific LordeVik donation record (secure).
    /// </summary>
    [Api("Deletes a specific LordeVik donation record.")]
    [DataContract]
    [Route("/lordevik/donation/delete", "POST")]
    public class LordevikDonationDelete : WebServiceRequestSecure
    {
        /// <summary>
        /// A 64-bit ID; an omitted value is 0, the Int64 default.
        /// </summary>
        [DataMember(Order = 1)]
        [ApiMember(Name = "TransactionId", Description = "The unique transaction ID", ParameterType = "body", DataType = "integer",
          IsRequired = true)]
        public Int64 TransactionId { get; set; }
    }
}
