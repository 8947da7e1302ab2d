/*
 * Reads whether a callsign account is locked out. This is a plain request with the callsign in the
 * query and no verbs on its route, and the response returns a single boolean flag.
 */
using System;
using System.Runtime.Serialization;
using ServiceStack.ServiceHost;

namespace tortatra.cms.dto
{
  [DataContract]
  [Api("Gets the state of the locked out setting.")]
  [Route("/account/lockedOut/get")]
  public class AccountLockedOutGet : WebServiceRequest
  {
    [DataMember(Order = 1)]
    [ApiMember(Name = "Callsign", Description = "Account callsign", ParameterType = "query", DataType = "string", IsRequired = true)]
    public String Callsign { get; set; }
  }

  [DataContract]
  public class AccountLockedOutGetResponse : WebServiceResponse
  {
    [DataMember(Order = 1)]
    public bool LockedOut { get; set; }
  }
}
