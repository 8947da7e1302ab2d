/*
 * Request for /cms/applicationStatus/add that records one property value for one application on a
 * named CMS, such as Running set to True. CmsName, Application and Property together identify the
 * entry, while Value and Timestamp are optional. The class does not derive from WebServiceRequest,
 * and its reply type is CmsApplicationStatusAddResponse.
 */
using System;
using System.Runtime.Serialization;
using ServiceStack.ServiceHost;

namespace tortatra.cms.dto
    {
    [Api("Adds an application status record to the CMSStatus table.")]
    [Route("/cms/applicationStatus/add")]
    [DataContract]
    public class CmsApplicationStatusAdd
        {
        [DataMember(Order = 1)]
        [ApiMember(Name = "Timestamp", Description = "The datetime value to be recorded with this application status",
            ParameterType = "query", DataType = "DateTime", IsRequired = false)]
        public DateTime Timestamp { get; set; }

        [DataMember(Order = 2)]
        [ApiMember(Name = "CmsName", Description = "The CMS name (e.g., 'Perth')",
            ParameterType = "query", DataType = "string", IsRequired = true)]
        public string CmsName { get; set; }

        [DataMember(Order = 3)]
        [ApiMember(Name = "Application", Description = "The name of the applicaiton (e.g., 'CMS Telnet Server')",
            ParameterType = "query", DataType = "string", IsRequired = true)]
        public string Application { get; set; }

        [DataMember(Order = 4)]
        [ApiMember(Name = "Property", Description = "The name of the property (e.g., 'Running')",
            ParameterType = "query", DataType = "string", IsRequired = true)]
        public string Property { get; set; }

        /// <summary>
        /// Value is a string whatever the property's kind, so a boolean state travels as text such
        /// as 'True'.
        /// </summary>
        [DataMember(Order = 5)]
        [ApiMember(Name = "Value", Description = "The value for this property (e.g., 'True')",
            ParameterType = "query", DataType = "string", IsRequired = false)]
        public string Value { get; set; }

        public CmsApplicationStatusAdd()
            {
            // Stamping the current UTC time at construction means a request that omits the
            // optional Timestamp still carries a time. A value the caller sets replaces it.
            Timestamp = DateTime.UtcNow;
            }
        }
    }
