/*
 * Request for the status of all applications on one named CMS. It answers on two routes,
 * /cms/applicationStatus/get and /cms/applicationStatus, which both bind to the same CmsName
 * field, and its reply is CmsApplicationStatusGetResponse.
 */
using System.Runtime.Serialization;
using ServiceStack.ServiceHost;

namespace tortatra.cms.dto 
    {
    [Route("/cms/applicationStatus/get")]
    [Api("Returns a list showing the status of all applications running on the specified server.")]
    [Route("/cms/applicationStatus")]
    [DataContract]
    public class CmsApplicationStatusGet : WebServiceRequest
        {
        [ApiMember(Name = "CmsName", Description = "The CMS name (e.g., 'Perth')",
            ParameterType = "query", DataType = "string", IsRequired = true)]
        [DataMember(Order = 1)]
        public string CmsName { get; set; }

        public CmsApplicationStatusGet()
            {
            }
        }
    }
