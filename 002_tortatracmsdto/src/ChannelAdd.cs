/*
 * Request that adds a channel record, or updates one that already exists, reachable at
 * /status/channel/add or /channel/add. Neither route fixes an HTTP verb. Its fields describe one
 * radio channel of a station: who runs it, where it is, its frequency and mode, and its equipment
 * and schedule. Each field is documented as a query value. The five required ones name and place
 * the channel, and the rest are optional.
 */
using ServiceStack.ServiceHost;
using System;
using System.Runtime.Serialization;

namespace tortatra.cms.dto
{
   /// <summary>
   /// WebServiceRequest object for the <see cref="ChannelAdd"/> object.
   /// </summary>
   [Route("/status/channel/add")]
   [Route("/channel/add")]
   [Api("Adds a (or updates an existing) channel record to the database.")]
   [DataContract]
   public class ChannelAdd : WebServiceRequest
   {
      [DataMember(Order = 1)]
      [ApiMember(Name = "Callsign", Description = "Channel callsign (may include SSID)", ParameterType = "query", DataType = "string", IsRequired = true)]
      public string Callsign { get; set; }

      /// <summary>
      /// Callsign may carry an SSID, while this field is the bare sysop callsign without one.
      /// </summary>
      [DataMember(Order = 2)]
      [ApiMember(Name = "BaseCallsign", Description = "Sysop base callsign (no SSID)", ParameterType = "query", DataType = "string", IsRequired = true)]
      public string BaseCallsign { get; set; }

      [DataMember(Order = 3)]
      [ApiMember(Name = "GridSquare", Description = "6 digit grid locator", ParameterType = "query", DataType = "string", IsRequired = true)]
      public string GridSquare { get; set; }

      /// <summary>
      /// This is given in hertz as a double, not in kilohertz or megahertz.
      /// </summary>
      [DataMember(Order = 4)]
      [ApiMember(Name = "Frequency", Description = "channel frequency in hertz", ParameterType = "query", DataType = "double", IsRequired = true)]
      public double Frequency { get; set; }

      [DataMember(Order = 5)]
      [ApiMember(Name = "Mode", Description = "Number indicating mode(s) the channel supports", ParameterType = "query", DataType = "integer", IsRequired = true)]
      public int Mode { get; set; }

      [DataMember(Order = 6)]
      [ApiMember(Name = "Baud", Description = "Typically 1200 or 9600 for packet, 200 for P1, 600 for P2 and 3200 for P3", ParameterType = "query", DataType = "integer", IsRequired = false)]
      public int Baud { get; set; }

      [DataMember(Order = 7)]
      [ApiMember(Name = "Power", Description = "Radiated power in watts", ParameterType = "query", DataType = "integer", IsRequired = false)]
      public int Power { get; set; }

      [DataMember(Order = 8)]
      [ApiMember(Name = "Height", Description = "Antenna height above average terrain", ParameterType = "query", DataType = "integer", IsRequired = false)]
      public int Height { get; set; }

      [DataMember(Order = 9)]
      [ApiMember(Name = "Gain", Description = "Antenna gain in db", ParameterType = "query", DataType = "integer", IsRequired = false)]
      public int Gain { get; set; }

      /// <summary>
      /// Zero means omnidirectional, so a due-north antenna is sent as 360 to keep it apart from
      /// the omnidirectional case.
      /// </summary>
      [DataMember(Order = 10)]
      [ApiMember(Name = "Direction", Description = "360 for North, 0 for omnidirectional", ParameterType = "query", DataType = "integer", IsRequired = false)]
      public int Direction { get; set; }

      [DataMember(Order = 11)]
      [ApiMember(Name = "Hours", Description = "Hours of operation (e.g., 00-23 for 24/7 operation)", ParameterType = "query", DataType = "string", IsRequired = false)]
      public string Hours { get; set; }

      [DataMember(Order = 12)]
      [ApiMember(Name = "ServiceCodes", Description = "One or more service codes (default: PUBLIC)", ParameterType = "query", DataType = "string", IsRequired = false)]
      public string ServiceCode { get; set; }

      /// <summary>
      /// Only Hours and ServiceCode are preset, so Baud, Power, Height, Gain and Direction stay 0
      /// when the caller leaves them out.
      /// </summary>
      public ChannelAdd()
      {
         Hours = String.Empty;
         // PUBLIC is the default that the ServiceCodes description states.
         ServiceCode = "PUBLIC";
      }
   }
}
