using System.Collections.Generic;
using System.Runtime.Serialization;

namespace tortatra.cms.dto
{
   /// <summary>
   /// WebServiceResponse object for the <see cref="TrafficLogsGatewayGetResponse"/> object.
   /// </summary>
   [DataContract]
   public class TrafficLogsGatewayGetResponse : WebServiceResponse
   {
      /// <summary>
      /// Holds every traffic record found for the requested gateway.
      /// </summary>
      [DataMember(Order = 1)]
      public List<TrafficRecord> TrafficList { get; set; }

      /// <summary>
      /// Constructor
      /// </summary>
      public TrafficLogsGatewayGetResponse ()
      {
         // Starts as an empty list, so a gateway with no traffic returns an empty list, not null.
         TrafficList = new List<TrafficRecord>();
      }
   }
}
