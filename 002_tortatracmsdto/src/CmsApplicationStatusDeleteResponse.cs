/*
 * Reply to CmsApplicationStatusDelete that adds no members to WebServiceResponse.
 */
using System.Runtime.Serialization;
using ServiceStack.ServiceHost;

namespace tortatra.cms.dto
    {
    [DataContract]
    public class CmsApplicationStatusDeleteResponse : WebServiceResponse
        {
        }
    }
