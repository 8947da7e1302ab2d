/*
 * Reply listing the applications on one CMS, along with an overall Online flag and the time the
 * reply was built.
 */
using System;
using System.Collections.Generic;
using System.Runtime.Serialization;
using ServiceStack.ServiceHost;

namespace tortatra.cms.dto 
    {
    [DataContract]
    public class CmsApplicationStatusGetResponse : WebServiceResponse
        {
        [DataMember(Order = 1)]
        public DateTime Timestamp { get; set; }

        [DataMember(Order = 2)]
        public string CmsName { get; set; }

        [DataMember(Order = 3)]
        public bool Online { get; set; }

        [DataMember(Order = 4)]
        public List<CmsApplication> Applications { get; set; }

        public CmsApplicationStatusGetResponse()
            {
            // Timestamp is set when the object is constructed, so it records when the reply was
            // created. Each application's own reading time sits in its CmsApplication.
            Timestamp = DateTime.UtcNow;
            // Starts empty, so a CMS with no applications added yields an empty list rather than
            // null.
            Applications = new List<CmsApplication>();
            }
        }
    }
