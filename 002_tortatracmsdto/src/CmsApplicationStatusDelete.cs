/*
 * Request for /cms/applicationStatus/delete that names the entry to remove by three keys: CmsName,
 * Application and Property. These are the same three keys CmsApplicationStatusAdd uses to identify
 * an entry. Unlike the add request it carries no Value or Timestamp, and like it, the class does
 * not derive from WebServiceRequest.
 */
using System.Runtime.Serialization;
using ServiceStack.ServiceHost;

namespace tortatra.cms.dto
    {
    [Api("Deletes an application status record from the CMSStatus table.")]
    [Route("/cms/applicationStatus/delete")]
    [DataContract]
    public class CmsApplicationStatusDelete
        {
        [DataMember(Order = 1)]
        [ApiMember(Name = "CmsName", Description = "The CMS name (e.g., 'Perth')",
            ParameterType = "query", DataType = "string", IsRequired = true)]
        public string CmsName { get; set; }

        [DataMember(Order = 2)]
        [ApiMember(Name = "Application", Description = "The name of the applicaiton (e.g., 'CMS Telnet Server')",
            ParameterType = "query", DataType = "string", IsRequired = true)]
        public string Application { get; set; }

        [DataMember(Order = 3)]
        [ApiMember(Name = "Property", Description = "The name of the property (e.g., 'Running')",
            ParameterType = "query", DataType = "string", IsRequired = true)]
        public string Property { get; set; }

        public CmsApplicationStatusDelete()
            {
            }
        }
    }
