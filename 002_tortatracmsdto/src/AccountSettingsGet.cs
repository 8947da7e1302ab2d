/*
 * Fetches many account properties in one call. A POST-only secure request names the callsign, and
 * the response gathers 13 values that the single-property get calls otherwise return one at a
 * time.
 */
using System;
using System.Runtime.Serialization;
using ServiceStack.ServiceHost;

namespace tortatra.cms.dto
{
  [DataContract]
  [Api("Gets multiple properties for this callsign.")]
  [Route("/account/settings/get", "POST")]
  public class AccountSettingsGet : WebServiceRequestSecure
  {
    [DataMember(Order = 1)]
    [ApiMember(Name = "Callsign", Description = "Account callsign", ParameterType = "body", DataType = "string", IsRequired = true)]
    public String Callsign { get; set; }
  }

  /// <summary>
  /// Members run from Order 1 to Order 13 with no gaps. A new member should take Order 14 so that
  /// existing positions stay fixed. The Callsign here echoes the account the values belong to, and
  /// the bool and int members default to false and 0 when left unset.
  /// </summary>
  [DataContract]
  public class AccountSettingsGetResponse : WebServiceResponse
  {
    [DataMember(Order = 1)]
    public String Callsign { get; set; }

    [DataMember(Order = 2)]
    public DateTime LastAccess { get; set; }

    [DataMember(Order = 3)]
    public String Password { get; set; }

    [DataMember(Order = 4)]
    public String RecoveryEmail { get; set; }

    [DataMember(Order = 5)]
    public String CallsignPrefix { get; set; }

    [DataMember(Order = 6)]
    public String CallsignSuffix { get; set; }

    [DataMember(Order = 7)]
    public int MaxMessageSize { get; set; }

    [DataMember(Order = 8)]
    public bool NoPurge { get; set; }

    [DataMember(Order = 9)]
    public bool GatewayAccess { get; set; }

    [DataMember(Order = 10)]
    public bool SecureLogon { get; set; }

    [DataMember(Order = 11)]
    public bool LockedOut { get; set; }

    [DataMember(Order = 12)]
    public String AlternateEmail { get; set; }

    /// <summary>
    /// Tactical is the same flag that AccountTacticalExistsResponse returns on its own.
    /// </summary>
    [DataMember(Order = 13)]
    public bool Tactical { get; set; }
  }
}
