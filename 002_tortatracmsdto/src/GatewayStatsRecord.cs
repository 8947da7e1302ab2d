/*
 * One statistics row for a gateway, tagged with its callsign, period, channel and service code.
 * Each integer from TcpIp to RobustPacket counts one connection type, and MessagesIn and
 * MessagesOut count messages. All of these counters start at 0, because the constructor does not
 * set them.
 */
using System;
using System.Runtime.Serialization;

namespace tortatra.cms.dto
{
   /// <summary>
   /// WebServiceResponse object for the <see cref="GatewayStatsRecord"/> object.
   /// </summary>
   [DataContract]
   public class GatewayStatsRecord
   {
      /// <summary>
      /// UTC Timestamp
      /// </summary>
      [DataMember(Order = 1)]
      public DateTime Timestamp { get; set; }

      [DataMember(Order = 2)]
      public string Callsign { get; set; }
      /// <summary>
      /// This is text rather than a date; GatewayStats asks for periods in YYYYMM form.
      /// </summary>
      [DataMember(Order = 3)]
      public string Period { get; set; }
      [DataMember(Order = 4)]
      public string Channel { get; set; }
      [DataMember(Order = 5)]
      public int TcpIp { get; set; }
      [DataMember(Order = 6)]
      public int Packet { get; set; }
      [DataMember(Order = 7)]
      public int Pactor1 { get; set; }
      [DataMember(Order = 8)]
      public int Pactor2 { get; set; }
      [DataMember(Order = 9)]
      public int Pactor3 { get; set; }
      [DataMember(Order = 10)]
      public int Pactor4 { get; set; }
      [DataMember(Order = 11)]
      public int Winmor500 { get; set; }
      [DataMember(Order = 12)]
      public int Winmor1600 { get; set; }
      [DataMember(Order = 13)]
      public int RobustPacket { get; set; }
      [DataMember(Order = 14)]
      public int MessagesIn { get; set; }
      [DataMember(Order = 15)]
      public int MessagesOut { get; set; }
      [DataMember(Order = 16)]
      public string ServiceCode { get; set; }

      /// <summary>
      /// This stamps the record with the current UTC time when the object is created, not when its
      /// counts were gathered, and presets PUBLIC as GatewayStats does.
      /// </summary>
      public GatewayStatsRecord ()
      {
         Timestamp = DateTime.UtcNow;
         ServiceCode = "PUBLIC";
      }
   }
}
