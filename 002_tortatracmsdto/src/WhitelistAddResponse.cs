/*
 * Reply to WhitelistAdd that adds no members to WebServiceResponse.
 */
using System.Runtime.Serialization;

namespace tortatra.cms.dto
    {
    [DataContract]
    public class WhitelistAddResponse : WebServiceResponse
        {
        }
    }
