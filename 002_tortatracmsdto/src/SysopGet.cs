/*
 * Request for one sysop record by Callsign, reachable at /status/sysop/get and /sysop/get. The
 * reply, SysopGetResponse, wraps a SysopRecord. The 30 minute request limit appears in the Api
 * text and is not enforced by this type.
 */
using System.Runtime.Serialization;
using ServiceStack.ServiceHost;

namespace tortatra.cms.dto
    {
    [Api("Returns a sysop record. Maximum request frequency - 30 minutes.")]
    [Route("/status/sysop/get")]
    [Route("/sysop/get")]
    [DataContract]
    public class SysopGet : WebServiceRequest
        {
        [ApiMember(Name = "Callsign", Description = "Sysop callsign (no SSID)",
            ParameterType = "query,body", DataType = "string", IsRequired = true)]
        [DataMember(Order = 1)]
        public string Callsign { get; set; }

        public SysopGet()
            {
            }
        }
    }
