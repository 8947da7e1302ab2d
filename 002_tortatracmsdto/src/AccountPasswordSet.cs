/*
 * Sets the password for a callsign through a POST-only secure request. Both the callsign and the
 * new password travel in the body, and the response defines no members.
 */
using System;
using System.Runtime.Serialization;
using ServiceStack.ServiceHost;

namespace tortatra.cms.dto
{
  [DataContract]
  [Api("Sets the password for Callsign.")]
  [Route("/account/password/set", "POST")]
  public class AccountPasswordSet : WebServiceRequestSecure
  {
    [ApiMember(Name = "Callsign", Description = "Account callsign", ParameterType = "body", DataType = "string", IsRequired = true)]
    [DataMember(Order = 1)]
    public String Callsign { get; set; }

    /// <summary>
    /// Order 2 follows the callsign. This is the same callsign-then-password layout that the
    /// validate request uses.
    /// </summary>
    [DataMember(Order = 2)]
    [ApiMember(Name = "Password", Description = "Account password", ParameterType = "body", DataType = "string", IsRequired = true)]
    public String Password { get; set; }


  }

  [DataContract]
  public class AccountPasswordSetResponse : WebServiceResponse
  {

  }
}
