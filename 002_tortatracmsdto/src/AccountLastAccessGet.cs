/*
 * Reads when a callsign account was last used. This is a plain request that takes the callsign
 * from the query, and its response carries a single DateTime.
 */
using System;
using System.Runtime.Serialization;
using ServiceStack.ServiceHost;

namespace tortatra.cms.dto
{
  [DataContract]
  [Api("Returns last time the callsign account was used.")]
  [Route("/account/lastAccess/get")]
  public class AccountLastAccessGet : WebServiceRequest
  {
    [DataMember(Order = 1)]
    [ApiMember(Name = "Callsign", Description = "Account callsign", ParameterType = "query", DataType = "string", IsRequired = true)]
    public String Callsign { get; set; }
  }

  [DataContract]
  public class AccountLastAccessGetResponse : WebServiceResponse
  {
    /// <summary>
    /// DateTime is a value type, so a response that never sets this member carries
    /// DateTime.MinValue.
    /// </summary>
    [DataMember(Order = 1)]
    public DateTime LastAccess { get; set; }
  }
}
