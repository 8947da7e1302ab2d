/*
 * Empty request type bound to two availability count routes; it carries no parameters of its own.
 */
using System.Runtime.Serialization;
using ServiceStack.ServiceHost;

namespace tortatra.cms.dto;

[Route("/cms/availability/request/count")]
[Route("/availability/request/count")]
[Api("Returns the number of times each IP has called this API in the past minute.")]
[DataContract]
public class AvailabilityRequestCount : WebServiceRequest
{
}
