/*
 * Defines the request and response for fetching one inquiry record by its ID through the
 * /inquiry/get route.
 */
using System.Runtime.Serialization;
using ServiceStack.ServiceHost;

namespace tortatra.cms.dto
{
[DataContract()]
[Route("/inquiry/get")]
[Api("Returns the specified inquiry record.")]
public class InquiryGet
: WebServiceRequest
{
  /// <summary>
  /// Marked required only in the API description; nothing here checks it.
  /// </summary>
  [DataMember]
  [ApiMember(Description="The ID of the inquiry record",IsRequired=true)]
  public string InquiryId { get; set; }
    
}

[DataContract]
public class InquiryGetResponse : WebServiceResponse
{
  [DataMember]
  public InquiryRecord Inquiry { get; set; }
    
}
}
