/*
 * Request at /gateway/stats or /gatewayStats for the connection statistics of one gateway callsign
 * over one month, answered with GatewayStatsRecord rows in GatewayStatsResponse. The constructor
 * presets the service code and the month, so only Callsign must be supplied.
 */
using ServiceStack.ServiceHost;
using System;
using System.Runtime.Serialization;

namespace tortatra.cms.dto
{
   /// <summary>
   /// WebServiceRequest object for the <see cref="GatewayStats"/> object.
   /// </summary>
   [Route("/gateway/stats")]
   [Route("/gatewayStats")]
   [Api("Returns an array of data structures showing connection statistics of the gateway.")]
   [DataContract]
   public class GatewayStats : WebServiceRequest
   {
      [DataMember(Order = 1)]
      [ApiMember(Name = "Callsign", Description = "Gateway callsign (may include SSID)", ParameterType = "query", DataType = "string", IsRequired = true)]
      public string Callsign { get; set; }

      [DataMember(Order = 2)]
      [ApiMember(Name = "ServiceCodes", Description = "One or more service codes (default: PUBLIC)", ParameterType = "query", DataType = "string", IsRequired = false)]
      public string ServiceCodes { get; set; }

      [DataMember(Order = 3)]
      [ApiMember(Name = "Period", Description = "Year and month - YYYYMM (default: current month)", ParameterType = "query", DataType = "string", IsRequired = false)]
      public string Period { get; set; }

      public GatewayStats ()
      {
         ServiceCodes = "PUBLIC";
         // The yyyyMM format gives six digits, four for the year and then two for the month. It
         // uses UTC time, so near a month boundary the default month can differ from the local
         // one.
         Period = System.DateTime.UtcNow.ToString ("yyyyMM");
      }
   }
}
