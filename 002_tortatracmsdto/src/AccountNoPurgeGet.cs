/*
 * Reads whether a callsign has the no-purge flag set. This is a plain request with the callsign in
 * the query and no verbs on its route, and the response returns one boolean.
 */
using System;
using System.Runtime.Serialization;
using ServiceStack.ServiceHost;

namespace tortatra.cms.dto
{
  [DataContract]
  [Api("Gets the state of the no purge setting.")]
  [Route("/account/noPurge/get")]
  public class AccountNoPurgeGet : WebServiceRequest
  {
    [DataMember(Order = 1)]
    [ApiMember(Name = "Callsign", Description = "Account callsign", ParameterType = "query", DataType = "string", IsRequired = true)]
    public String Callsign { get; set; }
  }

  [DataContract]
  public class AccountNoPurgeGetResponse : WebServiceResponse
  {
    [DataMember(Order = 1)]
    public bool NoPurge { get; set; }
  }
}
