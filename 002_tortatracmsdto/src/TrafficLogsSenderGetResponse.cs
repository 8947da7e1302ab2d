using System.Collections.Generic;
using System.Runtime.Serialization;

namespace tortatra.cms.dto
{
   /// <summary>
   /// WebServiceResponse object for the <see cref="TrafficLogsSenderGetResponse"/> object.
   /// </summary>
   [DataContract]
   public class TrafficLogsSenderGetResponse : WebServiceResponse
   {
      /// <summary>
      /// Holds every traffic record found for the requested sender.
      /// </summary>
      [DataMember(Order = 1)]
      public List<TrafficRecord> TrafficList { get; set; }

      /// <summary>
      /// Constructor
      /// </summary>
      public TrafficLogsSenderGetResponse ()
      {
         // Starts as an empty list, so a sender with no traffic returns an empty list, not null.
         TrafficList = new List<TrafficRecord>();
      }
   }
}
