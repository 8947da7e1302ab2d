/*
 * Sets an account's maximum message size through a POST-only secure request. The response adds no
 * fields; the limit is documented as optional, with a default of 120000.
 */
using System;
using System.Runtime.Serialization;
using ServiceStack.ServiceHost;

namespace tortatra.cms.dto
{
  [DataContract]
  [Api("Sets the maximum message size for this callsign.")]
  [Route("/account/maxMessageSize/set", "POST")]
  public class AccountMaxMessageSizeSet : WebServiceRequestSecure
  {
    [DataMember(Order = 1)]
    [ApiMember(Name = "Callsign", Description = "Account callsign", ParameterType = "query", DataType = "string", IsRequired = true)]
    public String Callsign { get; set; }

    [DataMember(Order = 2)]
    [ApiMember(Name = "MaxMessageSize", Description = "Maximum messages size (default: 120000)", ParameterType = "body", DataType = "integer", IsRequired = false)]
    public int MaxMessageSize { get; set; }

    /// <summary>
    /// The constructor seeds 120000, so any instance created through it holds that value until
    /// MaxMessageSize is assigned; this matches the default named in the ApiMember description.
    /// </summary>
    public AccountMaxMessageSizeSet()
    {
      this.MaxMessageSize = 120000;
    }
  }

  [DataContract]
  public class AccountMaxMessageSizeSetResponse : WebServiceResponse
  {
  }
}
