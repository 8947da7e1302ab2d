/*
 * Holds only a response type, whose single member returns an account password as a string.
 */
using System;
using System.Runtime.Serialization;
using ServiceStack.ServiceHost;

namespace tortatra.cms.dto
{
  [DataContract]
  public class AccountPasswordGetResponse : WebServiceResponse
  {
    [DataMember(Order = 1)]
    public String Password { get; set; }
  }
}
