using System.Collections.Generic;
using System.Runtime.Serialization;

namespace tortatra.cms.dto
{
   /// <summary>
   /// WebServiceResponse object for the <see cref="ChannelGetResponse"/> object.
   /// </summary>
   [DataContract]
   public class ChannelGetResponse : WebServiceResponse
   {
      /// <summary>
      /// Records for the requested callsign, most recent first according to the API description.
      /// </summary>
      [DataMember (Order =1)]
      public List<ChannelRecord> Channels { get; set; }

      /// <summary>
      /// Constructor
      /// </summary>
      public ChannelGetResponse ()
      {
         // Starts as an empty list, so an unknown callsign yields an empty list rather than null.
         Channels = new List<ChannelRecord>();
      }
   }
}
