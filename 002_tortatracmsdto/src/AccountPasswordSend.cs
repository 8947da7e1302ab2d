/*
 * Asks for a callsign's password to be emailed. This plain request takes the callsign from the
 * query, its route names no verbs, and the response returns a free-text message string.
 */
using System;
using System.Runtime.Serialization;
using ServiceStack.ServiceHost;

namespace tortatra.cms.dto
{
  [DataContract]
  [Api("Causes the password to be emailed to the recovery address (or the Tortatra address if no recovery address).")]
  [Route("/account/password/send")]
  public class AccountPasswordSend : WebServiceRequest
  {
    [ApiMember(Name = "Callsign", Description = "Account callsign", ParameterType = "query", DataType = "string", IsRequired = true)]
    [DataMember(Order = 1)]
    public String Callsign { get; set; }
  }

  [DataContract]
  public class AccountPasswordSendResponse : WebServiceResponse
  {
    /// <summary>
    /// This is a text result rather than a flag, so callers receive whatever message the handler
    /// writes here.
    /// </summary>
    [DataMember(Order = 1)]
    public String ResponseMessage { get; set; }
  }
}
