/*
 * Request message bound to the /activity/get route. A caller supplies a Callsign and, by
 * ServiceStack's request/response naming convention, receives an ActivityGetResponse.
 */
using System.Runtime.Serialization;
using ServiceStack.ServiceHost;

namespace tortatra.cms.dto
    {
    [Api("Returns a list of activity records for the specified callsign.")]
    [Route("/activity/get")]
    [DataContract]
    public class ActivityGet : WebServiceRequest
        {
        /// <summary>
        /// ApiMember describes the field to the API metadata pages as a required query string
        /// value, and DataMember Order 1 fixes its place in serialized output.
        /// </summary>
        [ApiMember(Name = "Callsign", Description = "Callsign",
            ParameterType = "query",
            DataType = "string", IsRequired = true)]
        [DataMember(Order = 1)]
        public string Callsign { get; set; }

        public ActivityGet()
            {
            }
        }
    }
