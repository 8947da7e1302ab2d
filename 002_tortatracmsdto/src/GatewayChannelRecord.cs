/*
 * Holds one gateway channel's details as a data contract, with each property serialized in the
 * order set by its DataMember Order value, from 1 to 10.
 */
using System;
using System.Runtime.Serialization;
using ServiceStack.ServiceHost;

namespace tortatra.cms.dto
{
  /// <summary>
  /// A data structure containing information about individual gateway channels.
  /// </summary>
  [DataContract]
  public class GatewayChannelRecord
  {
    [DataMember(Order = 1)] public DateTime Timestamp { get; set; }
    [DataMember(Order = 2)] public string SupportedModes { get; set; }
    /// <summary>
    /// Mode is a single integer while SupportedModes is free text, so the two are carried
    /// separately and nothing here checks one against the other.
    /// </summary>
    [DataMember(Order = 3)] public int Mode { get; set; }
    [DataMember(Order = 4)] public string Gridsquare { get; set; }
    [DataMember(Order = 5)] public int Frequency { get; set; }
    [DataMember(Order = 6)] public string OperatingHours { get; set; }
    [DataMember(Order = 7)] public string Baud { get; set; }
    [DataMember(Order = 8)] public string RadioRange { get; set; }
    [DataMember(Order = 9)] public string Antenna { get; set; }
    [DataMember(Order = 10)] public string ServiceCode { get; set; }
  }
}
