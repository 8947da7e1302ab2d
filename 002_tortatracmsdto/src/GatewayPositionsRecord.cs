/*
 * Holds one gateway entry as returned in a proximity listing: callsign, location, channel
 * settings, and integer Distance and Heading values, serialized in Order 1 to 8.
 */
using System.Runtime.Serialization;

namespace tortatra.cms.dto
{
  /// <summary>
  /// A data structure with gateway channel information.
  /// </summary>
  [DataContract]
  public class GatewayPositionsRecord
  {
    [DataMember(Order = 1)] public string Callsign { get; set; }
    [DataMember(Order = 2)] public string Gridsquare { get; set; }
    [DataMember(Order = 3)] public int Frequency { get; set; }
    [DataMember(Order = 4)] public int Mode { get; set; }
    [DataMember(Order = 5)] public string Baud { get; set; }
    [DataMember(Order = 6)] public string ServiceCode { get; set; }
    /// <summary>
    /// Distance and Heading are whole numbers, so any fractional value has to be rounded or
    /// truncated before it is stored here.
    /// </summary>
    [DataMember(Order = 7)] public int Distance { get; set; }
    [DataMember(Order = 8)] public int Heading { get; set; }
  }
}
