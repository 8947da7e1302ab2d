/*
 * Reply with no members beyond its base response type.
 */
using System.Runtime.Serialization;

namespace tortatra.cms.dto;

[DataContract]
public class MessageDeleteResponse : WebServiceResponse
{
}
