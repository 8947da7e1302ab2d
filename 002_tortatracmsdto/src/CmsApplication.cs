/*
 * Status of one application on a CMS server, made up of its name, version, a running flag and the
 * time of the reading. CmsApplicationStatusGetResponse returns a list of these.
 */
using System;
using System.Runtime.Serialization;
using ServiceStack.ServiceHost;

namespace tortatra.cms.dto
    {
    [DataContract]
    public class CmsApplication
        {
        [DataMember(Order = 1)]
        public DateTime Timestamp { get; set; }

        [DataMember(Order = 2)]
        public string Name { get; set; }

        [DataMember(Order = 3)]
        public bool Running { get; set; }

        [DataMember(Order = 4)]
        public string Version { get; set; }

        public CmsApplication()
            {
            }
        }
    }
