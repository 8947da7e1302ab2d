/*
 * Sets the no-purge flag for a callsign. This is a plain WebServiceRequest whose callsign and flag
 * are both documented as query parameters, and whose route lists no verbs.
 */
using System;
using System.Runtime.Serialization;
using ServiceStack.ServiceHost;

namespace tortatra.cms.dto
{
  [DataContract]
  [Api("Sets the state of the no purge setting.")]
  [Route("/account/noPurge/set")]
  public class AccountNoPurgeSet : WebServiceRequest
  {
    [DataMember(Order = 1)]
    [ApiMember(Name = "Callsign", Description = "Account callsign", ParameterType = "query", DataType = "string", IsRequired = true)]
    public String Callsign { get; set; }

    /// <summary>
    /// As a non-nullable bool, this member reads as false whenever it is not supplied.
    /// </summary>
    [DataMember(Order = 2)]
    [ApiMember(Name = "NoPurge", Description = "No purge flag", ParameterType = "query", DataType = "string", IsRequired = true)]
    public bool NoPurge { get; set; }
  }

  [DataContract]
  public class AccountNoPurgeSetResponse : WebServiceResponse
  {
  }
}
