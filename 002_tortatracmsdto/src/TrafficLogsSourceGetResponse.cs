using System.Collections.Generic;
using System.Runtime.Serialization;

namespace tortatra.cms.dto
{
   /// <summary>
   /// WebServiceResponse object for the <see cref="TrafficLogsSourceGetResponse"/> object.
   /// </summary>
   [DataContract]
   public class TrafficLogsSourceGetResponse : WebServiceResponse
   {
      /// <summary>
      /// Holds every traffic record found for the requested source.
      /// </summary>
      [DataMember(Order = 1)]
      public List<TrafficRecord> TrafficList { get; set; }

      /// <summary>
      /// Constructor
      /// </summary>
      public TrafficLogsSourceGetResponse ()
      {
         // Starts as an empty list, so a source with no traffic returns an empty list, not null.
         TrafficList = new List<TrafficRecord>();
      }
   }
}
