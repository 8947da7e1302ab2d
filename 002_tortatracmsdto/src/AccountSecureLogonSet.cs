/*
 * Sets the secure-logon flag through a POST-only secure request, with the callsign and a bool in
 * the body. The request is marked Obsolete, and its response defines no members.
 */
using System;
using System.Runtime.Serialization;
using ServiceStack.ServiceHost;

namespace tortatra.cms.dto
{
  [Obsolete("This API is obsolete and should not be used.")]
  [DataContract]
  [Api("Sets the state of the secure logon setting for a callsign account.")]
  [Route("/account/secureLogon/set", "POST")]
  public class AccountSecureLogonSet : WebServiceRequestSecure
  {
    [DataMember(Order = 1)]
    [ApiMember(Name = "Callsign", Description = "Account callsign", ParameterType = "body", DataType = "string", IsRequired = true)]
    public String Callsign { get; set; }

    /// <summary>
    /// This is a non-nullable bool, so an absent value cannot be distinguished from false.
    /// </summary>
    [DataMember(Order = 2)]
    [ApiMember(Name = "SecureLogon", Description = "Controls if password is required for logon", ParameterType = "body", DataType = "string", IsRequired = true)]
    public bool SecureLogon { get; set; }
  }

  [DataContract]
  public class AccountSecureLogonSetResponse : WebServiceResponse
  {
  }
}
