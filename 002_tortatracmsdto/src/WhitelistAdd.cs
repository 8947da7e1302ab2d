/*
 * Request at /whitelist/add that marks one address or domain as allowed or disallowed for a
 * callsign. Since it adds or updates, the Callsign and Address pair identifies the entry, the same
 * pair WhitelistDelete uses. All three fields are expected in the body.
 */
using ServiceStack.ServiceHost;
using System.Runtime.Serialization;

namespace tortatra.cms.dto
    {
    [Api("Add or update a whitelist item.")]
    [Route("/whitelist/add")]
    [DataContract]
    public class WhitelistAdd : WebServiceRequest
        {
        [ApiMember(Name = "Callsign", Description = "Account callsign",
            ParameterType = "body", DataType = "string", IsRequired = true)]
        [DataMember(Order = 1)]
        public string Callsign { get; set; }

        [ApiMember(Name = "Address", Description = "Email address or domain to add",
            ParameterType = "body", DataType = "string", IsRequired = true)]
        [DataMember(Order = 2)]
        public string Address { get; set; }

        /// <summary>
        /// True marks the address allowed and false marks it disallowed, and a bool that is not
        /// sent stays false.
        /// </summary>
        [ApiMember(Name = "Allow", Description = "Allow or disallow an address or domain",
            ParameterType = "body", DataType = "string", IsRequired = true)]
        [DataMember(Order = 3)]
        public bool Allow { get; set; }

        public WhitelistAdd()
            {
            }
        }
    }
