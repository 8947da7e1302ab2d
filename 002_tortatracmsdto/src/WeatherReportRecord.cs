/*
 * Holds one weather report as a data contract: a timestamp, the reporting callsign, a position as
 * double latitude and longitude, and sea and sky observations.
 */
using System;
using System.Runtime.Serialization;

namespace tortatra.cms.dto
{
  /// <summary>
  /// A data structure containing the detailed information for a weather report.
  /// </summary>
  [DataContract]
  public class WeatherReportRecord
  {
    /// <summary>
    /// Timestamp is a DateTime with no default set, so an omitted value is DateTime.MinValue.
    /// </summary>
    [DataMember(Order = 1)]	public DateTime Timestamp { get; set; }
    [DataMember(Order = 2)]	public string Callsign { get; set; }
    [DataMember(Order = 4)]	public double Latitude { get; set; }
    [DataMember(Order = 5)]	public double Longitude { get; set; }
    /// <summary>
    /// From Barometer on, every observation is a string, so each value keeps whatever text and
    /// units the sender used and is not parsed or range-checked here.
    /// </summary>
    [DataMember(Order = 5)]	public string Barometer { get; set; }
    [DataMember(Order = 6)]	public string Trend { get; set; }
    [DataMember(Order = 7)]	public string Visibility { get; set; }
    [DataMember(Order = 8)]	public string CloudCover { get; set; }
    [DataMember(Order = 9)]	public string WindSpeed { get; set; }
    [DataMember(Order = 10)] public string WindDirection { get; set; }
    [DataMember(Order = 11)] public string SwellHeight { get; set; }
    [DataMember(Order = 12)] public string SwellDirection { get; set; }
    [DataMember(Order = 13)] public string SwellPeriod { get; set; }
    [DataMember(Order = 14)] public string WaveHeight { get; set; }
    [DataMember(Order = 15)] public string WaveDirection { get; set; }
    [DataMember(Order = 16)] public string WavePeriod { get; set; }
    [DataMember(Order = 17)] public string AirTemperature { get; set; }
    [DataMember(Order = 18)] public string SeaTemperature { get; set; }
  }
}
