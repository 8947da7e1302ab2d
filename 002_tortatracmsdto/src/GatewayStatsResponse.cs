using System.Collections.Generic;
using System.Runtime.Serialization;

namespace tortatra.cms.dto
{
   /// <summary>
   /// WebServiceResponse object for the <see cref="GatewayStatsResponse"/> object.
   /// </summary>
   [DataContract]
   public class GatewayStatsResponse : WebServiceResponse
   {
      /// <summary>
      /// One entry per statistics record for the requested gateway.
      /// </summary>
      [DataMember(Order = 1)]
      public List<GatewayStatsRecord> GatewayStats { get; set; }

      /// <summary>
      /// Constructor
      /// </summary>
      public GatewayStatsResponse ()
      {
         // Starts as an empty list, so a gateway with no statistics yields an empty list.
         GatewayStats = new List<GatewayStatsRecord>();
      }
   }
}
