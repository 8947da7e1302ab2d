using System.Collections.Generic;
using System.Runtime.Serialization;

namespace tortatra.cms.dto
{
   /// <summary>
   /// WebServiceResponse object for the <see cref="ChannelListResponse"/> object.
   /// </summary>
   [DataContract]
   public class ChannelListResponse : WebServiceResponse
   {
      /// <summary>
      /// Channel records that match the list criteria.
      /// </summary>
      [DataMember(Order =1)]
      public List<ChannelRecord> Channels { get; set; }

      /// <summary>
      /// Constructor
      /// </summary>
      public ChannelListResponse ()
      {
         // Starts as an empty list, so no matches yield an empty list rather than null.
         Channels = new List<ChannelRecord>();
      }
   }
}
