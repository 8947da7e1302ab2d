/*
 * Request at /sysop/list with no parameters that asks for every sysop record, which comes back in
 * SysopListResponse.
 */
using System.Runtime.Serialization;
using ServiceStack.ServiceHost;

namespace tortatra.cms.dto
    {
    [Route("/sysop/list")]
    [Api("Returns a list of all sysop records. Maximum request frequency - 30 minutes.")]
    [DataContract]
    public class SysopList : WebServiceRequest
        {
        public SysopList()
            {
            }
        }
    }
