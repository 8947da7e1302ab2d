using System;
using System.Runtime.Serialization;
using ServiceStack.ServiceHost;

namespace tortatra.cms.dto {
        /// <summary>
        /// The LordevikDonationList represents a web service request for a list of LordeVik donations
        /// </summary>
        [DataContract]
        [ApiAttribute("Returns a list of LordeVik donation records (optionally, based on filter settings).")]
        [RouteAttribute("/lordevik/donation/list", "POST")]
        public class LordevikDonationList : WebServiceRequestSecure {
                /// <summary>
                /// OPTIONAL: A full or partial callsign used to filter the result set.
                /// </summary>
                [DataMember(Order = 1)]
                [ApiMemberAttribute(Name = "CallsignFilter", Description = "Full or partial callsign", ParameterType = "body", DataType = "string", IsRequired = false)]
                public String CallsignFilter { get; set; }

                /// <summary>
                /// OPTIONAL: A full or partial name used to filter the result set.
                /// </summary>
                [DataMember(Order = 1)]
                [ApiMemberAttribute(Name = "NameFilter", Description = "Full or partial name", ParameterType = "body", DataType = "string", IsRequired = false)]
                public String NameFilter { get; set; }

                /// <summary>
                /// OPTIONAL: The number of days to look back (defaults to all).
                /// </summary>
                [DataMember(Order = 1)]
                [ApiMemberAttribute(Name = "AgeFilter", Description = "Number of days to look back", ParameterType = "body", DataType = "string", IsRequired = false)]
                public String AgeFilter { get; set; }
        }
}
