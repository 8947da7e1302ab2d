/*
 * Reply holding a list of DonationRecord entries, each of which is a full transaction.
 */
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace tortatra.cms.dto
    {
    [DataContract]
    public class LordevikDonationListResponse : WebServiceResponse
        {
        [DataMember(Order = 1)]
        public List<DonationRecord> Donations { get; set; }

        public LordevikDonationListResponse()
            {
            // Empty by default, so a reply with no donations added still carries an empty list.
            Donations = new List<DonationRecord>();
            }
        }
    }
