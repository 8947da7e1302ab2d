/*
 * Defines the POST-only body request at /lordevik/donation/get that fetches one donation record by
 * its transaction ID.
 */
using System;
using ServiceStack.ServiceHost;
using System.Runtime.Serialization;

namespace tortatra.cms.dto
{
    /// <summary>
    /// Gets a specific LordeVik donation record (secure).
    /// </summary>
    [Api("Returns a specific LordeVik donation record.")]
    [DataContract]
    [Route("/lordevik/donation/get", "POST")]
    public class LordevikDonationGet : WebServiceRequestSecure
    {
        /// <summary>
        /// Required 64-bit key; if it is omitted it is 0, the default for Int64.
        /// </summary>
        [DataMember(Order = 1)]
        [ApiMember(Name = "TransactionId", Description = "The unique transaction ID", ParameterType = "body", DataType = "integer",
          IsRequired = true)]
        public Int64 TransactionId { get; set; }
    }
}
