/*
 * Defines the request and response pair for setting an account's callsign suffix. Both the
 * callsign and the new suffix travel in the POST body, and the response adds no fields to its base
 * type.
 */
using System;
using System.Runtime.Serialization;
using ServiceStack.ServiceHost;

namespace tortatra.cms.dto
{
  [DataContract]
  [Api("Sets the callsign suffix for this callsign.")]
  [Route("/account/callsignSuffix/set", "POST")]
  public class AccountCallsignSuffixSet : WebServiceRequestSecure
  {
    [DataMember(Order = 1)]
    [ApiMember(Name = "Callsign", Description = "Account callsign", ParameterType = "body", DataType = "string", IsRequired = true)]
    public String Callsign { get; set; }

    /// <summary>
    /// Order 2 keeps the suffix after the callsign in the data contract, so appended members should
    /// start at Order 3.
    /// </summary>
    [DataMember(Order = 2)]
    [ApiMember(Name = "CallsignSuffix", Description = "Callsign suffix", ParameterType = "body", DataType = "string", IsRequired = true)]
    public String CallsignSuffix { get; set; }
  }
  
  [DataContract]
  public class AccountCallsignSuffixSetResponse : WebServiceResponse
  {
  }
}
