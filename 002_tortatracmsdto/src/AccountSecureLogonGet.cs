/*
 * Reads the secure-logon flag for a callsign through a plain request that takes the callsign from
 * the query. The request class is marked Obsolete, but its response type is not.
 */
using System;
using System.Runtime.Serialization;
using ServiceStack.ServiceHost;

namespace tortatra.cms.dto
{
  [Obsolete("This API is obsolete and should not be used.")]
  [DataContract]
  [Api("Gets the state of the secure logon setting.")]
  [Route("/account/secureLogon/get")]
  public class AccountSecureLogonGet : WebServiceRequest
  {
    [DataMember(Order = 1)]
    [ApiMember(Name = "Callsign", Description = "Account callsign", ParameterType = "query", DataType = "string", IsRequired = true)]
    public String Callsign { get; set; }
  }

  [DataContract]
  public class AccountSecureLogonGetResponse : WebServiceResponse
  {
    [DataMember(Order = 1)]
    public bool SecureLogon { get; set; }
  }
}
