/*
 * Reply carrying the activity entries found for a callsign, held as a list of ActivityRecord
 * objects.
 */
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace tortatra.cms.dto
    {
    [DataContract]
    public class ActivityGetResponse : WebServiceResponse
        {
        [DataMember(Order = 16)]
        public List<ActivityRecord> Activity { get; set; }

        public ActivityGetResponse()
            {
            // Starting with an empty list means a reply built here that gets no entries added
            // still carries an empty list rather than null.
            Activity = new List<ActivityRecord>();
            }

        }
    }
