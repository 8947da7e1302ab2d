/*
 * Request for /ipAddressUsers/get carrying one IP address, and its reply, IPAddressUsersResponse,
 * lists the callsigns linked to that address. The address is a free-form string, so no format is
 * enforced here.
 */
using ServiceStack.ServiceHost;
using System.Runtime.Serialization;

namespace tortatra.cms.dto
    {
    [Route("/ipAddressUsers/get")]
    [Api("Returns a list of callsigns know to have used the provided IP address to access Tortatra systems")]
    [DataContract]
    public class IPAddressUsers : WebServiceRequest
        {
        [ApiMember(Name = "IPAddress", Description = "IP address",
            ParameterType = "query", DataType = "string", IsRequired = true)]
        [DataMember(Order = 1)]
        public string IPAddress { get; set; }
        }
    }
