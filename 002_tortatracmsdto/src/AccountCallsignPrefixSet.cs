/*
 * Defines the request and response pair for setting an account's callsign prefix. Both the
 * callsign and the new prefix travel in the POST body, and the response adds no fields to its base
 * type.
 */
using System;
using System.Runtime.Serialization;
using ServiceStack.ServiceHost;

namespace tortatra.cms.dto
{
  [DataContract]
  [Api("Sets the callsign prefix for this callsign.")]
  [Route("/account/callsignPrefix/set", "POST")]
  public class AccountCallsignPrefixSet : WebServiceRequestSecure
  {
    [DataMember(Order = 1)]
    [ApiMember(Name = "Callsign", Description = "Account callsign", ParameterType = "body", DataType = "string", IsRequired = true)]
    public String Callsign { get; set; }

    /// <summary>
    /// Order 2 fixes this member after the callsign, so serialized positions stay stable when
    /// members are reordered in source.
    /// </summary>
    [DataMember(Order = 2)]
    [ApiMember(Name = "CallsignPrefix", Description = "Callsign prefix", ParameterType = "body", DataType = "string", IsRequired = true)]
    public String CallsignPrefix { get; set; }
  }
  
  [DataContract]
  public class AccountCallsignPrefixSetResponse : WebServiceResponse
  {
  }
}
