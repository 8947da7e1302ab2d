/*
 * One position report for a callsign. It gives coordinates both as doubles and as NMEA strings,
 * free-text heading, speed and comment fields, and three report-type flags. The add, get, recent
 * and search requests and replies share this record.
 */
using System;
using System.Runtime.Serialization;

namespace tortatra.cms.dto;

[Serializable]
[DataContract]
public class PositionReportRecord
{
    [DataMember(Order = 1)]
    public DateTime Timestamp { get; set; }
    
    [DataMember(Order = 2)]
    public string Callsign { get; set; }
    
    [DataMember(Order = 3)]
    public string ReportedBy { get; set; }
    
    [DataMember(Order = 4)]
    public double Latitude { get; set; }

    [DataMember(Order = 5)]
    public double Longitude { get; set; }

    [DataMember(Order = 6)] 
    public string Heading { get; set; }

    [DataMember(Order = 7)] 
    public string Speed { get; set; }

    [DataMember(Order = 8)] 
    public string Comment { get; set; }
    
    [DataMember(Order = 9)]
    public bool Marine { get; set; }
    
    [DataMember(Order = 10)]
    public bool Yotreps { get; set; }
    
    [DataMember(Order = 11)]
    public bool Aprs { get; set; }
    
    [DataMember(Order = 12)]
    public string LatitudeNMEA { get; set; }
    
    [DataMember(Order = 13)]
    public string LongitudeNMEA { get; set; }
    
    public PositionReportRecord()
    {
        // Timestamp starts at the UTC construction time and the optional strings start empty;
        // Callsign is left null and the coordinates start at 0.
        Timestamp = DateTime.UtcNow;
        ReportedBy = string.Empty;
        Heading = string.Empty;
        Speed = string.Empty;
        Comment = string.Empty;
        LatitudeNMEA = string.Empty;
        LongitudeNMEA = string.Empty;
    }
}
