/*
 * Request at /status/sysop/delete and /sysop/delete that removes one sysop record, identified by a
 * Callsign without an SSID. Callsign is taken from the query here, whereas SysopAdd accepts it
 * from the query or the body.
 */
using System.Runtime.Serialization;
using ServiceStack.ServiceHost;

namespace tortatra.cms.dto
    {
    [Route("/status/sysop/delete")]
    [Route("/sysop/delete")]
    [Api("Deletes an exisitng sysop record.")]
    [DataContract]
    public class SysopDelete : WebServiceRequest
        {
        [ApiMember(Name = "Callsign", Description = "Sysop callsign (no SSID)",
            ParameterType = "query", DataType = "string", IsRequired = true)]
        [DataMember(Order = 1)]
        public string Callsign { get; set; }

        public SysopDelete()
            {
            }
        }
    }
