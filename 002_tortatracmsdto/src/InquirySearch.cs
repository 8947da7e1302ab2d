/*
 * Defines the request and response for /inquiry/search: the request holds optional filter text,
 * and the response returns the matching inquiry records as a list.
 */
using System.Collections.Generic;
using System.Runtime.Serialization;
using ServiceStack.ServiceHost;

namespace tortatra.cms.dto
{
[DataContract()]
[Route ("/inquiry/search")]
[Api("Returns a list of inquiry records using the specified filter.")]
public class InquirySearch : WebServiceRequest
{
  [DataMember]
  [ApiMember(Description="Filter text -- applied to multiple columns",IsRequired=false)]
  public string Filter { get; set; }
    
}

[DataContract]
public class InquirySearchResponse: WebServiceResponse 
{
  [DataMember]
  public List<InquiryRecord>   Inquiries   { get; set; }
    
    public InquirySearchResponse() : base()
    {
        // Starting with an empty list means a response with no matches holds an empty list, not
        // null, and callers can add to it directly.
        Inquiries = new List<InquiryRecord>();
    }
}
}
